Imports System.IO
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.StructuredStorage

Namespace Wrappers
    ''' <summary>
    ''' The extended error information of a MAPI call (MAPIERROR). The constants name the error
    ''' codes that callers compare MapiException.Error with.
    ''' </summary>
    Public Class MapiError
        ''' <summary>
        ''' NOT_FOUND on the next line holds the identical value, so a comparison against either
        ''' name matches the same error code.
        ''' </summary>
        Public Const NotFound As Mapi_Error = CType(&H8004010FUI, Mapi_Error)
        Public Const NOT_FOUND As Mapi_Error = CType(&H8004010FUI, Mapi_Error)
        Public Const PartialCompletion As Mapi_Error = CType(&H40680UI, Mapi_Error)

        ''' <summary>
        ''' Stores the four parts as given and checks nothing. A Nothing text stays Nothing and
        ''' shows as empty in ToString.
        ''' </summary>
        Public Sub New(errorText As String, componentText As String, lowLevelError As Integer, context As Integer)
            Me.ErrorText = errorText
            Me.ComponentText = componentText
            Me.LowLevelError = lowLevelError
            ComponentContext = context
        End Sub

        Public ReadOnly Property ErrorText As String
        Public ReadOnly Property ComponentText As String
        Public ReadOnly Property LowLevelError As Integer
        Public ReadOnly Property ComponentContext As Integer

        ''' <summary>
        ''' Example: ErrorText "X", ComponentText "Y", LowLevelError 5 and context 0 give "X (Y,
        ''' low-level error 5, context 0)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{ErrorText} ({ComponentText}, low-level error {LowLevelError}, context {ComponentContext})"
        End Function
    End Class

    ''' <summary>Marks the row types a table can be read as.</summary>
    Public Interface ITableRow
    End Interface

    ''' <summary>
    ''' A Stream over a property's IStream (IMAPIProp.OpenProperty). It reads, writes and seeks the
    ''' native stream; Flush commits it; Dispose commits written data and releases it. It is passed
    ''' to native code as its IStream pointer.
    ''' </summary>
    Public Class MapiStream
        Inherits Stream

        ''' <summary>
        ''' This is Nothing when OpenProperty failed without throwing, and again after Dispose.
        ''' While it is Nothing, every Can property reports False and Length and Position report 0.
        ''' It is Protected so that MapiDocFileStream opens into the same field.
        ''' </summary>
        Protected _stream As COM.IStream
        ''' <summary>
        ''' Write sets this flag and a successful Flush clears it. Dispose therefore commits only
        ''' when data was written after the last successful commit.
        ''' </summary>
        Private _written As Boolean

        ''' <summary>
        ''' Opens the property as a plain IStream. With throwOnError False, a failed open leaves
        ''' _stream Nothing instead of throwing, and callers can see that through CanRead.
        ''' </summary>
        Public Sub New(prop As COM.IMAPIProp, tag As Tags, mode As STGM, flags As Integer, throwOnError As Boolean)
            Me.New(prop, tag, MapiGuids.Guids.IID_IStream, mode, flags, throwOnError)
        End Sub

        ''' <summary>
        ''' Both the public constructor and MapiDocFileStream come through here; they differ only in
        ''' the interface ID they request.
        ''' </summary>
        Protected Sub New(prop As COM.IMAPIProp, tag As Tags, iid As Guid, mode As STGM, flags As Integer, throwOnError As Boolean)
            Dim unk As COM.IUnknown = Nothing
            ' mode and flags reach OpenProperty unchanged, and unk is wrapped only when the
            ' HResult reports success.
            Dim hr = prop.OpenProperty(tag, iid, mode, flags, unk)
            If hr.Success Then
                _stream = New COM.IStream(unk)
            ElseIf throwOnError Then
                ' The exception comes from the HResult itself, which is handed the property's
                ' GETLASTERROR and a message that names the failing tag.
                Throw hr(AddressOf prop.GETLASTERROR, $"OpenProperty failed for {tag}")
            End If
        End Sub

        ''' <summary>
        ''' Takes over an IStream wrapper that is already open; disposing this stream also disposes
        ''' that wrapper.
        ''' </summary>
        Public Sub New(stream As COM.IStream)
            _stream = stream
        End Sub

        ''' <summary>
        ''' Lets a MapiStream be passed where native code expects an IStream pointer. A Nothing
        ''' MapiStream, or one whose open failed, converts to IntPtr.Zero.
        ''' </summary>
        Public Shared Widening Operator CType(s As MapiStream) As IntPtr
            If s?._stream Is Nothing Then Return IntPtr.Zero
            Return s._stream.ToPointer(False)
        End Operator

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return _stream IsNot Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return _stream IsNot Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return _stream IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The length is found by seeking to the end and then back to where the stream was.
        ''' Example: at position 10 of a 100-byte stream, the first Seek yields 100 and the second
        ''' restores 10, so Length returns 100.
        ''' </summary>
        Public Overrides ReadOnly Property Length As Long
            Get
                If _stream Is Nothing Then Return 0
                Dim pos = Position
                Dim len As Long
                _stream.Seek(0, Bookmarks.End, len)
                ' pos also serves as the output of this Seek; its new value is not used after this
                ' point.
                _stream.Seek(pos, Bookmarks.Beginning, pos)
                Return len
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                If _stream Is Nothing Then Return 0
                Dim pos As Long
                ' Moving zero bytes from the current position reports the current offset without
                ' moving.
                _stream.Seek(0, Bookmarks.Current, pos)
                Return pos
            End Get
            Set(value As Long)
                ' Setting Position goes through Seek, so a failure throws the same exception Seek
                ' throws.
                Seek(value, SeekOrigin.Begin)
            End Set
        End Property

        ''' <summary>
        ''' Commits pending writes and then clears _written, so a later Dispose does not commit
        ''' again. If Commit fails, the method throws before the flag is cleared.
        ''' </summary>
        Public Overrides Sub Flush()
            If _stream Is Nothing Then Return
            Dim hr = _stream.Commit(0)
            If Not hr.Success Then Throw hr(Nothing, "IStream.Commit failed")
            _written = False
        End Sub

        ''' <summary>
        ''' The native read fills a temporary array from index 0, so the bytes are then copied into
        ''' buffer at offset. Only done bytes are copied. Example: count 4096 with 100 bytes left
        ''' reads 100 and returns 100, and a later call returns 0 at the end of the stream.
        ''' </summary>
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            If _stream Is Nothing OrElse count = 0 Then Return 0
            Dim temp(count - 1) As Byte
            Dim done As UInteger
            Dim hr = _stream.Read(temp, CUInt(count), done)
            If Not hr.Success Then Throw hr(Nothing, "IStream.Read failed")
            System.Buffer.BlockCopy(temp, 0, buffer, offset, CInt(done))
            Return CInt(done)
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Dim pos As Long
            ' The cast keeps SeekOrigin's numeric value (Begin 0, Current 1, End 2) and hands it
            ' to IStream.Seek as the origin.
            Dim hr = _stream.Seek(offset, CType(origin, Bookmarks), pos)
            If Not hr.Success Then Throw hr(Nothing, "IStream.Seek failed")
            Return pos
        End Function

        ''' <summary>
        ''' Resizes the native stream directly and leaves _written as it was.
        ''' </summary>
        Public Overrides Sub SetLength(value As Long)
            Dim hr = _stream.SetSize(value)
            If Not hr.Success Then Throw hr(Nothing, "IStream.SetSize failed")
        End Sub

        ''' <summary>
        ''' Copies the requested slice into a zero-based array because the native write takes its
        ''' data from index 0. It then marks the stream as written so that Flush or Dispose commits
        ''' it.
        ''' </summary>
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            If count = 0 Then Return
            Dim data(count - 1) As Byte
            System.Buffer.BlockCopy(buffer, offset, data, 0, count)
            Dim done As UInteger
            Dim hr = _stream.Write(data, CUInt(count), done)
            If Not hr.Success Then Throw hr(Nothing, "IStream.Write failed")
            _written = True
        End Sub

        ''' <summary>
        ''' Commits pending writes before releasing the native stream. The Finally releases and
        ''' clears _stream even if Commit throws, and a second Dispose finds _stream Nothing and
        ''' skips this block.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _stream IsNot Nothing Then
                Try
                    If _written Then _stream.Commit(0)
                Finally
                    _stream.Dispose()
                    _stream = Nothing
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace

''' <summary>
''' A Stream over a property opened as a docfile stream (IID_IStreamDocfile), as OLE attachment
''' data is.
''' </summary>
Public Class MapiDocFileStream
    Inherits Wrappers.MapiStream

    ''' <summary>
    ''' throwOnError is fixed to True, so a failed open here always throws.
    ''' </summary>
    Public Sub New(prop As COM.IMAPIProp, tag As Tags, mode As STGM, flags As Integer)
        MyBase.New(prop, tag, MapiGuids.Guids.IID_IStreamDocfile, mode, flags, True)
    End Sub
End Class

''' <summary>
''' A managed IMAPIProgress that MAPI calls during long folder operations (copy, move, delete).
''' It records the progress and raises ProgressChanged.
''' </summary>
Public Class MapiNotificationSink
    Implements COM.IMAPIProgress

    ''' <summary>
    ''' Raised synchronously from Progress, on the thread that calls Progress.
    ''' </summary>
    Public Event ProgressChanged(value As Integer, count As Integer, total As Integer)

    Public Property Flags As Integer
    ''' <summary>
    ''' Min and Max are what GetMin and GetMax report until SetLimits replaces them; the defaults
    ''' are 1 and 1000.
    ''' </summary>
    Public Property Min As Integer = 1
    Public Property Max As Integer = 1000
    ''' <summary>
    ''' Holds the last value passed to Progress, and stays 0 until the first call.
    ''' </summary>
    Public ReadOnly Property Value As Integer

    ''' <summary>
    ''' Stores the value and raises the event, so handlers run before this returns. It returns 0,
    ''' the COM success code.
    ''' </summary>
    Public Function Progress(value As Integer, count As Integer, total As Integer) As Integer Implements COM.IMAPIProgress.Progress
        _Value = value
        RaiseEvent ProgressChanged(value, count, total)
        Return 0
    End Function

    Public Function GetFlags(ByRef flags As Integer) As Integer Implements COM.IMAPIProgress.GetFlags
        flags = Me.Flags
        Return 0
    End Function

    Public Function GetMax(ByRef max As Integer) As Integer Implements COM.IMAPIProgress.GetMax
        max = Me.Max
        Return 0
    End Function

    Public Function GetMin(ByRef min As Integer) As Integer Implements COM.IMAPIProgress.GetMin
        min = Me.Min
        Return 0
    End Function

    ''' <summary>
    ''' Keeps the limits and flags supplied by the caller, so later GetMin, GetMax and GetFlags
    ''' calls report them back.
    ''' </summary>
    Public Function SetLimits(ByRef min As Integer, ByRef max As Integer, ByRef flags As Integer) As Integer Implements COM.IMAPIProgress.SetLimits
        Me.Min = min
        Me.Max = max
        Me.Flags = flags
        Return 0
    End Function
End Class

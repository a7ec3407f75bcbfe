' Presents an ILockBytes as a seekable .NET Stream. The COM object offers only offset-based ReadAt
' and WriteAt, so the class keeps its own position, passes it as the offset on each call and then
' advances it by the bytes actually moved. Length and CanWrite query Stat on every access, and
' Dispose releases the COM object only when the constructor's flag asks for it.
Imports System.IO
Imports Mapi.NET.COM
Imports Mapi.NET.Structs
Imports System.Runtime.InteropServices
Imports Mapi.NET.StructuredStorage

Namespace Wrappers
Public Class MapiILockBytesStream
    Inherits Stream


    Private _lkb As ILockBytes
    ''' <summary>
    ''' This is the single cursor used by Read, Write and Seek; it starts at 0, and the ILockBytes
    ''' itself holds no position.
    ''' </summary>
    Private _position As Long = 0
    ''' <summary>
    ''' When False, Dispose leaves the COM object untouched and the caller keeps ownership of it.
    ''' </summary>
    Private _releaseOnDispose As Boolean

    Public Sub New(lkb As ILockBytes, releaseOnDispose As Boolean)
        _lkb = lkb
        _releaseOnDispose = releaseOnDispose
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Dim st As New StatStg
            _lkb.Stat(st, StatStg.Flags.Default)

            ' The stream counts as writable when the storage mode reported by Stat includes write
            ' or read-write access.
            If (st.Mode And (Modes.AccessWrite Or Modes.AccessReadWrite)) <> 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Overrides Sub Flush()

    End Sub

    Public Overrides ReadOnly Property Length As Long
        Get
            Dim st As New StatStg
            _lkb.Stat(st, StatStg.Flags.Default)

            Return st.Size
        End Get
    End Property

    ''' <summary>
    ''' Unlike Seek, the setter accepts any value, and the next ReadAt or WriteAt uses it directly
    ''' as the offset.
    ''' </summary>
    Public Overrides Property Position As Long
        Get
            Return _position
        End Get
        Set(value As Long)
            _position = value
        End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        If buffer Is Nothing OrElse buffer.Length = 0 Then Throw New NullReferenceException("The supplied buffer is null or has a size of zero")
        ' The buffer is pinned so ReadAt can fill it through a raw pointer; the handle is freed
        ' before the HRESULT is checked, so a failure leaves nothing pinned.
        Dim gch As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)

        Dim ptr As IntPtr = gch.AddrOfPinnedObject

        Dim bytesRead As Integer
        ' ptr + offset addresses buffer(offset), so for offset 4 and count 10 the bytes land in
        ' buffer(4) through buffer(13).
        Dim retVal As HResult = _lkb.ReadAt(Position, ptr + offset, count, bytesRead)
        gch.Free()

        If retVal.Success = False Then Throw retVal(Nothing, "")

        ' Advancing by bytesRead rather than count keeps the position correct when fewer bytes
        ' come back near the end.
        _position += bytesRead

        Return bytesRead
    End Function

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Select Case origin
            Case SeekOrigin.Begin
                If offset < 0 Then Throw New System.Data.ConstraintException("A stream cannot seek to a position before the origin")
                If offset > Length Then Throw New System.Data.ConstraintException("A stream cannot seek to a position greater than the length of the stream")
                _position = offset
            Case SeekOrigin.End
                If offset > 0 Then Throw New System.Data.ConstraintException("A stream cannot seek to a position beyond the end of the stream")
                ' Example: with Length 100, Seek(-10, End) sets the position to 90, and Current
                ' simply adds the offset to the current position.
                _position = Length + offset
            Case SeekOrigin.Current
                _position += offset
        End Select
        Return _position
    End Function

    ''' <summary>
    ''' The storage is resized, but _position is left as it is.
    ''' </summary>
    Public Overrides Sub SetLength(value As Long)
        _lkb.SetSize(value)
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Dim gch As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        Dim ptr As IntPtr = gch.AddrOfPinnedObject

        Dim written As Integer
        Dim retVal As HResult = _lkb.WriteAt(_position, ptr + offset, count, written)

        gch.Free()

        ' On failure the HRESULT becomes an exception and _position stays where it was.
        If retVal.Success = False Then Throw retVal(Nothing, "")

        _position += written
    End Sub


    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The COM object is released only when the constructor's flag was set.
        If _releaseOnDispose Then Marshal.ReleaseComObject(_lkb)
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace

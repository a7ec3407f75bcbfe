' Wraps one MAPI attachment of a Message, keeping its properties in the MapiProps cache and
' exposing typed getters and setters over its property tags. An instance comes either from opening
' an attachment by number on the parent's IMessage or from an IAttach that is already open. Both
' constructors hand the interface to the base class and load the property cache before any
' property is read. Getters check the cache for a tag and fall back to an empty string, zero,
' False or a default flag when it is absent. Data turns the payload into a Stream according to the
' attach method, and Dispose releases the IAttach.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports Mapi.NET.MapiGuids, Mapi.NET.MapiGuids.Guids, Mapi.NET.TagTypes, Mapi.NET.Tags, Mapi.NET.COM

Public Class Attachment
    Inherits MapiProps

    Implements IDisposable

    ''' <summary>
    ''' Parent message, used to open this attachment by number and returned by ParentMessage.
    ''' </summary>
    Private _msg As Message
    ''' <summary>
    ''' Attachment interface owned by this instance and released in Dispose.
    ''' </summary>
    Private _att As IAttach
    ''' <summary>
    ''' Attachment number, either passed in by the caller or read from PR_ATTACH_NUM once the
    ''' properties are loaded.
    ''' </summary>
    Private _num As Integer

    ''' <summary>
    ''' Opens attachment num with modify access while denying writes to other openers. If loading
    ''' the properties fails, the IAttach is released before rethrowing, so no half-built instance
    ''' escapes. A failed open is raised as an exception.
    ''' </summary>
    Friend Sub New(num As Integer, msg As Message)
        MyBase.New(True)
        _msg = msg
        _num = num

        Dim hr = _msg.IMessage.OpenAttach(num, , OpenAttachFlags.Modify Or OpenAttachFlags.DenyWrite, _att)
        If hr.Success Then
            SetIMapiPropInterface(_att)
            Try
                RefreshProps()
            Catch ex As Exception
                _att.Dispose()
                Throw
            End Try

        Else
            Throw hr(Nothing, "")
        End If
    End Sub

    ''' <summary>
    ''' Wraps an IAttach the caller has already opened, as Add and the read-only indexer do. The
    ''' number is read from PR_ATTACH_NUM only after RefreshProps has loaded the properties.
    ''' </summary>
    Friend Sub New(att As IAttach, msg As Message)
        MyBase.New(att)
        _msg = msg
        _att = att

        RefreshProps()

        _num = [Int32Prop](PR_ATTACH_NUM)

    End Sub

    Public ReadOnly Property AttachmentNumber As Integer
        Get
            Return _num
        End Get
    End Property


    Public ReadOnly Property AccessLevel As PR_ACCESS_LEVEL
        Get
            ' Falls back to Value1 of the flag enum when the attachment carries no access level.
            If HasProp(Tags.PR_ACCESS_LEVEL, False) Then
                Return [Uint32Prop](Tags.PR_ACCESS_LEVEL)
            Else
                Return Flags.PR_ACCESS_LEVEL.Value1
            End If
        End Get
    End Property

    Public Property AttachExtension As String
        Get
            If HasPropID(PR_ATTACH_EXTENSION) Then
                Return [AnsiProp](PR_ATTACH_EXTENSION)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_ATTACH_EXTENSION) = value
        End Set
    End Property

    Public Property AttachFilename As String
        Get
            If HasPropID(PR_ATTACH_FILENAME) Then
                ' Reads through the general indexer's String value, while the setter writes an
                ' ANSI value like the sibling properties do.
                Return Me(PR_ATTACH_FILENAME).String
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_ATTACH_FILENAME) = value
        End Set
    End Property
    Public Property AttachLongFilename As String
        Get
            If HasPropID(PR_ATTACH_LONG_FILENAME) Then
                Return [AnsiProp](PR_ATTACH_LONG_FILENAME)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_ATTACH_LONG_FILENAME) = value
        End Set
    End Property

    Public Property AttachPathname As String
        Get
            If HasPropID(PR_ATTACH_PATHNAME) Then
                Return [AnsiProp](PR_ATTACH_PATHNAME)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_ATTACH_PATHNAME) = value
        End Set
    End Property

    Public Property AttachLongPathname As String
        Get
            If HasPropID(PR_ATTACH_LONG_PATHNAME) Then
                Return [AnsiProp](PR_ATTACH_LONG_PATHNAME)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_ATTACH_LONG_PATHNAME) = value
        End Set
    End Property

    ''' <summary>
    ''' Decides which branch Data takes. None is returned when the tag is absent, and Data then
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property AttachMethod As PR_ATTACH_METHOD
        Get
            If HasProp(Tags.PR_ATTACH_METHOD, False) Then
                Return [Uint32Prop](Tags.PR_ATTACH_METHOD)
            Else
                Return Flags.PR_ATTACH_METHOD.None
            End If
        End Get
    End Property

    Public Property AttachFlags As PR_ATTACH_FLAGS
        Get
            If HasProp(Tags.PR_ATTACH_FLAGS, False) Then
                Return [Uint32Prop](Tags.PR_ATTACH_FLAGS)
            Else
                ' Value1 of the flag enum stands in when the attachment has no flags property.
                Return Flags.PR_ATTACH_FLAGS.Value1
            End If
        End Get
        Set(value As PR_ATTACH_FLAGS)
            [Uint32Prop](Tags.PR_ATTACH_FLAGS) = value
        End Set
    End Property

    Public Property AttachMime As String
        Get
            If HasPropID(PR_ATTACH_MIME_TAG) Then
                Return [AnsiProp](PR_ATTACH_MIME_TAG)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_ATTACH_MIME_TAG) = value
        End Set
    End Property

    Public ReadOnly Property ParentMessage As Message
        Get
            Return _msg
        End Get
    End Property

    ''' <summary>
    ''' Zero when absent. The embedded-message branch of Data sizes its starting global buffer at
    ''' twice this value, so a Size of 5000 allocates 10000 bytes.
    ''' </summary>
    Public ReadOnly Property Size As Integer
        Get
            If HasProp(PR_ATTACH_SIZE, False) Then
                Return [Int32Prop](PR_ATTACH_SIZE)
            Else
                Return 0

            End If
        End Get
    End Property

    Public Property DisplayName As String
        Get
            If HasPropID(PR_DISPLAY_NAME) Then
                Return [AnsiProp](PR_DISPLAY_NAME)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            [AnsiProp](PR_DISPLAY_NAME) = value
        End Set
    End Property

    Public Property RenderingPosition As Integer
        Get
            If HasProp(PR_RENDERING_POSITION, False) Then
                Return [Int32Prop](PR_RENDERING_POSITION)
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            [Int32Prop](PR_RENDERING_POSITION) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for any attach method other than embedded message, OLE or by value, because
    ''' the Get then ends without a Return.
    ''' </summary>
    Public ReadOnly Property Data As Stream

        Get
            ' Builds a standalone message file image in memory. It creates a compound file on
            ' HGlobal-backed lock bytes, opens an IMessage on that storage and copies the embedded
            ' message into it. It then stamps the storage with the mail message class ID, saves,
            ' commits and returns a stream over the lock bytes.
            If Me.AttachMethod = Flags.PR_ATTACH_METHOD.ATTACH_EMBEDDED_MSG Then
                Dim olebuf As ILockBytes = Nothing
                Dim storage As IStorage = Nothing
                Dim usermsg As IMessage = Nothing
                Dim msg As IMessage = Nothing
                Dim alloc As IMalloc = Nothing
                Dim problems As Problem() = Nothing

                Try
                    Dim buf = Marshal.AllocHGlobal(Size * 2)
                    ' The True argument makes the lock bytes free the HGlobal when they are
                    ' released, so the buffer's lifetime follows olebuf.
                    Dim hr = API.CreateILockBytesOnHGlobal(buf, True, olebuf)
                    ' Transacted mode means writes reach the lock bytes only at Commit, so Commit
                    ' has to come after usermsg.SaveChanges or the stream would hold no message.
                    hr = API.StgCreateDocfileOnILockBytes(olebuf, Modes.Create Or Modes.AccessReadWrite Or Modes.ShareDenyNone Or Modes.ModeTransacted, 0, storage)

                    alloc = __.MapiGetDefaultMalloc
                    hr = WIN32.Functions.OpenIMsgOnIStg(0, __.MAPIAllocateBufferPtr, __.MAPIAllocateMorePtr, __.MAPIFreeBufferPtr, alloc, 0, storage, 0, 0, &H80000000UI, usermsg)
                    ' Opens the embedded message stored in PR_ATTACH_DATA_OBJ as an IMessage.
                    hr = _att.OpenProperty(PR_ATTACH_DATA_OBJ, IID_IMessage, False, 0, msg)
                    ' Copies the embedded message's properties into the storage-backed message.
                    ' The problems array is not inspected here.
                    hr = msg.CopyTo(IID_IMessage, usermsg, CopyToFlags.None, problems)
                    hr = API.WriteClassStg(storage, IID_MailMessage)
                    hr = usermsg.SaveChanges(SaveChangesFlags.KeepOpenReadWrite)
                    hr = storage.Commit(StatStg.STGC.Default)
                    ' The stream is returned only when Commit succeeds. Otherwise the lock bytes
                    ' are released and the Get ends, returning Nothing.
                    If hr.Success Then
                        ' The returned stream takes ownership of olebuf, which is why olebuf is
                        ' released only when no stream is returned and not in Finally.
                        Return New MapiILockBytesStream(olebuf, True)
                    Else
                        Marshal.ReleaseComObject(olebuf)
                    End If

                Catch ex As Exception
                    ' No stream has taken olebuf at this point, so it is released here before
                    ' rethrowing.
                    If olebuf IsNot Nothing Then
                        Marshal.ReleaseComObject(olebuf)
                    End If
                    Throw
                Finally
                    ' Each release sits in its own Try, so one failing release neither skips the
                    ' others nor replaces the returned stream or the exception in flight.
                    Try
                        If usermsg IsNot Nothing Then
                            Marshal.ReleaseComObject(usermsg)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        If alloc IsNot Nothing Then
                            Marshal.ReleaseComObject(alloc)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        If storage IsNot Nothing Then
                            Marshal.ReleaseComObject(storage)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        If msg IsNot Nothing Then
                            Marshal.ReleaseComObject(msg)
                        End If
                    Catch ex As Exception

                    End Try
                End Try
            ElseIf AttachMethod = Flags.PR_ATTACH_METHOD.ATTACH_OLE Then
                ' OLE attachments are read as a docfile stream over PR_ATTACH_DATA_OBJ on the open
                ' IAttach.
                Return DocFileStream(PR_ATTACH_DATA_OBJ, _att)
            ElseIf AttachMethod = Flags.PR_ATTACH_METHOD.ATTACH_BY_VALUE Then
                ' By-value attachments are returned as a stream over the binary PR_ATTACH_DATA_BIN
                ' property.
                Return PropStream(PR_ATTACH_DATA_BIN, False)
            End If
        End Get
    End Property

    Public Property Hidden As Boolean
        Get
            If HasProp(PR_ATTACHMENT_HIDDEN, False) Then
                Return [Prop](PR_ATTACHMENT_HIDDEN).Boolean
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            [BooleanProp](PR_ATTACHMENT_HIDDEN) = value
        End Set
    End Property

    ''' <summary>
    ''' Passing Nothing to the base reloads every property; the overload below reloads only the
    ''' listed tags.
    ''' </summary>
    Public Overrides Sub RefreshProps()
        MyBase.RefreshPropsInternal(Nothing)
    End Sub
    Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
        MyBase.RefreshPropsInternal(PropsToGet)
    End Sub
    ''' <summary>
    ''' Always saves with KeepOpenReadWrite and ForceSave, so the attachment stays usable
    ''' afterwards. In MAPI, attachment changes reach the store only when the parent message is
    ''' saved as well.
    ''' </summary>
    Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
        MyBase.SaveChangesInternal(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
        If RefreshCache Then
            RefreshProps()
        End If
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag stops the IAttach from being released twice. Errors during release are
        ' swallowed, and _att is released whether or not disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
            End If

            If _att IsNot Nothing Then
                Try
                    _att.Dispose()
                Catch ex As Exception

                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
        MyBase.DeletePropsInternal(PropsToRemove)
    End Sub

    ''' <summary>
    ''' OverwriteExisting False maps to DontOverwriteProps, which keeps any of the listed properties
    ''' the target already has.
    ''' </summary>
    Public Overrides Sub CopyProps(toObject As IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)

        MyBase.CopyPropsInternal(toObject, IID_IAttachment, If(OverwriteExisting, CopyToFlags.None, CopyToFlags.DontOverwriteProps), propsToCopy, Nothing)


    End Sub
End Class

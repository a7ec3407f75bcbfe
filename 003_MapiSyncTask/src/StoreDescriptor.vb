' Abstract base for the descriptors a sync task names as source and target. It writes and reads
' the shared serialized prefix, a Single version followed by the credential string. Subclasses
' extend that prefix by calling the base ToStream or LoadFromStream before handling their own
' fields. It also maps a descriptor type to its store type.
Imports System.IO

Public MustInherit Class StoreDescriptor
    Public Property Creds As System.Security.FormattedCredential
    Protected _descriptorVersion As Single = 1.0

    Public MustOverride Overrides Function ToString() As String
    Public MustOverride ReadOnly Property LogFileName As String
    Protected MustOverride Sub SetDescriptorVersion(value As Single)
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Types are compared exactly, not by inheritance. PublicFolderDescriptor derives from
    ''' MailboxDescriptor yet maps to PublicFolder, and any unlisted subclass maps to Unknown.
    ''' </summary>
    Public Shared ReadOnly Property StoreType(fromType As Type) As SyncTask.StoreTypes
        Get
            If fromType Is GetType(MailboxDescriptor) Then Return SyncTask.StoreTypes.Mailbox
            If fromType Is GetType(ArchiveDescriptor) Then Return SyncTask.StoreTypes.Archive
            If fromType Is GetType(PublicFolderDescriptor) Then Return SyncTask.StoreTypes.PublicFolder
            If fromType Is GetType(PstDescriptor) Then Return SyncTask.StoreTypes.PST
            Return SyncTask.StoreTypes.Unknown
        End Get
    End Property
    ReadOnly Property DescriptorVersion As Single
        Get
            Return _descriptorVersion
        End Get
    End Property
    Public Overridable Function ToStream(stm As Stream) As Integer
        Dim start = stm.Position

        ' The writer is not disposed, because disposing a BinaryWriter closes the stream that
        ' subclasses still append to.
        Dim bw As New BinaryWriter(stm)
        bw.Write(_descriptorVersion)
        If Creds IsNot Nothing Then
            bw.Write(Creds.FormattedString)
        Else
            ' An empty string stands in for missing credentials, so LoadFromStream still finds a
            ' string after the version.
            bw.Write("")
        End If
        Return stm.Position - start
    End Function
    Public Overridable Function ToStream() As MemoryStream
        Dim RetVal As New MemoryStream
        ToStream(RetVal)
        RetVal.Position = 0
        Return RetVal
    End Function
    Public Overridable Function LoadFromStream(stm As Stream) As Integer
        Dim start = stm.Position

        Dim br As New BinaryReader(stm)
        _descriptorVersion = br.ReadSingle()
        Creds = br.ReadString()
        Return stm.Position - start
    End Function

    ''' <summary>
    ''' Creates T with its parameterless constructor and fills it from the current stream position,
    ''' leaving the stream just past that descriptor's fields.
    ''' </summary>
    Public Shared Function FromStream(Of T As {New, StoreDescriptor})(stm As Stream) As T
        Dim RetVal As New T
        RetVal.LoadFromStream(stm)
        Return RetVal
    End Function
End Class

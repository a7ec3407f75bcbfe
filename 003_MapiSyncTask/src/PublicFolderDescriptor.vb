''' <summary>
''' Mailbox descriptor for public folders, with its version fixed at 1 and its log named from
''' AutoDiscoverHost.
''' </summary>
Public Class PublicFolderDescriptor : Inherits MailboxDescriptor
    Protected Overrides Sub SetDescriptorVersion(value As Single)
        MyBase.SetDescriptorVersion(1)
    End Sub

    Public Overrides ReadOnly Property LogFileName As String
        Get
            Return "PublicFolders@" & AutoDiscoverHost
        End Get
    End Property
End Class

''' <summary>
''' Adds no members; every setting and stream format comes from MailboxDescriptor.
''' </summary>
Public Class ArchiveDescriptor
  Inherits MailboxDescriptor

  Public Sub New()
  End Sub
End Class

' Holds a message's flags and class, its named properties and property collection, plus one
' property collection per recipient and per attachment.
Namespace Utils
Public Class PackedBinary
    Public IsAssoicatedMessage As Boolean
    Public MessageFlags As Flags.PR_MESSAGE_FLAGS
    Public MessageClass As String

    Public ReadOnly NamedProps As New PackedBinaryNamedProps
    Public ReadOnly Properties As New PackedBinaryProperties
    Public ReadOnly Recipients As New List(Of PackedBinaryProperties)
    Public ReadOnly Attachments As New List(Of PackedBinaryProperties)
End Class
End Namespace

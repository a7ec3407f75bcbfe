' Describes a mailbox store by address, autodiscover host and profile template, and extends the
' base stream format with them. ToStream and LoadFromStream call the base first and then handle
' the mailbox fields in the same order, with a marker word written ahead of the profile template.
Imports System.IO

Public Class MailboxDescriptor
  Inherits StoreDescriptor

  Public Sub New()
  End Sub

  Private _logFileName As String

  Public Property MailboxAddress As String
  Public Property AutoDiscoverHost As String
  Public Property ConnectToArchiveMailbox As Boolean
  Public Property ProfileTemplate As String
  Public Overrides ReadOnly Property LogFileName As String
    Get
      ' The name is built once from MailboxAddress, with each invalid file-name character becoming
      ' "_", so "a:b" gives "a_b"; later address changes don't reach the cached name.
      If String.IsNullOrEmpty(_logFileName) Then
        Dim result As New Text.StringBuilder
        For Each c As Char In MailboxAddress
          If IO.Path.GetInvalidFileNameChars().Contains(c) Then
            result.Append("_")
          Else
            result.Append(c)
          End If
        Next
        _logFileName = result.ToString()
      End If
      Return _logFileName
    End Get
  End Property
  Public Overrides Function ToStream(stm As IO.Stream) As Integer
    Dim OldPos As Long = stm.Position
    MyBase.ToStream(stm)

    Dim writer As New BinaryWriter(stm)
    writer.Write(If(MailboxAddress, ""))
    writer.Write(If(AutoDiscoverHost, ""))
    'STREAM ID for MailboxDescriptor version info
    writer.Write(269488144)
    If String.IsNullOrEmpty(ProfileTemplate) Then
      writer.Write("")
    Else
      writer.Write(ProfileTemplate)
    End If

    Return stm.Position - OldPos
  End Function

  Public Overrides Function ToStream() As IO.MemoryStream
    Dim result As New MemoryStream
    ToStream(result)
    result.Position = 0
    Return result
  End Function

  Public Overrides Function LoadFromStream(stm As IO.Stream) As Integer
    Dim oldpos As Long = stm.Position
    MyBase.LoadFromStream(stm)

    Dim reader As New BinaryReader(stm)
    MailboxAddress = reader.ReadString()
    AutoDiscoverHost = reader.ReadString
    If reader.ReadInt32() = 269488144 Then
      ProfileTemplate = reader.ReadString()
    Else
      ' Without the marker, the four bytes are put back so the caller reads them as its next
      ' field; this step needs a seekable stream.
      stm.Position -= 4
    End If
    Return stm.Position - oldpos
  End Function

  Public Overrides Function ToString() As String
    Return MailboxAddress
  End Function

  Protected Overrides Sub SetDescriptorVersion(value As Single)
    ' The argument is ignored.
    _descriptorVersion = 1.0F
  End Sub
End Class

Namespace Global.System.Security

    Public Enum FormattedEncryptionTypes As Byte
        ''' <summary>
        ''' The older form: the formatted string is "user:password".
        ''' </summary>
        None = 0
        ''' <summary>
        ''' The password is kept as plain text, marked "NoEncryption:user:password".
        ''' </summary>
        NoEncryption = 1
    End Enum

    ''' <summary>
    ''' A user name and password in one string form, as stored with a task and passed on command
    ''' lines ("user:password", or "Cached:name" for a cached credential).
    ''' </summary>
    Public Class FormattedCredential
        Private Const NoEncryptionPrefix As String = "NoEncryption:"

        Public Property Username As String
        Public Property Password As String
        Public Property Encryption As FormattedEncryptionTypes

        Public ReadOnly Property FormattedString As String
            Get
                Dim userAndPassword = $"{Username}:{Password}"
                If Encryption = FormattedEncryptionTypes.NoEncryption Then Return NoEncryptionPrefix & userAndPassword
                Return userAndPassword
            End Get
        End Property

        ''' <summary>
        ''' An empty string gives Nothing, the value that is written as an empty string.
        ''' </summary>
        Public Shared Widening Operator CType(value As String) As FormattedCredential
            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim result As New FormattedCredential
            If value.StartsWith(NoEncryptionPrefix, StringComparison.Ordinal) Then
                result.Encryption = FormattedEncryptionTypes.NoEncryption
                value = value.Substring(NoEncryptionPrefix.Length)
            End If
            Dim parts = value.Split({":"c}, 2)
            result.Username = parts(0)
            result.Password = If(parts.Length > 1, parts(1), "")
            Return result
        End Operator
    End Class

End Namespace

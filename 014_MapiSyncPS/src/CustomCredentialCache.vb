Imports System.IO

Namespace Global.System.Security

    ''' <summary>
    ''' A credential cache: the file credential.cache in a user's application data folder. The file
    ''' is a run of entries with no header or count, each entry three strings as BinaryWriter writes
    ''' them: server (the name a "Cached:name" credential gives), user name, password. A later entry
    ''' for the same server replaces an earlier one, so a cache appended to another reads as their
    ''' merge (the service appends on updatecredentialcache).
    ''' </summary>
    Public Class CustomCredentialCache
        Implements IEnumerable(Of CredentialEntry)

        Public Class CredentialEntry
            Public Property Server As String
            Public Property Username As String
            Public Property Password As String
        End Class

        Private ReadOnly _entries As New Dictionary(Of String, CredentialEntry)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Count As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' The current user's cache; Nothing when the user has none.
        ''' </summary>
        Public Shared Function Load() As CustomCredentialCache
            Dim cacheFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "credential.cache")
            If Not File.Exists(cacheFile) Then Return Nothing
            Return Load(File.ReadAllBytes(cacheFile))
        End Function

        Public Shared Function Load(cacheBytes As Byte()) As CustomCredentialCache
            Dim cache As New CustomCredentialCache
            Using reader As New BinaryReader(New MemoryStream(cacheBytes), Text.Encoding.UTF8)
                While reader.BaseStream.Position < reader.BaseStream.Length
                    Dim entry As New CredentialEntry With {.Server = reader.ReadString, .Username = reader.ReadString, .Password = reader.ReadString}
                    cache._entries(entry.Server) = entry
                End While
            End Using
            Return cache
        End Function

        Public Function GetEnumerator() As IEnumerator(Of CredentialEntry) Implements IEnumerable(Of CredentialEntry).GetEnumerator
            Return _entries.Values.GetEnumerator
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Imports Mapi.NET.Structs

Namespace Utils
    ''' <summary>
    ''' The contents-table changes that an OpenFolderCache records for its open folders, read by
    ''' folder key. A folder that is not open has no changes.
    ''' </summary>
    Public Class OpenTableCache(Of K)
        Private ReadOnly _folders As OpenFolderCache

        Public Sub New(folders As OpenFolderCache)
            _folders = folders
        End Sub

        Public ReadOnly Property HasChanges(folderKey As K) As Boolean
            Get
                Return _folders.ContainsFolder(CObj(folderKey)) AndAlso _folders.HasChanges(CObj(folderKey))
            End Get
        End Property

        Public ReadOnly Property Changes(folderKey As K) As Concurrent.ConcurrentDictionary(Of Long, NOTIFICATION_TABLE)
            Get
                Return _folders.Changes(CObj(folderKey))
            End Get
        End Property
    End Class
End Namespace

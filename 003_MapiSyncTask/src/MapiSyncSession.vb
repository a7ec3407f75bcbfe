''' <summary>
''' Holds concurrency settings and the list of sync task configurations.
''' </summary>
Public Class MapiSyncSession
    Public Property MaxConcurrency As Integer
    Public Property InitialConcurrency As Integer
    Public Property Configs As New List(Of SyncTask)

    Public Sub Start()
    End Sub
End Class

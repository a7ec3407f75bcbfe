''' <summary>
''' The sync service as a Windows service: the service control manager's start, stop, pause and
''' continue go to MapiSync, and the service stops when MapiSync stops on its own.
''' </summary>
Public Class MapiSyncServiceHost
    Inherits ServiceBase

    Private WithEvents _service As MapiSync.MapiSync
    Private _stopping As Boolean

    Public Sub New()
        ServiceName = "MapiSyncServiceHost"
        CanPauseAndContinue = True
    End Sub

    Shared Sub Main()
        ServiceBase.Run(New MapiSyncServiceHost)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        _service = New MapiSync.MapiSync
        _service.Start()
        If Not _service.Started Then Throw New InvalidOperationException("The sync service did not start; its log holds the reason.")
    End Sub

    Protected Overrides Sub OnStop()
        _stopping = True
        _service.Stop()
    End Sub

    Protected Overrides Sub OnPause()
        _service.Paused = True
    End Sub

    Protected Overrides Sub OnContinue()
        _service.Paused = False
    End Sub

    Private Sub _service_StopRequested() Handles _service.StopRequested
        If _service.Started AndAlso Not _stopping Then
            _stopping = True
            [Stop]()
        End If
    End Sub

End Class

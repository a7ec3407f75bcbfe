' Stops the Windows service named in the code, warning instead when it is not running and writing
' an error record on failure.
Imports System.Management.Automation
Imports System.ServiceProcess

<Cmdlet(VerbsLifecycle.Stop, "SyncService")>
Public Class StopSyncService : Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()

        Using service As New ServiceController() With {.ServiceName = "SuperExMerge"}
            If service.Status <> ServiceControllerStatus.Running Then
                Me.WriteWarning("The SuperExMerge service is not running.  Nothing to do.")
                Return
            End If

            Try
                ' WaitForStatus below has no timeout, so the cmdlet blocks until the service
                ' reports Stopped.
                service.[Stop]()
                ' Wait for the service to stop.
                service.WaitForStatus(ServiceControllerStatus.Stopped)

                Me.WriteObject("The SuperExMerge service has stopped.")
            Catch ex As Exception
                Me.WriteError(ex.AsErrorRecord(Nothing, Nothing, ErrorCategory.NotSpecified))
            End Try
        End Using

    End Sub

End Class

' Starts the Windows service named in the code on a background thread while the pipeline thread
' reports that it is still waiting. StartService does the service work and signals _completedEvent
' when done. ProcessRecord polls that event every two seconds, then turns the returned outcome
' into a verbose message or a thrown exception.
Imports System.Management.Automation
Imports System.ServiceProcess

<Cmdlet(VerbsLifecycle.Start, "SyncService")>
Public Class StartSyncService : Inherits BaseCmdlet

    ''' <summary>
    ''' Set in StartService's Finally block on every return path, which ends the polling loop.
    ''' </summary>
    Private _completedEvent As New System.Threading.ManualResetEventSlim(False)

    Protected Overrides Sub ProcessRecord()
        Dim startOutcome As (Success As Boolean, Message As String, Exception As Exception)

        ForceVerbose = True

        Dim instance As New System.Threading.Thread(Sub()
                                                        startOutcome = StartService()
                                                    End Sub) With {
        .Name = "MapiSyncPS.StartSyncService.StartService",
        .IsBackground = True
        }
        instance.Start()

        ' Only the pipeline thread writes verbose output; the worker thread just signals the
        ' event.
        Do Until _completedEvent.Wait(2000)
            WriteVerbose("Waiting for service to start...")
        Loop
        ' The event is set in Finally before the lambda assigns startOutcome, so Join is needed
        ' for that assignment to have happened.
        instance.Join()

        If startOutcome.Item1 Then
            If Not String.IsNullOrEmpty(startOutcome.Item2) Then
                WriteVerbose(startOutcome.Item2)
            Else
                WriteVerbose("The service was started.")
            End If
        Else
            If startOutcome.Item3 IsNot Nothing Then
                Throw startOutcome.Item3
            Else
                Throw New ApplicationException("The service failed to start, but no exception info was provided.")
            End If
        End If

    End Sub

    Private Function StartService() As (Success As Boolean, Message As String, Exception As Exception)
        Try
            Using service As New ServiceController("SuperExMerge")
                If service.Status = ServiceControllerStatus.Running Then
                    Return (True, "The SuperExMerge service is already running", Nothing)
                End If

                ' A service that is not running is first asked to stop and given up to a minute to
                ' reach Stopped; any error here is ignored and the start is still tried.
                Try
                    service.[Stop]()
                    service.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 1, 0))
                Catch ex As Exception
                    'This is ok...probably not running, especially if second run
                End Try

                Try
                    service.Start()
                    ' If the service does not reach Running within one minute, WaitForStatus
                    ' throws and the failure is returned with that exception.
                    service.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 1, 0))
                    Return (True, "The SuperExMerge service has started", Nothing)
                Catch ex As Exception
                    Return (False, Nothing, ex)
                End Try
            End Using
        Catch ex As Exception
            ' This outer catch also covers errors from the controller itself, such as a service
            ' name that does not exist.
            Return (False, Nothing, ex)
        Finally
            _completedEvent.[Set]()
        End Try
    End Function

End Class

''' <summary>
''' The sync service run as a console program: it starts MapiSync and runs until Ctrl+C or until
''' the service's StopEvent is set (by Stop, which MapiSync also calls when it stops on its own).
''' </summary>
Module modMain

    Function Main() As Integer
        Dim service As New MapiSync.MapiSync
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               service.Stop()
                                           End Sub
        service.Start()
        If Not service.Started Then
            Console.Error.WriteLine("The sync service did not start; its log holds the reason.")
            Return 1
        End If
        Console.WriteLine("The sync service is running. Press Ctrl+C to stop it.")
        service.StopEvent.WaitOne()
        service.Stop()
        Return 0
    End Function

End Module

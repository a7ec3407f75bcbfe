' Tracks how much data the workers report over RPC, and blocks task starts once a persisted total
' passes a limit. The GET handler queues each reported value and answers with the last known
' total. A background loop, started by Start, drains that queue every 15 seconds into the
' persisted "DataProcessed" counter. It also shrinks the counter in proportion to the minutes
' elapsed, then sets or resets _dataTrottleEvent by comparing the counter to the limit. The loop
' ends once _stopRequested is set, and StopEvent wakes it early.
Imports System.Collections.Concurrent
Imports System.Threading
Imports HttpRPC
Imports Almevan

Partial Public Class MapiSync
    ''' <summary>
    ''' The RPC handler thread fills this queue and the throttling loop drains it, so a concurrent
    ''' queue removes the need for a lock.
    ''' </summary>
    Private _dataUseQueue As New ConcurrentQueue(Of Double)

    ''' <summary>
    ''' This is a snapshot of the persisted total taken on each pass, so a caller may get a value up
    ''' to one pass (about 15 s) old.
    ''' </summary>
    Private _lastDataUseValue As Double
    Private _currentThrottleLimit As Double


    Private _dataTrottleEvent As EventWaitHandle

    Private Sub DataThrottlingManager()
        ' The setting is in megabytes, and zero means no limit was configured.
        Dim MaxMBProcessed As ULong = _almevan.ULongValue("MaxCount", True)

        If MaxMBProcessed = 0 Then
            _currentThrottleLimit = 10737418240.0 '10GB
        Else
            ' For example, 500 gives 500 × 1,048,576 = 524,288,000.
            _currentThrottleLimit = MaxMBProcessed * 1024 * 1024
        End If

        ' The event is named, starts signalled and is manual-reset, so it stays open until a pass
        ' finds the counter over the limit.
        _dataTrottleEvent = New EventWaitHandle(True, EventResetMode.ManualReset, "SuperExMerge-DataThrottlingManager-Event")

        While Not _stopRequested
            Dim mbDelta As Double = 0
            Dim val As Double
            ' All reports queued since the last pass are summed into one persisted write; reports
            ' of 100, 250 and 50 add 400.
            While _dataUseQueue.TryDequeue(val)
                mbDelta += val
            End While
            If mbDelta > 0 Then
                _almevan.DoubleValue("DataProcessed", True, False) += mbDelta
            End If

            _lastDataUseValue = _almevan.DoubleValue("DataProcessed", True, False)

            ' The time source falls back from a network time server, to the logon server, to the
            ' local clock. Substring(2) strips the two leading backslashes that the logonserver
            ' variable carries.
            Dim nowDate = Utils.GetNetworkTimeUTC("time.windows.com")
            If nowDate = Nothing Then
                Dim logServer = Environment.GetEnvironmentVariable("logonserver")
                If Not String.IsNullOrEmpty(logServer) Then
                    logServer = logServer.Substring(2)
                End If
                nowDate = Utils.GetNetworkTimeUTC(logServer)
                If nowDate = Nothing Then
                    nowDate = Date.Now
                End If
            End If
            ' The decrement is the elapsed minutes times a fixed factor, so the counter drains
            ' linearly with time; 2 minutes subtract 2 × 745655.
            Dim adelta As Double = nowDate.Subtract(_almevan.DateValue("LastDecrementOfDataProcessed", True)).TotalMinutes


            adelta = adelta * 745655
            _almevan.DoubleValue("DataProcessed", True, True) -= adelta
            ' Storing this time makes the next pass subtract only the newly elapsed interval.
            _almevan.DateValue("LastDecrementOfDataProcessed", True) = nowDate

            ' A reset event blocks waiters; a set event lets them through.
            If _almevan.DoubleValue("DataProcessed", True, True) > _currentThrottleLimit Then
                _dataTrottleEvent.Reset()
            Else
                _dataTrottleEvent.Set()
            End If
            ' The loop sleeps 15 s, or less when StopEvent is signalled, and then rechecks
            ' _stopRequested.
            StopEvent.WaitOne(15000)
        End While

    End Sub
    ''' <summary>
    ''' Unknown names, and any request rejected by the checks, leave success False. For
    ''' incrementdataprocessed, only the first entry in the dictionary's enumeration is read, as a
    ''' Long.
    ''' </summary>
    Private Sub _rpc_GetDataRequest(clientTimeOffset As Single, getDataName As String, parameters As Dictionary(Of String, Object), ByRef success As Boolean, ByRef exception As Exception, ByRef returnData As Object) Handles _rpc.GetDataRequest
        Select Case getDataName.ToLower
            Case "incrementdataprocessed"
                If parameters Is Nothing OrElse parameters.Count = 0 Then
                    exception = New ArgumentException("No data usage value was supplied.", NameOf(parameters))
                    Return
                End If
                Dim val As Long = parameters.First.Value
                If val < 0 Then
                    exception = New ArgumentOutOfRangeException(NameOf(parameters), "The data usage value must not be negative.")
                    Return
                End If
                ' The value is queued rather than added directly, so only the throttling thread
                ' ever writes the persisted counter.
                _dataUseQueue.Enqueue(val)
                returnData = _lastDataUseValue
                success = True
            Case "credentialcache"
                ' Nothing when the service has no credential cache.
                If IO.File.Exists(_credentialCacheFile) Then returnData = IO.File.ReadAllBytes(_credentialCacheFile)
                success = True
        End Select
    End Sub

End Class

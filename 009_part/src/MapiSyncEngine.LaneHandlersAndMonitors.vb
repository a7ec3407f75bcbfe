Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Xml.Serialization
Imports ExtensionsAndUtils
Imports Mapi.NET
Imports Mapi.NET.IDsAndFlags
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports MapiSyncTask
Imports ProgressAndPerformanceManger
Imports ServiceSettings
Imports XmlEventLogger


Partial Public Class MapiSyncEngine

#Region "high level fields"

#End Region

#Region "setup values"

#End Region

#Region "operational flags and counters"

#End Region

    Private Sub _threadLanesItemProcessor_LaneException(LaneNumber As Integer, Ex As Exception, ByRef AbortThread As Boolean) Handles _threadLanesItemProcessor.LaneException
        Logger.Log(TraceEventType.Error, EventSources.Main, $"Item Processor thread exception on lane {LaneNumber}: {Ex.ToString}", -1, True)
        ' The lane runs its action again. Only when no item is left queued is the item queue count
        ' zeroed, so the four-queue sum in MonitorFolderProcessing reaches zero after a lane fault
        ' and the wait loop does not spin until the stall timeout.
        If _ostProcessingTableMessages.Count = 0 Then _itemProcessQueueCount = 0
        AbortThread = False
    End Sub

    ''' <summary>
    ''' Each lane closes after finishing its action.
    ''' </summary>
    Private Sub _threadLanesFolderProcessor_LaneActionCompleted(LaneNumber As Integer, ByRef CloseThread As Boolean) Handles _threadLanesFolderProcessor.LaneActionCompleted
        CloseThread = True
    End Sub

    Private Sub _threadLanesItemProcessor_LaneActionCompleted(LaneNumber As Integer, ByRef CloseThread As Boolean) Handles _threadLanesItemProcessor.LaneActionCompleted
        CloseThread = True
    End Sub

    Private Sub _threadLanesItemProcessor_AllLanesClosed() Handles _threadLanesItemProcessor.AllLanesClosed
        Logger.Log(TraceEventType.Information, EventSources.Main, "All ContentProcessor threads have exited.", -1, True)
        ' Once every item lane has closed, the whole engine stops.
        Me.Stop()
    End Sub

    Private Function IsSourceMailboxOwner(recipient As Recipient) As Boolean
        Return recipient.EntryID = _sourceStore.MailboxOwnerEntryID
    End Function

    Private Function IsTargetMailboxOwner(recipient As Recipient) As Boolean
        Return recipient.EntryID = _targetStore.MailboxOwnerEntryID
    End Function

    Private Sub SyncFolderProperties(from As Folder, [to] As Folder, wk As Store.WellKnownFolderTypes)
        Try
            Dim fromProps As List(Of PropValue)
            Dim toProps As List(Of PropValue)
            ' Well-known folders compare a separate tag list.
            If wk <> Store.WellKnownFolderTypes.Unknown Then
                fromProps = from.GetMultipleProps(_folderPropsForWellknownUpdates)
                toProps = [to].GetMultipleProps(_folderPropsForWellknownUpdates)
            Else
                fromProps = from.GetMultipleProps(_folderPropsForUpdates)
                toProps = [to].GetMultipleProps(_folderPropsForUpdates)
            End If

            ' Iterate over a copy because entries are removed from fromProps inside the loop.
            For Each fromProp In fromProps.ToArray()
                If fromProp.IsError Then
                    fromProps.Remove(fromProp)
                Else
                    Dim toProp = toProps.FirstOrDefault(Function(__) __.PropTag = fromProp.PropTag)
                    ' A property missing on the target is kept and written; only values equal on
                    ' both sides are dropped.
                    If toProp IsNot Nothing AndAlso fromProp.Value = toProp.Value Then
                        fromProps.Remove(fromProp)
                    End If
                End If
            Next

            ' With nothing differing, the target is neither written nor saved.
            If fromProps.Count <> 0 Then
                If from.DisplayName <> [to].DisplayName AndAlso [to].IsWellKnownFolder = False Then
                    'hot button issue - locale change issue

                    'where target store language is different from source store language, and if the folder name has changed
                    'and the folder isn't a well-known folder (in which case this problem wouldn't be happening - well-knowns
                    'get their names resolved locally at both ends)
                    'Then form here down, two things happen
                    '1) the folder name isn't updated, because the source name isn't in the target language
                    '2) the folder properties repeatedly report as dirty, because the source and target properties don't align
                    '    thus again and again would this folder get resubmitted to the ProcessFolderNoError routine

                    'the fix, then, is to force the target name to be updated to the version currently residing in source

                    fromProps.Add(from.PropByID(Tags.PR_DISPLAY_NAME_A))

                End If

                [to].SetMultipleProps(fromProps)
                [to].SaveChanges(False)
            End If
        Catch ex As MapiException When ex.Error = Enums.Mapi_Error.NetworkError OrElse ex.Error = Enums.Mapi_Error.NetworkFailure OrElse ex.Error = Enums.Mapi_Error.Reconnected
            Logger.Log(TraceEventType.Information, EventSources.Main, ex.Message, 2, False)
            _mapiReconnect = True
        End Try
    End Sub

    Private Sub LogNetworkCounters()
        Do Until _exiting
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSFromSource, _netMon.SrcBitsPerSec_5SecAvg_Recv)
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSToSource, _netMon.SrcBitsPerSec_5SecAvg_Sent)
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSFromTarget, _netMon.DstBitsPerSec_5SecAvg_Recv)
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSToTarget, _netMon.DstBitsPerSec_5SecAvg_Sent)
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSTotal, _netMon.SrcBitsPerSec_5SecAvg_Total + _netMon.DstBitsPerSec_5SecAvg_Total)
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSTotal30sAvg, _netMon.SrcBitsPerSec_30SecAvg_Total + _netMon.DstBitsPerSec_30SecAvg_Total)
            ' Source-to-target is the bits received from source plus the bits sent to target, e.g.
            ' 2,000 + 3,000 = 5,000 bits per second.
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSSourceToTarget30sAvg, _netMon.SrcBitsPerSec_30SecAvg_Recv + _netMon.DstBitsPerSec_30SecAvg_Sent)
            _floatCounters.SetCounter(MapiSyncFloatCounters.MapiBPSTargetToSource30sAvg, _netMon.DstBitsPerSec_30SecAvg_Recv + _netMon.SrcBitsPerSec_30SecAvg_Sent)
            Thread.Sleep(1000)
        Loop
    End Sub

    Private Sub MonitorFolderProcessing()

        'this thread monitors for when store processing completes.
        'then it jumps into the periodic "some state is reporting" monitoring loop

        Do Until _folderProcessingEvent.WaitOne(5000)
            ' This early exit writes no stat logs, unlike the cancel path inside the queue loop.
            If _cancelRequested OrElse _stopRequested Then
                'bailout
                EndSync(ServiceTaskItem.WorkStatus.CompletedIncompleteUserCancelled)
                Return
            End If
        Loop

        ' The three snapshots start at zero, so if all counters are still zero at the first
        ' progress check, that check already counts as no progress and starts the stall clock.
        Dim lastEnumerated = 0I, lastTotal As Integer, lastProcessed As Integer
        ' Exits only when folder, contents, item and calendar-fix queues are all empty.
        Do Until _folderProcessQueueCount + _contentsProcessQueueCount + _itemProcessQueueCount + _calendarFixQueueCount = 0
            'pseudo-barrier - setting the event will cause the calendar Q to be processed and decrement
            'the calendarfixQ population to zero.
            If _task.SyncOptions.FixCalendarItems AndAlso
                _folderProcessQueueCount + _contentsProcessQueueCount + _itemProcessQueueCount = 0 AndAlso
                _calendarFixQueueCount <> 0 Then
                ' Setting an already-set event again is harmless, so repeating this every pass
                ' while the condition holds is fine.
                _calendarProcessorEvent.Set()
            End If

            Thread.Sleep(5000)

            If _cancelRequested Then
                Dim ThisRunEndTime = DateTime.Now()

                For Each fn As FolderSyncPair In _task.StartingFolders
                    ' The flag passed is False only for the first starting folder.
                    WriteStatLog(fn, Not fn Is _task.StartingFolders.First, ThisRunEndTime)
                Next


                EndSync(ServiceTaskItem.WorkStatus.CompletedIncompleteUserCancelled)
                Return
            End If

            If _mapiReconnect Then
                EndSync(ServiceTaskItem.WorkStatus.CompletedIncompleteTemporaryError)
                Return
            End If


            Dim elapsed = Now.Subtract(_lastProgressLogWritten)
            ' The loop wakes every 5 seconds, so the effective interval rounds up to the next
            ' 5-second tick, e.g. a 12-second setting fires after about 15 seconds.
            If elapsed.TotalSeconds >= Settings.ProgressLoggingIntervalSeconds Then
                _lastProgressLogWritten = Now
                LogPeriodicProgressionStats()

                Dim curTotal = _numCounters.CounterOf(Of Integer)(MapiSyncInt32Counters.TotalItemsToProcess)
                Dim curProcessed = _numCounters.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsProcessed)
                Dim curEnumerated = _numCounters.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceItemsEnumerated) + _numCounters.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetItemsEnumerated)

                ' A stall needs all three counters unchanged; movement in any one clears the stall
                ' time.
                If lastTotal = curTotal AndAlso lastProcessed = curProcessed AndAlso lastEnumerated = curEnumerated Then
                    'no overall progress since last time

                    If _processingStalledTime = #12:00:00 AM# Then
                        'set it only once
                        _processingStalledTime = DateTime.Now
                    End If

                Else
                    ' Midnight of the default date is the "not stalled" marker.
                    _processingStalledTime = #12:00:00 AM#
                End If

                lastProcessed = curProcessed
                lastTotal = curTotal
                lastEnumerated = curEnumerated

                If _processingStalledTime <> #12:00:00 AM# Then
                    elapsed = Now.Subtract(_processingStalledTime)
                    ' The stall clock runs from the first unchanged check, e.g. with a 30-minute
                    ' setting the sync ends once 30 minutes pass without counter movement, seen at
                    ' the next logging interval.
                    If elapsed.TotalMinutes >= Settings.StalledProcessingRestartMinutes Then
                        'no sync progress in a really long time, thus lost work stealing.
                        _stalledRequeue = True
                        EndSync(ServiceTaskItem.WorkStatus.CompletedHasUnscannedContent)
                        Return
                    End If
                End If

            End If
        Loop

        Dim ThisEndTime = DateTime.Now()

        For Each fn As FolderSyncPair In _task.StartingFolders
            WriteStatLog(fn, Not fn Is _task.StartingFolders.First, ThisEndTime)
        Next

        'at this point, source store processing is completed
        EndSync(ServiceTaskItem.WorkStatus.CompletedSuccess)
    End Sub

End Class

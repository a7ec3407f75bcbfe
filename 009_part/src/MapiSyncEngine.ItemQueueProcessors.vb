' Three long-running worker loops of the MAPI sync engine pass message tracking items through
' shared queue tables. ContentsProcessor takes items from the processing table whose State is not
' Completing and runs ProcessItem on each. Items that reach Completing go back to that table, and
' it signals _itemCompletionEvent. ContentsCompletionProcessor then matches each copied item
' against pending table-change rows by search key to learn the new item's identity, and may queue
' a clone for CalendarFixProcessor. All three share the _exiting, _stopRequested and
' _mapiReconnect flags, the event objects and the queue counters, and each pairs Initialize with
' Uninitialize on the exits shown.
Imports Mapi.NET
Imports Mapi.NET.EnumsAndFlags
Imports Mapi.NET.Flags
Imports Mapi.NET.IDsAndFlags
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Utils
Imports Mapi.NET.Utils.Utils
Imports Almevan
Imports ProgressAndPerformanceManger
Imports System.Data.NoSQL.ObjectStore
Imports System.Data.NoSQL.ObjectStore.ComparisonOperator
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports XmlEventLogger
Imports Mapi.NET.Wrappers
Imports System.Threading
Public Partial Class MapiSyncEngine

#Region "Rules"
#End Region




    ''' <summary>
    ''' Finishes copies that ContentsProcessor left in the Completing state by finding the copied
    ''' item among the change rows cached for the destination folder. If no row matches, it falls
    ''' back to FindCopiedItem. Completed items move to the tracking table. All others are held and
    ''' put back into the processing table after the pass.
    ''' </summary>
    Private Sub ContentsCompletionProcessor()
        Initialize()

        Try
            While Not _exiting AndAlso Not _stopRequested AndAlso Not _mapiReconnect
NoItems:
                ' The wait times out every five seconds. On timeout the loop goes on only if the
                ' processing table still holds items.
                If Not _itemCompletionEvent.Wait(5000) Then
                    If _exiting Then
                        Uninitialize()
                        Return
                    End If
                    ' GoTo jumps straight back to the wait without re-evaluating the While
                    ' condition, so while the table stays empty only _exiting ends this idle wait.
                    If _ostProcessingTableMessages.Count = 0 Then GoTo NoItems
                End If
                If _exiting Then
                    Uninitialize()
                    Return
                End If

                ' Takes one item whose State is Completing from the processing table. Each taken item is
                ' written back below, either to the tracking table or to the processing table, so
                ' it is not dropped.
                Dim retryItems As New List(Of MessageTrackingItem)
                ' The filter selects only the Completing state, the exact complement of the "!="
                ' filter used by ContentsProcessor, so the two loops never take the same item.
                Dim pair = _ostProcessingTableMessages.TakeOneItem(String.Format("{0} = {1}", NameOf(MessageTrackingItem.State), CByte(MessageTrackingItem.WorkStates.Completing)))

                While pair.HasValue AndAlso Not _exiting
                    Dim trackingItem = pair.Value.Item2

                    If trackingItem.Action = MessageTrackingItem.ItemActions.CopySourceToTarget Then  'Source to target and copied

                        If _tableCacheTarget.HasChanges(trackingItem.dstParent) Then 'HasChanged = the folder has content changes = potential matching destination item 
                            ' Scans the pending change rows of the destination folder for one
                            ' whose PR_SEARCH_KEY equals the search key recorded for the source
                            ' item.
                            For Each item In _tableCacheTarget.Changes(trackingItem.dstParent)
                                If item.Value.Row.HasProp(PropertyTags.PR_SEARCH_KEY) Then
                                    If ByteArrayEqualityComparer.Equal(item.Value.Row.BinaryProp(PropertyTags.PR_SEARCH_KEY), trackingItem.srcSearchKey) Then
                                        Dim output As NOTIFICATION_TABLE = Nothing
                                        ' A row with key 0 is skipped. TryRemove consumes the row,
                                        ' so it cannot be matched to a second tracking item later.
                                        If item.Key <> 0 AndAlso _tableCacheTarget.Changes(trackingItem.dstParent).TryRemove(item.Key, output) Then
                                            ' The matched row supplies the destination entry ID
                                            ' and modification time that complete the tracking
                                            ' record.
                                            trackingItem.dstItem = output.Row.EntryID.AsSourceKey
                                            trackingItem.dstModified = output.Row.LastModificationTime
                                            If _task.SyncOptions.FixCalendarItems AndAlso (_doCalendarFixes.Contains(trackingItem.srcItem)) Then 'Verify changes through a reload and commit a second reset in case
                                                ' A clone is queued so the calendar queue entry
                                                ' keeps its CalendarFixTargetQueued state while this
                                                ' trackingItem moves on to Completed.
                                                Dim calendarItem = trackingItem.Clone
                                                calendarItem.State = MessageTrackingItem.WorkStates.CalendarFixTargetQueued
                                                ' This count is decremented by CalendarFixProcessor
                                                ' only when the fix reaches CalendarFixCompleted.
                                                Interlocked.Increment(_calendarFixQueueCount)
                                                _ostProcessingTableCalendarResets.AddOrUpdate(calendarItem)
                                                _calendarProcessorEvent.Set()
                                            End If
                                            trackingItem.State = MessageTrackingItem.WorkStates.Completed
                                            _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopiedVerifiedSourceToTarget)
                                            Dim stat = _currentFolderPair.Stats.Stat(trackingItem.FolderPath).ItemCounters
                                            ' Each finished item lowers ItemsInProgress for its
                                            ' folder. When it reaches zero, both folders are
                                            ' opened and their real content counts replace the
                                            ' incrementally kept numbers.
                                            stat.DecrementToZero(MapiSyncTask.FolderStatistics.ItemStats.ItemsInProgress)
                                            If stat.Counter(MapiSyncTask.FolderStatistics.ItemStats.ItemsInProgress) = 0 Then
                                                'End of this fast counter update phase, do a long update of the folder counters to protect against incorrect counters
                                                Using sourceFolder = _sourceStore.FolderFromID(trackingItem.srcParent, StoreOpenEntryFlags.UniqueItemID), targetFolder = _targetStore.FolderFromID(trackingItem.dstParent, StoreOpenEntryFlags.UniqueItemID)
                                                    stat.SetCounter(MapiSyncTask.FolderStatistics.ItemStats.ItemsSourceFolder, sourceFolder.ContentCount)
                                                    stat.SetCounter(MapiSyncTask.FolderStatistics.ItemStats.ItemsTargetFolder, targetFolder.ContentCount)
                                                End Using
                                            End If
                                            Exit For
                                        End If
                                        ' The search key matched but the row could not be claimed.
                                        ' After 60 seconds in the current state the item falls
                                        ' back to FindCopiedItem. Because this check sits inside
                                        ' the loop, it can run once for each such row.
                                        If (DateTime.Now().Subtract(trackingItem.LastStateChange).TotalSeconds) > 60 Then
                                            FindCopiedItem(trackingItem, Environment.Target)
                                        End If
                                    End If
                                End If
                            Next
                            ' No change row completed the item, so it is looked up directly on the
                            ' target side.
                            If trackingItem.State <> MessageTrackingItem.WorkStates.Completed Then
                                FindCopiedItem(trackingItem, Environment.Target)
                            End If
                        Else
                            ' The destination folder has no cached changes, so only a direct
                            ' lookup can find the copy.
                            FindCopiedItem(trackingItem, Environment.Target)
                        End If
                    ElseIf trackingItem.Action = MessageTrackingItem.ItemActions.CopyTargetToSource Then 'Target to source and copied
                        If _tableCacheSource.HasChanges(trackingItem.srcParent) Then 'HasChanged = the folder has content changes = potential matching destination item 
                            ' Mirror of the branch above with the roles swapped. It compares
                            ' against dstSearchKey, fills srcItem and srcModified, checks
                            ' _doCalendarFixes by dstItem, and queues a CalendarFixSourceQueued
                            ' clone.
                            For Each item In _tableCacheSource.Changes(trackingItem.srcParent)
                                If item.Value.Row.HasProp(PropertyTags.PR_SEARCH_KEY) Then
                                    If ByteArrayEqualityComparer.Equal(item.Value.Row.BinaryProp(PropertyTags.PR_SEARCH_KEY), trackingItem.dstSearchKey) Then
                                        Dim output As NOTIFICATION_TABLE = Nothing
                                        If item.Key <> 0 AndAlso _tableCacheSource.Changes(trackingItem.srcParent).TryRemove(item.Key, output) Then
                                            trackingItem.srcItem = output.Row.EntryID.AsSourceKey
                                            trackingItem.srcModified = output.Row.LastModificationTime
                                            If _task.SyncOptions.FixCalendarItems AndAlso (_doCalendarFixes.Contains(trackingItem.dstItem)) Then 'Verify changes through a reload and commit a second reset in case
                                                Dim calendarItem = trackingItem.Clone
                                                calendarItem.State = MessageTrackingItem.WorkStates.CalendarFixSourceQueued
                                                Interlocked.Increment(_calendarFixQueueCount)
                                                _ostProcessingTableCalendarResets.AddOrUpdate(calendarItem)
                                                _calendarProcessorEvent.Set()
                                            End If

                                            trackingItem.State = MessageTrackingItem.WorkStates.Completed

                                            _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopiedVerifiedTargetToSource)
                                            Dim stat = _currentFolderPair.Stats.Stat(trackingItem.FolderPath).ItemCounters
                                            stat.DecrementToZero(MapiSyncTask.FolderStatistics.ItemStats.ItemsInProgress)
                                            If stat.Counter(MapiSyncTask.FolderStatistics.ItemStats.ItemsInProgress) = 0 Then
                                                'End of this fast counter update phase, do a long update of the folder counters to protect against incorrect counters
                                                Using sourceFolder = _sourceStore.FolderFromID(trackingItem.srcParent, StoreOpenEntryFlags.UniqueItemID), targetFolder = _targetStore.FolderFromID(trackingItem.dstParent, StoreOpenEntryFlags.UniqueItemID)
                                                    stat.SetCounter(MapiSyncTask.FolderStatistics.ItemStats.ItemsSourceFolder, sourceFolder.ContentCount)
                                                    stat.SetCounter(MapiSyncTask.FolderStatistics.ItemStats.ItemsTargetFolder, targetFolder.ContentCount)
                                                End Using
                                            End If
                                            Exit For
                                        End If
                                        ' Same 60-second fallback as on the target side, searching
                                        ' the source store.
                                        If (DateTime.Now().Subtract(trackingItem.LastStateChange).TotalSeconds) > 60 Then
                                            FindCopiedItem(trackingItem, Environment.Source)
                                        End If
                                    End If
                                End If
                            Next
                            If trackingItem.State <> MessageTrackingItem.WorkStates.Completed Then
                                FindCopiedItem(trackingItem, Environment.Source)
                            End If
                        Else
                            FindCopiedItem(trackingItem, Environment.Source)
                        End If
                    End If

                    ' _itemProcessQueueCount is decremented here, not where ContentsProcessor
                    ' hands the item over in the Completing state, so each item is subtracted
                    ' once.
                    If trackingItem.State = MessageTrackingItem.WorkStates.Completed Then
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCompleted)
                        Interlocked.Decrement(_itemProcessQueueCount)

                        _ostTrackingTableMessages.AddOrUpdate(trackingItem)
                    Else
                        ' This includes items whose Action is neither copy direction. Those are
                        ' never examined above, so they stay Completing and are retried on every
                        ' pass.
                        retryItems.Add(trackingItem)
                    End If
                    pair = _ostProcessingTableMessages.TakeOneItem(String.Format("{0} = {1}", NameOf(MessageTrackingItem.State), CByte(MessageTrackingItem.WorkStates.Completing)))
                End While

                ' Reset only after the table has no more items matching the filter, so the next
                ' Wait blocks until new work is signalled or the timeout finds waiting items.
                _itemCompletionEvent.Reset()
                ' Retry items are written back only after the pass. Writing them inside the loop
                ' would let TakeOneItem return the same unresolved item again at once.
                For Each retryItem In retryItems
                    _ostProcessingTableMessages.AddOrUpdate(retryItem)
                Next

            End While

        Catch err As Mapi.NET.MapiException
            If _stopRequested OrElse _exiting Then
                Uninitialize()
                Return
            End If
            ' _mapiReconnect is shared with the other processor loops, so all of them stop, and
            ' ContentsProcessor calls Stop once it sees the flag.
            Logger.Log(TraceEventType.Error, EventSources.Mapi, err.ToString)
            _mapiReconnect = True
        Catch err As Exception
            If _stopRequested OrElse _exiting Then
                Uninitialize()
                Return
            End If
            ' Any other error ends only this thread. The shared flags are left unchanged, so the
            ' other loops keep running.
            Logger.Log(TraceEventType.Error, EventSources.Mapi, err.ToString)
        End Try

        Uninitialize()

    End Sub

    ''' <summary>
    ''' Runs one processing lane. It opens its own PowerShell runspace, then repeatedly takes items
    ''' not in the Completing state and runs ProcessItem on each. It routes each result by its new
    ''' State to the tracking table, back to the processing table, or to the completion processor.
    ''' </summary>
    Private Sub ContentsProcessor()
        Dim itemEntryId As ValueTuple(Of Guid, MessageTrackingItem)?


        Initialize()
        Interlocked.Increment(_contentsProcessorsActiveCount)
        _ps = PowerShell.Create(RunspaceMode.NewRunspace)

        ' Polls every 100 ms until the new runspace reports Opened, before any item is taken.
        While _ps.Runspace.RunspaceStateInfo.State <> RunspaceState.Opened
            Thread.Sleep(100)
        End While

        itemEntryId = Nothing
        Dim updateCounters = Sub()

                             End Sub
        Dim si = New VoidCallback(AddressOf updateCounters.Invoke)

        Try
            Do Until _exiting OrElse _mapiReconnect OrElse _stopRequested
                ' Each five-second timeout re-checks the stop flags and starts a pass even without
                ' a signal when the processing table is not empty.
                While Not _itemProcessorEvent.Wait(5000) 'Sleep and wait for a signal while the tracking table is empty
                    If _exiting OrElse _mapiReconnect OrElse _stopRequested Then Exit Do
                    If _ostProcessingTableMessages.Count <> 0 Then Exit While
                End While
                If _exiting OrElse _mapiReconnect OrElse _stopRequested Then Exit Do

                ' The busy state and the MapiActive counter stay raised for the whole pass and are
                ' lowered after the inner loop or in the disconnect handler.
                Interlocked.Increment(_itemProcessorBusyState)
                _numCounters.SetCounter(MapiSyncInt32Counters.MapiActive, 1)
                si()


                Try
                    itemEntryId = _ostProcessingTableMessages.TakeOneItem(String.Format("{0} != {1}", NameOf(MessageTrackingItem.State), CByte(MessageTrackingItem.WorkStates.Completing)))
                    While itemEntryId.HasValue AndAlso (Not _mapiReconnect AndAlso Not _exiting)
                        Dim item = itemEntryId.Value.Item2
                        ' ProcessItem leaves its outcome in item.State. The branches below route
                        ' the item by that value.
                        ProcessItem(item)

                        If item.State = MessageTrackingItem.WorkStates.Completed Then
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsProcessed)
                            ' The Completed state covers skipped items too, so Action decides
                            ' which outcome counter is raised.
                            If item.Action = MessageTrackingItem.ItemActions.SkippedDueToError Then
                                _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemActionFailures)
                            ElseIf item.Action = MessageTrackingItem.ItemActions.SkippedDueToFilter Then
                                _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsSkipped)
                            Else
                                _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCompleted)
                            End If

                            Dim stat = _currentFolderPair.Stats.Stat(item.FolderPath).ItemCounters
                            stat.DecrementToZero(MapiSyncTask.FolderStatistics.ItemStats.ItemsInProgress)
                            ' Unlike the completion processor, the recount reads folders from the
                            ' folder caches instead of opening them.
                            If stat.Counter(MapiSyncTask.FolderStatistics.ItemStats.ItemsInProgress) = 0 Then
                                'End of this fast counter update phase, do a long update of the folder counters to protect against incorrect counters
                                Dim sourceFolder = _folderCacheSource.Folder(item.srcParent)
                                Dim targetFolder = _folderCacheTarget.Folder(item.dstParent)
                                stat.SetCounter(MapiSyncTask.FolderStatistics.ItemStats.ItemsSourceFolder, sourceFolder.ContentCount)
                                stat.SetCounter(MapiSyncTask.FolderStatistics.ItemStats.ItemsTargetFolder, targetFolder.ContentCount)
                            End If
                            Interlocked.Decrement(_itemProcessQueueCount)
                            ' For delete actions the tracking record is removed by the Guid key
                            ' returned with the item, rather than stored.
                            If item.Action = MessageTrackingItem.ItemActions.DeleteSourceItem OrElse item.Action = MessageTrackingItem.ItemActions.DeleteTargetItem Then
                                _ostTrackingTableMessages.RemoveItem(itemEntryId.Value.Item1)
                            Else
                                _ostTrackingTableMessages.AddOrUpdate(item)
                            End If
                        ElseIf item.State = MessageTrackingItem.WorkStates.Completing Then
                            ' The queue count is not decremented here, because
                            ' ContentsCompletionProcessor does that once it completes the item.
                            ' The event wakes that processor.
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsProcessed)
                            _ostProcessingTableMessages.AddOrUpdate(item)
                            _itemCompletionEvent.Set()
                        ElseIf item.State = MessageTrackingItem.WorkStates.CopyErrorNoRetry OrElse item.State = MessageTrackingItem.WorkStates.HasError Then
                            ' Both error states end the item's processing. It leaves the queue and
                            ' is recorded in the tracking table with a folder error count.
                            Interlocked.Decrement(_itemProcessQueueCount)
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsProcessed)
                            _ostTrackingTableMessages.AddOrUpdate(item)
                            _currentFolderPair.Stats.Stat(item.FolderPath).ItemCounters.Increment(MapiSyncTask.FolderStatistics.ItemStats.ItemsErrorOrNoRetry)
                        Else
                            ' Any other state goes straight back into the processing table, so the
                            ' next TakeOneItem in this same pass may return it again.
                            _ostProcessingTableMessages.AddOrUpdate(item)
                        End If

                        si()
                        itemEntryId = _ostProcessingTableMessages.TakeOneItem(String.Format("{0} != {1}", NameOf(MessageTrackingItem.State), CByte(MessageTrackingItem.WorkStates.Completing)))
                    End While
                    _numCounters.SetCounter(MapiSyncInt32Counters.MapiActive, 0)
                    Interlocked.Decrement(_itemProcessorBusyState)
                    ' The event is reset only once the filter finds no more items, so the next
                    ' wait blocks until a new signal or a timeout with waiting items.
                    _itemProcessorEvent.Reset()
                Catch err As Mapi.NET.MapiException When err.Error = Mapi.NET.Enums.Mapi_Error.OBJECT_UNREGISTERED OrElse
                        err.Error = Mapi.NET.Enums.Mapi_Error.UNKNOWN_DEVICE OrElse
                        err.Error = Mapi.NET.Enums.Mapi_Error.CONNECTION_TERMINATED

                    ' Only these three errors are treated as a lost connection that requests a
                    ' reconnect. Any other exception reaches the outer handlers and ends this
                    ' thread. The event is left set in this path.
                    _numCounters.SetCounter(MapiSyncInt32Counters.MapiActive, 0)
                    Interlocked.Decrement(_itemProcessorBusyState)
                    _mapiReconnect = True
                    Logger.Log(TraceEventType.Information, EventSources.Main, err.Message)

                End Try

            Loop
        Catch err As Mapi.NET.MapiException
            Logger.Log(TraceEventType.Error, EventSources.Mapi, err.ToString)
            _mapiReconnect = True
        Catch err As Exception
            Logger.Log(TraceEventType.Error, EventSources.Main, err.ToString)
        End Try

        Logger.Log(TraceEventType.Information, EventSources.Main, $"The ContentsProcessor thread #{ThreadLanes.LaneNumber} has stopped.")

        ' With a reconnect pending, Stop is called from this lane before Uninitialize.
        If _mapiReconnect Then
            [Stop]()
        End If
        Uninitialize()

        ' The runspace created at the start is disposed last, after Uninitialize.
        If _ps IsNot Nothing Then
            _ps.Dispose()
        End If

    End Sub


    ''' <summary>
    ''' Runs the calendar fixes queued by ContentsCompletionProcessor. It takes items in either
    ''' queued calendar state and calls FixCalendarItem on each. Finished items are recorded as
    ''' Completed in the tracking table, and unfinished ones are returned to the calendar reset
    ''' table.
    ''' </summary>
    Private Sub CalendarFixProcessor()
        Dim entryID As ValueTuple(Of Guid, MessageTrackingItem)?

        Initialize()

        entryID = Nothing
        Dim counters = Sub()

                       End Sub

        Dim si = New VoidCallback(AddressOf counters.Invoke)

        Try
            While Not _exiting AndAlso Not _mapiReconnect AndAlso Not _stopRequested
                ' A timeout just re-evaluates the loop condition. Unlike the other loops, the
                ' table is not checked, so queued items wait for the next signal.
                If Not _calendarProcessorEvent.Wait(5000) Then
                    Continue While
                End If
                If _exiting OrElse _mapiReconnect OrElse _stopRequested Then
                    Uninitialize()
                    Return
                End If

                Interlocked.Increment(_calendarProcessorBusyState)
                _numCounters.SetCounter(MapiSyncInt32Counters.MapiActive, 1)
                si()

                Try
                    Dim retryItems As New List(Of MessageTrackingItem)
                    ' The filter accepts both the source-side and target-side queued states, so a
                    ' single loop serves both copy directions.
                    entryID = _ostProcessingTableCalendarResets.TakeOneItem(String.Format("{0} = {1} OR {0} = {2}", NameOf(MessageTrackingItem.State), CByte(MessageTrackingItem.WorkStates.CalendarFixSourceQueued), CByte(MessageTrackingItem.WorkStates.CalendarFixTargetQueued)))
                    While entryID.HasValue AndAlso Not _mapiReconnect AndAlso Not _exiting
                        Dim item = entryID.Value.Item2


                        ' The fix runs only when both the source and the target item have a
                        ' nonzero GlobalCounter. Otherwise the item is stored back unchanged after
                        ' this pass and retried on a later signal.
                        If item.srcItem.GlobalCounter <> 0 AndAlso item.dstItem.GlobalCounter <> 0 Then
                            FixCalendarItem(item)
                        End If
                        ' Only CalendarFixCompleted counts as done. Any other state left by
                        ' FixCalendarItem sends the item to the retry list.
                        If item.State = MessageTrackingItem.WorkStates.CalendarFixCompleted Then
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.CalendarFixesCompleted)
                            ' This balances the increment made when the clone was queued in
                            ' ContentsCompletionProcessor.
                            Interlocked.Decrement(_calendarFixQueueCount)
                            ' The reset table is written while State is still
                            ' CalendarFixCompleted, which the take filter does not match. Only
                            ' then is State set to Completed for the tracking table write.
                            _ostProcessingTableCalendarResets.AddOrUpdate(item)
                            item.State = MessageTrackingItem.WorkStates.Completed
                            _ostTrackingTableMessages.AddOrUpdate(item)
                        Else
                            retryItems.Add(item)
                        End If

                        si()
                        entryID = _ostProcessingTableCalendarResets.TakeOneItem(String.Format("{0} = {1} OR {0} = {2}", NameOf(MessageTrackingItem.State), CByte(MessageTrackingItem.WorkStates.CalendarFixSourceQueued), CByte(MessageTrackingItem.WorkStates.CalendarFixTargetQueued)))
                    End While
                    _numCounters.SetCounter(MapiSyncInt32Counters.MapiActive, 0)
                    Interlocked.Decrement(_calendarProcessorBusyState)
                    _calendarProcessorEvent.Reset()
                    ' As in the completion processor, retries are written back after the reset, so
                    ' this pass cannot take them again.
                    For Each retryItem In retryItems
                        _ostProcessingTableCalendarResets.AddOrUpdate(retryItem)
                    Next
                Catch err As Mapi.NET.MapiException When err.Error = Mapi.NET.Enums.Mapi_Error.OBJECT_UNREGISTERED OrElse
                        err.Error = Mapi.NET.Enums.Mapi_Error.UNKNOWN_DEVICE OrElse
                        err.Error = Mapi.NET.Enums.Mapi_Error.CONNECTION_TERMINATED

                    ' Same disconnect handling as ContentsProcessor. _calendarProcessorEvent is
                    ' not reset, and held retry items are not written back in this path.
                    _numCounters.SetCounter(MapiSyncInt32Counters.MapiActive, 0)
                    Interlocked.Decrement(_calendarProcessorBusyState)
                    _mapiReconnect = True
                    Logger.Log(TraceEventType.Information, EventSources.Main, err.Message, 2, False)

                End Try

            End While
        Catch err As Mapi.NET.MapiException
            ' During a stop or exit, errors are not logged and the thread just uninitializes and
            ' returns.
            If _stopRequested OrElse _exiting Then
                Uninitialize()
                Return
            End If
            ' Like the completion processor, a MAPI error here sets the shared reconnect flag,
            ' while other exceptions only end this thread.
            Logger.Log(TraceEventType.Error, EventSources.Mapi, err.ToString)
            _mapiReconnect = True
        Catch err As Exception
            If _stopRequested OrElse _exiting Then
                Uninitialize()
                Return
            End If
            Logger.Log(TraceEventType.Error, EventSources.Mapi, err.ToString)
        End Try
        Uninitialize()

    End Sub

End Class

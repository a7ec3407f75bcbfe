Imports System.Collections.Concurrent
Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Mapi.NET
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Partial Public Class MapiSyncEngine

    ''' <summary>
    ''' Zero until the first call to EndSync swaps it to 1. EndSync uses it to run only once, and
    ''' Stop uses it to tell whether the run has already been ended.
    ''' </summary>
    Private _endSyncState As Integer

    ''' <summary>
    ''' Set when the engine has stopped; the worker waits on it and then exits.
    ''' </summary>
    Public ReadOnly Property EngineStopEvent As ManualResetEventSlim
        Get
            ' Stop sets this event as its very last step, after the lanes, monitor, connections
            ' and stores have been told to shut down, so a waiter that wakes on it finds those
            ' shutdowns already started.
            Return _engineStopEvent
        End Get
    End Property

#Region "Run"

    ''' <summary>
    ''' The run: log on to both stores, prepare the tracking stores, analyse every starting folder
    ''' pair, then hand the queued folders to the folder lanes. MonitorFolderProcessing ends the
    ''' run through EndSync, as does a failed folder analysis. Any exception ends it through Start's
    ''' handler with Failed.
    ''' </summary>
    Private Sub StartSync()
        ' Startup progress goes 0.25 after the source connects, 0.5 after the target, 0.75 after
        ' PrepareDBs and 1.0 once every starting pair has been analysed.
        Logger.Log(TraceEventType.Information, EventSources.Main, "Connecting to the source and target stores...", -1, False)
        _sourceStore = _sourceMapiConnection.Connect()
        _floatCounters.SetCounter(MapiSyncFloatCounters.StartupProgress, 0.25)
        _targetStore = _targetMapiConnection.Connect()
        _floatCounters.SetCounter(MapiSyncFloatCounters.StartupProgress, 0.5)
        ' Each server's clock against this machine's; a drift moves one side's times onto the other's clock.
        _timeDriftSelfToSrc = _sourceStore.ServerTimeUTC.Subtract(Date.UtcNow)
        _timeDriftSelfToDst = _targetStore.ServerTimeUTC.Subtract(Date.UtcNow)
        _timeDriftSrc = _timeDriftSelfToDst.Subtract(_timeDriftSelfToSrc)
        _timeDriftDst = _timeDriftSelfToSrc.Subtract(_timeDriftSelfToDst)

        ' The argument grows with the lane settings: with 4 folder lanes and 8 item lanes each
        ' side's folder cache is created with 4 + 8 * 2 = 20. Both sides use the same figure.
        _folderCacheSource = _sourceStore.CreateFolderCacheInstance(Settings.MaxFolderThreadLanes + Settings.MaxItemThreadLanes * 2)
        _folderCacheTarget = _targetStore.CreateFolderCacheInstance(Settings.MaxFolderThreadLanes + Settings.MaxItemThreadLanes * 2)
        _tableCacheSource = New OpenTableCache(Of PR_SOURCE_KEY)(_folderCacheSource)
        _tableCacheTarget = New OpenTableCache(Of PR_SOURCE_KEY)(_folderCacheTarget)

        ' The tracking stores must be ready before any folder is analysed, because FolderAnalyzer,
        ' ContentsAnalyzer and QueueItem all read or write them.
        PrepareDBs()
        _floatCounters.SetCounter(MapiSyncFloatCounters.StartupProgress, 0.75)

        ' The network monitor is given the two connected server names, so it can only be created
        ' after both Connect calls succeed.
        _netMon = New MapiEtwNetworkMonitor(_sourceStore.ConnectedServerName, _targetStore.ConnectedServerName)
        _netMon.Start()
        ' These background threads start before any folder is queued. The calendar-fix thread is
        ' kept in a field; the other two only loop until _exiting is set.
        StartThread(AddressOf LogNetworkCounters, "MapiSyncEngine.LogNetworkCounters")
        StartThread(AddressOf ThreadLaneMonitor, "MapiSyncEngine.ThreadLaneMonitor")
        _thCalendarFix = StartThread(AddressOf CalendarFixProcessor, "MapiSyncEngine.CalendarFixProcessor")

        For Each pair As FolderSyncPair In _task.StartingFolders
            ' _currentFolderPair is also read by AnalyzeContents to update per-folder statistics,
            ' so it is assigned before the pair is analysed.
            _currentFolderPair = pair
            ' The source folder must already exist at its path, while the target path is created
            ' when missing. Both are then seeded into the folder caches under their source keys,
            ' so later cache lookups find them without reopening.
            Dim src = _sourceStore.FolderFromPath(pair.SourceFolderPath, pair.PathDelimiter, Flags.SessionOpenEntryFlags.BestAccess)
            Dim dst = _targetStore.CreateFolderPath(pair.TargetFolderPath, pair.PathDelimiter, True)
            _folderCacheSource.Folder(src.EntryID.AsSourceKey) = src
            _folderCacheTarget.Folder(dst.EntryID.AsSourceKey) = dst
            FolderAnalyzer(src, dst, pair.Subfolders)
            ' A failed analysis has ended the run.
            If _exiting Then Return
        Next
        _floatCounters.SetCounter(MapiSyncFloatCounters.StartupProgress, 1.0)

        ' Folder lanes start only after every starting pair has been analysed and queued.
        ' MonitorFolderProcessing then runs on this same thread and blocks until the run ends.
        _threadLanesFolderProcessor.Start()
        MonitorFolderProcessing()
    End Sub

    Private Function StartThread(work As ThreadStart, name As String) As Thread
        ' Background threads do not keep the process alive on their own. Each is named so it can
        ' be told apart in logs and debuggers.
        Dim t As New Thread(work) With {.Name = name, .IsBackground = True}
        t.SetApartmentState(ApartmentState.MTA)
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Ends the run once: writes the final state, its time and the counters to the task's row in
    ''' the working table, closes the sync record when the run completed, and stops the engine.
    ''' </summary>
    Private Sub EndSync(status As ServiceTaskItem.WorkStatus)
        ' Exchange makes the first caller the only one that proceeds. A concurrent or later call
        ' (for example from the monitor and from Stop at once) returns immediately, so the final
        ' state is written once.
        If Interlocked.Exchange(_endSyncState, 1) = 1 Then Return
        _status = status
        ' Only CompletedSuccess is logged as information; every other ending state is logged as an
        ' error.
        Logger.Log(If(status = ServiceTaskItem.WorkStatus.CompletedSuccess, TraceEventType.Information, TraceEventType.Error), EventSources.Main,
                   $"The sync task '{_taskName}' ({_taskID}) has ended with the state {status}.", -1, True)
        Try
            ' The sync record's end time is stamped only on success, and only when the tracking
            ' store exists. A failure here is logged and does not stop the task row update or
            ' Stop.
            If status = ServiceTaskItem.WorkStatus.CompletedSuccess AndAlso _ostTracking IsNot Nothing Then
                ' The record is looked up in the source store, keyed by the target store's record
                ' key as a GUID; the same key is used when writing it back.
                Dim syncMBX = Me.SyncState(_sourceStore, _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid)
                If syncMBX IsNot Nothing Then
                    syncMBX.LastSyncEndUTC = Date.UtcNow
                    Me.SyncState(_sourceStore, _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid) = syncMBX
                End If
            End If
        Catch ex As Exception
            Logger.Log(TraceEventType.Error, EventSources.Main, $"Unable to update the sync record: {ex.Message}", -1, True)
        End Try
        ' The task queue store is opened here just for this update and closed right after. If the
        ' task's row is no longer in the working table, nothing is written.
        Using tq As New ObjectStore("TaskQueue", Settings.TaskQueuePath, Nothing)
            Using ot As ObjectTable(Of ServiceTaskItem) = tq.CreateTable(Settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                Dim ti = ot(_taskID)
                If ti IsNot Nothing Then
                    ti.State = status
                    ti.Stopped = Date.Now
                    ti.CompletedStats = New ServiceTaskItem.TaskCompleteStats(True)
                    ot.SetItem(_taskID, ti)
                End If
            End Using
        End Using
        ' Stop now finds _endSyncState set to 1, so it goes on to the real shutdown instead of
        ' calling back into EndSync.
        [Stop]()
    End Sub

    ''' <summary>
    ''' Stops the threads, lanes, network monitor, connections, stores and the RPC server, then sets
    ''' EngineStopEvent.
    ''' A run that EndSync has not ended is ended through it first, with the state the monitor
    ''' gives a stop: a temporary error on a reconnect, else cancelled.
    ''' </summary>
    Public Sub [Stop]()
        ' _exiting makes the shutdown run once. It is also the flag that StartSync, the contents
        ' thread and the network counter loop check in order to leave.
        If _exiting Then Return
        ' A Stop that arrives before the run has ended routes through EndSync, which records the
        ' state and calls Stop again; only that second call passes this check and shuts down.
        If _endSyncState = 0 Then
            EndSync(If(_mapiReconnect, ServiceTaskItem.WorkStatus.CompletedIncompleteTemporaryError, ServiceTaskItem.WorkStatus.CompletedIncompleteUserCancelled))
            Return
        End If
        _stopRequested = True
        _exiting = True
        ' Both events are set so threads blocked on them wake at once and see _exiting, rather
        ' than waiting out their timeouts.
        _itemProcessorEvent.Set()
        _calendarProcessorEvent.Set()
        _serviceRPC?.Dispose()
        _netMon?.Dispose()
        ' The lanes are stopped off this thread: Stop may be called from a lane itself.
        For Each lanes In {_threadLanesFolderProcessor, _threadLanesItemProcessor}
            ' Each lane set is stopped on its own new background thread, so this call does not
            ' wait for the lanes to finish.
            If lanes IsNot Nothing Then StartThread(AddressOf lanes.Stop, "MapiSyncEngine.StopLanes")
        Next
        For Each c In {_sourceMapiConnection, _targetMapiConnection}
            c?.Dispose()
        Next
        ' A failure while disposing one tracking store is swallowed, so the other store is still
        ' disposed and the stop event is still set.
        For Each s In {_ostProcessing, _ostTracking}
            Try
                s?.Dispose()
            Catch ex As Exception
            End Try
        Next
        Logger?.Log(TraceEventType.Information, EventSources.Main, "The sync engine has stopped.", -1, False)
        _engineStopEvent?.Set()
    End Sub

    ''' <summary>
    ''' A folder lane that throws is aborted, whereas item lanes are kept running. Zeroing the
    ''' folder queue count lets the monitor's queue sum reach zero.
    ''' </summary>
    Private Sub _threadLanesFolderProcessor_LaneException(LaneNumber As Integer, Ex As Exception, ByRef AbortThread As Boolean) Handles _threadLanesFolderProcessor.LaneException
        Logger.Log(TraceEventType.Error, EventSources.Main, $"Folder Processor thread exception on lane {LaneNumber}: {Ex.ToString}", -1, True)
        ' The folder that failed stays queued; the count is cleared so the run can end.
        _folderProcessQueueCount = 0
        AbortThread = True
    End Sub

    Private Sub _rpc_ConnectionRequest(clientTimeOffset As Single, caller As IPAddress, authID As String, ByRef accept As Boolean, ByRef exception As Exception) Handles _rpc.ConnectionRequest
        ' A connection is accepted only when the caller's auth ID equals this fixed string.
        ' Otherwise accept keeps its incoming value and the returned exception carries the
        ' refusal.
        If authID = "RPC-CONNECT-KEY-PLACEHOLDER" Then
            accept = True
        Else
            exception = New Exception("The AuthID was not valid")
        End If
    End Sub

    ''' <summary>
    ''' "cancel" (ServiceTaskItem.CancelIfActive) asks the run to end as cancelled by the user.
    ''' </summary>
    Private Sub _rpc_DoRequest(clientTimeOffset As Single, actionName As String, parameters As Dictionary(Of String, Object), ByRef success As Boolean, ByRef exception As Exception) Handles _rpc.DoRequest
        ' The action name is matched ignoring case. Any other action leaves success and exception
        ' untouched. The flag set here is picked up by MonitorFolderProcessing on its next
        ' 5-second pass.
        If String.Equals(actionName, "cancel", StringComparison.OrdinalIgnoreCase) Then
            Logger.Log(TraceEventType.Warning, EventSources.Main, "A cancel request was received.", -1, True)
            _cancelRequested = True
            success = True
        End If
    End Sub

#End Region

#Region "Sync record and folders"

    ''' <summary>
    ''' The sync record of a store pair: a message in the store's root associated contents, whose
    ''' class and subject MailboxSyncInfoReader matches. Setting it writes or replaces that message.
    ''' </summary>
    Private Property SyncState(store As Store, mailboxId As Guid) As MailboxSyncInfo
        Get
            ' The reader is used as a row callback. ProcessSyncRecordRows feeds it each associated
            ' row of the store root until it sets cancel, and whatever it loaded is returned,
            ' possibly Nothing.
            Dim reader As New MailboxSyncInfoReader(Nothing) With {.MailboxStore = store, .MailboxId = mailboxId}
            ProcessSyncRecordRows(store, AddressOf reader.LoadMailboxSyncInfo)
            Return reader.SyncInfo
        End Get
        Set(value As MailboxSyncInfo)
            ' A finder does the same row walk but only collects the entry ID of an existing
            ' record, so an update replaces that message instead of adding a second one.
            Dim finder As New MailboxSyncInfoEntryFinder(Nothing) With {.MailboxStore = store, .MailboxId = mailboxId}
            ProcessSyncRecordRows(store, AddressOf finder.FindSyncInfoEntryId)
            Dim msg As Message
            If finder.SyncInfoEntryId Is Nothing Then
                ' The record's class is "{company of the worker's file version}.MailboxSyncInfo.v1";
                ' PrepareDBs requires the company name.
                msg = store.WellKnownFolder(Store.WellKnownFolderTypes.StoreRoot, Flags.StoreOpenEntryFlags.MAPI_MODIFY).NewItem(
                    Flags.CreateMessageFlags.AssociatedItem, 0,
                    $"{FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly.Location).CompanyName}.{NameOf(MailboxSyncInfo)}.v1",
                    $"{store.Prop(Tags.PR_RECORD_KEY).AsGuid}::{mailboxId}")
            Else
                msg = store.ItemFromID(finder.SyncInfoEntryId, Flags.StoreOpenEntryFlags.MAPI_MODIFY)
            End If
            Using msg
                ' The properties are written onto the message, which is disposed as soon as the
                ' Using block ends.
                value.ToMapiProps(msg)
            End Using
        End Set
    End Property

    Private Shared Sub ProcessSyncRecordRows(store As Store, processor As D_RowProcessor)
        ' Passing Nothing for the columns leaves the column set to the table call. The table is
        ' disposed once the walk ends or is cancelled.
        Using tbl = store.WellKnownFolder(Store.WellKnownFolderTypes.StoreRoot, Flags.StoreOpenEntryFlags.MAPI_BEST_ACCESS).GetTable(Of TableRow)(FolderTableTypes.AssociatedContents, Nothing)
            Dim cancel As Boolean
            For Each row In tbl.IterateRows()
                ' The processor sets cancel once it has what it needs, which stops the walk early;
                ' otherwise every row is visited.
                processor(row, Nothing, cancel)
                If cancel Then Exit For
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The folder and its subtree, keyed by source key counter, with paths relative to the folder.
    ''' </summary>
    Private Function GetFolderSubtree(folder As Folder) As ConcurrentDictionary(Of Long, FolderInfo)
        Dim result As New ConcurrentDictionary(Of Long, FolderInfo)
        ' The store the folder belongs to decides whether the source or the target counters are
        ' updated below.
        Dim isSource = folder.Store Is _sourceStore
        Dim root = GetFolderInfo(folder)
        Dim rootPath = folder.FullPath(TokenizedFolderPath.ExchangePathDelimiter)
        Dim rootWKPath = TokenizedFolderPath.FromString(folder.FullPath(TokenizedFolderPath.ExchangePathDelimiter, FolderPathToken.TokenStyle.TokenAndDisplayName), TokenizedFolderPath.ExchangePathDelimiter)
        ' The root gets an empty relative path and an empty tokenized path, so every subfolder
        ' path below is relative to it.
        root.Path = ""
        root.WKPath = New TokenizedFolderPath
        root.RootWKPath = rootWKPath
        ' Entries are keyed by the global counter of the folder ID, and a later entry with the
        ' same counter replaces an earlier one.
        result(root.FolderID.GlobalCounter) = root
        For Each row In folder.IterateSubfolders(True, 100, Nothing)
            ' Each subfolder is opened only long enough to read its info and paths, then disposed.
            Using sub_ = folder.Store.FolderFromID(row.EntryID, Flags.StoreOpenEntryFlags.MAPI_BEST_ACCESS)
                Dim fi = GetFolderInfo(sub_)
                ' Writing the delimiter as /, a root Top/Inbox and a subfolder Top/Inbox/A/B give
                ' B's relative path: cutting the root's length leaves /A/B, and trimming the
                ' leading delimiter gives A/B.
                fi.Path = sub_.FullPath(TokenizedFolderPath.ExchangePathDelimiter).Substring(rootPath.Length).TrimStart(TokenizedFolderPath.ExchangePathDelimiter)
                fi.WKPath = TokenizedFolderPath.FromString(sub_.FullPath(TokenizedFolderPath.ExchangePathDelimiter, FolderPathToken.TokenStyle.TokenAndDisplayName).Substring(rootWKPath.ToString(FolderPathToken.TokenStyle.TokenAndDisplayName, TokenizedFolderPath.ExchangePathDelimiter).Length), TokenizedFolderPath.ExchangePathDelimiter)
                fi.RootPath = rootPath
                fi.RootWKPath = rootWKPath
                result(fi.FolderID.GlobalCounter) = fi
            End Using
            ' The enumerated counter rises once per subfolder, which lets progress be watched
            ' while a large tree is still being walked.
            _numCounters.IncrementCounter(If(isSource, MapiSyncInt32Counters.SourceFoldersEnumerated, MapiSyncInt32Counters.TargetFoldersEnumerated))
        Next
        ' The total counts the root as well, e.g. a root with 5 subfolders sets 6. The completion
        ' flag is then set to 1 for that side.
        _numCounters.SetCounter(If(isSource, MapiSyncInt32Counters.TotalSourceFolders, MapiSyncInt32Counters.TotalTargetFolders), result.Count)
        _numCounters.SetCounter(If(isSource, MapiSyncInt32Counters.SourceFoldersEnumerationCompleted, MapiSyncInt32Counters.TargetFoldersEnumerationCompleted), 1)
        Return result
    End Function

    ''' <summary>
    ''' Fills one side's folder dictionary: the whole subtree, or the starting folder alone.
    ''' </summary>
    Private Sub FolderEnumerator(folder As Folder, side As Environment, includeSubfolders As Boolean)
        Dim folders As ConcurrentDictionary(Of Long, FolderInfo)
        If includeSubfolders Then
            folders = GetFolderSubtree(folder)
        Else
            folders = New ConcurrentDictionary(Of Long, FolderInfo)
            ' Without subfolders the dictionary holds only the starting folder, keyed by the
            ' global counter of its entry ID's source key.
            folders(folder.EntryID.AsSourceKey.GlobalCounter) = GetFolderInfo(folder)
        End If
        ' Each side's dictionary field is replaced as a whole rather than merged, so the previous
        ' pair's folders are dropped.
        If side = Environment.Source Then _foldersSrc = folders Else _foldersDst = folders
    End Sub

#End Region

#Region "Contents"

    ''' <summary>
    ''' Persistent thread: for each queued folder pair, lists both contents tables, reconciles them
    ''' with the Messages tracking table and queues the item actions for the item lanes.
    ''' </summary>
    Private Sub ContentsAnalyzer()
        ' Initialize and Uninitialize bracket this thread's whole life. Uninitialize runs after
        ' either catch, because both catches swallow the exception.
        Mapi.NET.Utils.Utils.Initialize()
        Try
            Do Until _exiting OrElse _stopRequested
                ' The 5-second timeout lets the loop recheck the exit flags even when no folder is
                ' signalled.
                If Not _contentsAnalyzerEvent.Wait(5000) Then Continue Do
                ' The queue is drained one contents item at a time. The queue count drops after
                ' each folder is analysed, so the monitor's sum only falls once a folder's items
                ' are already queued.
                Dim pair = _ostProcessingTableContents.TakeOneItem()
                Do While pair.HasValue AndAlso Not _exiting
                    AnalyzeContents(pair.Value.Item2)
                    Interlocked.Decrement(_contentsProcessQueueCount)
                    pair = _ostProcessingTableContents.TakeOneItem()
                Loop
                _contentsAnalyzerEvent.Reset()
            Loop
        Catch ex As MapiException
            ' A MAPI failure ends this thread for good. During normal running it sets
            ' _mapiReconnect, which MonitorFolderProcessing turns into a temporary-error ending;
            ' during shutdown it is ignored.
            If Not (_stopRequested OrElse _exiting) Then
                Logger.Log(TraceEventType.Error, EventSources.Mapi, ex.ToString, -1, True)
                _mapiReconnect = True
            End If
        Catch ex As Exception
            If Not (_stopRequested OrElse _exiting) Then Logger.Log(TraceEventType.Error, EventSources.Main, ex.ToString, -1, True)
        End Try
        Mapi.NET.Utils.Utils.Uninitialize()
    End Sub

    Private Function EnumerateItems(cache As OpenFolderCache, folderKey As PR_SOURCE_KEY, store As Store, side As Environment) As ItemEnumerationState
        Dim state As New ItemEnumerationState With {
            .ItemTags = Tags.PR_SEARCH_KEY, .ItemsById = New Dictionary(Of Long, ItemInfo),
            .ItemsBySearchKey = New Dictionary(Of Byte(), ItemInfo)(ByteArrayEqualityComparer.Instance),
            .CalendarMarker = If(_sourceMapiConnection.MailboxX500, ""),
            .Context = New ItemEnumerationContext With {.FolderKey = folderKey, .Store = store, .Side = side, .Engine = Me}}
        ' An empty folder key, such as a side with no folder in the pair, returns an empty state.
        ' Every item on the other side then appears unpaired in AnalyzeContents.
        If folderKey.IsEmpty Then Return state
        Dim folder = cache.Folder(folderKey)
        ' Change notification is started for this folder before its contents are listed, watching
        ' entry ID, search key and modification time.
        cache.StartChangeNotification(folderKey, Enums.TableChangedEvents.NONE, {Tags.PR_ENTRYID, Tags.PR_SEARCH_KEY, Tags.PR_LAST_MODIFICATION_TIME})
        Using tbl = folder.GetTable(Of TableRow)(FolderTableTypes.Contents, {Tags.PR_ENTRYID, Tags.PR_SUBJECT, Tags.PR_LAST_MODIFICATION_TIME, Tags.PR_MESSAGE_CLASS, Tags.PR_SEARCH_KEY, Tags.PR_MESSAGE_SIZE, Tags.PR_SENDER_EMAIL_ADDRESS, Tags.PR_SENT_REPRESENTING_EMAIL_ADDRESS})
            Dim cancel As Boolean
            For Each row In tbl.IterateRows()
                ' OnItemRow fills the by-ID and by-search-key dictionaries from each row. The
                ' cancel value it may set is not checked here, so every row is read.
                state.OnItemRow(row, Nothing, cancel)
            Next
        End Using
        ' The side's total item count grows by the number of items this folder added, so totals
        ' accumulate across folders.
        _numCounters.IncrementCounter(If(side = Environment.Source, MapiSyncInt32Counters.TotalSourceItems, MapiSyncInt32Counters.TotalTargetItems), state.ItemsById.Count)
        _numCounters.IncrementCounter(If(side = Environment.Source, MapiSyncInt32Counters.SourceContentsEnumerated, MapiSyncInt32Counters.TargetContentsEnumerated))
        Return state
    End Function

    Private Sub AnalyzeContents(cItem As ContentsProcessingItem)
        ' Both sides are fully listed before reconciling. ProcessItems then hands each tracking
        ' record to closure.ReconcileItem along with both item dictionaries, and the loops below
        ' depend on the dispositions, links and ObjectIdByKey entries left after that pass.
        Dim srcState = EnumerateItems(_folderCacheSource, cItem.srcFolder, _sourceStore, Environment.Source)
        Dim dstState = EnumerateItems(_folderCacheTarget, cItem.dstFolder, _targetStore, Environment.Target)
        Dim closure As New ContentsEnumerationClosure With {
            .SourceItems = srcState.ItemsById, .TargetItems = dstState.ItemsById, .FolderPair = cItem,
            .ModifiedToleranceMs = 1000, .ObjectIdByKey = New Dictionary(Of PR_SOURCE_KEY, Guid)}
        _ostTrackingTableMessages.ProcessItems(AddressOf closure.ReconcileItem)

        Dim rights = _task.SyncRights.Items
        Dim linkedDst As New HashSet(Of Long)
        Dim queued = 0
        For Each src In srcState.ItemsById.Values
            _numCounters.IncrementCounter(MapiSyncInt32Counters.TotalEnumeratedSourceItems)
            Dim dst As ItemInfo = Nothing
            ' A source item first looks for its partner through the linked ID recorded by the
            ' reconciliation pass.
            If Not src.LinkedID.IsEmpty Then dstState.ItemsById.TryGetValue(src.LinkedID.GlobalCounter, dst)
            ' A search-key match is tried only for a source item that is still Unknown, has a
            ' search key and does not need a new one. It pairs only with a target item that is
            ' also Unknown, and both then count as unchanged.
            If dst Is Nothing AndAlso src.Disposition = Dispositions.Unknown AndAlso src.SearchKey IsNot Nothing AndAlso Not src.CreateSearchKey Then
                ' A new item whose copy is already in the target (same search key) is paired.
                If dstState.ItemsBySearchKey.TryGetValue(src.SearchKey, dst) AndAlso dst.Disposition = Dispositions.Unknown Then
                    src.Disposition = Dispositions.NoChanges
                    dst.Disposition = Dispositions.NoChanges
                Else
                    dst = Nothing
                End If
            End If
            ' Every paired target item is remembered, so the second loop handles only target items
            ' that have no source partner.
            If dst IsNot Nothing Then linkedDst.Add(dst.ItemID.GlobalCounter)
            Dim action As MessageTrackingItem.ItemActions
            Select Case src.Disposition
                Case Dispositions.Unknown, Dispositions.[New]
                    action = If(rights.AllowTargetCreate, MessageTrackingItem.ItemActions.CopySourceToTarget, MessageTrackingItem.ItemActions.TargetCreateDeniedBySettings)
                Case Dispositions.Modified
                    If dst Is Nothing Then
                        action = If(rights.AllowTargetCreate, MessageTrackingItem.ItemActions.CopySourceToTarget, MessageTrackingItem.ItemActions.TargetCreateDeniedBySettings)
                    ElseIf dst.Disposition = Dispositions.Modified AndAlso dst.Modified.Add(_timeDriftDst) > src.Modified Then
                        action = If(rights.AllowSourceModify, MessageTrackingItem.ItemActions.UpdateSourceItem, MessageTrackingItem.ItemActions.SourceUpdateDeniedBySettings)
                    Else
                        action = If(rights.AllowTargetModify, MessageTrackingItem.ItemActions.UpdateTargetItem, MessageTrackingItem.ItemActions.TargetUpdateDeniedBySettings)
                    End If
                Case Dispositions.Deleted
                    ' A source deletion whose target partner is missing or also deleted needs no
                    ' work on either side.
                    If dst Is Nothing OrElse dst.Disposition = Dispositions.Deleted Then
                        action = MessageTrackingItem.ItemActions.SourceAndTargetBothDeleted
                    Else
                        action = If(rights.AllowTargetDelete, MessageTrackingItem.ItemActions.DeleteTargetItem, MessageTrackingItem.ItemActions.LogSourceItemDeleted)
                    End If
                Case Dispositions.SkipDueToPreviousError
                    action = MessageTrackingItem.ItemActions.SkipDueToPreviousError
                Case Else
                    ' Any other source disposition, such as unchanged, lets a change or deletion
                    ' on the paired target item flow back to the source.
                    If dst IsNot Nothing AndAlso dst.Disposition = Dispositions.Modified Then
                        action = If(rights.AllowSourceModify, MessageTrackingItem.ItemActions.UpdateSourceItem, MessageTrackingItem.ItemActions.SourceUpdateDeniedBySettings)
                    ElseIf dst IsNot Nothing AndAlso dst.Disposition = Dispositions.Deleted Then
                        action = If(rights.AllowSourceDelete, MessageTrackingItem.ItemActions.DeleteSourceItem, MessageTrackingItem.ItemActions.LogTargetItemDeleted)
                    Else
                        action = MessageTrackingItem.ItemActions.NoChanges
                    End If
            End Select
            queued += QueueItem(cItem, src, dst, action, closure.ObjectIdByKey)
            _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceItemsAnalyzed)
        Next
        ' The Where filter skips target items already paired above. Those left have no source
        ' partner, so a new, unknown or modified one is copied to the source when rights allow.
        For Each dst In dstState.ItemsById.Values.Where(Function(__) Not linkedDst.Contains(__.ItemID.GlobalCounter))
            _numCounters.IncrementCounter(MapiSyncInt32Counters.TotalEnumeratedTargetItems)
            Dim action As MessageTrackingItem.ItemActions
            Select Case dst.Disposition
                Case Dispositions.Unknown, Dispositions.[New], Dispositions.Modified
                    action = If(rights.AllowSourceCreate, MessageTrackingItem.ItemActions.CopyTargetToSource, MessageTrackingItem.ItemActions.SourceCreateDeniedBySettings)
                Case Dispositions.SkipDueToPreviousError
                    action = MessageTrackingItem.ItemActions.SkipDueToPreviousError
                Case Else
                    ' Deleted in the target with no source item left, or unchanged.
                    action = If(dst.Disposition = Dispositions.Deleted, MessageTrackingItem.ItemActions.SourceAndTargetBothDeleted, MessageTrackingItem.ItemActions.NoChanges)
            End Select
            queued += QueueItem(cItem, Nothing, dst, action, closure.ObjectIdByKey)
            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetItemsAnalyzed)
        Next
        ' Item lanes are started and signalled only when this folder queued real work. The
        ' in-progress figure is the number of queued actions.
        If queued > 0 Then
            _currentFolderPair.Stats.Stat(cItem.Path).ItemCounters.SetCounter(FolderStatistics.ItemStats.ItemsInProgress, queued)
            _itemProcessorEvent.Set()
            _threadLanesItemProcessor.Start()
        End If
    End Sub

    ''' <summary>
    ''' Builds the tracking record of one item pair. Actions with work go to MessageQueue (returns
    ''' 1); the others are recorded as completed at once (returns 0). A deleted item keeps the key
    ''' of its previous tracking record (objIDs), by which its finished delete removes that record.
    ''' </summary>
    Private Function QueueItem(cItem As ContentsProcessingItem, src As ItemInfo, dst As ItemInfo, action As MessageTrackingItem.ItemActions, objIDs As Dictionary(Of PR_SOURCE_KEY, Guid)) As Integer
        Dim item As New MessageTrackingItem With {.Action = action, .FolderPath = cItem.Path,
            .srcParent = cItem.srcFolder, .dstParent = cItem.dstFolder}
        Dim objID As Guid
        ' Source is read before target, so when both exist the target's subject and class are
        ' kept. The object ID comes from whichever side is deleted.
        For Each info In {src, dst}
            If info Is Nothing Then Continue For
            If info.Disposition = Dispositions.Deleted Then objIDs.TryGetValue(info.ItemID, objID)
            item.Subject = info.Subject
            item.MsgClass = info.MsgClass
        Next
        If src IsNot Nothing Then
            item.srcItem = src.ItemID : item.srcSearchKey = src.SearchKey : item.srcSearchKeyDuped = src.CreateSearchKey
            item.srcItemSize = src.ItemSize : item.srcModified = src.Modified
        End If
        If dst IsNot Nothing Then
            item.dstItem = dst.ItemID : item.dstSearchKey = dst.SearchKey : item.dstSearchKeyDuped = dst.CreateSearchKey
            item.dstItemSize = dst.ItemSize : item.dstModified = dst.Modified
        End If
        Select Case action
            ' Only these six actions enter the processing table. Each raises the item queue count
            ' that the monitor waits on, and the total that the stall check compares.
            Case MessageTrackingItem.ItemActions.CopySourceToTarget, MessageTrackingItem.ItemActions.CopyTargetToSource,
                 MessageTrackingItem.ItemActions.UpdateSourceItem, MessageTrackingItem.ItemActions.UpdateTargetItem,
                 MessageTrackingItem.ItemActions.DeleteSourceItem, MessageTrackingItem.ItemActions.DeleteTargetItem
                item.State = MessageTrackingItem.WorkStates.Unstarted
                _ostProcessingTableMessages.AddOrUpdate(item, objID, False)
                Interlocked.Increment(_itemProcessQueueCount)
                _numCounters.IncrementCounter(MapiSyncInt32Counters.TotalItemsToProcess)
                Return 1
            ' When both sides are deleted, no record is written and nothing is queued.
            Case MessageTrackingItem.ItemActions.SourceAndTargetBothDeleted
                Return 0
            Case Else
                ' Actions that need no work are written straight to the tracking table as
                ' completed, counted as unchanged or else as skipped.
                item.State = MessageTrackingItem.WorkStates.Completed
                _ostTrackingTableMessages.AddOrUpdate(item, objID, False)
                If action = MessageTrackingItem.ItemActions.NoChanges Then
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsNoChanges)
                Else
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsSkipped)
                End If
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Carries out one item action. A copy ends Completing (the completion processor confirms it
    ''' in the receiving folder); an update replaces the receiving item by a new copy; a delete
    ''' ends Completed. Copied bytes are reported to the service's data budget. A copy that could
    ''' not be confirmed (HasError) is left as it is, so that the item lane retires it.
    ''' </summary>
    Private Sub ProcessItem(item As MessageTrackingItem)
        ' An item whose copy could not be confirmed returns unchanged here.
        If item.State = MessageTrackingItem.WorkStates.HasError Then Return
        ' An empty parent key leaves that side's folder as Nothing, so only actions that need the
        ' other side can work.
        Dim src = If(item.srcParent.IsEmpty, Nothing, _folderCacheSource.Folder(item.srcParent))
        Dim dst = If(item.dstParent.IsEmpty, Nothing, _folderCacheTarget.Folder(item.dstParent))
        item.State = MessageTrackingItem.WorkStates.Processing
        _numCounters.IncrementCounter(MapiSyncInt32Counters.MapiItemActions)
        Try
            ' The task's item filter for the side copied from: the item, as a MapiItem with the
            ' properties that SetupContentFilter mapped, goes through the filter script in this
            ' lane's runspace. A script that sets its Skip rejects it: recorded as skipped, not copied.
            Dim toTarget = item.Action = MessageTrackingItem.ItemActions.CopySourceToTarget OrElse item.Action = MessageTrackingItem.ItemActions.UpdateTargetItem
            Dim filter = If(toTarget, _task.SourceItemFilter, _task.TargetItemFilter)
            ' Only copy and update actions are filtered, and only when the filter has a script and
            ' accepts the item's folder path. Deletes never pass through the filter.
            If (toTarget OrElse item.Action = MessageTrackingItem.ItemActions.CopyTargetToSource OrElse item.Action = MessageTrackingItem.ItemActions.UpdateSourceItem) AndAlso
                    Not String.IsNullOrWhiteSpace(filter?.FilterScript) AndAlso filter.CheckFolder(item.FormattedFolderPath) Then
                Using msg = If(toTarget, src.ItemFromID(item.srcItem, Flags.ContainerOpenEntryFlags.BestAccess), dst.ItemFromID(item.dstItem, Flags.ContainerOpenEntryFlags.BestAccess))
                    Dim candidate As New MapiItem(item, msg, If(toTarget, _srcItemProps, _dstItemProps), If(toTarget, _srcRecipProps, _dstRecipProps),
                                                  If(toTarget, _srcAttachProps, _dstAttachProps), CType(filter.AttachmentDataConversion, MapiItem.AttachConvert))
                    ' Clearing the commands stops earlier items' pipelines from building up on
                    ' this runspace.
                    _ps.Commands.Clear()
                    _ps.AddCommand("ForEach-Object").AddParameter("Process", Global.System.Management.Automation.ScriptBlock.Create(filter.FilterScript)).Invoke({candidate})
                    If CBool(candidate.Properties("Skip").Value) Then
                        item.Action = MessageTrackingItem.ItemActions.SkippedDueToFilter
                        item.State = MessageTrackingItem.WorkStates.Completed
                        Return
                    End If
                End Using
            End If
            Select Case item.Action
                Case MessageTrackingItem.ItemActions.UpdateTargetItem, MessageTrackingItem.ItemActions.CopySourceToTarget
                    ' An update deletes the receiving item and then copies afresh. The action is
                    ' rewritten to a plain copy, so the completion step confirms it the same way
                    ' as a new copy.
                    If item.Action = MessageTrackingItem.ItemActions.UpdateTargetItem Then
                        dst.DeleteItem(item.dstItem, Flags.DeleteMsgFlags.None)
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsUpdatedSourceToTarget)
                        _floatCounters.IncrementCounter(MapiSyncFloatCounters.KBUpdatedSourceToTarget, item.srcItemSize / 1024)
                        item.Action = MessageTrackingItem.ItemActions.CopySourceToTarget
                    Else
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopiedSourceToTarget)
                        _floatCounters.IncrementCounter(MapiSyncFloatCounters.KBCopiedSourceToTarget, item.srcItemSize / 1024)
                    End If
                    src.CopyItems(item.srcItem, dst)
                    ' Math.Max keeps a negative size from reaching the unsigned conversion, e.g.
                    ' -1 is reported as 0.
                    _serviceRPC.IncrementDataProcessed(CULng(Math.Max(item.srcItemSize, 0)))
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopied)
                    item.State = MessageTrackingItem.WorkStates.Completing
                Case MessageTrackingItem.ItemActions.UpdateSourceItem, MessageTrackingItem.ItemActions.CopyTargetToSource
                    If item.Action = MessageTrackingItem.ItemActions.UpdateSourceItem Then
                        src.DeleteItem(item.srcItem, Flags.DeleteMsgFlags.None)
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsUpdatedTargetToSource)
                        _floatCounters.IncrementCounter(MapiSyncFloatCounters.KBUpdatedTargetToSource, item.dstItemSize / 1024)
                        item.Action = MessageTrackingItem.ItemActions.CopyTargetToSource
                    Else
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopiedTargetToSource)
                        _floatCounters.IncrementCounter(MapiSyncFloatCounters.KBCopiedTargetToSource, item.dstItemSize / 1024)
                    End If
                    dst.CopyItems(item.dstItem, src)
                    _serviceRPC.IncrementDataProcessed(CULng(Math.Max(item.dstItemSize, 0)))
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopied)
                    item.State = MessageTrackingItem.WorkStates.Completing
                Case MessageTrackingItem.ItemActions.DeleteTargetItem
                    dst.DeleteItem(item.dstItem, Flags.DeleteMsgFlags.None)
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsDeletedInTarget)
                    _floatCounters.IncrementCounter(MapiSyncFloatCounters.KBDeletedInTarget, item.dstItemSize / 1024)
                    item.State = MessageTrackingItem.WorkStates.Completed
                Case MessageTrackingItem.ItemActions.DeleteSourceItem
                    src.DeleteItem(item.srcItem, Flags.DeleteMsgFlags.None)
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsDeletedInSource)
                    _floatCounters.IncrementCounter(MapiSyncFloatCounters.KBDeletedInSource, item.srcItemSize / 1024)
                    item.State = MessageTrackingItem.WorkStates.Completed
                Case Else
                    item.State = MessageTrackingItem.WorkStates.Completed
            End Select
        Catch ex As MapiException When ex.Error <> Enums.Mapi_Error.OBJECT_UNREGISTERED AndAlso ex.Error <> Enums.Mapi_Error.UNKNOWN_DEVICE AndAlso ex.Error <> Enums.Mapi_Error.CONNECTION_TERMINATED
            item.RetryCount += 1S
            item.State = If(item.RetryCount >= 3, MessageTrackingItem.WorkStates.CopyErrorNoRetry, MessageTrackingItem.WorkStates.Requeued)
            FailedItemsLogger.Log(TraceEventType.Warning, EventSources.Mapi, $"{item.Action} of '{item.Subject}' in {item.FormattedFolderPath} failed ({item.RetryCount}): {ex.Message}", -1, False)
        End Try
    End Sub

    ''' <summary>
    ''' Confirms a copy by finding the item with the original's search key in the receiving folder.
    ''' A copy not found within five minutes of its last state change is marked as an error.
    ''' </summary>
    Private Sub FindCopiedItem(item As MessageTrackingItem, side As Environment)
        Dim cache = If(side = Environment.Target, _folderCacheTarget, _folderCacheSource)
        ' The receiving side is searched for the original item's search key: the source key when
        ' confirming a copy into the target, and the target key when confirming one into the
        ' source.
        Dim searchKey = If(side = Environment.Target, item.srcSearchKey, item.dstSearchKey)
        Dim folder = cache.Folder(If(side = Environment.Target, item.dstParent, item.srcParent))
        Using tbl = folder.GetTable(Of TableRow)(FolderTableTypes.Contents, {Tags.PR_ENTRYID, Tags.PR_SEARCH_KEY, Tags.PR_LAST_MODIFICATION_TIME})
            For Each row In tbl.IterateRows()
                ' Search keys are compared byte by byte. With no search key stored nothing can
                ' match, so such a copy can only end through the timeout below.
                If searchKey IsNot Nothing AndAlso row.HasProp(PropertyTags.PR_SEARCH_KEY) AndAlso ByteArrayEqualityComparer.Equal(row.BinaryProp(PropertyTags.PR_SEARCH_KEY), searchKey) Then
                    If side = Environment.Target Then
                        ' On a match the tracking record takes the copy's entry ID and
                        ' modification time, so later runs link to the copy.
                        item.dstItem = row.EntryID.AsSourceKey
                        item.dstModified = row.LastModificationTime
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopiedVerifiedSourceToTarget)
                    Else
                        item.srcItem = row.EntryID.AsSourceKey
                        item.srcModified = row.LastModificationTime
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemsCopiedVerifiedTargetToSource)
                    End If
                    item.State = MessageTrackingItem.WorkStates.Completed
                    Return
                End If
            Next
        End Using
        ' An unconfirmed copy keeps its state and is checked again later. For example, a last
        ' change at 10:00 checked at 10:04 is retried, while at 10:06 it is marked as an error and
        ' counted as a failure.
        If Now.Subtract(item.LastStateChange).TotalMinutes > 5 Then
            item.State = MessageTrackingItem.WorkStates.HasError
            _numCounters.IncrementCounter(MapiSyncInt32Counters.ItemActionFailures)
            FailedItemsLogger.Log(TraceEventType.Warning, EventSources.Main, $"The copy of '{item.Subject}' in {item.FormattedFolderPath} could not be confirmed.", -1, False)
        End If
    End Sub

#End Region

#Region "Statistics logs"

    Private Function CounterSummary() As String
        ' This one summary line is shared by the periodic progress log and the end-of-run header.
        Return $"folders analysed {_numCounters.Counter(MapiSyncInt32Counters.SourceFoldersAnalyzed)}/{_numCounters.Counter(MapiSyncInt32Counters.TargetFoldersAnalyzed)} (source/target), " &
               $"items to process {_numCounters.Counter(MapiSyncInt32Counters.TotalItemsToProcess)}, processed {_numCounters.Counter(MapiSyncInt32Counters.ItemsProcessed)}, " &
               $"completed {_numCounters.Counter(MapiSyncInt32Counters.ItemsCompleted)}, unchanged {_numCounters.Counter(MapiSyncInt32Counters.ItemsNoChanges)}, " &
               $"skipped {_numCounters.Counter(MapiSyncInt32Counters.ItemsSkipped)}, failures {_numCounters.Counter(MapiSyncInt32Counters.ItemActionFailures)}"
    End Function

    Private Sub LogPeriodicProgressionStats()
        ' The four queue counts shown are the same ones the monitor adds up to decide when the run
        ' is over.
        Logger.Log(TraceEventType.Information, EventSources.Main, $"Progress: {CounterSummary()}; queues: folders {_folderProcessQueueCount}, contents {_contentsProcessQueueCount}, items {_itemProcessQueueCount}, calendar fixes {_calendarFixQueueCount}.", -1, False)
    End Sub

    ''' <summary>
    ''' The statistics of one starting folder pair at the end of a run; the header is written with
    ''' the first pair only (append False).
    ''' </summary>
    Private Sub WriteStatLog(pair As FolderSyncPair, append As Boolean, endTime As Date)
        ' The run duration is measured from _startTime to the end time passed in by the monitor.
        If Not append Then
            Logger.Log(TraceEventType.Information, EventSources.Main, $"Sync run ended {endTime:s} after {endTime.Subtract(_startTime)}: {CounterSummary()}.", -1, False)
        End If
        Logger.Log(TraceEventType.Information, EventSources.Main, $"  {pair.SourceFolderPath} -> {pair.TargetFolderPath}", -1, False)
        ' One line is written for each folder path that has statistics under this starting pair.
        For Each path In pair.Stats.FolderPaths
            Dim c = pair.Stats.Stat(path).ItemCounters
            Logger.Log(TraceEventType.Information, EventSources.Main, $"    {path}: source items {c.Counter(FolderStatistics.ItemStats.ItemsSourceFolder)}, target items {c.Counter(FolderStatistics.ItemStats.ItemsTargetFolder)}, " &
                       $"in progress {c.Counter(FolderStatistics.ItemStats.ItemsInProgress)}, errors or no retry {c.Counter(FolderStatistics.ItemStats.ItemsErrorOrNoRetry)}", -1, False)
        Next
    End Sub

#End Region

End Class

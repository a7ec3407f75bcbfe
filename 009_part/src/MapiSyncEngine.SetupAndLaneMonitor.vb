' Prepares the per-run state for one source-to-target store pair and tunes item processing while
' the sync runs. PrepareDBs writes a description file for the pair, honours a reset marker, purges
' stale queue stores, opens the long-lived tracking store and a per-task processing store,
' reconciles the pair's sync-state record, and empties the queue tables. GetFolderInfo builds a
' FolderInfo snapshot of a folder's identity and paths. ThreadLaneMonitor samples the item-action
' counter every two seconds and adds or removes item-processor lanes at most once a minute. The
' constructor needs an MTA thread, runs Init, marks the task aborted if Init fails, and otherwise
' starts the RPC listener and creates the processing events.
Imports Mapi.NET
Imports System.Runtime.InteropServices
Imports ExtensionsAndUtils
Imports System.Threading
Imports System.Data.NoSQL.ObjectStore
Imports System.IO

Partial Public Class MapiSyncEngine

#Region "Member Variables.."


    Private _contentsAnalyzerEvent As New ManualResetEventSlim(initialState:=False)
    Private _doCalendarFixes As New System.Collections.Generic.HashSet(Of PR_SOURCE_KEY)
    Private _dupedKeysCompleted As New System.Collections.Generic.HashSet(Of PR_SOURCE_KEY)
    Private ReadOnly _itemProcessorEvent As New ManualResetEventSlim(False)
    Private ReadOnly _itemCompletionEvent As New ManualResetEventSlim(False)
    Private ReadOnly _processingTableLocker As New Object
    Private ReadOnly _calendarProcessorEvent As New ManualResetEventSlim(initialState:=False)
    ''' <summary>
    ''' Property tags read from folders when folder updates are applied; the well-known variant
    ''' currently holds the same two tags.
    ''' </summary>
    Private _folderPropsForUpdates As IEnumerable(Of Tags) = New Tags() {Tags.PR_DISPLAY_NAME, Tags.PR_CONTAINER_CLASS}
    Private _folderPropsForWellknownUpdates As IEnumerable(Of Tags) = New Tags() {Tags.PR_DISPLAY_NAME, Tags.PR_CONTAINER_CLASS}

    ''' <summary>
    ''' Folder snapshots for each side, keyed by a Long, in concurrent dictionaries so worker
    ''' threads can share them.
    ''' </summary>
    Private _foldersSrc As New System.Collections.Concurrent.ConcurrentDictionary(Of Long, FolderInfo)
    Private _foldersDst As New System.Collections.Concurrent.ConcurrentDictionary(Of Long, FolderInfo)

    ''' <summary>
    ''' Folder mappings are held in both directions, so code that adds to one should keep the
    ''' reverse entry in the other consistent.
    ''' </summary>
    Private _folderMappingSrcToDst As New System.Collections.Concurrent.ConcurrentDictionary(Of PR_SOURCE_KEY, PR_SOURCE_KEY)
    Private _folderMappingDstToSrc As New System.Collections.Concurrent.ConcurrentDictionary(Of PR_SOURCE_KEY, PR_SOURCE_KEY)

    ''' <summary>
    ''' Per-Lockers flags and lock objects in plain Dictionaries, which are not thread-safe for
    ''' concurrent writes.
    ''' </summary>
    Private ReadOnly _waiters As New Dictionary(Of Lockers, Boolean)
    Private ReadOnly _lockers As New Dictionary(Of Lockers, Object)


#End Region
    Private _stats As New MapiSyncTask.FolderStatistics

#Region "Held properties for performance maintinence"
    Private _srcItemProps As New Dictionary(Of Tags, String)
    Private _srcRecipProps As New Dictionary(Of Tags, String)
    Private _srcAttachProps As New Dictionary(Of Tags, String)
    Private _dstItemProps As New Dictionary(Of Tags, String)
    Private _dstRecipProps As New Dictionary(Of Tags, String)
    Private _dstAttachProps As New Dictionary(Of Tags, String)
#End Region

    ''' <summary>
    ''' Order matters: the reset and cleanup passes delete files before the stores are opened, the
    ''' sync-state record is checked against the freshly opened tracking store, and the queue tables
    ''' are emptied last.
    ''' </summary>
    Private Sub PrepareDBs()
        Dim fileVer = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly.Location)
        If String.IsNullOrEmpty(fileVer.CompanyName) Then
            Throw New ApplicationException("The current process does not have a Company name defined in the file version info.")
        End If

        If String.IsNullOrEmpty(fileVer.ProductName) Then
            System.IO.Path.GetFileNameWithoutExtension(fileVer.FileName)
        End If

        Dim tasksFolder = Path.Combine(Settings.TaskQueuePath, "SyncTasks")

        If Not System.IO.Directory.Exists(tasksFolder) Then
            System.IO.Directory.CreateDirectory(tasksFolder)
        End If

        ' Create the trackers and the queues:
        ' tracker = container of folders and messages that have been processed 
        ' queues = collections of folders and messages that are being processed 
        Dim legacyHashname = $"{_sourceStore.RecordKey.ToString("L"c)}={_targetStore.RecordKey.ToString("L"c)}"

        Dim propData = New Text.StringBuilder
        propData.AppendLine($"SourceStoreID      = {_sourceStore.RecordKey.ToString("X"c)}")
        propData.AppendLine($"SourceStoreIDHash  = {_sourceStore.RecordKey.ToString("L"c)}")
        If _sourceStore.StoreType = Enums.StoreType.PublicFolders Then
            propData.AppendLine($"SourceStoreType    = PublicFolders")
        ElseIf _sourceStore.StoreType = Enums.StoreType.PST Then
            propData.AppendLine($"SourceStoreType    = PST")
            propData.AppendLine($"SourceStoreName    = {_sourceStore.DisplayName}")
            propData.AppendLine($"SourceStoreFile    = {_sourceMapiConnection.PstFile.FullName}")
        Else
            propData.AppendLine($"SourceStoreType    = Mailbox")
            propData.AppendLine($"SourceStoreName    = {_sourceStore.MailboxOwnerName}")
            propData.AppendLine($"SourceStoreX500    = {_sourceMapiConnection.MailboxX500}")
        End If
        propData.AppendLine($"SourceStoreServer  = {_sourceStore.ConnectedServerName}")
        propData.AppendLine($"SourceStoreEntryID = {_sourceStore.EntryID.ToString}")
        propData.AppendLine($"TargetStoreID      = {_targetStore.RecordKey.ToString("X"c)}")
        propData.AppendLine($"TargetStoreIDHash  = {_targetStore.RecordKey.ToString("L"c)}")
        If _targetStore.StoreType = Enums.StoreType.PublicFolders Then
            propData.AppendLine($"TargetStoreType    = PublicFolders")
        ElseIf _targetStore.StoreType = Enums.StoreType.PST Then
            propData.AppendLine($"TargetStoreType    = PST")
            propData.AppendLine($"TargetStoreName    = {_targetStore.DisplayName}")
            propData.AppendLine($"TargetStoreFile    = {_targetMapiConnection.PstFile.FullName}")
        Else
            propData.AppendLine($"TargetStoreType    = Mailbox")
            propData.AppendLine($"TargetStoreName    = {_targetStore.MailboxOwnerName}")
            propData.AppendLine($"TargetStoreX500    = {_targetMapiConnection.MailboxX500}")
        End If

        propData.AppendLine($"TargetStoreServer  = {_targetStore.ConnectedServerName}")
        propData.AppendLine($"TargetStoreEntryID = {_targetStore.EntryID.ToString}")

        ' Overwritten on each run, so it always describes the stores of the latest run.
        System.IO.File.WriteAllText(System.IO.Path.Combine(tasksFolder, $"{legacyHashname}.!props.txt"), propData.ToString)

        Dim forceNewSet = False

        'a reset marker file forces a new sync record and removes the existing database files
        If System.IO.File.Exists(System.IO.Path.Combine(tasksFolder, $"{legacyHashname}.!reset.txt")) Then
            forceNewSet = True
            System.IO.File.Delete(System.IO.Path.Combine(tasksFolder, $"{legacyHashname}.!reset.txt"))
            For Each tFile In Directory.EnumerateFiles(tasksFolder, $"{legacyHashname}*").Where(Function(__) __.EndsWith(".obs", StringComparison.OrdinalIgnoreCase) OrElse
                                                                                    __.EndsWith("-wal", StringComparison.OrdinalIgnoreCase) OrElse
                                                                                    __.EndsWith("-shm", StringComparison.OrdinalIgnoreCase))
                Try
                    File.Delete(tFile)
                Catch ex As Exception

                End Try
            Next
        End If

        ' With a cleanup age of 7 days, a queue store last written 8 days ago is at or before the
        ' cutoff and is removed along with every file whose name starts with its name.
        Dim queueRetentionCutoffDate = Today.AddDays(-Settings.ProcessingQueueCleanupAgeDays)

        ' The pattern matches queue stores of any task ID for this pair; this run's own queue
        ' store is opened only after the sweep.
        For Each work In New System.IO.DirectoryInfo(tasksFolder).GetFiles($"{legacyHashname}.*.queue.obs")
            If work.LastWriteTime <= queueRetentionCutoffDate Then
                For Each relFile In System.IO.Directory.GetFiles(tasksFolder, $"{work.Name}*")
                    Try
                        System.IO.File.Delete(relFile)
                    Catch ex As Exception

                    End Try
                Next
            End If
        Next


        ' The tracking store name has no task ID, so it persists across runs of the pair, while
        ' the processing store name includes the task ID, giving each task its own queue file.
        _ostTracking = New ObjectStore($"{legacyHashname}.tracking", tasksFolder, Nothing)
        _ostTrackingTableFolders = _ostTracking.CreateTable(Of FolderTrackingItem)("Folders", FolderTrackingItem.Descriptor)
        _ostTrackingTableMessages = _ostTracking.CreateTable(Of MessageTrackingItem)("Messages", MessageTrackingItem.Descriptor)

        _ostProcessing = New ObjectStore($"{legacyHashname}.{_taskID.ToString("N")}.queue", tasksFolder, Nothing)
        _ostProcessingTableFolders = _ostProcessing.CreateTable(Of FolderTrackingItem)("FolderQueue", FolderTrackingItem.Descriptor)
        _ostProcessingTableMessages = _ostProcessing.CreateTable(Of MessageTrackingItem)("MessageQueue", MessageTrackingItem.Descriptor)
        _ostProcessingTableCalendarResets = _ostProcessing.CreateTable(Of MessageTrackingItem)("CalendarResetQueue", MessageTrackingItem.Descriptor)
        _ostProcessingTableContents = _ostProcessing.CreateTable(Of ContentsProcessingItem)("ContentsQueue", ContentsProcessingItem.Descriptor)

        ' The sync-state record is looked up by the source store and the target's record key as a
        ' Guid.
        Dim syncMBX = Me.SyncState(_sourceStore, _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid)
        ' The pair's previous run ended when its record has an end time after its start.
        _sourceMapiConnection.PreviousSyncStatus = If(syncMBX Is Nothing, MapiConnection.SyncStates.Unknown,
            If(syncMBX.LastSyncEndUTC >= syncMBX.LastSyncStartUTC, MapiConnection.SyncStates.Complete, MapiConnection.SyncStates.Incomplete))
        _targetMapiConnection.PreviousSyncStatus = _sourceMapiConnection.PreviousSyncStatus

        ' A fresh record stores the tracking store's name and identity hash so later runs can
        ' confirm they opened the same database file.
        If syncMBX Is Nothing OrElse forceNewSet Then
            syncMBX = New MailboxSyncInfo With {
                .DestinationMailboxID = _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid,
                .LastDestinationMailboxName = _targetStore.TextProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME),
                .LastSourceMailboxName = _sourceStore.TextProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME),
                .LastSyncStartUTC = Date.UtcNow,
                .LastSyncEndUTC = Nothing,
                .SourceMailboxID = _sourceStore.Prop(Tags.PR_RECORD_KEY).AsGuid,
                .SyncHost = My.Computer.Name,
                .SyncRecordCreationDateUTC = Date.UtcNow,
                .TrackingDBName = _ostTracking.StoreName,
                .DBIdentityHash = _ostTracking.IdentityHash
            }
            Me.SyncState(_sourceStore, _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid) = syncMBX
        Else
            ' On the same host the end time is cleared, so a run that stops before setting it
            ' reads as Incomplete next time.
            If syncMBX.SyncHost.Equals(My.Computer.Name, StringComparison.OrdinalIgnoreCase) Then
                If _ostTracking.IdentityHash = syncMBX.DBIdentityHash Then
                    syncMBX.LastSyncStartUTC = Date.UtcNow
                    syncMBX.LastSyncEndUTC = Nothing
                    syncMBX.LastDestinationMailboxName = _targetStore.TextProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME)
                    syncMBX.LastSourceMailboxName = _sourceStore.TextProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME)
                    Me.SyncState(_sourceStore, _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid) = syncMBX
                Else
                    ' A hash mismatch means the tracking file on disk is not the one the record
                    ' was created with, so setup stops rather than syncing against the wrong
                    ' history.
                    Throw New ApplicationException("The tracking database file does not match the version info recorded on the mailbox.")
                End If
            Else
                ' On a different host the record is taken over by this machine, provided the
                ' tracking store's hash still matches.
                If _ostTracking.IdentityHash = syncMBX.DBIdentityHash Then
                    syncMBX.LastSyncStartUTC = Date.UtcNow
                    syncMBX.LastDestinationMailboxName = _targetStore.TextProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME)
                    syncMBX.LastSourceMailboxName = _sourceStore.TextProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME)
                    syncMBX.SyncHost = My.Computer.Name
                    Me.SyncState(_sourceStore, _targetStore.Prop(Tags.PR_RECORD_KEY).AsGuid) = syncMBX
                Else
                    Throw New ApplicationException("The tracking database does not match the version info recorded on the mailbox .")
                End If
            End If


        End If


        ' The queues are emptied on every run, so a queue store that survived the cleanup still
        ' starts with no pending work.
        _ostProcessingTableMessages.Clear()
        _ostProcessingTableCalendarResets.Clear()
        _ostProcessingTableContents.Clear()
        _ostProcessingTableFolders.Clear()


    End Sub

    ''' <summary>
    ''' Takes identity, parent and modification time from the folder itself; parent paths are left
    ''' as empty strings here.
    ''' </summary>
    Private Shared Function GetFolderInfo(Folder As Mapi.NET.Folder) As FolderInfo
        Dim foInfo As New FolderInfo
        foInfo.FolderID = Folder.EntryID.AsSourceKey
        foInfo.Modified = Folder.LastModificationTime
        foInfo.ParentID = Folder.EntryIDProp(TagTypes.EntryIDs.PR_PARENT_ENTRYID).AsSourceKey
        foInfo.Path = Folder.DisplayName
        If Folder.IsWellKnownFolder Then
            ' A well-known folder gets a path in the form {Type:Name}, for example "{X:Y}" when
            ' its type name is X and its display name is Y.
            foInfo.WKPath = $"{{{Folder.WellKnownType.ToString}:{Folder.DisplayName}}}"
        Else
            foInfo.WKPath = Folder.DisplayName
        End If

        foInfo.RootPath = Folder.FullPath
        foInfo.RootWKPath = Folder.FullPath(, FolderPathToken.TokenStyle.NamesOnly)
        foInfo.WellKnown = Folder.Store.IsWellKnownFolderID(Folder.EntryID)
        foInfo.ParentPath = ""
        foInfo.ParentWKPath = ""

        Return foInfo
    End Function

    ''' <summary>
    ''' Runs until exit or stop is requested, making at most one lane change per 60 seconds.
    ''' </summary>
    Private Sub ThreadLaneMonitor()
        'adjusts thread lanes
        Dim lastCount As Long
        ' A 15-slot ring buffer of per-second action rates; at one slot per 2-second tick it spans
        ' about 30 seconds.
        Dim lastActions(14) As Long
        Dim lastAdjust As Date = Now
        Dim actionBufferLoc As Integer
        Do Until _exiting OrElse _stopRequested
            ' The counter delta over one tick is halved to get actions per second, so a rise from
            ' 1000 to 1040 stores 20. Because lastCount starts at 0, the first sample counts every
            ' action since start and raises the average until that slot is overwritten.
            lastActions(actionBufferLoc) =
                CLng((_numCounters.Counter(ProgressAndPerformanceManger.MapiSyncInt32Counters.MapiItemActions) - lastCount) / 2)
            Dim avgActions = lastActions.Average
            lastCount = _numCounters.Counter(ProgressAndPerformanceManger.MapiSyncInt32Counters.MapiItemActions)

            ' A lane is added when the last change was over 60 s ago, the lanes are below their
            ' maximum, items are active, and the average rate is positive but below the active
            ' lane count. The 30-second byte-rate average must also stay under lanes × 1024 × the
            ' threshold setting; with 4 lanes and a threshold of 50 that limit is 204,800, so an
            ' average of 3 actions/s at 100,000 adds a fifth lane.
            If (Date.Now.Subtract(lastAdjust).TotalSeconds > 60 _
                    AndAlso _threadLanesItemProcessor.ActiveLaneCount < _threadLanesItemProcessor.MaximumLaneCount _
                    AndAlso _numCounters.Counter(ProgressAndPerformanceManger.MapiSyncInt32Counters.MapiActive) _
                    AndAlso avgActions > 0 _
                    AndAlso avgActions < _threadLanesItemProcessor.ActiveLaneCount _
                    AndAlso _floatCounters.Counter(ProgressAndPerformanceManger.MapiSyncFloatCounters.MapiBPSTotal30sAvg) < (_threadLanesItemProcessor.ActiveLaneCount * 1024 * Settings(ServiceSettings.SyncServiceSettings.SettingNames.BPSToLaneAddThreshHold))) Then
                If Settings.SyncTaskLoggingLevel > 1 Then
                    Logger.Log(TraceEventType.Information, EventSources.Main, $"Increasing item processing thread lanes to {_threadLanesItemProcessor.ActiveLaneCount + 1} for content sync operations.")
                End If
                _threadLanesItemProcessor.IncreaseLanes()
                lastAdjust = Date.Now
            ElseIf Date.Now.Subtract(lastAdjust).TotalSeconds > 60 AndAlso _numCounters.Counter(ProgressAndPerformanceManger.MapiSyncInt32Counters.MapiActive) _
                    AndAlso avgActions > _threadLanesItemProcessor.MinimumLaneCount _
                    AndAlso _floatCounters.Counter(ProgressAndPerformanceManger.MapiSyncFloatCounters.MapiBPSTotal30sAvg) > (_threadLanesItemProcessor.MinimumLaneCount * 1024 * Settings(ServiceSettings.SyncServiceSettings.SettingNames.BPSToLaneAddThreshHold)) _
                    AndAlso _threadLanesItemProcessor.ActiveLaneCount > _threadLanesItemProcessor.MinimumLaneCount Then
                _threadLanesItemProcessor.DecreaseLanes()
                If Settings.SyncTaskLoggingLevel > 2 Then
                    Logger.Log(TraceEventType.Information, EventSources.Main, $"Decreased item processing thread lanes to {_threadLanesItemProcessor.ActiveLaneCount} for content sync operations.")
                End If
                lastAdjust = Date.Now

            End If
            ' The 2-second sleep is the interval that the division by 2 above assumes.
            Thread.Sleep(2000)
            actionBufferLoc += 1
            ' Wraps the ring buffer index after its fifteenth slot.
            If actionBufferLoc = 15 Then actionBufferLoc = 0
        Loop
    End Sub


    ''' <summary>
    ''' Throws NotSupportedException on a non-MTA thread before any task state is stored.
    ''' </summary>
    Public Sub New(task As MapiSyncTask.SyncTask, taskID As Guid)
        MyBase.New()
        Mapi.NET.Utils.Utils.Initialize(False)
        If Thread.CurrentThread.GetApartmentState <> ApartmentState.MTA Then
            Throw New NotSupportedException($"The MapiSyncEngine requires the use of a MTA thread.  The current thread type is: {Thread.CurrentThread.GetApartmentState.ToString}")
        End If
        _task = task
        _taskID = taskID
        ' When Init fails, the task is recorded as aborted in the shared task-queue store before
        ' the exception is thrown, so the task is not left looking like it is still running.
        If Not Me.Init(task) Then
            Dim license = New Almevan.Dmett("Ellerix", "SuperExMerge").GetCurrentLicense
            Dim fall As ObjectStore
            Dim fallTask As ObjectTable(Of MapiSyncTask.ServiceTaskItem)
            Dim workTask As ObjectTable(Of MapiSyncTask.ServiceTaskItem)
            Dim tsk As MapiSyncTask.ServiceTaskItem
            Try
                ' Any failure to open the shared task-queue store is reported as a
                ' LicenseException.
                fall = New ObjectStore("TaskQueue", Settings.TaskQueuePath, Nothing)
            Catch ex As Exception
                Throw New System.ComponentModel.LicenseException(Nothing, Nothing, "Unable to initialize the task queue.  The installed license does not match the license used by the task engine.")
            End Try

            fallTask = fall.CreateTable(Of MapiSyncTask.ServiceTaskItem)(Settings.TaskQueueTableName, MapiSyncTask.ServiceTaskItem.Descriptor)
            workTask = fall.CreateTable(Of MapiSyncTask.ServiceTaskItem)(Settings.TaskWorkingTableName, MapiSyncTask.ServiceTaskItem.Descriptor)
            ' The working table is checked first and the queued table second; the updated entry is
            ' always written to the working table.
            tsk = workTask(_taskID)
            If tsk Is Nothing Then
                tsk = fallTask(_taskID)
            End If
            tsk.State = MapiSyncTask.ServiceTaskItem.WorkStatus.aborted_by_user
            workTask.AddOrUpdate(_taskID, tsk)
            If Not fallTask Is Nothing Then fallTask.Dispose()
            If Not workTask Is Nothing Then workTask.Dispose()
            If Not fall Is Nothing Then fall.Dispose()
            Throw New ApplicationException("Sync engine failed initialization")
        End If
        _rpc = New HttpRPC.HttpRpc(rootFolder:="")
        ' The port is published as a process environment variable, which child processes started
        ' afterwards inherit.
        System.Environment.SetEnvironmentVariable("HttpRPCPort", CStr(_rpc.Port))
        _rpc.Start()
        ' All three processing events start unsignalled, so waiters block until the processing
        ' stages signal them.
        _folderProcessingEvent = New ManualResetEvent(initialState:=False)
        _contentsProcessingEvent = New ManualResetEvent(initialState:=False)
        _itemsProcessingEvent = New ManualResetEvent(initialState:=False)
    End Sub


End Class

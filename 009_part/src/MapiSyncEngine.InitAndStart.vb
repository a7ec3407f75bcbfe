' Prepares and launches one MAPI synchronization run for a SyncTask. Init marks the task InProcess
' in the shared task queue and resets the counters. It trims old .svclog files, creates the main
' and failed-items loggers and checks that the service answers over RPC. It then builds the lock
' objects, thread pools, thread lanes, content filters and the source and target MAPI connections,
' and starts the background completion and analyzer threads. Start later runs StartSync on its own
' background thread, and if StartSync throws it records the error and ends the sync as Failed.
' Init reads _taskID and _task, so both must already be set when it runs.
#Region "Imports"

Imports ProgressAndPerformanceManger
Imports Almevan
Imports System.Threading
Imports ExtensionsAndUtils
Imports System.Data.NoSQL.ObjectStore
Imports MapiSyncTask
Imports System.IO
Imports Mapi.NET
Imports Mapi.NET.IDsAndFlags
Imports System.Text.RegularExpressions
Imports ServiceSettings

#End Region

Public Partial Class MapiSyncEngine

#Region "Components"

#End Region


#Region "Properties"



#End Region


#Region "Initialization and Termination"

    ''' <summary>
    ''' Returns False only when the service RPC connection fails. Every other step runs
    ''' unconditionally, and an exception from any step propagates to the caller. The order matters:
    ''' the logger must exist before the log-trimming loops read Logger.LogPath. Both MAPI
    ''' connections and their options are set before the analyzer thread is started.
    ''' </summary>
    Private Function Init(task As SyncTask) As Boolean
        _modi = New Dmett("Ellerix", "SuperExMerge")
        _modi.GetCurrentLicense()

        ' Settings supplies every path, size and limit used below, so it must be created before
        ' the task queue is opened.
        Settings = New SyncServiceSettings()

        ' Both Using blocks close the queue table and store as soon as the task item has been
        ' updated, before any other work begins.
        Using tq As ObjectStore = New ObjectStore("TaskQueue", Settings.TaskQueuePath, Nothing)
            Using ot As ObjectTable(Of ServiceTaskItem) = tq.CreateTable(Settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                Dim ti As ServiceTaskItem

                ' Periodically, our main process (SuperExMerge.exe) will attempt to update the shared TaskQueueTable; so
                ' we are going to 1) update the status to InProcess w/ the Started date
                ti = ot(_taskID)
                ' The item looked up by _taskID is changed and then written back under the same
                ' key with SetItem. _taskName, copied here, later becomes a folder level in both
                ' log paths.
                ti.State = ServiceTaskItem.WorkStatus.InProcess
                ti.Started = Date.Now
                _taskName = ti.TaskName
                ot.SetItem(_taskID, ti)
            End Using
        End Using

        ' Each counter set is requested with True and then reset with InitializeCounters, so both
        ' the integer and float counters are initialized at the start of every run.
        _counterMgr = New CounterAndMessengerManager()
        _numCounters = _counterMgr.GetCounter(Of MapiSyncInt32Counters)(True)
        _numCounters.InitializeCounters()
        _floatCounters = _counterMgr.GetCounter(Of MapiSyncFloatCounters)(True)
        _floatCounters.InitializeCounters()

        ' *.svclog files don't get cleaned up when the files are in the process of being updated (IO Locks prevent
        ' a File.Delete of a locked file); so there may have been some files that failed to be cleaned up from the
        ' last time that this Task ran; so clean them up now from the last time.
        If Directory.Exists(Path.Combine(Settings.SyncLoggingPath, task.TaskTypeString)) Then
            ' The wildcard keeps names shaped like eight characters, a dash, four characters, a
            ' dash, then anything ending in .svclog. The test below skips any name containing
            ' "-to-" after its first character, which is how the engine's own src-to-dst logs are
            ' named. It also requires a backslash followed only by hex digits and dashes before
            ' .svclog. For example, 1a2b3c4d-5e6f-7a8b.svclog is deleted, while src-to-dst.svclog
            ' is kept.
            For Each fi As String In Directory.GetFiles(Path.Combine(Settings.SyncLoggingPath, task.TaskTypeString), "????????-????-*.svclog")
                If Path.GetFileName(fi).IndexOf("-to-") <= 0 AndAlso Text.RegularExpressions.Regex.IsMatch(fi, "\\[0-9a-f-]+\.svclog",
                                                                                    RegexOptions.IgnoreCase) Then
                    Try
                        ' A file still locked by a writer throws here and is left in place. The
                        ' empty Catch keeps one locked file from stopping the rest of the cleanup.
                        File.Delete(fi)
                    Catch
                    End Try
                End If
            Next
        End If

        ' The same cleanup is repeated on the root logging folder, not only on the task-type
        ' subfolder.
        If Directory.Exists(Settings.SyncLoggingPath) Then
            For Each fi As String In Directory.GetFiles(Settings.SyncLoggingPath, "????????-????-*.svclog")
                If Path.GetFileName(fi).IndexOf("-to-") <= 0 AndAlso Text.RegularExpressions.Regex.IsMatch(fi, "\\[0-9a-f-]+\.svclog",
                                                                                    RegexOptions.IgnoreCase) Then
                    Try
                        File.Delete(fi)
                    Catch
                    End Try
                End If
            Next
        End If


        ' The size limit is converted from megabytes to bytes, so 10 gives 10 * 1024 * 1024 =
        ' 10485760. The path is SyncLoggingPath\TaskTypeString\taskName\src-to-dst, keeping only
        ' the part before '@' of each LogFileName, so src@host and dst@host give src-to-dst. A
        ' Nothing task name becomes an empty segment, which Path.Combine skips.
        Me.Logger = New XmlEventLogger.EventLogger(Of EventSources)(Settings.SyncLogMaxSizeMB * 1024 * 1024,
                                          New FileInfo(Path.Combine(Settings.SyncLoggingPath, task.TaskTypeString, If(_taskName, ""),
                                                                    $"{task.Source.LogFileName.Split("@"c)(0)}-to-{task.Target.LogFileName.Split("@"c)(0)}")),
                                          New TraceListener() {})
        Me.Logger.Log(TraceEventType.Information, EventSources.Main,
                      $"Creating {task.TaskTypeString} synchronization engine with the following attributes:{vbCrLf}{task.ToString()}", -1, False)
        Me.Logger.Log(TraceEventType.Information, EventSources.Main, "Initializing synchronization engine...", -1, False)
        Me._startTime = Now

        ' Make sure the *.svclog/*.failedItems.svclog files don't consume too much directory space - make sure we remain under the
        ' MaxSyncLogsPerTask of *.svclog (non-failedItems log) files (removing the oldest log file).
        If Settings.MaxSyncLogsPerTask > 0 Then
            ' Each pass deletes at most one file, the oldest by LastWriteTime among the
            ' non-failedItems logs, and the count is read from disk again on every pass. With a
            ' limit of 3 and 5 such logs, two passes remove the two oldest. The name is
            ' lower-cased before the Like test, so failedItems logs are excluded whatever their
            ' case.
            Do While Logger.LogPath.GetFiles("*.svclog").Count(Function(__) Not __.Name.ToLower() Like "*.faileditems.svclog") > Settings.MaxSyncLogsPerTask
                Dim previouslyAttemptedDelete As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
                        removedFileInPreviousLoop As Integer
                removedFileInPreviousLoop = 0
                For Each fi As FileInfo In (From __ As FileInfo In Logger.LogPath.GetFiles("*.svclog")
                                           Where Not __.Name.ToLower() Like "*.faileditems.svclog"
                                           Order By __.LastWriteTime)
                    ' A file that fails to delete is skipped, and the next-oldest is tried. If
                    ' every candidate fails, removedFileInPreviousLoop stays 0 and the Do loop
                    ' exits instead of spinning on locked files.
                    If Not previouslyAttemptedDelete.Contains(fi.FullName) Then
                        Try
                            fi.Delete()
                            Logger.Log(TraceEventType.Information, EventSources.Main,
                                       $"MaxSyncLogsPerTask of {Settings.MaxSyncLogsPerTask} required the removal of the oldest log file of: {fi.Name}", -1, False)
                            removedFileInPreviousLoop += 1
                            Exit For
                        Catch ex As Exception
                            previouslyAttemptedDelete.Add(fi.FullName)
                            Logger.Log(TraceEventType.Information, EventSources.Main,
                                        $"Unable to delete the log file '{fi.Name}'.  {vbCrLf}Error: {ex.Message}", -1, False)
                        End Try
                    End If
                Next
                If removedFileInPreviousLoop = 0 Then
                    Exit Do
                End If
            Loop

            ' The failedItems logs are trimmed separately against the same MaxSyncLogsPerTask
            ' limit, one oldest file per pass. If no file could be deleted in a pass, the loop
            ' stops in the same way.
            Do While Logger.LogPath.GetFiles("*.failedItems.svclog").Length > Settings.MaxSyncLogsPerTask
                Dim previouslyAttemptedDelete As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), removedFilesInPreviousLoop As Integer
                removedFilesInPreviousLoop = 0
                For Each fi As FileInfo In (From __ As FileInfo In Logger.LogPath.GetFiles("*.failedItems.svclog") Order By __.LastWriteTime)
                    If Not previouslyAttemptedDelete.Contains(fi.FullName) Then
                        Try
                            fi.Delete()
                            Logger.Log(TraceEventType.Information, EventSources.Main,
                                       $"MaxSyncLogsPerTask of {Settings.MaxSyncLogsPerTask} required the removal of the oldest failedItems log file of: {fi.Name}", -1, False)
                            removedFilesInPreviousLoop += 1
                            Exit For
                        Catch ex As Exception
                            previouslyAttemptedDelete.Add(fi.FullName)
                            Logger.Log(TraceEventType.Information, EventSources.Main,
                                        $"Unable to delete the failedItems log file '{fi.Name}'.  {vbCrLf}Error: {ex.Message}", -1, False)
                        End Try
                    End If
                Next
                If removedFilesInPreviousLoop = 0 Then
                    Exit Do
                End If
            Loop
        End If

        ' The RPC link is checked before the failed-items logger, locks, pools and MAPI
        ' connections are created. A failed check therefore returns with none of them built and no
        ' worker thread started.
        Me._serviceRPC = New RpcToSvc(Me.Settings, Me.Logger)
        If Not Me._serviceRPC.ConnectToSvc() Then
            ' Before we start any processing - let's make sure that the SuperExMerge service is running/accessible (so
            ' that when/if we need to report updates to it, it will be able to receive them).  If there is a problem
            ' reaching the service then bail from starting this Sync.
            Me._stopRequested = True
            Me.Logger.Log(TraceEventType.Error, EventSources.Main,
                          "The SuperExMerge service was unreachable.  SyncTasks cannot be processed while the service is stopped or unavailable.", -1, True)
            Return False
        End If

        ' The failed-items log shares the main log's folder, base name and byte limit, with a
        ' .FailedItems suffix, for example src-to-dst.FailedItems.
        Me.FailedItemsLogger = New XmlEventLogger.EventLogger(Of EventSources)(Settings.SyncLogMaxSizeMB * 1024 * 1024,
                                          New FileInfo(Path.Combine(Settings.SyncLoggingPath, task.TaskTypeString, If(_taskName, ""),
                                                                    $"{task.Source.LogFileName.Split("@"c)(0)}-to-{task.Target.LogFileName.Split("@"c)(0)}.FailedItems")),
                                          New TraceListener() {})

        ' Every Lockers enum value gets a cleared waiter flag and its own new lock object, so
        ' _waiters and _lockers hold one entry per value before any worker thread is started.
        For Each tw As Object In [Enum].GetValues(GetType(Lockers))
            Me._waiters(CType(tw, Lockers)) = False
            Me._lockers(CType(tw, Lockers)) = New Object()
        Next

        Me._contentsThreadPool = New MapiThreadPool(4)
        Me._folderProcessingThreadPool = New MapiThreadPool(4)

        ' The source and destination property tables are filled before the lanes and threads that
        ' follow are created.
        SetupContentFilter()

        ' The folder lanes dispatch to FolderProcessor and the item lanes to ContentsProcessor,
        ' capped by MaxFolderThreadLanes and MaxItemThreadLanes respectively.
        Me._threadLanesFolderProcessor = New ThreadLanes(2, 2, Me.Settings.MaxFolderThreadLanes, AddressOf FolderProcessor, True)
        Me._threadLanesItemProcessor = New ThreadLanes(2, 2, Me.Settings.MaxItemThreadLanes, AddressOf ContentsProcessor, True)

        ' Start the persistent threads
        Dim completionThread As Thread = New Thread(AddressOf ContentsCompletionProcessor) With {.Name = "MapiSyncEngine.MapiSyncEngine.ContentsCompletionProcessor", .IsBackground = True}
        ' The completion thread is an MTA background thread, so it does not keep the process alive
        ' once the foreground threads end.
        completionThread.SetApartmentState(ApartmentState.MTA)
        completionThread.Start()

        ' Each store type uses a different MapiConnection overload. Archive and PublicFolder pass
        ' True at different argument positions, Pst opens the PST file path, and Mailbox uses the
        ' plain address form. A store type not listed here leaves the source connection
        ' unassigned.
        Select Case task.SourceStoreType
            Case SyncTask.StoreTypes.Archive
                Dim storeDescr As ArchiveDescriptor = task.SourceOf(Of ArchiveDescriptor)
                Me._sourceMapiConnection = New MapiConnection(storeDescr.MailboxAddress, True, storeDescr.Creds,
                                                              storeDescr.AutoDiscoverHost, Me.Logger.Tracer(EventSources.Mapi), Me.Settings, storeDescr.ProfileTemplate)
            Case SyncTask.StoreTypes.Mailbox
                Dim storeDescr As MailboxDescriptor = task.SourceOf(Of MailboxDescriptor)
                Me._sourceMapiConnection = New MapiConnection(storeDescr.MailboxAddress, storeDescr.Creds,
                                                              storeDescr.AutoDiscoverHost, Me.Logger.Tracer(EventSources.Mapi), Me.Settings, storeDescr.ProfileTemplate)
            Case SyncTask.StoreTypes.Pst
                Dim storeDescr As PstDescriptor = task.SourceOf(Of PstDescriptor)
                Me._sourceMapiConnection = New MapiConnection(storeDescr.PSTFile, Me.Logger.Tracer(EventSources.Mapi), Settings, True, Nothing)
            Case SyncTask.StoreTypes.PublicFolder
                Dim storeDescr As PublicFolderDescriptor = task.SourceOf(Of PublicFolderDescriptor)()
                Me._sourceMapiConnection = New MapiConnection(storeDescr.MailboxAddress, storeDescr.Creds, storeDescr.AutoDiscoverHost,
                                                              True, Me.Logger.Tracer(EventSources.Mapi), Settings, storeDescr.ProfileTemplate)
        End Select
        ' The target connection is chosen the same way from TargetStoreType, so any pairing of the
        ' four store types can be built.
        Select Case task.TargetStoreType
            Case SyncTask.StoreTypes.Archive
                Dim storeDescr As ArchiveDescriptor = task.TargetOf(Of ArchiveDescriptor)()
                Me._targetMapiConnection = New MapiConnection(storeDescr.MailboxAddress, True, storeDescr.Creds, storeDescr.AutoDiscoverHost,
                                                              Me.Logger.Tracer(EventSources.Mapi), Me.Settings, storeDescr.ProfileTemplate)
            Case SyncTask.StoreTypes.Mailbox
                Dim storeDescr As MailboxDescriptor = task.TargetOf(Of MailboxDescriptor)()
                Me._targetMapiConnection = New MapiConnection(storeDescr.MailboxAddress, storeDescr.Creds, storeDescr.AutoDiscoverHost,
                                                              Me.Logger.Tracer(EventSources.Mapi), Me.Settings, storeDescr.ProfileTemplate)
            Case SyncTask.StoreTypes.Pst
                Dim storeDescr As PstDescriptor = task.TargetOf(Of PstDescriptor)
                Me._targetMapiConnection = New MapiConnection(storeDescr.PSTFile, Me.Logger.Tracer(EventSources.Mapi), Me.Settings, True, Nothing)
            Case SyncTask.StoreTypes.PublicFolder
                Dim storeDescr As PublicFolderDescriptor = task.TargetOf(Of PublicFolderDescriptor)()
                Me._targetMapiConnection = New MapiConnection(storeDescr.MailboxAddress, storeDescr.Creds, storeDescr.AutoDiscoverHost,
                                                              True, Me.Logger.Tracer(EventSources.Mapi), Me.Settings, storeDescr.ProfileTemplate)
        End Select

        ' These four options only ever turn MAPI/HTTP off or admin privileges on. When an option
        ' is unset, the connection keeps the value it already had.
        If Me._task.SyncOptions.DisableSourceMapiHttp Then
            Me._sourceMapiConnection.UseMapiHTTPIfAvailable = False
        End If
        If Me._task.SyncOptions.DisableTargetMapiHttp Then
            Me._targetMapiConnection.UseMapiHTTPIfAvailable = False
        End If

        If Me._task.SyncOptions.UseAdminPrivilegeForSource Then
            Me._sourceMapiConnection.OpenExchangeStoresWithAdminPrivileges = True
        End If
        If Me._task.SyncOptions.UseAdminPrivilegeForTarget Then
            Me._targetMapiConnection.OpenExchangeStoresWithAdminPrivileges = True
        End If

        ' Start the persistent thread that determines what may need to be synchronized
        Dim analyzerThread As Thread = New Thread(AddressOf ContentsAnalyzer) With
                {.Name = "MapiDataSync.modMailboxSync.ContentsAnalyzer", .IsBackground = True}
        ' The analyzer thread starts only after both connections and their MAPI/HTTP and admin
        ' options have been configured.
        analyzerThread.SetApartmentState(ApartmentState.MTA)
        analyzerThread.Start()

        ' _engineStopEvent is created unsignalled, after the analyzer thread has already been
        ' started.
        Me._engineStopEvent = New ManualResetEventSlim(False)

        Return True
    End Function

    ''' <summary>
    ''' Builds lookup tables from the task's source and target item filters. Each name in ItemProps,
    ''' RecipientProps and AttachmentProps is resolved with PropTag.FromPropName and stored under
    ''' tp.Prop, with the name as its value. Names whose tag ID is 0 are skipped, and a Nothing
    ''' filter leaves its three tables untouched.
    ''' </summary>
    Private Sub SetupContentFilter()
        If Me._task.SourceItemFilter IsNot Nothing OrElse Me._task.TargetItemFilter IsNot Nothing Then
            If Me._task.SourceItemFilter IsNot Nothing Then
                For Each c In Me._task.SourceItemFilter.ItemProps
                    Dim tp As Mapi.NET.Structs.PropTag = Mapi.NET.Structs.PropTag.FromPropName(c)
                    If tp.ID <> 0 Then
                        Me._srcItemProps(tp.Prop) = c
                    End If
                Next c
                For Each c In Me._task.SourceItemFilter.RecipientProps
                    Dim tp As Mapi.NET.Structs.PropTag = Mapi.NET.Structs.PropTag.FromPropName(c)
                    If tp.ID <> 0 Then
                        Me._srcRecipProps(tp.Prop) = c
                    End If
                Next c
                For Each c In Me._task.SourceItemFilter.AttachmentProps
                    Dim tp As Mapi.NET.Structs.PropTag = Mapi.NET.Structs.PropTag.FromPropName(c)
                    If tp.ID <> 0 Then
                        Me._srcAttachProps(tp.Prop) = c
                    End If
                Next c
            End If

            If Me._task.TargetItemFilter IsNot Nothing Then
                For Each c In Me._task.TargetItemFilter.ItemProps
                    Dim tp As Mapi.NET.Structs.PropTag = Mapi.NET.Structs.PropTag.FromPropName(c)
                    If tp.ID <> 0 Then
                        Me._dstItemProps(tp.Prop) = c
                    End If
                Next c
                For Each c In Me._task.TargetItemFilter.RecipientProps
                    Dim tp As Mapi.NET.Structs.PropTag = Mapi.NET.Structs.PropTag.FromPropName(c)
                    If tp.ID <> 0 Then
                        Me._dstRecipProps(tp.Prop) = c
                    End If
                Next c
                For Each c In Me._task.TargetItemFilter.AttachmentProps
                    Dim tp As Mapi.NET.Structs.PropTag = Mapi.NET.Structs.PropTag.FromPropName(c)
                    If tp.ID <> 0 Then
                        Me._dstAttachProps(tp.Prop) = c
                    End If
                Next c
            End If
        End If
    End Sub

#End Region


#Region "Start / Stop"

    ''' <summary>
    ''' Becomes True as soon as Start is called, before the sync thread is even created, so it does
    ''' not show whether the sync succeeded.
    ''' </summary>
    Public ReadOnly Property Started As Boolean
        Get
            Return _started
        End Get
    End Property

    ''' <summary>
    ''' Exposes the engine's current work status held in _status.
    ''' </summary>
    Public ReadOnly Property Status As ServiceTaskItem.WorkStatus
        Get
            Return _status
        End Get
    End Property


    ''' <summary>
    ''' Runs StartSync on a background MTA thread and returns at once, because Join(0) does not wait
    ''' for the thread. An exception from StartSync is logged and appended to
    ''' UnhandledExceptions.txt in the application folder, and then EndSync is called with Failed.
    ''' </summary>
    Public Sub Start()
        _started = True

        Dim t As Thread = New Thread(Sub()
                                         Try
                                             StartSync()
                                         Catch ex As Exception
                                             Logger.Log(TraceEventType.Error, EventSources.Main, ex.ToString(), -1, True)
                                             File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt",
                                                                $"{Now.ToString("s") & ":: " & Process.GetCurrentProcess().ProcessName} - Current Method: MapiSyncEngine.Start{vbCrLf & vbTab & ex.ToString() & vbCrLf & vbCrLf & vbCrLf}")
                                             Try
                                                 EndSync(ServiceTaskItem.WorkStatus.Failed)
                                             Catch ex2 As Exception
                                                 File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt",
                                                                    $"{Now.ToString("s") & ":: " & Process.GetCurrentProcess().ProcessName} - Current Method: MapiSyncEngine.Start{vbCrLf & vbTab & ex2.ToString() & vbCrLf & vbCrLf & vbCrLf}")
                                                 ' Stop is reached only when EndSync(Failed) itself
                                                 ' throws, after that second error has also been
                                                 ' appended to UnhandledExceptions.txt.
                                                 [Stop]()
                                             End Try
                                         End Try
                                     End Sub) With {.Name = "MapiSyncEngine.Start", .IsBackground = True}
        t.SetApartmentState(ApartmentState.MTA)
        t.Start()
        t.Join(0)
    End Sub

#End Region


End Class

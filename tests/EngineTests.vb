Imports System.Data.NoSQL.ObjectStore
Imports System.Reflection
Imports System.Threading
Imports Mapi.NET
Imports MapiSyncTask
Imports ServiceSettings

''' <summary>
''' The sync engine (009): its thread lanes and lane handlers, its tracking records in a tracking
''' store, and a run of the engine on a queued task, which here stops at the MAPI profile step.
''' </summary>
Public Class EngineTests

    ''' <summary>
    ''' The client ServiceTaskItem.CancelIfActive uses: the worker's port, root "".
    ''' </summary>
    Private Class CancelClient
        Inherits HttpRPC.HttpRpcClient
        ''' <summary>
        ''' Connects to localhost on the given port with an empty root path.
        ''' </summary>
        Public Sub New(port As UShort)
            MyBase.New("localhost", port, "")
        End Sub
        Public Function Cancel() As Boolean
            ' Sends "cancel" with no arguments and returns the call's Boolean result.
            Return MyBase.Do("cancel", CType(Nothing, Dictionary(Of String, Object)))
        End Function
    End Class

    ''' <summary>
    ''' Lets reflection reach the engine's private instance fields, properties and methods.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Private Shared Function TempFolder(name As String) As String
        ' The "N" format gives the GUID as 32 hex digits without hyphens. Each call therefore
        ' makes a new folder, even when the same name is passed twice.
        Dim folder = Path.Combine(Path.GetTempPath(), $"{name}-{Guid.NewGuid:N}")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Polls every 20 ms and returns True once the condition holds. It returns False once more than
    ''' the given seconds have passed. A condition that is already true returns at once.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub WorkerFileVersionHasTheCompanyTheEngineExpects()
        ' The vendor of the engine's licence engine and its sync records' class prefix.
        Dim ver = Diagnostics.FileVersionInfo.GetVersionInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MapiDataSync64.exe"))
        Assert.Equal("Ellerix", ver.CompanyName)
        Assert.Equal("1.0.0.0", ver.FileVersion)
    End Sub

    <Fact>
    Public Sub LanesRunOnSeveralLanesAndBothEngineHandlersActOnLaneExceptions()
        ' An engine with only its logger, so that its lane handlers can run; marked exiting so
        ' that the item lanes' AllLanesClosed handler does not stop it.
        Dim engine = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MapiSyncEngine)), MapiSyncEngine)
        ' Each field is looked up on MapiSyncEngine by name with Flags. This throws
        ' NullReferenceException if a name does not exist.
        Dim field = Function(name As String) GetType(MapiSyncEngine).GetField(name, Flags)
        field("Logger").SetValue(engine, New XmlEventLogger.EventLogger(Of EventSources)(1024 * 1024, New FileInfo(Path.Combine(TempFolder("EngineLanes"), "lanes"))))
        field("_exiting").SetValue(engine, True)
        ' Both queue counts start at 5. The asserts that follow show which lane handler changes
        ' its count.
        field("_itemProcessQueueCount").SetValue(engine, 5)
        field("_folderProcessQueueCount").SetValue(engine, 5)
        ' One item is still queued for the item lanes.
        Dim store As New ObjectStore("lanes.processing", TempFolder("EngineLanes"), Nothing)
        Dim queued = store.CreateTable(Of MessageTrackingItem)("MessageQueue", MessageTrackingItem.Descriptor)
        queued.AddOrUpdate(New MessageTrackingItem With {.FolderPath = "Inbox", .srcItem = New PR_SOURCE_KEY(Guid.NewGuid(), 1)})
        field("_ostProcessingTableMessages").SetValue(engine, queued)

        ' Item lanes: lane 1 throws on its first run; the handler lets it run again.
        Dim runs As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Integer)
        ' Each run records how many times its lane has run. Lane 1 throws only on its first run.
        Dim itemLanes As New ThreadLanes(2, 2, 2, Sub()
                                                       Dim n = runs.AddOrUpdate(ThreadLanes.LaneNumber, 1, Function(k, v) v + 1)
                                                       If ThreadLanes.LaneNumber = 1 AndAlso n = 1 Then Throw New InvalidOperationException("first run of lane 1")
                                                   End Sub, True)
        Dim laneErrors = 0
        ' The test's own handler only counts exceptions. The engine's handler is attached once the
        ' lanes are set into the engine's property.
        AddHandler itemLanes.LaneException, Sub(lane As Integer, ex As Exception, ByRef abort As Boolean) Interlocked.Increment(laneErrors)
        GetType(MapiSyncEngine).GetProperty("_threadLanesItemProcessor", Flags).SetValue(engine, itemLanes)
        itemLanes.Start()
        ' Done when lane 1 has run twice, the throw and its rerun, and lane 2 has run once.
        Assert.True(WaitFor(Function() runs.ContainsKey(1) AndAlso runs(1) = 2 AndAlso runs.ContainsKey(2) AndAlso runs(2) = 1))
        Assert.Equal(1, laneErrors)
        ' With an item still queued, the engine's handler reruns lane 1 and leaves the item queue
        ' count at 5.
        Assert.Equal(5, CInt(field("_itemProcessQueueCount").GetValue(engine)))
        store.Dispose()

        ' Folder lanes: the action always throws; the handler ends the lane after one run.
        Dim folderRuns = 0
        Dim folderLanes As New ThreadLanes(1, 1, 1, Sub()
                                                        Interlocked.Increment(folderRuns)
                                                        Throw New InvalidOperationException("folder lane")
                                                    End Sub, True)
        Dim closed = False
        ' Set when the only folder lane ends, which WaitFor watches for.
        AddHandler folderLanes.AllLanesClosed, Sub() closed = True
        GetType(MapiSyncEngine).GetProperty("_threadLanesFolderProcessor", Flags).SetValue(engine, folderLanes)
        folderLanes.Start()
        Assert.True(WaitFor(Function() closed))
        ' The folder action throws every time, yet it ran once, because the handler ended the lane
        ' instead of rerunning it.
        Assert.Equal(1, folderRuns)
        ' The folder queue count drops from 5 to 0 once the folder lane has closed.
        Assert.Equal(0, CInt(field("_folderProcessQueueCount").GetValue(engine)))
    End Sub

    <Fact>
    Public Sub TrackingRecordsComeBackFromATrackingStore()
        Dim folder = TempFolder("EngineTracking")
        ' A folder path of three segments. It is stored as FolderPath and tokenized into WKPath
        ' below.
        Dim path = "Inbox" & ChrW(&HFFFE) & "Reports" & ChrW(&HFFFE) & "2024"
        Dim srcItem As New PR_SOURCE_KEY(Guid.NewGuid(), 4242)
        Dim srcParent As New PR_SOURCE_KEY(Guid.NewGuid(), 17)
        Using store As New ObjectStore("pair.tracking", folder, Nothing)
            Dim messages = store.CreateTable(Of MessageTrackingItem)("Messages", MessageTrackingItem.Descriptor)
            Dim folders = store.CreateTable(Of FolderTrackingItem)("Folders", FolderTrackingItem.Descriptor)

            Dim m As New MessageTrackingItem With {
                .srcItem = srcItem, .srcParent = srcParent, .srcSearchKey = {1, 2, 3, 4}, .srcItemSize = 2048,
                .srcModified = New Date(2024, 5, 6, 7, 8, 9), .Subject = "Quarterly report: figures and notes",
                .MsgClass = "IPM.Note", .FolderPath = path, .Action = MessageTrackingItem.ItemActions.CopySourceToTarget}
            m.State = MessageTrackingItem.WorkStates.Completed
            Dim mID = messages.AddOrUpdate(m)
            Dim mBack = messages(mID)
            Assert.Equal(m.Subject, mBack.Subject)
            Assert.Equal(path, mBack.FolderPath)
            Assert.Equal("IPM.Note", mBack.MsgClass)
            ' The global counter of 4242 must survive the round trip, as must the source key's
            ' full bytes.
            Assert.Equal(srcItem.GlobalCounter, mBack.srcItem.GlobalCounter)
            Assert.Equal(srcItem.ToArray(), mBack.srcItem.ToArray())
            ' dstItem was never set, so it must read back empty.
            Assert.True(mBack.dstItem.IsEmpty)
            Assert.Equal(m.srcSearchKey, mBack.srcSearchKey)
            Assert.Equal(MessageTrackingItem.WorkStates.Completed, mBack.State)
            Assert.Equal(MessageTrackingItem.ItemActions.CopySourceToTarget, mBack.Action)
            ' An older record ends at the state byte.
            Dim full = MessageTrackingItem.Descriptor.Serializer.ToBytes(m)
            ' Drops the bytes that follow the state in a current record: 10 bytes plus the folder
            ' path in its compressed, length-prefixed form. FromBytes must still read a record
            ' that stops there.
            Dim older = full.Take(full.Length - 10 - HUFFMAN.CompressWithLengthPrefix(path, Nothing).Length).ToArray()
            Assert.Equal(MessageTrackingItem.WorkStates.Completed, MessageTrackingItem.Descriptor.Serializer.FromBytes(older).State)

            Dim f As New FolderTrackingItem With {
                .srcFolderID = srcParent, .srcStartingID = srcParent, .FolderPath = path,
                .WKPath = TokenizedFolderPath.FromString(path, TokenizedFolderPath.ExchangePathDelimiter),
                .srcLastModified = New Date(2024, 1, 2), .State = FolderTrackingItem.WorkStates.Completed,
                .Action = FolderTrackingItem.FolderActions.CreateTargetFolder}
            Dim fID = folders.AddOrUpdate(f)
            Dim fBack = folders(fID)
            Assert.Equal(path, fBack.FolderPath)
            Assert.Equal(f.WKPath.ToString(), fBack.WKPath.ToString())
            Assert.Equal(srcParent.ToArray(), fBack.srcFolderID.ToArray())
            ' srcStartingID was set to the same key as srcFolderID. The test expects the record
            ' read back to report itself as a starting folder.
            Assert.True(fBack.IsStartingFolder)
            Assert.Equal(FolderTrackingItem.FolderActions.CreateTargetFolder, fBack.Action)
            ' Counts folder records whose Action byte is 1. The one record, with
            ' CreateTargetFolder, must match, so that action is stored as 1.
            Assert.Equal(1L, folders.Count("Action = @a", ("a", CByte(1))))
        End Using
    End Sub

    ''' <summary>
    ''' The service's data-throttling event that RpcToSvc opens, read from its constructor's string
    ''' literals.
    ''' </summary>
    Private Shared Function ThrottleEventName() As String
        ' Only the first constructor's IL is searched.
        Dim ctor = GetType(RpcToSvc).GetConstructors().First()
        Dim il = ctor.GetMethodBody().GetILAsByteArray()
        For i = 0 To il.Length - 5
            ' 0x72 is the ldstr opcode, and 0x70 is the top byte of a user-string token, stored
            ' little-endian. A match gives a string literal's token at i + 1.
            If il(i) = &H72 AndAlso il(i + 4) = &H70 Then
                ' Resolves the token to the literal. The first literal ending in the event suffix
                ' is returned.
                Dim literal = ctor.Module.ResolveString(BitConverter.ToInt32(il, i + 1))
                If literal.EndsWith("-DataThrottlingManager-Event") Then Return literal
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function MailboxTask() As SyncTask(Of MailboxDescriptor, MailboxDescriptor)
        Dim task As New SyncTask(Of MailboxDescriptor, MailboxDescriptor)
        ' Both mailboxes use "NoEncryption:" credentials at the same autodiscover host. Only one
        ' starting folder pair is added.
        task.Source = New MailboxDescriptor With {.MailboxAddress = "a@example.test", .AutoDiscoverHost = "mail.example.test", .Creds = "NoEncryption:a@example.test:p"}
        task.Target = New MailboxDescriptor With {.MailboxAddress = "b@example.test", .AutoDiscoverHost = "mail.example.test", .Creds = "NoEncryption:b@example.test:p"}
        task.StartingFolders.Add(CType("1:Inbox", FolderSyncPair))
        Return task
    End Function

    <Fact>
    Public Sub EngineOnAQueuedTaskRunsToTheProfileStepAndLeavesTheTaskFailed()
        Dim settings As New SyncServiceSettings()
        ' These three settings are changed below. The engine builds its own settings and must see
        ' the changes, so the old values are saved and written back in Finally.
        Dim names = {"TaskQueuePath", "SyncLoggingPath", "RpcPort"}
        Dim saved = names.Select(Function(n) settings.Value(n)).ToArray()
        Dim savedAuthID = System.Environment.GetEnvironmentVariable("AuthID")
        Dim folder = TempFolder("EngineRun")
        settings.TaskQueuePath = Path.Combine(folder, "TaskQueue")
        settings.SyncLoggingPath = Path.Combine(folder, "Logs")
        Try
            ' What the worker needs of the service: its RPC (root mapisyncsvc, the auth ID from the
            ' environment variable AuthID, the port from the settings) and its throttling event.
            Dim throttle As EventWaitHandle = Nothing
            ' Opens the event if it already exists. Otherwise it is created manual-reset and
            ' already set, so it stays set for every waiter until reset.
            If Not EventWaitHandle.TryOpenExisting(ThrottleEventName(), throttle) Then
                throttle = New EventWaitHandle(True, EventResetMode.ManualReset, ThrottleEventName())
            End If
            ' Must be set before the engine is built, since the service RPC accepts only this auth
            ' ID.
            System.Environment.SetEnvironmentVariable("AuthID", "engine-test-auth-id")
            ' Built with port 0. The real port is read back after Start and stored as RpcPort,
            ' where the worker reads it.
            Dim serviceRpc As New HttpRPC.HttpRpc("mapisyncsvc", False, True, 0)
            AddHandler serviceRpc.ConnectionRequest, Sub(offset As Single, caller As Net.IPAddress, authID As String, ByRef accept As Boolean, ByRef ex As Exception) accept = (authID = "engine-test-auth-id")
            serviceRpc.Start()
            settings.RpcPort = CUShort(serviceRpc.Port)

            Dim task = MailboxTask()
            Dim taskID As Guid
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                Dim working = store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                ' Queued in the working table as Starting. Building the engine must move it to
                ' InProcess.
                taskID = working.AddOrUpdate(New ServiceTaskItem With {.TaskName = "engine", .State = ServiceTaskItem.WorkStatus.Starting, .SyncTask = task})
            End Using

            ' The engine wants an MTA thread, as the worker's Main is.
            Dim engine As MapiSyncEngine = Nothing
            Dim failure As Exception = Nothing
            ' Any exception is caught on the MTA thread and checked after Join. Otherwise it would
            ' end the test process rather than fail the test.
            Dim t As New Thread(Sub()
                                    Try
                                        engine = New MapiSyncEngine(task, taskID)
                                    Catch ex As Exception
                                        failure = ex
                                    End Try
                                End Sub)
            t.SetApartmentState(ApartmentState.MTA)
            t.Start()
            t.Join()
            Assert.Null(failure)
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                Dim working = store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                Assert.Equal(ServiceTaskItem.WorkStatus.InProcess, working(taskID).State)
            End Using

            ' "cancel" on the engine's own RPC server, as Stop-SyncTask sends it.
            Dim canceller As New CancelClient(UShort.Parse(System.Environment.GetEnvironmentVariable("HttpRPCPort")))
            Assert.True(canceller.Connect("RPC-CONNECT-KEY-PLACEHOLDER", False))
            Assert.True(canceller.Cancel())
            ' Cancel is recorded in _cancelRequested before Start is called.
            Assert.True(CBool(GetType(MapiSyncEngine).GetField("_cancelRequested", Flags).GetValue(engine)))

            engine.Start()
            ' Waits up to 60 s for the engine to signal that it has stopped. Failure to stop in
            ' time fails the test.
            Assert.True(engine.EngineStopEvent.Wait(60000))
            Assert.Equal(ServiceTaskItem.WorkStatus.Failed, engine.Status)
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                Dim working = store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                Dim ended = working(taskID)
                Assert.Equal(ServiceTaskItem.WorkStatus.Failed, ended.State)
                ' The engine has stamped the queue record's ID onto the task it saved.
                Assert.Equal(taskID, ended.SyncTask.TaskID)
            End Using
            ' The task's log says why: MAPI refuses the profile administration that builds the
            ' source's profile.
            Dim logs = Directory.GetFiles(settings.SyncLoggingPath, "*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f))
            Assert.Contains(logs, Function(l) l.Contains("MapiException: LogonFailed [0x80040111]: MAPIAdminProfiles failed"))
        Finally
            ' The auth ID and the three settings are put back even when an assert fails.
            System.Environment.SetEnvironmentVariable("AuthID", savedAuthID)
            For i = 0 To names.Length - 1
                settings.Value(names(i)) = saved(i)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' An engine made without its constructor, with its loggers and the events that Stop sets.
    ''' </summary>
    Private Shared Function BareEngine() As MapiSyncEngine
        ' Skips every constructor and field initialiser. Only the members set below hold values.
        Dim engine = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MapiSyncEngine)), MapiSyncEngine)
        Dim log = New XmlEventLogger.EventLogger(Of EventSources)(1024 * 1024, New FileInfo(Path.Combine(TempFolder("EngineBare"), "bare")))
        ' Logger and FailedItemsLogger share one logger. The three events start unset, so a test
        ' can tell whether a method set the stop event.
        For Each f In {("Logger", CObj(log)), ("FailedItemsLogger", log), ("_engineStopEvent", New ManualResetEventSlim(False)),
                       ("_itemProcessorEvent", New ManualResetEventSlim(False)), ("_calendarProcessorEvent", New ManualResetEventSlim(False))}
            GetType(MapiSyncEngine).GetField(f.Item1, Flags).SetValue(engine, f.Item2)
        Next
        Return engine
    End Function

    <Fact>
    Public Sub AFailedFolderAnalysisEndsTheRunAsFailed()
        Dim settings As New SyncServiceSettings()
        Dim saved = settings.TaskQueuePath
        settings.TaskQueuePath = TempFolder("EngineAnalysis")
        Try
            Dim taskID As Guid
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                taskID = store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor).AddOrUpdate(
                    New ServiceTaskItem With {.TaskName = "analysis", .State = ServiceTaskItem.WorkStatus.InProcess,
                    .SyncTask = MailboxTask()})
            End Using
            Dim engine = BareEngine()
            ' The test's settings go in directly, so the engine finds the task in the test's queue
            ' folder.
            GetType(MapiSyncEngine).GetField("Settings", Flags).SetValue(engine, settings)
            GetType(MapiSyncEngine).GetField("_taskID", Flags).SetValue(engine, taskID)
            ' A pair whose folders could not be opened: the analysis fails on them.
            GetType(MapiSyncEngine).GetMethod("FolderAnalyzer", Flags).Invoke(engine, {Nothing, Nothing, False})
            ' The failed analysis must set the stop event and mark the run Failed. It must also
            ' write Failed to the queue record.
            Assert.True(engine.EngineStopEvent.IsSet)
            Assert.Equal(ServiceTaskItem.WorkStatus.Failed, engine.Status)
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                Assert.Equal(ServiceTaskItem.WorkStatus.Failed, store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)(taskID).State)
            End Using
        Finally
            ' Restores the queue path even if an assert failed.
            settings.TaskQueuePath = saved
        End Try
    End Sub

    <Fact>
    Public Sub AnUnconfirmedCopyIsNotCopiedAgain()
        ' A copy with source and target parents set. It is put in HasError before ProcessItem sees
        ' it.
        Dim item As New MessageTrackingItem With {.Action = MessageTrackingItem.ItemActions.CopySourceToTarget, .FolderPath = "Inbox",
            .srcItem = New PR_SOURCE_KEY(Guid.NewGuid(), 5), .srcParent = New PR_SOURCE_KEY(Guid.NewGuid(), 6), .dstParent = New PR_SOURCE_KEY(Guid.NewGuid(), 7)}
        item.State = MessageTrackingItem.WorkStates.HasError
        ' ProcessItem leaves it as it is, so that the item lane retires it.
        GetType(MapiSyncEngine).GetMethod("ProcessItem", Flags).Invoke(BareEngine(), {item})
        ' Both the state and the copy action must be unchanged.
        Assert.Equal(MessageTrackingItem.WorkStates.HasError, item.State)
        Assert.Equal(MessageTrackingItem.ItemActions.CopySourceToTarget, item.Action)
    End Sub

End Class

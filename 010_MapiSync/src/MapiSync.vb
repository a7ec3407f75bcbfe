' Hosts the sync service. Start claims a single-instance mutex, checks the task store's identity
' against the stored license record, opens the queue and working tables, and starts the RPC
' server, the throttling thread and the sync thread. Sync first returns orphaned working tasks to
' the queue. It then loops taking due tasks, launches one worker executable per task, and passes
' each worker its serialized task through named events and a memory-mapped file, waiting whenever
' MaxTaskConcurrency workers are running. TaskProcessExited frees a worker's slot and moves its
' task back to the queue table; the process maps it shares with Sync are guarded by a lock on
' _taskProcesses. Stop acts once, setting StopEvent and the flag that both loops watch.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Threading
Imports HttpRPC
Imports MapiSyncTask
Imports Microsoft.Win32
Imports Almevan
Imports ServiceSettings
Imports XmlEventLogger


Partial Public Class MapiSync

    ''' <summary>
    ''' This event is raised at most once, by the first call to Stop.
    ''' </summary>
    Public Event StopRequested()

    ''' <summary>
    ''' This named manual-reset event is created in Start. DataThrottlingManager waits on it between
    ''' passes, and Stop sets it.
    ''' </summary>
    Public StopEvent As EventWaitHandle

    Private _syncThread As Thread


    ''' <summary>
    ''' Only Stop sets this flag; the sync loop and the throttling loop poll it.
    ''' </summary>
    Private _stopRequested As Boolean

    'Keep this ost open on the current thread so it doesn't get finalized/closed.  We don't need to access it on the current thread
    'and we do not reference it in any other way.  If we don't hold it open here, it will get GC'd.
    Private _ostJobQueue As ObjectStore
    ''' <summary>
    ''' Tasks that are waiting, finished, or returned after a failure live here. Sync takes from it,
    ''' and TaskProcessExited and the start-failure paths write back to it.
    ''' </summary>
    Private _ostJobQueueTable As ObjectTable(Of ServiceTaskItem)
    ''' <summary>
    ''' Tasks whose worker is being or has been started live here. The recovery pass in Sync moves
    ''' rows with no live process back to the queue.
    ''' </summary>
    Private _ostJobWorkingTable As ObjectTable(Of ServiceTaskItem)
    Private _settings As SyncServiceSettings
    'Indicates that there is a new task on a command queue requiring processing
    Private _eventNewTaskArrived As EventWaitHandle
    ''' <summary>
    ''' TaskProcessExited sets this on every freed slot. Sync resets it after waking, because it is
    ''' manual-reset.
    ''' </summary>
    Private _eventTaskProcessExited As EventWaitHandle

    ''' <summary>
    ''' Starts signalled. Sync waits on it before taking any task, and takes no task while it is
    ''' reset through Paused.
    ''' </summary>
    Private _pausedEvent As EventWaitHandle

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind the RPC request handlers.
    ''' </summary>
    Private WithEvents _rpc As HttpRPC.HttpRpc

    ''' <summary>
    ''' Keyed by process ID. Its Count is compared against MaxTaskConcurrency, and the object itself
    ''' is the lock for all the process maps.
    ''' </summary>
    Private _taskProcesses As New Dictionary(Of Integer, Process)

    ''' <summary>
    ''' Maps process ID to task ID, so the exit handler can find the task.
    ''' </summary>
    Private _procToTaskMap As New Dictionary(Of Integer, Guid)

    Private _procToTaskName As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Maps process ID to session ID; it is used only in exit log messages.
    ''' </summary>
    Private _procToSession As New Dictionary(Of Integer, Guid)

    Private _sessionToName As New Dictionary(Of Guid, String)

    ''' <summary>
    ''' The reverse of _procToTaskMap; entries are removed from both together.
    ''' </summary>
    Private _taskToProcMap As New Dictionary(Of Guid, Integer)

    Private _thDataThrottlingManager As Thread

    ''' <summary>
    ''' Used only to probe whether the MAPI library found by GetOLMAPI32 can load into this
    ''' process's bitness.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibrary", CharSet:=CharSet.Unicode, SetLastError:=True)>
    <SecurityCritical>
    <SuppressUnmanagedCodeSecurity>
    Private Shared Function LoadLibrary(lpFileName As String) As IntPtr
    End Function

    Public ReadOnly Property Started As Boolean
        Get
            Return _started
        End Get
    End Property

    Private _started As Boolean
    Private _paused As Boolean

    ''' <summary>
    ''' A shared store read and written for the job queue ID, the DataProcessed counter and its last
    ''' decrement time, and the current license.
    ''' </summary>
    Private Shared _almevan As New Almevan.Dmett("Ellerix", "SuperExMerge")
    ''' <summary>
    ''' The setter uses _pausedEvent, so it needs Start to have created that event.
    ''' </summary>
    Public Property Paused As Boolean
        Get
            Return _paused
        End Get
        Set(value As Boolean)
            If value = True Then
                _pausedEvent.Reset()
                Logger.Log(TraceEventType.Information, EventSources.Main, "The service class has been paused.", -1, False)
            Else
                _pausedEvent.Set()
                Logger.Log(TraceEventType.Information, EventSources.Main, "The service class has been resumed.", -1, False)
            End If
            _paused = value
        End Set
    End Property

    Public Enum EventSources
        Main
    End Enum

    Private Logger As EventLogger(Of EventSources)

    Public Sub New()

        _settings = New SyncServiceSettings()

        ' Floating division is used, so a SyncLogMaxSizeMB of 100 gives 25 × 1,048,576 =
        ' 26,214,400.
        Logger = New EventLogger(Of EventSources)((_settings.SyncLogMaxSizeMB / 4) * 1024 * 1024, New FileInfo(Path.Combine(_settings.SyncLoggingPath, "SyncServiceLog")), New TraceListener() {})

        Logger.Log(TraceEventType.Information, EventSources.Main, "Synchronization service class created", -1, False)

        ' Exceptions not caught on any thread of the domain are written to the log.
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(s, e)
                                                                   Logger.Log(TraceEventType.Error, EventSources.Main, e.ExceptionObject.ToString, -1, True)
                                                               End Sub

    End Sub


    Private _instanceMutex As Mutex

    Private _OLMapi32 As FileInfo
    ''' <summary>
    ''' Finds olmapi32.dll beside the mail client's executable, taken from its registered open
    ''' command. Only a found path is cached, so a failed lookup is retried on each call and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetOLMAPI32() As FileInfo
        If _OLMapi32 IsNot Nothing Then
            Return _OLMapi32
        End If

        Using regOLCmdLine As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Clients\Mail\Microsoft Outlook\shell\open\command")
            If regOLCmdLine IsNot Nothing Then
                Dim OFilePath As String = CStr(regOLCmdLine.GetValue("", ""))
                If Not String.IsNullOrEmpty(OFilePath) Then
                    ' The pattern runs from a drive letter to the last "\outlook.exe", which drops
                    ' the surrounding quotes and arguments from the command line.
                    Dim m As Match = Regex.Match(OFilePath, "[a-z]:.+\\outlook.exe", RegexOptions.IgnoreCase)
                    If m.Success Then
                        OFilePath = m.Value
                        _OLMapi32 = New FileInfo(Path.GetDirectoryName(OFilePath) & "\" & "olmapi32.dll")
                    End If
                End If
            End If
        End Using

        Return _OLMapi32
    End Function

    Public ReadOnly Property Starting As Boolean
        Get
            Return _starting
        End Get
    End Property


    Private _starting As Boolean

    Public Sub Start()

        ' Deletes leftover .svclog files whose names start in a GUID-like form. Each failed delete
        ' is ignored, so a locked file does not stop startup.
        Dim rslt() = IO.Directory.GetFiles(_settings.SyncLoggingPath, "????????-????-*.svclog")
        For Each item In rslt

            Try
                File.Delete(item)
            Catch ex As Exception

            End Try
        Next
        Logger.Log(TraceEventType.Information, EventSources.Main, "Synchronization service is starting", -1, False)
        _starting = True
        ' StopEvent is created before the mutex check, so Stop can always set it.
        StopEvent = New System.Threading.EventWaitHandle(False, EventResetMode.ManualReset, "Ellerix.SyncService.StopEvent")

        Dim createdNew As Boolean
        ' Only the process that creates the mutex goes on. In any other process Start returns
        ' here, and Started stays False.
        _instanceMutex = New Threading.Mutex(True, "Ellerix.MapiSyncService.Instance.v1", createdNew)

        If createdNew Then

            ' An existing event with this name is reused, so every process holding the name
            ' signals the same event.
            If Not EventWaitHandle.TryOpenExisting("Ellerix.MapiSyncService.NewTaskEvent.v1", _eventNewTaskArrived) Then
                _eventNewTaskArrived = New EventWaitHandle(False, EventResetMode.ManualReset, "Ellerix.MapiSyncService.NewTaskEvent.v1")
            End If
            ' This event is unnamed, because only this process's exit handler and sync thread use
            ' it.
            _eventTaskProcessExited = New EventWaitHandle(False, EventResetMode.ManualReset)
            ' Starting signalled means not paused.
            _pausedEvent = New EventWaitHandle(True, EventResetMode.ManualReset)

            Dim license As LicenseResponse = _almevan.GetCurrentLicense

            Try
                ' A failure to open the store is reported as a license mismatch.
                _ostJobQueue = New Data.NoSQL.ObjectStore.ObjectStore("TaskQueue", _settings.TaskQueuePath, Nothing)
            Catch ex As Exception
                Throw New System.ComponentModel.LicenseException(Nothing, Nothing, "Unable to initialize the task queue.  The current license does not match the license used by the current installation.")

            End Try

            ' When a license ID is present, the store's hash is recorded on first run and must
            ' match on every later run. Without a license ID, the current hash overwrites whatever
            ' was stored.
            If license.LicenseID <> Guid.Empty Then
                Dim jobQueueHash = _almevan.StringValue("job queue ID", False)

                If String.IsNullOrEmpty(jobQueueHash) Then
                    _almevan.StringValue("job queue ID", False) = _ostJobQueue.IdentityHash.ToString()
                ElseIf _ostJobQueue.IdentityHash <> UInt64.Parse(jobQueueHash) Then
                    'The license is not a match.  Notify, clean up and exit;
                    Logger.Log(TraceEventType.Error, EventSources.Main, "The synchronization service could not validate the license on this host.  Please contact support.", -1, True)
                    ' A mismatch stops the service before any table, RPC server or thread is
                    ' created.
                    [Stop]()
                    Return

                End If
            Else
                _almevan.StringValue("job queue ID", False) = _ostJobQueue.IdentityHash.ToString()
            End If

            _ostJobQueueTable = _ostJobQueue.CreateTable(Of ServiceTaskItem)(_settings.TaskQueueTableName, ServiceTaskItem.Descriptor)
            _ostJobWorkingTable = _ostJobQueue.CreateTable(Of ServiceTaskItem)(_settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)

            _rpc = New HttpRPC.HttpRpc("mapisyncsvc", False, True, 0)
            _rpc.Start()

            ' The port is read back from the server after Start and kept in the settings.
            _settings.RpcPort = _rpc.Port
            ' Both are published in this process's environment: each worker inherits them, and the
            ' module's credential-cache client reads them from the service host's process.
            Environment.SetEnvironmentVariable("RpcPort", _rpc.Port.ToString)
            Environment.SetEnvironmentVariable("AuthID", RpcAuthID)

            _started = True
            _starting = False

            ' Both threads run in the background, so neither keeps the process alive on its own.
            _thDataThrottlingManager = New Thread(AddressOf DataThrottlingManager)
            With _thDataThrottlingManager
                .Name = $"MapiSyncServiceInstance.MapiSync.DataThrottlingManager"
                .IsBackground = True
                .Start()
            End With


            _syncThread = New Thread(AddressOf Sync)
            _syncThread.IsBackground = True
            _syncThread.Name = "Ellerix.MapiSyncService.SyncThread"
            _syncThread.SetApartmentState(ApartmentState.MTA)
            _syncThread.Start()

        End If

    End Sub

    Private Sub Sync()
        Try
            Dim Tasks As New Dictionary(Of Guid, ServiceTaskItem)
            ' Recovery pass: a working-table row with no Process object is requeued until
            ' ResetCount reaches AutoRestartCount, and after that it is marked Error. With
            ' AutoRestartCount 3 and ResetCount 2, the task is requeued with ResetCount 3, and the
            ' next time it gets Error. Changes are collected here and applied after the
            ' enumeration ends.
            _ostJobWorkingTable.ProcessItems(Sub(id As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                 If task.Process Is Nothing Then
                                                     If task.ResetCount < _settings.AutoRestartCount Then
                                                         task.State = ServiceTaskItem.WorkStatus.Queued
                                                         task.ResetCount += 1
                                                         Logger.Log(TraceEventType.Information, EventSources.Main, $"This task from the in-process queue does not have an active worker process which may mean it was terminated unexpectedly.  The task will be re-queued for processing.  {vbNewLine}{vbNewLine}{task.SyncTask.ToString()}", -1, False)
                                                     Else
                                                         task.State = ServiceTaskItem.WorkStatus.Error
                                                         Logger.Log(TraceEventType.Information, EventSources.Main, $"This task from the in-process queue does not have an active worker process which may mean it was terminated unexpectedly.  The task has reached or exceeded the number of automatic restarts and will not be re-queued.  {vbNewLine}{vbNewLine}{task.SyncTask.ToString()}", -1, False)
                                                     End If
                                                     task.ExitedCount += 1
                                                     Tasks(id) = task
                                                 End If
                                             End Sub)

            For Each kvp In Tasks
                _ostJobWorkingTable.RemoveItem(kvp.Key)
                _ostJobQueueTable.AddOrUpdate(kvp.Key, kvp.Value)
            Next

            Dim NonWorkingTasks As New Dictionary(Of Guid, ServiceTaskItem)
            ' Queue rows in states from Starting through Paused that have no process are reset to
            ' Queued, so they can be taken again.
            _ostJobQueueTable.ProcessItems(Sub(id As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                               If task.Process Is Nothing Then
                                                   task.State = ServiceTaskItem.WorkStatus.Queued

                                                   NonWorkingTasks(id) = task
                                               End If
                                           End Sub, $"State between {CInt(ServiceTaskItem.WorkStatus.Starting)} and {CInt(ServiceTaskItem.WorkStatus.Paused)}")
            For Each kvp In NonWorkingTasks
                _ostJobQueueTable.AddOrUpdate(kvp.Key, kvp.Value)
            Next

            'If data threshold has been reached, all tasks will be paused.
            Do Until _pausedEvent.WaitOne(5000)
                If _stopRequested Then
                    [Stop]()
                    Return
                End If
            Loop

            ' Takes one task whose state is at or below Created and whose StartOnOrAfter has
            ' passed by local time, returning it through the ByRef tuple.
            Dim takeNextItem = Function(ByRef taken As ValueTuple(Of Guid, ServiceTaskItem)) As Boolean
                                   Dim item = _ostJobQueueTable.TakeOneItem($"State <=  {CInt(ServiceTaskItem.WorkStatus.Created)} and StartOnOrAfter <= @date", New ValueTuple(Of String, Object)() {("date", Now)})
                                   If item.HasValue Then
                                       taken = item.Value
                                       Return True
                                   Else
                                       Return False
                                   End If
                               End Function

            Dim psi As ProcessStartInfo
            Try
                ' If the library fails to load with error 193, the worker of the opposite bitness
                ' is started; otherwise the worker matching this process is started.
                If LoadLibrary(GetOLMAPI32().FullName) = IntPtr.Zero AndAlso Marshal.GetLastWin32Error() = 193 Then
                    If Environment.Is64BitProcess Then
                        psi = New ProcessStartInfo($"{_settings.WorkerProcessName}32.exe")
                    Else
                        psi = New ProcessStartInfo($"{_settings.WorkerProcessName}64.exe")
                    End If
                ElseIf Environment.Is64BitProcess Then
                    psi = New ProcessStartInfo($"{_settings.WorkerProcessName}64.exe")
                Else
                    psi = New ProcessStartInfo($"{_settings.WorkerProcessName}32.exe")
                End If
            Catch ex As Exception
                Throw
            End Try

            psi.UseShellExecute = False
            ' CreateNoWindow only takes effect when UseShellExecute is False.
            psi.CreateNoWindow = True

            Try
                While Not _stopRequested
                    Dim qItem As New ValueTuple(Of Guid, ServiceTaskItem)
                    ' Workers keep being started while the pause event is signalled (WaitOne(0)
                    ' only tests it) and due tasks remain.
                    Do While _pausedEvent.WaitOne(0) AndAlso takeNextItem(qItem)

                        Dim sessionID As Guid = Guid.NewGuid()
                        Logger.Log(TraceEventType.Information, EventSources.Main, $"Starting Sync Task:  {vbNewLine}  SyncSessionID = {sessionID}  {vbNewLine}  TaskName = {qItem.Item2.TaskName}", -1, False)

                        qItem.Item2.Started = DateTime.UtcNow

                        qItem.Item2.State = ServiceTaskItem.WorkStatus.Starting
                        ' The task is marked Starting in the working table before launch, so if
                        ' the service dies here the recovery pass finds it.
                        _ostJobWorkingTable.AddOrUpdate(qItem.Item2, qItem.Item1, False)

                        Dim pkg As ServiceTaskItem = qItem.Item2
                        ' These variables are process-wide, and the next Process.Start passes them
                        ' to the worker, so they describe the task being started.
                        Environment.SetEnvironmentVariable("MapiSyncTaskID", qItem.Item1.ToString)
                        Environment.SetEnvironmentVariable("TaskQueueDB", _ostJobQueue.StorePath)
                        Environment.SetEnvironmentVariable("SyncTaskSessionID", sessionID.ToString)

                        ' Handshake: the worker signals <session>-eventFromQueue when it is ready.
                        ' The service then writes the task into <session>-mmf, sets
                        ' <session>-eventFromTask, and waits for <session>-taskRead.
                        Using workerReadyEvent = New EventWaitHandle(False, EventResetMode.AutoReset, $"{sessionID.ToString}-eventFromQueue")
                            Dim workerStarted As Boolean = False
                            Try
                                Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
                                pkg.SessionID = Guid.NewGuid()

                                Logger.Log(TraceEventType.Information, EventSources.Main, $"Starting {psi.FileName}", -1, False)
                                pkg.Process = Process.Start(psi)
                                ' The row is written again so that it now holds the Process.
                                _ostJobWorkingTable.AddOrUpdate(qItem.Item2, qItem.Item1, False)
                                ' The maps are filled under the same lock the exit handler takes,
                                ' because exits arrive on another thread.
                                SyncLock _taskProcesses
                                    _taskProcesses(pkg.Process.Id) = pkg.Process
                                    _procToTaskMap(pkg.Process.Id) = qItem.Item1
                                    _procToTaskName(pkg.Process.Id) = qItem.Item2.TaskName
                                    _sessionToName(sessionID) = qItem.Item2.TaskName
                                    _procToSession(pkg.Process.Id) = sessionID

                                    _taskToProcMap(qItem.Item1) = pkg.Process.Id
                                End SyncLock

                                pkg.Process.EnableRaisingEvents = True
                                AddHandler pkg.Process.Exited, AddressOf TaskProcessExited
                                workerStarted = True
                            Catch ex As Exception
                                ' On a start failure the task goes back to the queue as
                                ' StartError, and any map entries for its process are dropped.
                                pkg.State = ServiceTaskItem.WorkStatus.StartError
                                _ostJobQueueTable.AddOrUpdate(pkg, qItem.Item1, False)
                                _ostJobWorkingTable.RemoveItem(qItem.Item1)
                                If pkg.Process IsNot Nothing AndAlso pkg.Process.Id <> 0 Then
                                    Try
                                        ForgetWorker(pkg.Process.Id)
                                    Catch

                                    End Try

                                End If
                                Logger.Log(TraceEventType.Error, EventSources.Main, $"Failed to start worker process for task with ID {qItem.Item1}: {qItem.Item2.TaskName}.  ERROR: {ex.ToString}", -1, True)
                            End Try

                            If workerStarted Then
                                'Wait for the process to communicate back that it has completed initialization. 
                                If Not workerReadyEvent.WaitOne(_settings.WorkerProcessStartupTimeoutMS) Then
                                    'Kill child process
                                    If _ostJobWorkingTable.RemoveItem(qItem.Item1) Then
                                        pkg.State = ServiceTaskItem.WorkStatus.StartError
                                        _ostJobQueueTable.AddOrUpdate(pkg, qItem.Item1, False)
                                    End If
                                    If pkg.Process IsNot Nothing Then
                                        If Not pkg.Process.HasExited Then
                                            Try
                                                pkg.Process.Kill()
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        If pkg.Process.Id <> 0 Then
                                            Try
                                                ForgetWorker(pkg.Process.Id)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                    Logger.Log(TraceEventType.Error, EventSources.Main, $"The worker process for task with ID {qItem.Item1} never responded: {qItem.Item2.TaskName}.  ", -1, True)
                                Else
                                    Logger.Log(TraceEventType.Information, EventSources.Main, $"Creating serialized task for worker process with SessionID: {sessionID}", -1, False)
                                    ' The mapping size comes from settings, defaulting to 65535.
                                    ' The layout is a 4-byte length at offset 0 followed by the
                                    ' bytes at offset 4, so a 1000-byte task fills bytes 0 to
                                    ' 1003.
                                    Dim taskSize = _settings.GetValue(Of Integer)(SyncServiceSettings.SettingNames.MaxSerializedTaskMMFSize.ToString, UShort.MaxValue)
                                    Using mmf = MemoryMappedFile.CreateOrOpen($"{sessionID.ToString}-mmf", taskSize), taskReadEvent = New EventWaitHandle(False, EventResetMode.ManualReset, $"{sessionID.ToString}-taskRead")
                                        Using mma = mmf.CreateViewAccessor
                                            Dim serbuf = ServiceTaskItem.Descriptor.Serializer.ToBytes(pkg)
                                            mma.Write(0, serbuf.Length)
                                            mma.WriteArray(4, serbuf, 0, serbuf.Length)
                                            ' OpenExisting throws if the worker has not created
                                            ' this event; the outer Catch logs that and the
                                            ' service stops.
                                            Using newTaskEvent = EventWaitHandle.OpenExisting($"{sessionID.ToString}-eventFromTask")
                                                newTaskEvent.Set()
                                                Logger.Log(TraceEventType.Information, EventSources.Main, $"Serialized task created and released to the worker process for SessionID: {sessionID}", -1, False)
                                            End Using
                                        End Using
                                        ' The mapping stays open until the worker reports the read
                                        ' or 10 s pass, so it is not released before the worker
                                        ' opens it.
                                        taskReadEvent.WaitOne(10000)
                                    End Using
                                End If
                            End If
                        End Using

                        ' While at the concurrency limit, the loop waits for an exit. If a wait
                        ' times out after a stop request, Exit Try leaves the loop and Stop
                        ' follows.
                        While _taskProcesses.Count >= _settings.MaxTaskConcurrency
                            If _eventTaskProcessExited.WaitOne(_settings.NewTaskWaitTimeout) Then
                                _eventTaskProcessExited.Reset()
                            ElseIf _stopRequested Then
                                Exit Try
                            End If
                        End While

                    Loop
                    ' Resetting the event before waiting means only a task signalled from here on
                    ' wakes the wait; the timeout makes the loop recheck the queue anyway.
                    _eventNewTaskArrived.Reset()

                    While _taskProcesses.Count >= _settings.MaxTaskConcurrency
                        If _eventTaskProcessExited.WaitOne(_settings.NewTaskWaitTimeout) Then
                            _eventTaskProcessExited.Reset()
                        ElseIf _stopRequested Then
                            Exit Try
                        End If
                    End While
                    ' The loop ends only when a wait times out after a stop request; a signal, or
                    ' a timeout with no stop request, goes back to taking tasks.
                    If Not _eventNewTaskArrived.WaitOne(_settings.NewTaskWaitTimeout) AndAlso _stopRequested Then
                        Exit While
                    End If
                End While
            Catch ex As Exception
                Logger.Log(TraceEventType.Error, EventSources.Main, ex.ToString(), -1, True)
            End Try
            ' Every way out of the loop ends in Stop. The outer Catch silences errors from the
            ' recovery passes and the worker selection.
            [Stop]()
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' The flag makes repeated calls do nothing. A failed mutex release is ignored, so
    ''' StopRequested is still raised.
    ''' </summary>
    Public Sub [Stop]()
        If Not _stopRequested Then
            _stopRequested = True
            StopEvent.Set()
            Try
                _instanceMutex.ReleaseMutex()
            Catch ex As Exception

            End Try
            Logger.Log(TraceEventType.Information, EventSources.Main, "The Sync Engine is stopping.", -1, False)
            RaiseEvent StopRequested()
        End If


    End Sub

    ''' <summary>
    ''' Takes a worker whose start failed out of the maps, under the lock the exit handler takes.
    ''' </summary>
    Private Sub ForgetWorker(procID As Integer)
        ' This takes the same lock as TaskProcessExited, so whichever of the two runs second finds
        ' the entries already gone.
        SyncLock _taskProcesses
            If _taskProcesses.ContainsKey(procID) Then
                _taskProcesses.Remove(procID)
            End If
            If _procToTaskMap.ContainsKey(procID) Then
                If _taskToProcMap.ContainsKey(_procToTaskMap(procID)) Then
                    _taskToProcMap.Remove(_procToTaskMap(procID))
                End If
                _procToTaskMap.Remove(procID)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Raised on a worker exit. It frees the worker's concurrency slot, then returns the task to
    ''' the queue table under its ID, marked Error unless the worker left it in a finished state (Complete or later).
    ''' </summary>
    Private Sub TaskProcessExited(s As Object, e As EventArgs)

        SyncLock _taskProcesses
            If TypeOf s Is Process Then
                Dim proc As Process = CType(s, Process)
                ' Only the first exit notification for a process removes it and signals a freed
                ' slot.
                If proc.Id = 0 Then Return
                If _taskProcesses.ContainsKey(proc.Id) Then
                    RemoveHandler _taskProcesses(proc.Id).Exited, AddressOf TaskProcessExited

                    _taskProcesses.Remove(proc.Id)
                    _eventTaskProcessExited.Set()
                End If
                If _procToTaskMap.ContainsKey(proc.Id) Then

                    'Move Task from the working task table to the available task table
                    If _ostJobWorkingTable.Contains(_procToTaskMap(proc.Id)) Then
                        Dim npkg = _ostJobWorkingTable.TakeOneItem(_procToTaskMap(proc.Id))
                        If npkg IsNot Nothing Then
                            Logger.Log(TraceEventType.Information, EventSources.Main, $"Sync session {_procToSession(proc.Id)} with taskName '{_procToTaskName(proc.Id)}' has exited with a last status of: {npkg.Value.Item2.State}", -1, False)
                            If npkg.Value.Item2.State < ServiceTaskItem.WorkStatus.Complete Then
                                npkg.Value.Item2.State = ServiceTaskItem.WorkStatus.Error
                            End If
                            _ostJobQueueTable.AddOrUpdate(npkg.Value.Item2, npkg.Value.Item1, False)
                        End If
                    ElseIf _ostJobQueueTable.Contains(_procToTaskMap(proc.Id)) Then
                        Dim npkg = _ostJobQueueTable(_procToTaskMap(proc.Id))
                        If npkg IsNot Nothing Then
                            Logger.Log(TraceEventType.Information, EventSources.Main, $"Sync session {_procToSession(proc.Id)} with taskName '{_procToTaskName(proc.Id)}' has been requeued with a last status of: {npkg.State}", -1, False)
                            If npkg.State < ServiceTaskItem.WorkStatus.Complete Then
                                npkg.State = ServiceTaskItem.WorkStatus.Error
                            End If
                            _ostJobQueueTable.AddOrUpdate(npkg, _procToTaskMap(proc.Id), False)
                        End If
                    Else
                        Logger.Log(TraceEventType.Information, EventSources.Main, $"Sync session {_procToSession(proc.Id)} with taskName '{_procToTaskName(proc.Id)}' has exited but could not be mapped to a SyncTask.", -1, False)
                    End If
                    ' The reverse entry is removed first, while the forward map still yields the
                    ' task ID.
                    If _procToTaskMap.ContainsKey(proc.Id) AndAlso _taskToProcMap.ContainsKey(_procToTaskMap(proc.Id)) Then
                        _taskToProcMap.Remove(_procToTaskMap(proc.Id))
                    End If
                    _procToTaskMap.Remove(proc.Id)

                End If

            End If
        End SyncLock
    End Sub


#Region "RPC Event Handlers"
    ''' <summary>
    ''' The one auth ID of the service's RPC, published as the environment variable AuthID.
    ''' </summary>
    Private Const RpcAuthID As String = "RPC_AUTH_ID_PLACEHOLDER"

    ''' <summary>
    ''' The AuthID must match exactly; otherwise accept stays False and the exception is returned.
    ''' </summary>
    Private Sub _rpc_ConnectionRequest(clientTimeOffset As Single, caller As IPAddress, authID As String, ByRef accept As Boolean, ByRef exception As Exception) Handles _rpc.ConnectionRequest
        If authID = RpcAuthID Then
            accept = True
        Else
            exception = New Exception("The AuthID was not valid")
        End If

    End Sub

    ''' <summary>
    ''' The credential cache of the service's account: credential.cache in its application data
    ''' folder, the file the module keeps for each user. GET credentialcache returns its bytes.
    ''' </summary>
    Private ReadOnly _credentialCacheFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "credential.cache")

    ''' <summary>
    ''' DO updatecredentialcache: the cache sent (cachebytes) replaces the service's cache when
    ''' overwrite is set or the service has none, else its entries are added after the cache's own
    ''' (a cache file is a run of entries, the later entry for a server winning).
    ''' </summary>
    Private Sub _rpc_DoRequest(clientTimeOffset As Single, actionName As String, parameters As Dictionary(Of String, Object), ByRef success As Boolean, ByRef exception As Exception) Handles _rpc.DoRequest
        Select Case actionName.ToLower
            Case "updatecredentialcache"
                If parameters Is Nothing OrElse Not parameters.ContainsKey("cachebytes") Then
                    exception = New ArgumentException("No credential cache was sent.", NameOf(parameters))
                ElseIf CBool(parameters("overwrite")) OrElse Not File.Exists(_credentialCacheFile) Then
                    ' This call does nothing when the folder already exists.
                    Directory.CreateDirectory(Path.GetDirectoryName(_credentialCacheFile))
                    File.WriteAllBytes(_credentialCacheFile, parameters("cachebytes"))
                    success = True
                Else
                    ' FileMode.Append creates the file if it is missing and writes after any
                    ' existing bytes.
                    Using fs As New FileStream(_credentialCacheFile, FileMode.Append)
                        fs.Write(parameters("cachebytes"), 0, parameters("cachebytes").Length)
                    End Using
                    success = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' No set requests are handled, so success always stays False.
    ''' </summary>
    Private Sub _rpc_SetDataRequest(clientTimeOffset As Single, setDataName As String, parameters As Dictionary(Of String, Object), valueToSet As Object, ByRef success As Boolean, ByRef exception As Exception) Handles _rpc.SetDataRequest

    End Sub

#End Region

End Class

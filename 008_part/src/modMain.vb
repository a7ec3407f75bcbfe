' Runs one mailbox sync task as its own process. Main loads settings, starts a size-capped logger
' and deletes earlier per-task logs. It then gets a SyncTask from a parent process through named
' events and a memory-mapped file when both IDs are in the environment; otherwise, when there are
' no arguments, it shows a command-line builder dialog. The task and the _taskID stored by GetTask
' go to a MapiSyncEngine, and Main blocks until that engine's stop event and then kills the
' process. LogStatus and LogError only enqueue into _logQueue, which logWriter drains into CF.WL
' until _exiting is set.
Imports System.Runtime.InteropServices
Imports CLB = CommandLineBuilder
Imports MapiSyncTask
Imports Mapi.NET
Imports Mapi.NET.IDsAndFlags
Imports MapiSyncEngine
Imports SOS = System.Data.NoSQL.ObjectStore
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports XEL = XmlEventLogger

Module modMain

#Region " Properties "

	Private _cmdlineModeOnly As CmdLineParser
	Friend _cmdlineMailboxSync As CmdLineParser(Of M2MReqParams, M2MOptParams)
	Friend _cmdLineBuilder As CLB.frmBuilder
	Friend _exiting As Boolean
	Friend _mapiReconnect As Boolean
	Private _traceLog As Diagnostics.XmlWriterTraceListener
	Private _ostJobQueue As SOS.ObjectStore
	Private _ostJobQueueTable As SOS.ObjectTable(Of ServiceTaskItem)
	''' <summary>
	''' Each entry is the message, its entry type and the consoleOnly flag; any thread may enqueue,
	''' and logWriter dequeues.
	''' </summary>
	Friend _logQueue As New ConcurrentQueue(Of (XElement, EventLogEntryType, Boolean))

	Public Settings As ServiceSettings.SyncServiceSettings
	Public Logger As XEL.EventLogger(Of EventSources)

	Dim _task As SyncTask
	''' <summary>
	''' Set by GetTask only when a task deserializes, and passed with the task to the engine.
	''' </summary>
	Dim _taskID As Guid
	Dim _engine As MapiSyncEngine

#End Region

	Private Declare Function SetErrorMode Lib "kernel32.dll" (ByVal Mode As ErrorModes) As UInt32

	''' <summary>
	''' Win32 SetErrorMode flag values; Main combines FailCriticalErrors (1) and NoGPFaultErrorBox
	''' (2) into 3.
	''' </summary>
	Public Enum ErrorModes As UInt32
		None = 0
		SEM_FAILCRITICALERRORS = 1
		SEM_NOGPFAULTERRORBOX = 2
		SEM_NOALIGNMENTFAULTEXCEPTION = 4
		SEM_NOOPENFILEERRORBOX = 32768
	End Enum

	<MTAThread>
	Sub Main()

		'Disable critical error message box and GP Fault Dialog
		SetErrorMode(ErrorModes.SEM_FAILCRITICALERRORS Or ErrorModes.SEM_NOGPFAULTERRORBOX)

		'Initialize application settings and logging
		Settings = New ServiceSettings.SyncServiceSettings()

		If CF.ConsoleWindowExists() Then
			CF.CurrentFont = ("Lucida Console", 12)
		End If

		' The cap is in bytes, so a setting of 10 becomes 10 * 1024 * 1024 = 10,485,760; the file
		' is named after the process.
		Logger = New XEL.EventLogger(Of EventSources)(Settings.SyncLogMaxSizeMB * 1024 * 1024, New FileInfo(Path.Combine(Settings.SyncLoggingPath, $"{Process.GetCurrentProcess().ProcessName}.svclog")))

		' Holds the raw argument text after the program name, which is empty when there are no
		' arguments.
		Dim cmdLine = Command()

		'Purge old log files
		For Each fileInfo In Logger.LogPath.GetFiles("*mapidatasync*.svclog").Where(Function(__) System.Text.RegularExpressions.Regex.IsMatch(__.Name, "[a-f0-9-]+mapidatasync", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
			' Only names with at least one hex digit or hyphen directly before "mapidatasync"
			' match, so "1a2b-mapidatasync.svclog" is deleted and "mapidatasync.svclog" is kept;
			' files that cannot be deleted are skipped.
			Try
				fileInfo.Delete()
			Catch ex As Exception
				'Ignore
			End Try
		Next

		Logger.Log(Diagnostics.TraceEventType.Information, EventSources.Main, "MapiDataSync is starting...")

		' The patterns are unanchored and case-sensitive, so any run of 32 to 36 lowercase hex
		' digits or hyphens passes; New Guid can still throw on such text, which lands in the
		' Catch below.
		If System.Text.RegularExpressions.Regex.IsMatch(If(System.Environment.GetEnvironmentVariable("MapiSyncTaskID"), String.Empty), "[0-9a-f-]{32,36}") AndAlso
			System.Text.RegularExpressions.Regex.IsMatch(If(System.Environment.GetEnvironmentVariable("SyncTaskSessionID"), String.Empty), "[0-9a-f-]{32,36}") Then
			Try
				_task = GetTask(New Guid(System.Environment.GetEnvironmentVariable("MapiSyncTaskID")), New Guid(System.Environment.GetEnvironmentVariable("SyncTaskSessionID")))
			Catch ex As Exception
				' If the logger itself fails, the error goes to UnhandledExceptions.txt beside the
				' program; either way the process is killed, so this path never reaches the _task
				' check.
				Try
					Logger.Log(Diagnostics.TraceEventType.Error, EventSources.Main, ex.ToString(), -1, True)
				Catch unhandledEx As Exception
					System.IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt",
							 $"{Now.ToString("s")}:: {Diagnostics.Process.GetCurrentProcess().ProcessName} - Current Method: modMain.Main{vbCrLf}{vbTab}{ex.Message}{vbCrLf}{vbCrLf}{vbCrLf}")
				End Try
				Process.GetCurrentProcess().Kill()
			End Try
		ElseIf String.IsNullOrEmpty(cmdLine) Then
			' Reached only when the environment IDs are missing or malformed and there are no
			' arguments; a non-empty command line without IDs skips both branches.
			_cmdLineBuilder = New CLB.frmBuilder

			' Each parameter lists the Modes values it applies to, e.g. dstPST only for
			' MailboxToPstSync and logPath for all three modes.
			_cmdLineBuilder.AddCategoryParameter(Of Modes)("mode")

			_cmdLineBuilder.AddRequiredParameter(Of String)("srcMailbox", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync)
			_cmdLineBuilder.AddRequiredParameter(Of String)("dstMailbox", Modes.MailboxToMailboxSync)
			_cmdLineBuilder.AddRequiredParameter(Of String)("srcServer", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync)
			_cmdLineBuilder.AddRequiredParameter(Of String)("dstServer", Modes.MailboxToMailboxSync)
			_cmdLineBuilder.AddRequiredParameter(Of String)("srcCreds", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync)
			_cmdLineBuilder.AddRequiredParameter(Of String)("dstCreds", Modes.MailboxToMailboxSync)
			_cmdLineBuilder.AddRequiredParameter(Of String)("dstPST", Modes.MailboxToPstSync)

			_cmdLineBuilder.AddOptionalParameter(Of String)("logPath", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync, Modes.PublicFolderToMailboxSync)
			_cmdLineBuilder.AddOptionalParameter(Of Boolean)("overwriteLog", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync, Modes.PublicFolderToMailboxSync)

			'When cancel button is pressed exit application
			If _cmdLineBuilder.ShowDialog(cmdLine, CF.GetConsoleNativeWindow) = DialogResult.Cancel Then
				' Cancel ends Main before any engine exists; the dialog's owner is the window
				' returned by CF.GetConsoleNativeWindow.
				Exit Sub
			End If
		End If

		' Only the environment branch assigns _task, so the dialog path, a skipped branch and a
		' GetTask that returned Nothing all end here.
		If _task Is Nothing Then
			Logger.Log(Diagnostics.TraceEventType.Error, EventSources.Main, $"Unable to retrieve the sync task object with TaskID: {System.Environment.GetEnvironmentVariable("MapiSyncTaskID")}", -1, True)
			Exit Sub
		End If

		Try
			Logger.Log(Diagnostics.TraceEventType.Information, EventSources.Main, $"Retrieved sync task from queue: {vbCrLf}{_task.ToString()}")
			_engine = New MapiSyncEngine(_task, _taskID)

			' The handlers are attached after _engine is created, so they never see Nothing, and
			' they call Stop only while Started is true.
			AddHandler AppDomain.CurrentDomain.ProcessExit,
				Sub()
					Logger.Log(Diagnostics.TraceEventType.Information, EventSources.Main, "The task is exiting due to an AppDomain exit call.")
					If _engine.Started Then _engine.Stop()
				End Sub

			AddHandler AppDomain.CurrentDomain.DomainUnload,
				Sub()
					Logger.Log(Diagnostics.TraceEventType.Information, EventSources.Main, "The task is exiting due to an AppDomain unload event.")
					If _engine.Started Then _engine.Stop()
				End Sub

			AddHandler AppDomain.CurrentDomain.UnhandledException,
				Sub(s As Object, e As UnhandledExceptionEventArgs)
					Logger.Log(Diagnostics.TraceEventType.Error, EventSources.Main, $"The task is exiting due to an unhandled exception in the AppDomain.  Error: {vbCrLf}{e.ExceptionObject.ToString()}.", -1, True)
					If _engine.Started Then _engine.Stop()
				End Sub

			_engine.Start()
			_engine.EngineStopEvent.Wait()

			' Lets queued finalizers finish before Kill ends the process, so Main never returns
			' normally on this path.
			GC.WaitForPendingFinalizers()

			Logger.Log(Diagnostics.TraceEventType.Information, EventSources.Main, "Sync engine has stopped.")

			Diagnostics.Process.GetCurrentProcess().Kill()

		Catch ex As Exception
			' Failures during the engine run are written only to UnhandledExceptions.txt, not to
			' Logger.
			System.IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt",
							 $"{Now.ToString("s")}:: {Diagnostics.Process.GetCurrentProcess().ProcessName} - Current Method: modMain.Main{vbCrLf}{vbTab}{ex.ToString()}{vbCrLf}{vbCrLf}{vbCrLf}")
		End Try

	End Sub

	''' <summary>
	''' All names derive from sessionID. It opens the queue's "-eventFromQueue" event, creates
	''' "-eventFromTask", signals the queue, waits up to 15 s, reads the task from "-mmf" and
	''' signals "-taskRead". Any exception, such as a missing event or map, is logged and yields
	''' Nothing.
	''' </summary>
	Private Function GetTask(taskID As Guid, sessionID As Guid) As SyncTask
		Try
			Using queueReadyHandle = EventWaitHandle.OpenExisting($"{sessionID.ToString()}-eventFromQueue")
				' Auto-reset, so one Set from the other side releases a single WaitOne.
				Using taskReadyHandle As New EventWaitHandle(initialState:=False, mode:=EventResetMode.AutoReset, name:=$"{sessionID.ToString()}-eventFromTask")
					queueReadyHandle.Set()

					' On timeout nothing is read and "-taskRead" is not signalled.
					If Not taskReadyHandle.WaitOne(15000) Then
						Return Nothing
					End If

					' Open the existing MMF.
					Using inboundParams As MemoryMappedFile = MemoryMappedFile.OpenExisting($"{sessionID.ToString()}-mmf")
						' Create accessor for mmf 
						Dim mmfAccessor As MemoryMappedViewAccessor = inboundParams.CreateViewAccessor()

						' The map holds a 32-bit length at offset 0 followed by that many
						' serialized bytes from offset 4; a length of 200 reads bytes 4 to 203,
						' and 0 means no task.
						Dim jobLength = mmfAccessor.ReadInt32(0)
						If jobLength <> 0 Then
							Dim storageBuffer(0 To jobLength - 1) As Byte
							mmfAccessor.ReadArray(Of Byte)(4, storageBuffer, 0, jobLength)

							Dim deserializedJob = ServiceTaskItem.Descriptor.Serializer.FromBytes(storageBuffer)
							' A Nothing result leaves GetTask and _taskID unset, but "-taskRead"
							' is still signalled below.
							If deserializedJob IsNot Nothing Then
								_taskID = taskID
								GetTask = deserializedJob.SyncTask
							End If
						End If
					End Using

					Dim readyHandle As EventWaitHandle = Nothing
					If EventWaitHandle.TryOpenExisting($"{sessionID.ToString()}-taskRead", readyHandle) Then
						readyHandle.Set()
					End If
				End Using
			End Using

		Catch ex As Exception
			Logger.Log(Diagnostics.TraceEventType.Error, EventSources.Main, $"Unable to get task details from the task engine.  The expected IPC channel never became available. {ex.ToString()}", -1, True)
		End Try

		' GetTask is the implicit return variable, still Nothing unless a task was read.
		Return GetTask
	End Function

	''' <summary>
	''' Writes TaskLogs\&lt;logFileName&gt;.svclog under the sync log path; AutoFlush writes each
	''' entry out at once, and UseGlobalLock serializes listener access across threads.
	''' </summary>
	Public Sub SetupLogging(logFileName As String)
		Diagnostics.Trace.UseGlobalLock = True
		Diagnostics.Trace.AutoFlush = True

		_traceLog = New System.Diagnostics.XmlWriterTraceListener(Path.Combine(Settings.SyncLoggingPath, "TaskLogs", $"{logFileName}.svclog"), "PowershellProxy")
		_traceLog.TraceOutputOptions = TraceOptions.LogicalOperationStack Or TraceOptions.DateTime
		' The year, hour, minute and second digits are read as hex so they appear unchanged in the
		' Guid text (hour 15 becomes byte 0x15), while month and day stay plain numbers. The
		' shifts by 8, 16 and 24 place hour, minute and second in bytes 1 to 3 of the
		' little-endian eight-byte array, and the other bytes stay zero.
		Trace.CorrelationManager.ActivityId = New System.Guid(CInt(Val("&H" & DateTime.Now.Year.ToString())), CShort(DateTime.Now.Month), CShort(DateTime.Now.Day),
															  BitConverter.GetBytes(CLng(Val("&H" & DateTime.Now.Hour)) << 8 _
																				 Or CLng(Val("&H" & DateTime.Now.Minute)) << 16 _
																				 Or CLng(Val("&H" & DateTime.Now.Second)) << 24))
		Trace.CorrelationManager.StartLogicalOperation("Mapi Sync Startup")
		Trace.Listeners.Add(_traceLog)
		Trace.TraceInformation($"MapiSync Instance startup for {logFileName}")


	End Sub

	''' <summary>
	''' Every row is 74 characters: 4 + 66 + 4 for blank rows and 4 + 10 + 56 + 4 for text rows;
	''' PadRight never truncates, so text over 56 characters widens its row.
	''' </summary>
	Public Sub WriteLogHeader()

		Dim header As XElement

		header = <yellow></yellow>
		header.Add($"{New String("="c, 74)}")
		CF.WL(header)
		header = <yellow></yellow>
		header.Add($"===={Space(66)}====")
		CF.WL(header)


		Dim version As FileVersionInfo = Diagnostics.Process.GetCurrentProcess.MainModule.FileVersionInfo
		Dim titleString As String = version.CompanyName & " - " & IO.Path.GetFileName(version.FileName)
		header = <yellow></yellow>
		header.Add($"====          {titleString.PadRight(56, " "c)}====")
		CF.WL(header)

		Dim copyRightString As String = version.LegalCopyright
		header = <yellow></yellow>
		header.Add($"====          {copyRightString.PadRight(56, " "c)}====")
		CF.WL(header)

		Dim tempString As String = "This application requires a valid license."
		header = <yellow></yellow>
		header.Add($"====          {tempString.PadRight(56, " "c)}====")
		CF.WL(header)

		tempString = "Execution implies acceptance of the EULA."
		header = <yellow></yellow>
		header.Add($"====          {tempString.PadRight(56, " "c)}====")
		CF.WL(header)

		header = <yellow></yellow>
		header.Add($"===={Space(66)}====")
		CF.WL(header)

		header = <yellow></yellow>
		header.Add($"{New String("="c, 74)}")
		CF.WL(header)

	End Sub

	''' <summary>
	''' Drains the whole queue, pauses 100 ms and repeats until _exiting is set; each entry is
	''' emitted as "&lt;entry type&gt; :: &lt;message&gt;" with its consoleOnly flag.
	''' </summary>
	Private Sub logWriter()
		Do Until _exiting

			' Count converts to Boolean, so the loop runs while any item is queued.
			Do While _logQueue.Count
				Dim item As (XElement, EventLogEntryType, Boolean)

				If _logQueue.TryDequeue(item) Then
					Dim msgType = item.Item2
					Dim temp = <gray></gray>
					temp.Add(item.Item2.ToString())
					temp.Add(" :: ")
					temp.Add(item.Item1)
					CF.WL(temp, item.Item3)
				End If
			Loop
			' A thread joining itself cannot complete, so this just blocks for the 100 ms timeout.
			Thread.CurrentThread.Join(100)
		Loop
	End Sub

	''' <summary>
	''' Only the message is queued, and the stack trace is dropped; this overload is chosen when the
	''' argument's static type is MapiException.
	''' </summary>
	Public Sub LogError(ex As MapiException, Optional ByVal msgType As EventLogEntryType = EventLogEntryType.Error, Optional consoleOnly As Boolean = False)
		LogStatus(ex.Message, msgType, consoleOnly)
	End Sub

	Public Sub LogError(ex As Exception, Optional ByVal msgType As EventLogEntryType = EventLogEntryType.Error, Optional consoleOnly As Boolean = False)
		LogStatus(ex.Message, msgType, consoleOnly)
	End Sub

	Public Sub LogStatus(msg As XElement, Optional ByVal msgType As EventLogEntryType = EventLogEntryType.Information, Optional consoleOnly As Boolean = False)
		_logQueue.Enqueue((msg, msgType, consoleOnly))
	End Sub

	Public Sub LogStatus(msg As String, Optional ByVal msgType As EventLogEntryType = EventLogEntryType.Information, Optional consoleOnly As Boolean = False)
		' Wraps plain text in a <cur> element so both overloads enqueue the same tuple shape.
		Dim msgElement = <cur></cur>
		msgElement.Add(msg)
		LogStatus(msgElement, msgType, consoleOnly)
	End Sub

	Public Sub ShowHelp()

	End Sub

End Module

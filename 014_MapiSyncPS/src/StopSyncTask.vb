' A PowerShell cmdlet that stops sync tasks given a single ID, a list of IDs, or, with neither,
' all of them. BeginProcessing may ask once for confirmation for the list form. ProcessRecord then
' runs per pipeline record and prompts per task. The answers ShouldContinue writes into yta and
' nta are kept across records, so a yes-to-all or no-to-all answer holds for the rest of the call.
' Single tasks are cancelled through the working table; stopping everything instead kills the
' worker processes by name.
#Region "Imports"
Imports System.Management.Automation
Imports System.IO
Imports System.Diagnostics
#End Region

<Cmdlet(VerbsLifecycle.Stop, "SyncTask", DefaultParameterSetName:="StopAll")>
Public Class StopSyncTask
	Inherits BaseCmdlet

	''' <summary>
	''' Filled by ShouldContinue's yes-to-all output; once True, later per-task prompts are skipped
	''' and tasks are stopped directly.
	''' </summary>
	Dim yta As Boolean
	''' <summary>
	''' Filled by the no-to-all output; once True, ProcessRecord returns immediately.
	''' </summary>
	Dim nta As Boolean

	''' <summary>
	''' The default is an empty array rather than Nothing, so Length reads 0 when no IDs are bound;
	''' TaskConverter turns piped objects into Guids first.
	''' </summary>
	<Parameter(ParameterSetName:="TaskIDs", Position:=0, Mandatory:=False)>
	<TaskConverter()>
	<ValidateNotNull>
	Property TaskIDList As Guid() = New Guid() {}

	''' <summary>
	''' Guid.Empty, the unbound default, means no single task was named.
	''' </summary>
	<Parameter(ParameterSetName:="Task", Position:=0, ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False)>
	Public Property TaskID As Guid

	<Parameter(ParameterSetName:="StopAll")>
	Public Property Force As SwitchParameter

	Protected Overrides Sub BeginProcessing()
		MyBase.BeginProcessing()

		' One batch prompt for the list form, before any record is processed.
		If ParameterSetName = "TaskIDs" Then
			If Not Force.ToBool Then
				If Not ShouldContinue($"Attempt to stop {TaskIDList.Length} tasks?", "Confirm stop all", yta, nta) Then
					' Only no-to-all halts; a plain no still lets ProcessRecord prompt for each
					' ID.
					If nta Then Me.StopProcessing()
				End If
			End If
		End If
	End Sub


	Protected Overloads Overrides Sub ProcessRecord()
		If nta Then Exit Sub

		If Me.ParameterSetName = "TaskIDs" Then
			If Force.IsPresent Then
				yta = True
				StopAll(TaskIDList)
			End If

			' An Integer used as a Boolean: zero IDs means nothing to do.
			If TaskIDList.Length Then
				For Each itm In TaskIDList
					If Not itm = Guid.Empty Then
						' A plain no skips only this ID; a yes, or an earlier yes-to-all, falls to
						' the Else branch.
						If Not yta AndAlso Not ShouldContinue($"Stop task with ID: {itm}?", "Confirm stop", yta, nta) Then
							If nta Then Exit Sub
						Else
							' IDs found in neither the queue table nor the working table are
							' ignored.
							If Loader._ostTaskQueueTable.Contains(itm) OrElse Loader._ostTaskWorkingTable.Contains(itm) Then StopTask(itm)
						End If
					End If
				Next
			Else
				Exit Sub
			End If
		Else
			If Not TaskID = Guid.Empty Then
				If Not yta AndAlso Not ShouldContinue($"Stop task with ID: {TaskID}?", "Confirm stop", yta, nta) Then
					If nta Then
						Me.StopProcessing()
					End If
				Else
					StopTask(TaskID)
				End If
			ElseIf Force.ToBool OrElse ShouldContinue("Stop all tasks?", "Confirm stop of all tasks") Then
				StopAll(Nothing)
			End If

		End If

	End Sub

	''' <summary>
	''' Does nothing when the working table has no entry for the ID or the task has no process.
	''' </summary>
	Public Sub StopTask(taskID As Guid)
		Dim _tsk = Loader._ostTaskWorkingTable(taskID)
		If _tsk IsNot Nothing Then
			If Not _tsk.Process Is Nothing Then
				_tsk.CancelIfActive()

			End If
		End If
	End Sub

	Private Sub StopAll(taskIDs As IEnumerable(Of Guid))

		' no task IDs given: kill any worker process
		If taskIDs Is Nothing OrElse Not taskIDs.Any Then

			' The suffix follows this process's bitness, e.g. a setting of "Sync.exe" on a 64-bit
			' process gives "Sync64".
			Dim wpName As String = Path.GetFileNameWithoutExtension(Settings.WorkerProcessName) & (If(IntPtr.Size = 4, "32", "64"))
			For Each prc In Process.GetProcessesByName(wpName)
				prc.Kill()
			Next
			Exit Sub
		End If

		' Cancels each working-table task whose ID is in the list and that has a process; the
		' cancel flag is never set here.
		Loader._ostTaskWorkingTable.ProcessItems(Sub(taskID, task, tag, ByRef cancel)
													  If taskIDs.Any(Function(__) __ = taskID) Then
														  If Not task.Process Is Nothing Then
															  task.CancelIfActive

														  End If
													  End If
												  End Sub)


	End Sub

	''' <summary>
	''' Lets piped objects bind to TaskIDList: Guids, SyncTask objects and objects with a TaskID
	''' property are reduced to Guids, and anything else passes through unchanged.
	''' </summary>
	Friend Class TaskConverterAttribute
		Inherits ArgumentTransformationAttribute

		Public Overrides Function Transform(engineIntrinsics As System.Management.Automation.EngineIntrinsics,
					inputData As Object) As Object
			If TypeOf inputData Is IEnumerable _
			AndAlso CType(inputData, IEnumerable).OfType(Of PSObject)().Count Then
				Dim items = CType(inputData, IEnumerable).OfType(Of PSObject)()
				If items.All(Function(__) __.Properties.Match("TaskID", PSMemberTypes.NoteProperty).Count _
				 AndAlso TypeOf (__.Properties("TaskID").Value) Is Guid) Then
					Return (From __ In items
							Select CType(__.Properties("TaskID").Value, Guid)).ToArray
				End If
			ElseIf TypeOf inputData Is PSObject Then
				With CType(inputData, PSObject)
					If TypeOf (.BaseObject) Is Guid Then
						Return .BaseObject
					ElseIf TypeOf (.BaseObject) Is MapiSyncTask.SyncTask Then
						Return CType(.BaseObject, MapiSyncTask.SyncTask).TaskID
					' Any TaskID property value is returned as it is, leaving type conversion to
					' the parameter binder.
					ElseIf .Properties.Match("TaskID").Count Then
						Return .Properties("TaskID").Value
					Else

						Return inputData
					End If
				End With
			ElseIf TypeOf inputData Is MapiSyncTask.SyncTask Then
				Return CType(inputData, MapiSyncTask.SyncTask).TaskID
			End If

			Return inputData
		End Function
	End Class

End Class

' Removes sync tasks by ID from the loader's queued and working task tables and reports how many
' were removed. TaskConverter reduces piped tasks, Guids or objects carrying a TaskID to Guids
' before binding. ProcessRecord then either removes everything at once under Force or asks about
' each task. RemoveTask does the per-ID work and falls back to plain removal from either table
' when the normal path throws.
Imports System
Imports System.Management
Imports System.Management.Automation
Imports System.Collections.Generic
Imports MapiSyncTask

<Cmdlet(VerbsCommon.Remove, "SyncTask")> _
Public Class RemoveSyncTask
    Inherits BaseCmdlet

    ''' <summary>
    ''' PowerShell applies the TaskConverter transformation before ValidateNotNull, so a piped
    ''' SyncTask arrives here already reduced to its Guid.
    ''' </summary>
    <Parameter(Position:=0, Mandatory:=True, ParameterSetName:="taskids", ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True)> _
    <ValidateNotNull()> _
    <TaskConverter()> _
    Public Property [TaskID] As Guid() = {}

    <Parameter(Mandatory:=False)> _
    Public Property Force As SwitchParameter

    Protected Overrides Sub ProcessRecord()
        Dim bForceAll As Boolean
        Dim bSkipAll As Boolean = False

        With Me
            If .TaskID.Length = 0 Then Exit Sub

            Dim removedCount As Integer = 0
            ' Under Force every ID is removed up front, and bForceAll also makes the loop below
            ' skip its prompts. Any ID still present in a table after RemoveAll therefore gets a
            ' second attempt.
            If .Force.ToBool Then
                bForceAll = True
                removedCount = .RemoveAll(.TaskID)
            End If

            For Each taskid As Guid In .TaskID
                ' ShouldContinue sets bForceAll on Yes to All, so later IDs go through without
                ' asking, and sets bSkipAll on No to All, which ends the run. A plain No skips
                ' only this ID. An empty Guid skips the prompt and goes straight to the table
                ' check.
                If taskid <> Nothing AndAlso Not bForceAll AndAlso Not .ShouldContinue(String.Format("Remove task with ID: {0}?", taskid), "Confirm remove", bForceAll, bSkipAll) Then
                    If bSkipAll Then
                        Exit Sub
                    Else
                        Continue For
                    End If
                ElseIf Loader._ostTaskQueueTable.Contains(taskid) OrElse Loader._ostTaskWorkingTable.Contains(taskid) Then
                    'value is good, try to remove it
                    If .RemoveTask(taskid) Then
                        removedCount += 1
                    End If
                End If
            Next

            ' Nothing is written when no task was removed, so the cmdlet produces no output
            ' instead of 0.
            If removedCount <> 0 Then .WriteObject(removedCount)
        End With
    End Sub
    ''' <summary>
    ''' Returns whether either table gave up the ID. A working task whose Process is set is left in
    ''' place and reported as a non-terminating error, and the result then reflects only the queue
    ''' removal.
    ''' </summary>
    Public Function RemoveTask(taskID As Guid) As Boolean
        'attempt to remove the task normally
        Try
            'check if the task is still queued
            RemoveTask = Loader._ostTaskQueueTable.RemoveItem(taskID)

            If Loader._ostTaskWorkingTable.Contains(taskID) Then
                'task is active, is it processing
                Dim ti As MapiSyncTask.ServiceTaskItem = Loader._ostTaskWorkingTable.Item(taskID)
                If ti Is Nothing Then
                    'this is a corrupt task object, remove it and return true
                    WriteWarning("The task to be removed is corrupted and will be forcibly removed.")
                    RemoveTask = Loader._ostTaskWorkingTable.RemoveItem(taskID)
                    Exit Function
                End If

                If ti IsNot Nothing Then
                    If ti.Process Is Nothing Then
                        'there is no process, the task can be removed
                        RemoveTask = Loader._ostTaskWorkingTable.RemoveItem(taskID)
                        Exit Function
                    Else
                        'still processing somewhere
                        WriteError((New Exception(String.Format("The TaskID '{0}' is in use and is being processed and cannot be removed at this time.", taskID))).AsErrorRecord(Nothing, Nothing, ErrorCategory.NotSpecified))
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception in the normal path is treated as a corrupt task. The queue table is
            ' tried first and the working table only if that fails; if both fail, the result keeps
            ' whatever value it held when the exception was raised.
            WriteWarning(String.Format("The task to be removed is corrupted and will be forcibly removed.  TaskError: [{0}]", ex.Message))

            'unable to remove the task using normal methods, force removal
            If Loader._ostTaskQueueTable.RemoveItem(taskID) Then
                Return True
            ElseIf Loader._ostTaskWorkingTable.RemoveItem(taskID) Then
                Return True
            End If
        End Try
    End Function
    ''' <summary>
    ''' The function name doubles as the counter and starts at 0, so for three IDs of which two are
    ''' removed it returns 2.
    ''' </summary>
    Private Function RemoveAll(taskIDs As IEnumerable(Of Guid)) As Integer
        For Each tid In taskIDs
            If RemoveTask(tid) Then RemoveAll += 1
        Next

        Return RemoveAll
    End Function

    Friend Class TaskConverterAttribute
        Inherits ArgumentTransformationAttribute

        Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
            ' An enumerable holding PSObjects becomes a Guid array only when every item has a
            ' TaskID note property holding a Guid; if any item lacks one, the input is returned
            ' unchanged. A string is enumerable but holds no PSObjects, so it falls through to the
            ' checks below.
            If TypeOf inputData Is IEnumerable AndAlso DirectCast(inputData, IEnumerable).OfType(Of PSObject)().Count() <> 0 Then
                'a list of objects with a TaskID property
                Dim items As IEnumerable(Of PSObject) = DirectCast(inputData, IEnumerable).OfType(Of PSObject)()
                If items.All(Function(item) item.Properties.Match("TaskID", PSMemberTypes.NoteProperty).Count <> 0 AndAlso TypeOf item.Properties("TaskID").Value Is Guid) Then
                    Return items.Select(Function(item) CType(item.Properties("TaskID").Value, Guid)).ToArray()
                End If
            ElseIf TypeOf inputData Is PSObject Then
                Dim pso As PSObject = DirectCast(inputData, PSObject)
                If TypeOf pso.BaseObject Is Guid Then
                    Return pso.BaseObject
                ElseIf TypeOf pso.BaseObject Is MapiSyncTask.SyncTask Then
                    Return DirectCast(pso.BaseObject, MapiSyncTask.SyncTask).TaskID
                ElseIf pso.Properties.Match("TaskID").Count <> 0 Then
                    Return pso.Properties("TaskID").Value
                Else
                    Return inputData
                End If
            ElseIf TypeOf inputData Is MapiSyncTask.SyncTask Then
                Return DirectCast(inputData, MapiSyncTask.SyncTask).TaskID
            End If

            Return inputData
        End Function
    End Class

End Class

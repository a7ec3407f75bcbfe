' Stores a sync task in the task queue table and writes a PSObject with the resulting TaskID. A
' bare SyncTask is attached to an existing entry found by TaskID in the queue or working table; a
' ServiceTaskItem is stored under its own SyncTask.TaskID. TaskTransformer first unwraps piped
' PSObjects into either type.
Imports System
Imports System.Collections.Generic
Imports System.Management.Automation
Imports MapiSyncTask

<Cmdlet("Update", "SyncTask")>
Public Class UpdateSyncTask
    Inherits BaseCmdlet

    Protected Overrides Sub ProcessRecord()
        ' Task has already passed through TaskTransformer; a value of any other type matches
        ' neither branch, so nothing is stored or written.
        If TypeOf (Task) Is SyncTask Then
            If TaskID = Guid.Empty Then
                Throw New PSArgumentException("A TaskID parameter is required when the Task object type is 'SyncTask'.")
            End If

            Dim taskObj As ServiceTaskItem
            ' The queue table is tried first, then the working table; an ID found in neither
            ' raises an argument error.
            taskObj = Loader._ostTaskQueueTable(TaskID)
            If taskObj Is Nothing Then
                taskObj = Loader._ostTaskWorkingTable(TaskID)

                If taskObj Is Nothing Then
                    Throw New PSArgumentException("The TaskID provided could not be found in the task queue.")
                End If
            End If

            taskObj.SyncTask = CType(Task, SyncTask)

            ' Gives a name such as "Sync from [A] src.log to [B] dst.log", used only when the
            ' entry has no name yet, so an existing name is kept.
            Dim taskName As String = [String].Format("Sync from [{0}] {1} to [{2}] {3}",
                         taskObj.SyncTask.SourceStoreType, taskObj.SyncTask.Source.LogFileName.ToString(),
                         taskObj.SyncTask.TargetStoreType.ToString(), taskObj.SyncTask.Target.LogFileName.ToString())

            If String.IsNullOrEmpty(taskObj.TaskName) Then
                taskObj.TaskName = taskName
            End If

            Dim resultantTaskID As Guid = Loader._ostTaskQueueTable.AddOrUpdate(TaskID, taskObj)
            ' Under its own ID, so it stands in the queue table only, not also in the working table.
            Loader._ostTaskWorkingTable.RemoveItem(TaskID)

            ' The TaskID note property lets the output be piped straight into
            ' Start-SyncTaskMonitor, which binds TaskID by property name.
            Dim psObj As New PSObject()
            psObj.Properties.Add(New PSNoteProperty("TaskID", resultantTaskID))
            Me.WriteObject(psObj)
        ElseIf TypeOf (Task) Is ServiceTaskItem Then
            'This is a little more delicate.
            Dim resultantTaskID As Guid = Loader._ostTaskQueueTable.AddOrUpdate(CType(Task, ServiceTaskItem).SyncTask.TaskID, CType(Task, ServiceTaskItem))
            ' The -TaskID parameter plays no part in this branch, and the working table is left as
            ' it is.
            Dim psObj As New PSObject()
            psObj.Properties.Add(New PSNoteProperty("TaskID", resultantTaskID))
            Me.WriteObject(psObj)
        End If
    End Sub

    <Parameter(Mandatory:=True, Position:=0, ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True)>
    <TaskTransformer()>
    <[Alias]("SyncTask")>
    Public Property Task As Object

    <Parameter(Mandatory:=False, Position:=1)>
    Public Property TaskID As Guid

    ''' <summary>
    ''' Lets -Task accept a wrapped object, or one that carries the task in a Task or SyncTask
    ''' property.
    ''' </summary>
    Private Class TaskTransformerAttribute
        Inherits ArgumentTransformationAttribute

        ''' <summary>
        ''' Checks in order: the PSObject's base object, then a Task property, then a SyncTask
        ''' property, returning the first SyncTask or ServiceTaskItem found. Anything else is
        ''' returned unchanged, and ProcessRecord then matches neither type.
        ''' </summary>
        Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
            If TypeOf (inputData) Is PSObject Then
                Dim p As PSObject = CType(inputData, PSObject)
                If (TypeOf p.BaseObject Is SyncTask) Then
                    Return p.BaseObject
                ElseIf (TypeOf p.BaseObject Is ServiceTaskItem) Then
                    Return p.BaseObject
                ElseIf (p.Properties.Match("Task").Count) Then
                    If (TypeOf p.Properties.Item("Task").Value Is SyncTask) Then
                        Return p.Properties.Item("task").Value
                    ElseIf (TypeOf p.Properties.Item("Task").Value Is ServiceTaskItem) Then
                        Return p.Properties.Item("task").Value
                    End If
                End If
                If (p.Properties.Match("SyncTask").Count) Then
                    If (TypeOf p.Properties.Item("SyncTask").Value Is SyncTask) Then
                        Return p.Properties.Item("SyncTask").Value
                    ElseIf (TypeOf p.Properties.Item("SyncTask").Value Is ServiceTaskItem) Then
                        Return p.Properties.Item("SyncTask").Value
                    End If
                End If
            End If
            Return inputData
        End Function

    End Class

End Class

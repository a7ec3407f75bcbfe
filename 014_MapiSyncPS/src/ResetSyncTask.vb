' A PowerShell cmdlet that sets service task items to the Reset state and outputs how many it
' reset. Each task ID is checked first in the queue table and then in the working table. A
' working-table entry that qualifies is always removed from that table. It is written back to the
' queue as Reset only if the queue entry was not already reset. The count builds up across
' pipeline records and is written once at the end.
Imports System.Management.Automation
Imports System.Data.NoSQL.ObjectStore
Imports MapiSyncTask


<Cmdlet(VerbsCommon.Reset, "SyncTask", DefaultParameterSetName:=NameOf(ResetSyncTask.SetNames.Simple))>
Public Class ResetSyncTask

    Inherits BaseCmdlet

    ''' <summary>
    ''' Total resets across all pipeline input; a task reset through both tables counts once.
    ''' </summary>
    Private _resetCount As Int32

#Region "Parameter Sets"
    Friend Enum SetNames
        Simple = 0
        WithRights
        OWSSTT
        OWSTTS
        OWSSTTND
        OWSTTSND
        FS
        FSNSD
        FSNTD
        FSND
    End Enum
#End Region

#Region "Parameters"
    <GuidArrayTransformAttribute()>
    <Parameter(ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False, Position:=0, ParameterSetName:=NameOf(SetNames.Simple))>
    Public Property TaskID As Guid()
    'Optional
    <Parameter(Mandatory:=False)>
    Public Property IncludeCompletedTasks As SwitchParameter
#End Region

#Region "Overrides"
    Protected Overrides Sub BeginProcessing()
        Call MyBase.BeginProcessing()
        Call CheckServiceStatus()

    End Sub

    Protected Overrides Sub ProcessRecord()
        If TaskID Is Nothing OrElse TaskID.Length = 0 Then
            ' With no IDs given, every ID in both tables is visited, so an ID held in both tables
            ' is handled twice.
            For Each id In Loader._ostTaskQueueTable.GetItemIDs.Concat(Loader._ostTaskWorkingTable.GetItemIDs)
                Call ResetTask(id)
            Next
        Else
            For Each id In TaskID
                Call ResetTask(id)
            Next
        End If

    End Sub

    Protected Overrides Sub EndProcessing()
        Call MyBase.EndProcessing()
        Call WriteObject(_resetCount)

    End Sub
#End Region

    Private Sub ResetTask(TaskID As Guid)
        Dim found As Boolean = False
        Dim t As ServiceTaskItem = Loader._ostTaskQueueTable(TaskID)
        If t IsNot Nothing Then
            ' Relies on enum order: every state at or after Complete counts as finished, and the
            ' ElseIf below is reachable only if Complete_NoChanges sorts before Complete.
            If t.State >= ServiceTaskItem.WorkStatus.Complete OrElse t.State = ServiceTaskItem.WorkStatus.DeadException Then
                found = True
                t.State = ServiceTaskItem.WorkStatus.Reset
                t.ResetCount = 0
                Loader._ostTaskQueueTable.AddOrUpdate(TaskID, t)
                _resetCount += 1

            ElseIf t.State = ServiceTaskItem.WorkStatus.Complete_NoChanges Then
                If IncludeCompletedTasks.ToBool Then
                    found = True
                    t.ResetCount = 0
                    t.State = ServiceTaskItem.WorkStatus.Reset
                    Loader._ostTaskQueueTable.AddOrUpdate(TaskID, t)
                    _resetCount += 1

                End If

            End If

        End If

        t = Loader._ostTaskWorkingTable(TaskID)
        If t IsNot Nothing Then
            ' An InProcess item with no Process attached also qualifies for reset.
            If t.State >= ServiceTaskItem.WorkStatus.Complete OrElse t.State = ServiceTaskItem.WorkStatus.DeadException OrElse (t.State = ServiceTaskItem.WorkStatus.InProcess AndAlso t.Process Is Nothing) Then
                Loader._ostTaskWorkingTable.RemoveItem(TaskID)
                ' Skips re-queueing when the queue entry was already reset, so the task is not
                ' overwritten or counted twice.
                If found = False Then
                    t.State = ServiceTaskItem.WorkStatus.Reset
                    t.ResetCount = 0
                    Loader._ostTaskQueueTable.AddOrUpdate(TaskID, t)
                    _resetCount += 1

                End If

            End If

        End If

    End Sub

End Class

' Lists sync tasks from two object-store tables, the working table and the queue table, and always
' reads the working table first. ProcessRecord picks one of three lookups: by TaskID, by a
' TaskName wildcard, or, when neither is given, a full listing that branches further on -First,
' -Skip and -TaskIDsOnly. Full task objects all go through the local writeTaskItem, which applies
' the -States filter and sets the display columns. -TaskIDsOnly writes bare IDs instead.
Imports MapiSyncTask
Imports System.Management.Automation
Imports System.Data.NoSQL.ObjectStore

<Cmdlet("Get", "SyncTask", SupportsPaging:=True, DefaultParameterSetName:="default")>
Public Class GetSyncTask
    Inherits BaseCmdlet

    ''' <summary>
    ''' Objects written by this cmdlet carry a TaskID note, so they can be piped back in by property
    ''' name. Left unbound, it stays Guid.Empty, which ProcessRecord reads as no ID given.
    ''' </summary>
    <Parameter(Mandatory:=False, _
        Position:=0, _
        ValueFromPipeline:=True, _
        ValueFromPipelineByPropertyName:=True, _
        ParameterSetName:="default")>
    Public Property TaskID As Guid

    <Parameter(Mandatory:=False, _
       Position:=0, _
       ParameterSetName:="TaskName")>
    Public Property TaskName As String

    <Parameter(Mandatory:=False, _
                ParameterSetName:="ids")>
    Public Property TaskIDsOnly As SwitchParameter

    <Parameter(Mandatory:=False, _
                ParameterSetName:="states")>
    Public Property States As ServiceTaskItem.WorkStatus()

    Protected Overrides Sub BeginProcessing()
        ' BeginProcessing runs once before any pipeline input, so this runs once per call however
        ' many TaskIDs are piped in.
        Loader.WriteTaskUtilization(Me.Host)

        MyBase.BeginProcessing()
    End Sub

    Protected Overrides Sub ProcessRecord()
        ' Every full task object is written through this step. With States unset every task
        ' passes; otherwise its State must equal one of the listed values, so an empty States
        ' array writes nothing. A passing task is wrapped with its table key as TaskID and four
        ' default display columns.
        Dim writeTaskItem = Sub(TaskID As Guid, task As ServiceTaskItem)
                                If Me.States Is Nothing OrElse Me.States.Any(Function(__) __ = task.State) Then
                                    Dim tmp As New PSObject(task)
                                    tmp.AddNote("TaskID", TaskID)
                                    tmp.SetDefaultDisplayProps("TaskID", "TaskName", "QueuePosition", "State")
                                    Me.WriteObject(tmp)
                                End If
                            End Sub

        ' An empty Guid and an empty name mean neither lookup was asked for.
        ' PagingParameters.First defaults to UInt64.MaxValue, so comparing it with Int32.MaxValue
        ' tells whether -First was given. The branches then cover First and Skip, First only, Skip
        ' only, and neither; for example, -First 10 alone takes the second branch and -Skip 3
        ' alone the third.
        If (Me.TaskID = Guid.Empty) AndAlso (String.IsNullOrEmpty(Me.TaskName)) Then
            If (Me.PagingParameters.First < [Int32].MaxValue) AndAlso (Me.PagingParameters.Skip > 0) Then
                If Me.TaskIDsOnly Then
                    ' IDs go out straight from each table with no merging, so an ID held in both
                    ' tables can appear twice, unlike on the object paths.
                    Dim resultsWorking = Loader._ostTaskWorkingTable.GetItemIDs
                    ' Paging runs over the working table's IDs followed by the queue table's, so
                    ' -First 5 -Skip 2 gives at most 5 IDs in all.
                    For Each item In resultsWorking.Skip(Me.PagingParameters.Skip).Take(Me.PagingParameters.First)
                        Me.WriteObject(item)
                    Next

                    Dim resultsQueue = Loader._ostTaskQueueTable.GetItemIDs
                    ' Only the working table uses the raw -Skip and -First; the queue table's skip
                    ' and take come from Loader.QueueTablePaging.
                    Dim queuePaging = Loader.QueueTablePaging(Me.PagingParameters.Skip, Me.PagingParameters.First)
                    For Each item In resultsQueue.Skip(queuePaging.Item1).Take(queuePaging.Item2)
                        Me.WriteObject(item)
                    Next
                Else
                    Dim items As New Dictionary(Of Guid, ServiceTaskItem)
                    ' A task in both tables is listed once, with its queue table entry.
                    Dim combinedItemAdder = Sub(itemID As Guid, item As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                items(itemID) = item
                                            End Sub

                    ' Both tables feed one dictionary, so nothing is written until both reads
                    ' finish, and the States filter then runs over the merged set.
                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(combinedItemAdder, (Me.PagingParameters.Skip, Me.PagingParameters.First))
                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(combinedItemAdder, Loader.QueueTablePaging(Me.PagingParameters.Skip, Me.PagingParameters.First))

                    For Each item In items
                        writeTaskItem(item.Key, item.Value)
                    Next
                End If
            ElseIf (Me.PagingParameters.First < [Int32].MaxValue) Then
                If Me.TaskIDsOnly Then
                    Dim resultsWorking = Loader._ostTaskWorkingTable.GetItemIDs
                    For Each item In resultsWorking.Take(Me.PagingParameters.First)
                        Me.WriteObject(item)
                    Next

                    Dim resultsQueue = Loader._ostTaskQueueTable.GetItemIDs
                    ' With no -Skip, -1 goes in as the skip value, and only the take count (Item2)
                    ' of the result is used.
                    For Each item In resultsQueue.Take(Loader.QueueTablePaging(-1, Me.PagingParameters.First).Item2)
                        Me.WriteObject(item)
                    Next
                Else
                    Dim items As New Dictionary(Of Guid, ServiceTaskItem)
                    Dim combinedItemAdder = Sub(itemID As Guid, item As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                items(itemID) = item
                                            End Sub

                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(combinedItemAdder, (-1, Me.PagingParameters.First))
                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(combinedItemAdder, Loader.QueueTablePaging(-1, Me.PagingParameters.First))

                    For Each item In items
                        writeTaskItem(item.Key, item.Value)
                    Next
                End If
            ElseIf (Me.PagingParameters.Skip) Then
                If Me.TaskIDsOnly Then
                    Dim resultsWorking = Loader._ostTaskWorkingTable.GetItemIDs
                    ' CInt throws OverflowException for a -Skip above Int32.MaxValue.
                    For Each item In resultsWorking.Skip(CInt(Me.PagingParameters.Skip))
                        Me.WriteObject(item)
                    Next

                    Dim resultsQueue = Loader._ostTaskQueueTable.GetItemIDs
                    For Each item In resultsQueue.Skip(Loader.QueueTablePaging(Me.PagingParameters.Skip, -1).Item1)
                        Me.WriteObject(item)
                    Next
                Else
                    Dim items As New Dictionary(Of Guid, ServiceTaskItem)
                    Dim combinedItemAdder = Sub(itemID As Guid, item As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                items(itemID) = item
                                            End Sub

                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(combinedItemAdder, (Me.PagingParameters.Skip, -1))
                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(combinedItemAdder, Loader.QueueTablePaging(Me.PagingParameters.Skip, -1))

                    For Each item In items
                        writeTaskItem(item.Key, item.Value)
                    Next
                End If
            Else
                If Me.TaskIDsOnly Then
                    Dim resultsWorking = Loader._ostTaskWorkingTable.GetItemIDs
                    For Each item In resultsWorking
                        Me.WriteObject(item)
                    Next

                    Dim resultsQueue = Loader._ostTaskQueueTable.GetItemIDs
                    For Each item In resultsQueue
                        Me.WriteObject(item)
                    Next
                Else
                    ' Unpaged objects stream out as each table is visited, with no dictionary, so
                    ' a task in both tables is written once per table.
                    Loader._ostTaskWorkingTable.ProcessItems(Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                                 writeTaskItem(taskID, task)
                                                             End Sub)
                    Loader._ostTaskQueueTable.ProcessItems(Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                               writeTaskItem(taskID, task)
                                                           End Sub)
                End If
            End If
        ElseIf Not String.IsNullOrEmpty(Me.TaskName) Then
            Loader._ostTaskWorkingTable.ProcessItems(Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                         ' Lowering both sides makes Like match without
                                                         ' regard to case while keeping its wildcards (* ? #
                                                         ' and brackets); for example, 'mail*' matches a task
                                                         ' named 'Mailbox Sync'.
                                                         If task.TaskName.ToLower Like Me.TaskName.ToLower Then
                                                             writeTaskItem(taskID, task)
                                                         End If
                                                     End Sub)
            Loader._ostTaskQueueTable.ProcessItems(Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                                                       If task.TaskName.ToLower Like Me.TaskName.ToLower Then
                                                           writeTaskItem(taskID, task)
                                                       End If
                                                   End Sub)
        Else
            ' Each table is indexed directly by the ID, and a table without it gives Nothing and
            ' is skipped. An ID found in both tables writes two objects.
            Dim item = Loader._ostTaskWorkingTable(Me.TaskID)
            If item IsNot Nothing Then
                writeTaskItem(Me.TaskID, item)
            End If

            item = Loader._ostTaskQueueTable(Me.TaskID)
            If item IsNot Nothing Then
                writeTaskItem(Me.TaskID, item)
            End If
        End If
    End Sub
End Class

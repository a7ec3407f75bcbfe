' Opens a task-monitor dialog on a thread-pool thread and, once it has been shown, polls the task
' working table and the task queue table once per second, adding each in-process task that has a
' process to the dialog and removing any task that no longer turns up. With no TaskID it scans
' both tables, bounded by the -Skip and -First paging parameters; with a TaskID it looks up only
' that key in each table. BeginProcessing must wait for the form's Shown event before
' ProcessRecord reads _monitor.TaskIDs. The shared _stopped flag ends every polling loop, and it
' is set by Control+C through StopProcessing, by the form closing, or by the dialog returning.
Imports System
Imports System.Collections.Generic
Imports System.Management.Automation
Imports MapiSyncTask
Imports Mapi.Net

<Cmdlet("Start", "SyncTaskMonitor", SupportsPaging:=True)> Public Class StartSyncTaskMonitor
    Inherits BaseCmdlet

    Private charWidth As Int32 = 50
    Private progress As New Dictionary(Of Guid, ProgressRecord)()

    Private counters As New Dictionary(Of Guid, ProgressAndPerformanceManger.CounterAndMessengerManager)()
    Private mgr As New ProgressAndPerformanceManger.CounterAndMessengerManager()

    ''' <summary>
    ''' Written from the dialog's thread, from the form's event handlers and from StopProcessing,
    ''' and read at the top of every polling loop in ProcessRecord.
    ''' </summary>
    Private _stopped As Boolean
    Private _compactView As Boolean = True

    ''' <summary>
    ''' WithEvents wires the FormClosed and Shown handlers at the end of the class; the form itself
    ''' is created on the thread-pool thread in BeginProcessing, not here.
    ''' </summary>
    Private WithEvents _monitor As frmTaskMonitor
    ''' <summary>
    ''' Set only by the Shown handler; BeginProcessing waits on it, and StopProcessing relies on it
    ''' to know that the form has a handle for BeginInvoke.
    ''' </summary>
    Private _monitorShown As Boolean

    ''' <summary>
    ''' StopProcessing runs on a different thread from the form, so BeginInvoke moves Close and
    ''' Dispose onto the form's own thread. Setting _stopped first ends the polling loop. A form
    ''' not shown yet has no handle to invoke on, so its Shown handler closes it instead.
    ''' </summary>
    Protected Overrides Sub StopProcessing()
        _stopped = True
        If _monitorShown Then
            _monitor.BeginInvoke(
           New Action(Sub()
                          _monitor.Close()
                          _monitor.Dispose()
                      End Sub))
        End If
    End Sub

    Protected Overrides Sub BeginProcessing()
        Loader.WriteTaskUtilization(Host)
        Me.ForceVerbose = True
        Me.WriteVerbose("Press Control+C to cancel monitoring or close the monitoring dialog.")
        ' ShowDialog blocks, so the dialog gets its own pool thread and the cmdlet thread stays
        ' free to poll; when the dialog returns for any reason, _stopped ends the polling.
        System.Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                _monitor = New frmTaskMonitor()
                _monitor.ShowDialog()
                _stopped = True
                _monitor.Dispose()
            End Sub)
        ' The loop exits once the form has been shown, so ProcessRecord can read
        ' _monitor.TaskIDs. It checks every 100 ms.
        While _monitorShown = False AndAlso _stopped = False
            System.Threading.Thread.Sleep(100)
        End While
        MyBase.BeginProcessing()
    End Sub

    Protected Overrides Sub ProcessRecord()
        ' A TaskID left unbound keeps the Guid default, which selects the scan of both tables
        ' instead of a single lookup.
        If TaskID = Guid.Empty Then
            'Monitor all tasks in the task-working and task-queue tables.
            If Me.PagingParameters.First < Int32.MaxValue AndAlso Me.PagingParameters.Skip > 0 Then
                'Arguably, in this case the task should just end at this point.
                'This is because this is working with a very specific set of tasks.
                Dim taskIDs As New HashSet(Of Guid)()
                ' The same Skip and First pair goes to each table separately, so -Skip 5
                ' -First 10 can show up to 20 tasks, 10 from each table.
                Do Until Me._stopped = True
                    ' Each pass starts from every ID the dialog now shows; IDs found again below
                    ' are struck off, so whatever remains has left the InProcess state, or has
                    ' lost its process, and is removed from the dialog after both scans.
                    taskIDs.Clear()
                    For Each taskID As Guid In Me._monitor.TaskIDs
                        taskIDs.Add(taskID)
                    Next

                    ' The filter keeps only rows whose State equals the integer value of
                    ' InProcess. A matching row whose Process is Nothing is not added and stays in
                    ' taskIDs, so it is dropped from the dialog.
                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, (Me.PagingParameters.Skip, Me.PagingParameters.First), $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")

                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, (Me.PagingParameters.Skip, Me.PagingParameters.First), $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")

                    For Each taskID As Guid In taskIDs
                        Me._monitor.RemoveTask(taskID)
                    Next

                    ' The one-second sleep sets the refresh rate; _stopped is only rechecked after
                    ' it, so a stop request can take up to a second plus one scan to end the loop.
                    Threading.Thread.Sleep(1000)
                Loop
            ElseIf Me.PagingParameters.First < Int32.MaxValue Then
                'Same as the above comment applies here.
                Dim taskIDs As New HashSet(Of Guid)()
                ' Only -First applies in this branch; -1 takes the place that Skip fills in the
                ' first branch, for both tables.
                Do Until Me._stopped = True
                    taskIDs.Clear()
                    For Each taskID As Guid In Me._monitor.TaskIDs
                        taskIDs.Add(taskID)
                    Next
                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, (-1, Me.PagingParameters.First), $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")

                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, (-1, Me.PagingParameters.First), $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")
                    For Each taskID As Guid In taskIDs
                        Me._monitor.RemoveTask(taskID)
                    Next

                    Threading.Thread.Sleep(1000)
                Loop
            ElseIf Me.PagingParameters.Skip <> 0UL Then
                Dim taskIDs As New HashSet(Of Guid)()
                Do Until Me._stopped = True
                    taskIDs.Clear()
                    For Each taskID As Guid In Me._monitor.TaskIDs
                        taskIDs.Add(taskID)
                    Next
                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, (Me.PagingParameters.Skip, -1), $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")

                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, (Me.PagingParameters.Skip, -1), $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")
                    For Each taskID As Guid In taskIDs
                        Me._monitor.RemoveTask(taskID)
                    Next

                    Threading.Thread.Sleep(1000)
                Loop
            Else
                ' Neither paging limit was given, so ProcessItems walks every matching row of both
                ' tables.
                Dim taskIDs As New HashSet(Of Guid)()
                Do Until Me._stopped = True
                    taskIDs.Clear()
                    For Each taskID As Guid In Me._monitor.TaskIDs
                        taskIDs.Add(taskID)
                    Next
                    Loader._ostTaskWorkingTable.ProcessItems(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")

                    Loader._ostTaskQueueTable.ProcessItems(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)
                            If task.Process IsNot Nothing Then
                                Me._monitor.AddTask(taskID, task.Process.Id, task.TaskName)
                                taskIDs.Remove(taskID)
                            End If
                        End Sub, $"{NameOf(ServiceTaskItem.State)} = {CType(ServiceTaskItem.WorkStatus.InProcess, Integer)}")


                    For Each taskID As Guid In taskIDs
                        Me._monitor.RemoveTask(taskID)
                    Next


                    Threading.Thread.Sleep(1000)
                Loop
            End If
        Else
            ' Because only TaskID can be struck off taskIDs here, any other ID already in the
            ' dialog is removed on the first pass.
            Dim taskIDs As New HashSet(Of Guid)()
            Do Until Me._stopped = True
                taskIDs.Clear()
                For Each taskID As Guid In Me._monitor.TaskIDs
                    taskIDs.Add(taskID)
                Next

                Dim task As ServiceTaskItem
                ' A TaskID missing from a table comes back as Nothing, which the next check skips;
                ' the task may appear in either table, so both are tried on each pass.
                task = Loader._ostTaskWorkingTable(TaskID)

                If task IsNot Nothing Then
                    If task.Process IsNot Nothing Then
                        'Additional code that adds this task to the task table in the interface.
                        Me._monitor.AddTask(TaskID, task.Process.Id, task.TaskName)
                        taskIDs.Remove(TaskID)
                    End If
                End If

                task = Loader._ostTaskQueueTable(TaskID)
                If task IsNot Nothing Then
                    If task.Process IsNot Nothing Then
                        'Additional code that adds this task to the task table in the interface.
                        Me._monitor.AddTask(TaskID, task.Process.Id, task.TaskName)
                        taskIDs.Remove(TaskID)
                    End If
                End If

                For Each taskID As Guid In taskIDs
                    Me._monitor.RemoveTask(taskID)
                Next

                Threading.Thread.Sleep(1000)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Lets ProcessRecord's loop end when the user closes the dialog instead of pressing Control+C.
    ''' </summary>
    Private Sub _monitor_FormClosed(sender As Object, e As Windows.Forms.FormClosedEventArgs) Handles _monitor.FormClosed
        _stopped = True
    End Sub

    Private Sub _monitor_Shown(sender As Object, e As EventArgs) Handles _monitor.Shown
        ' Setting this releases the wait in BeginProcessing and, from then on, lets StopProcessing
        ' close the form through BeginInvoke.
        _monitorShown = True
        If _stopped Then _monitor.Close()
    End Sub

    ''' <summary>
    ''' Bound by property name from piped objects with a TaskID property, such as the PSObject that
    ''' Update-SyncTask writes.
    ''' </summary>
    <Parameter(Mandatory:=False, Position:=0, ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True)>
    Public Property TaskID As Guid
End Class

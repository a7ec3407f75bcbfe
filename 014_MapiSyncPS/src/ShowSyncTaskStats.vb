Imports System.Management.Automation
Imports System.Data.NoSQL.ObjectStore
Imports MapiSyncTask
Imports System.Collections.Concurrent


''' <summary>
''' Declares the Show-SyncTaskStats cmdlet. SupportsPaging makes PowerShell add -Skip, -First and
''' -IncludeTotalCount, which ProcessRecord reads through PagingParameters. When no switch is given,
''' the "Default" set is chosen, which selects the plain summary columns in GatherStats.
''' </summary>
<Cmdlet(VerbsCommon.Show, "SyncTaskStats", DefaultParameterSetName:="Default", SupportsPaging:=True)>
Public Class ShowSyncTaskStats

    Inherits BaseCmdlet

    ''' <summary>
    ''' These are shared, so the rate baseline lasts across calls in the same process. Each task
    ''' keeps its own last reading (time, processed count, completed count) in _baselines.
    ''' </summary>
    Private Shared _baselines As New ConcurrentDictionary(Of Guid, Tuple(Of DateTime, Int32, Object))

#Region "Parameters"
    ''' <summary>
    ''' TaskID is declared in all five parameter sets, so it binds with any switch. It can come from
    ''' the pipeline as a Guid or as a TaskID property. If it is never bound it stays Guid.Empty,
    ''' which ProcessRecord treats as a request for every active task.
    ''' </summary>
    <Parameter(ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False, Position:=0, ParameterSetName:="Default")>
    <Parameter(ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False, Position:=0, ParameterSetName:="FullDetail")>
    <Parameter(ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False, Position:=0, ParameterSetName:="TransferRates")>
    <Parameter(ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False, Position:=0, ParameterSetName:="DataSizes")>
    <Parameter(ValueFromPipelineByPropertyName:=True, ValueFromPipeline:=True, Mandatory:=False, Position:=0, ParameterSetName:="ItemCounts")>
    Public Property TaskID As Guid

    'Optional
    <Parameter(Mandatory:=False, ParameterSetName:="FullDetail")>
    Public Property FullDetail As SwitchParameter

    ''' <summary>
    ''' Each switch sits in its own parameter set, so PowerShell rejects a call that combines two of
    ''' them before any code here runs.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="TransferRates")>
    Public Property TransferRates As SwitchParameter

    <Parameter(Mandatory:=False, ParameterSetName:="DataSizes")>
    Public Property DataSizes As SwitchParameter

    <Parameter(Mandatory:=False, ParameterSetName:="ItemCounts")>
    Public Property ItemCounts As SwitchParameter
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Runs once before any pipeline input, so the utilization output appears a single time even
    ''' when many task IDs are piped in.
    ''' </summary>
    Protected Overrides Sub BeginProcessing()
        ' Utilization is written to the host before the base setup runs.
        Call Loader.WriteTaskUtilization(MyBase.Host)

        Call MyBase.BeginProcessing()

    End Sub

    ''' <summary>
    ''' Runs once per pipeline input. It either scans both task tables or looks up one ID in each,
    ''' and it hands every match to GatherStats, which writes the output.
    ''' </summary>
    Protected Overrides Sub ProcessRecord()
        ' Binding the instance method to a delegate lets each table callback below call it, and
        ' through it reach WriteObject and WriteWarning on this cmdlet.
        Dim gatherStats As Action(Of Guid, ServiceTaskItem) = AddressOf Me.GatherStats
        Dim t As ServiceTaskItem
        ' An empty GUID means no ID was given. Every InProcess task in both tables is then
        ' reported.
        If TaskID = Guid.Empty Then
            ' The same Skip and First values go to each table separately, so up to twice First
            ' objects can come back. A -1 leaves that bound unset.
            If Me.PagingParameters.First < Int32.MaxValue AndAlso Me.PagingParameters.Skip > 0 Then
                ' PowerShell's First defaults to UInt64.MaxValue, so this test is true only when
                ' -First was given below Int32.MaxValue; a larger -First counts as not given. This
                ' branch handles -Skip and -First together.
                Loader._ostTaskWorkingTable.ProcessItemsWithLimits(Sub(taskID, task, tag, ByRef cancel)
                                                                       ' Filtering by state here means the scan produces no
                                                                       ' warning for idle tasks. The state warning in
                                                                       ' GatherStats can therefore only come from a direct
                                                                       ' ID lookup. The cancel flag is never set, so each
                                                                       ' scan covers its whole range.
                                                                       If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                           Call gatherStats(taskID, task)
                                                                       End If
                                                                   End Sub, (Me.PagingParameters.Skip, Me.PagingParameters.First))
                ' The queue table is scanned with the same filter and bounds after the working
                ' table. Within one call, working-table tasks come first.
                Loader._ostTaskQueueTable.ProcessItemsWithLimits(Sub(taskID, task, tag, ByRef cancel)
                                                                     If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                         Call gatherStats(taskID, task)
                                                                     End If
                                                                 End Sub, (Me.PagingParameters.Skip, Me.PagingParameters.First))

            ElseIf Me.PagingParameters.First < Int32.MaxValue Then
                ' Only -First was given, so the skip bound is passed as -1.
                Loader._ostTaskWorkingTable.ProcessItemsWithLimits(Sub(taskID, task, tag, ByRef cancel)
                                                                       If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                           Call gatherStats(taskID, task)
                                                                       End If
                                                                   End Sub, (-1, Me.PagingParameters.First))
                Loader._ostTaskQueueTable.ProcessItemsWithLimits(Sub(taskID, task, tag, ByRef cancel)
                                                                     If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                         Call gatherStats(taskID, task)
                                                                     End If
                                                                 End Sub, (-1, Me.PagingParameters.First))
            ElseIf Me.PagingParameters.Skip <> 0 Then
                ' Only -Skip was given, so the count bound is -1.
                Loader._ostTaskWorkingTable.ProcessItemsWithLimits(Sub(taskID, task, tag, ByRef cancel)
                                                                       If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                           Call gatherStats(taskID, task)
                                                                       End If
                                                                   End Sub, (Me.PagingParameters.Skip, -1))
                Loader._ostTaskQueueTable.ProcessItemsWithLimits(Sub(taskID, task, tag, ByRef cancel)
                                                                     If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                         Call gatherStats(taskID, task)
                                                                     End If
                                                                 End Sub, (Me.PagingParameters.Skip, -1))

            Else
                ' With no paging, both tables are walked in full through the unbounded
                ' ProcessItems.
                Loader._ostTaskWorkingTable.ProcessItems(Sub(taskID, task, tag, ByRef cancel)
                                                             If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                                 Call gatherStats(taskID, task)
                                                             End If
                                                         End Sub)
                Loader._ostTaskQueueTable.ProcessItems(Sub(taskID, task, tag, ByRef cancel)
                                                           If task.State = ServiceTaskItem.WorkStatus.InProcess Then
                                                               Call gatherStats(taskID, task)
                                                           End If
                                                       End Sub)
            End If

        Else
            ' A task found in both tables is reported twice.
            t = Loader._ostTaskWorkingTable(TaskID)
            ' A Nothing result is taken to mean the ID is absent from this table. An ID absent
            ' from both tables produces neither output nor a warning.
            If t IsNot Nothing Then
                Call gatherStats(TaskID, t)
            End If

            ' Looked up on its own, whatever the working table returned.
            t = Loader._ostTaskQueueTable(TaskID)
            If t IsNot Nothing Then
                Call gatherStats(TaskID, t)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds one PSObject per task from the shared-memory counters of the task's process and
    ''' writes it. Returning before WriteObject emits nothing for that task.
    ''' </summary>
    Private Sub GatherStats(TaskID As Guid, task As ServiceTaskItem)
        ' Warnings go to the warning stream, so non-active tasks add nothing to the output.
        If task.State <> ServiceTaskItem.WorkStatus.InProcess Then
            Call WriteWarning("The task is not currently being processed.  This cmdlet shows stats of active tasks.")
            Exit Sub

        End If

        ' A task can be InProcess yet have no process attached. This guard keeps the later
        ' task.Process.Id reads from failing.
        If task.Process Is Nothing Then
            Call WriteWarning("This task is not currently being processed.  This cmdlet shows stats of active tasks.")
            Exit Sub

        End If

        ' Notes are added in this order, and each becomes a property on the written object.
        Dim PS As New PSObject
        PS.AddNote("TaskID", TaskID)
        PS.AddNote("TaskName", task.TaskName)
        ' The note named with dashes and holding an empty value works as a visual divider between
        ' the identity fields and the counters.
        PS.AddNote("-------------------------------", String.Empty)
        Try
            ' A new manager is created on every call, so no counter handle is reused between
            ' tasks.
            Dim mgr As New ProgressAndPerformanceManger.CounterAndMessengerManager

            ' Leaving here skips WriteObject, so no object is emitted when either counter kind is
            ' absent.
            If mgr.GetCounters(Of MapiSyncFloatCounters)().Any = False Then Exit Sub
            ' An Exit Sub inside this Try returns without reaching the Catch. Missing counters
            ' therefore give no Error note and no object.
            If mgr.GetCounters(Of MapiSyncInt32Counters)().Any = False Then Exit Sub


            ' Counters are selected by the process ID of the task's worker. Any exception from
            ' here to the End Try goes to the Catch below.
            Dim floatCounters As ProgressAndPerformanceManger.SharedMemoryCounter(Of MapiSyncFloatCounters) = mgr.GetCounter(Of MapiSyncFloatCounters)(task.Process.Id)
            Dim intCounters As ProgressAndPerformanceManger.SharedMemoryCounter(Of MapiSyncInt32Counters) = mgr.GetCounter(Of MapiSyncInt32Counters)(task.Process.Id)

            ' The counter holds a fraction, for example 0.42 becomes 42.
            PS.AddNote("StartupProgress", floatCounters.Counter(MapiSyncFloatCounters.CopyProgress) * 100)
            ' Each Int32 counter becomes a note named after its enum member. These names are what
            ' the display lists below refer to.
            For Each loopEntry In intCounters.Counters
                If loopEntry.Key = MapiSyncInt32Counters.ItemsProcessed Then
                    ' ComparisonProgressMax is taken off first, for example 500 - 120 = 380.
                    PS.AddNote(loopEntry.Key.ToString, loopEntry.Value - intCounters.CounterOf(Of Int32)(MapiSyncInt32Counters.ComparisonProgressMax))
                Else
                    ' Every other Int32 counter is copied unchanged.
                    PS.AddNote(loopEntry.Key.ToString, loopEntry.Value)
                End If
            Next
            ' Float counters are added after the Int32 ones, also named by their enum members.
            For Each loopEntry In floatCounters.Counters
                PS.AddNote(loopEntry.Key.ToString, loopEntry.Value)
            Next

            Dim baseline As Tuple(Of DateTime, Int32, Object) = Nothing
            ' The baseline dictionary is shared, so a reading stored by an earlier call in any
            ' runspace of this process is reused here.
            If _baselines.TryGetValue(TaskID, baseline) Then
                ' The change since the last reading is divided by the seconds elapsed. For
                ' example, (300 - 240) / 30 s = 2.0.
                PS.AddNote("MsgsPerSecond-Processed", Math.Round((intCounters.Counter(MapiSyncInt32Counters.TaskProcessed) - baseline.Item2) / Now.Subtract(baseline.Item1).TotalSeconds, 2))
                ' Item3 is typed Object, so this subtraction is resolved at run time. Now is read
                ' again for each rate. Since / is floating-point division, a zero elapsed time
                ' yields Infinity or NaN rather than an exception.
                PS.AddNote("MsgsPerSecond-Completed", Math.Round((intCounters.Counter(MapiSyncInt32Counters.TaskCompleted) - baseline.Item3) / Now.Subtract(baseline.Item1).TotalSeconds, 2))

            Else
                ' With no earlier reading in this process, both rates start at 0.
                PS.AddNote("MsgsPerSecond-Processed", 0)
                ' The baseline stored just after this branch makes the next call for this task
                ' report real rates.
                PS.AddNote("MsgsPerSecond-Completed", 0)

            End If
            ' The baseline is updated only after both rates use the old values.
            _baselines(TaskID) = New Tuple(Of DateTime, Int32, Object)(Now, intCounters.Counter(MapiSyncInt32Counters.TaskProcessed), intCounters.Counter(MapiSyncInt32Counters.TaskCompleted))

            ' Each value is divided by 1024 and formatted as a string with two decimals in the
            ' current culture. For example, 2048 becomes "2.00".
            PS.AddNote("KbpsFromSource", CDbl(floatCounters.Counter(MapiSyncFloatCounters.KbReadFromSource) / 1024).ToString("N2"))
            ' These Kbps notes are strings, not numbers. Sorting or comparing them in the pipeline
            ' is therefore textual, for example "10.00" sorts before "9.00".
            PS.AddNote("KbpsToTarget", CDbl(floatCounters.Counter(MapiSyncFloatCounters.KbWrittenToTarget) / 1024).ToString("N2"))
            PS.AddNote("KbpsFromTarget", CDbl(floatCounters.Counter(MapiSyncFloatCounters.KbReadFromTarget) / 1024).ToString("N2"))
            PS.AddNote("KbpsToSource", CDbl(floatCounters.Counter(MapiSyncFloatCounters.KbWrittenToSource) / 1024).ToString("N2"))

            ' The switches sit in separate parameter sets, so at most one applies. They only
            ' choose the default display columns, and every note stays on the object.
            If TransferRates.ToBool Then
                ' Shows the transfer view: the four Kbps strings and the two message rates.
                PS.SetDefaultDisplayProps("TaskID",
                                          "TaskName",
                                          "KbpsFromSource",
                                          "KbpsToTarget",
                                          "KbpsFromTarget",
                                          "KbpsToSource",
                                          "MsgsPerSecond-Processed",
                                          "MsgsPerSecond-Completed")

            ElseIf DataSizes.ToBool Then
                ' These names are matched against the note names added from the counter enums
                ' above.
                PS.SetDefaultDisplayProps("TaskID",
                                          "TaskName",
                                          "KBCopiedSourceToTarget",
                                          "KBCopiedTargetToSource",
                                          "KBUpdatedSourceToTarget",
                                          "KBUpdatedTargetToSource",
                                          "KBDeletedInSource",
                                          "KBDeletedInTarget")

            ElseIf ItemCounts.ToBool Then
                ' ItemsProcessed in this view is the adjusted value, with ComparisonProgressMax
                ' already subtracted.
                PS.SetDefaultDisplayProps("TaskID",
                                          "TaskName",
                                          "TotalItemsToProcess",
                                          "ItemsProcessed",
                                          "ItemsCompleted",
                                          "ItemsNoChanges",
                                          "ItemActionFailures",
                                          "ItemsSkipped",
                                          "SourceItemCreateSkippedDeniedBySyncOption",
                                          "TargetItemCreateSkippedDeniedBySyncOption",
                                          "SourceItemModifySkippedDeniedBySyncOption",
                                          "TargetItemModifySkippedDeniedBySyncOption")

            ElseIf FullDetail.ToBool = False Then
                ' This combined note is only added for the plain default view. FullDetail sets no
                ' default columns, so all notes show.
                PS.AddNote("KBSourceToTarget", CType(floatCounters.Counter(MapiSyncFloatCounters.KBCopiedSourceToTarget), Double) + CType(floatCounters.Counter(MapiSyncFloatCounters.KBUpdatedSourceToTarget), Double))
                ' The default view shows the adjusted processed count and the Double sum of copied
                ' plus updated KB. For example, 300 + 45 gives 345.
                PS.SetDefaultDisplayProps("TaskID",
                                          "TaskName",
                                          "ItemsProcessed",
                                          "KBSourceToTarget")

            End If

        Catch ex As Exception
            ' The notes added before the failure are kept, and the object is still written.
            PS.AddNote("Error", "Unable to get one or more stats for the task.")

        End Try
        ' Reached after a success or after the Catch. The only paths that emit nothing are the
        ' Exit Sub returns above.
        Call WriteObject(PS)

    End Sub

#End Region

End Class

' Reports the progress of running sync tasks as one PowerShell object per task. Each stage is
' shown either as a fraction rounded to two places or as a text bar of 'o' characters.
' BeginProcessing fixes the bar width once, from the Width parameter or from the host window size.
' ProcessRecord then reads shared memory counters from each task's worker process. Tasks come from
' the working table and then the queue table: either all of them with the cmdlet's paging values
' applied, or only the one matching TaskID. Tasks that are not in process or have no process
' produce only a warning.
Imports System.Management.Automation
Imports MapiSyncTask

<Cmdlet(VerbsCommon.[Show], "SyncTaskProgress", SupportsPaging:=True)>
Public Class ShowSyncTaskProgress : Inherits BaseCmdlet

    ''' <summary>
    ''' Bar width in characters, used by makeProgress for every stage; it stays 0 when no width can
    ''' be found, which makes each bar an empty "[]".
    ''' </summary>
    Private charWidth As Integer

    Protected Overrides Sub BeginProcessing()
        ' Loader.WriteTaskUtilization is called with the host before any width is worked out.
        Loader.WriteTaskUtilization(Me.Host)

        ' An explicit Width wins; otherwise the width is taken from the console, leaving 40
        ' columns for the rest of each line.
        If Me.Width.HasValue Then
            charWidth = Me.Width.Value
        Else
            ' Only an interactive session with a raw UI is asked for a window size; in any other
            ' case charWidth keeps its default of 0.
            If System.Environment.UserInteractive AndAlso Me.Host IsNot Nothing AndAlso Me.Host.UI IsNot Nothing AndAlso Me.Host.UI.RawUI IsNot Nothing Then
                Try
                    ' For example a 120 column window gives 80; a window narrower than 40 columns
                    ' goes negative and falls back to 20, while exactly 40 leaves 0.
                    charWidth = Me.Host.UI.RawUI.WindowSize.Width - 40
                    If charWidth < 0 Then
                        charWidth = 20
                    End If
                Catch ex As NotImplementedException
                    'powershell in visual studio failed here
                    Dim psise = Me.SessionState.PSVariable.Get("psise")
                    ' When the raw UI throws NotImplementedException, the $psise session variable
                    ' is tried instead; if that variable is absent, charWidth stays 0.
                    If psise IsNot Nothing Then
                        'we got lucky
                        Dim CurrentPowerShellTab = psise.Value.CurrentPowerShellTab()
                        Dim ConsolePane = CurrentPowerShellTab.ConsolePane()
                        Dim options = psise.Value.options
                        Dim consolePaneType = ConsolePane.GetType()

                        ' TextView is read by reflection with NonPublic included, so the property
                        ' is found whether or not it is public.
                        Dim textView As Object = consolePaneType.GetProperty("TextView", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.NonPublic).GetValue(ConsolePane)

                        Dim ViewportWidth As Double = textView.GetType().GetProperty("ViewportWidth", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.NonPublic).GetValue(textView)
                        ' ViewportWidth is treated as pixels, since it is later divided by a glyph
                        ' width; 24 of those pixels are removed first.
                        ViewportWidth -= 24

                        ' Font name and size are read from the options object in the same way, to
                        ' build the font whose glyph width is measured below.
                        Dim FontName As String = options.GetType().GetProperty("FontName", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.NonPublic).GetValue(options)
                        Dim FontSize As Single = options.GetType().GetProperty("FontSize", System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.[Public] Or System.Reflection.BindingFlags.NonPublic).GetValue(options)

                        ' The graphics surface for the process main window is used only to measure
                        ' text and is disposed by the Using block.
                        Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle)
                            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                            ' determine the width of a M when it's rendered
                            ' using the current font. Since the font
                            ' is most likely not a fixed pitch font all the characters
                            ' have differing width. The M has the largest width, so we
                            ' use that for computing our window size in columns

                            Dim size As Drawing.SizeF
                            Using measureFont As New Drawing.Font(FontName, FontSize)
                                ' GenericTypographic measures the glyph without the extra padding
                                ' MeasureString adds by default, so the width is close to one
                                ' character cell.
                                size = g.MeasureString("M", measureFont, System.Drawing.PointF.Empty, System.Drawing.StringFormat.GenericTypographic)
                            End Using

                            ' Columns are the viewport pixels over the width of 'M', minus the
                            ' same 40 reserved columns; for example (1024 - 24) / 10 = 100 columns
                            ' gives a bar width of 60.
                            Dim newcols As Double = ViewportWidth / size.Width
                            newcols -= 40
                            charWidth = Math.Floor(newcols)
                            ' As in the console path, only a negative result falls back to 20.
                            If charWidth < 0 Then
                                charWidth = 20
                            End If
                        End Using
                    End If
                Catch ex As Exception
                    'We failed for some other reason
                End Try
            End If
        End If

        ' Base processing runs last, after charWidth is settled for the whole pipeline.
        MyBase.BeginProcessing()
    End Sub

    Protected Overrides Sub ProcessRecord()
        ' Builds and writes one object for a single task; it is shared by the paged enumeration
        ' and by the lookup by TaskID below.
        Dim writeTask = Sub(TaskID As Guid, task As ServiceTaskItem)
                            ' Only tasks in process with a live Process have counters to read; any
                            ' other task produces a warning and no object.
                            If task.State <> ServiceTaskItem.WorkStatus.InProcess Then
                                Me.WriteWarning("The task is not currently being processed.  This cmdlet shows stats of active tasks.")
                                Return
                            End If
                            If task.Process Is Nothing Then
                                Me.WriteWarning("This task is not currently being processed.  This cmdlet shows stats of active tasks.")
                                Return
                            End If

                            Dim p As New PSObject()
                            p.AddNote("TaskID", TaskID)
                            p.AddNote("TaskName", task.TaskName)
                            ' The dash-named note with an empty value separates the task identity
                            ' from the progress rows in the output.
                            p.AddNote("------------------------------", "")

                            Try
                                Dim counters As New ProgressAndPerformanceManger.CounterAndMessengerManager()
                                ' If either counter set is missing, Return leaves the lambda
                                ' before WriteObject, so no object at all is written for the task,
                                ' not even its TaskID.
                                If Not counters.GetCounters(Of MapiSyncFloatCounters)().Any() Then Return
                                If Not counters.GetCounters(Of MapiSyncInt32Counters)().Any() Then Return

                                ' Counters are looked up by the worker's process id, so each task
                                ' reads the counters of its own process.
                                Dim fcounters As ProgressAndPerformanceManger.SharedMemoryCounter(Of MapiSyncFloatCounters) = counters.GetCounter(Of MapiSyncFloatCounters)(task.Process.Id)
                                Dim icounters As ProgressAndPerformanceManger.SharedMemoryCounter(Of MapiSyncInt32Counters) = counters.GetCounter(Of MapiSyncInt32Counters)(task.Process.Id)
                                ' Each stage is shown either as n / d rounded to two places (for
                                ' example 3 of 4 folders gives 0.75) or as a bar from makeProgress
                                ' using the width chosen in BeginProcessing.
                                If Me.ShowPercentages Then
                                    ' The startup counter is a float fraction, so its denominator
                                    ' is 1.
                                    p.AddNote("Startup Progress", makePercentage(fcounters.Counter(MapiSyncFloatCounters.ThreadProgress_Initalize), 1.0, 2))
                                Else
                                    p.AddNote("Startup Progress", makeProgress(fcounters.Counter(MapiSyncFloatCounters.ThreadProgress_Initalize), 1, charWidth))
                                End If


                                ' The source folder total read here is reused by the analysis and
                                ' content collection stages below, and the target total likewise.
                                Dim sourceFolderTotal As Integer = icounters.Counter(MapiSyncInt32Counters.TotalNumberOfSourceFolders)
                                Dim sourceFolderCollected As Integer = icounters.Counter(MapiSyncInt32Counters.SourceFolderEnumerated)
                                If Me.ShowPercentages Then
                                    p.AddNote("Source Folder Enumeration", makePercentage(sourceFolderCollected, sourceFolderTotal, 2))
                                Else
                                    p.AddNote("Source Folder Enumeration", makeProgress(sourceFolderCollected, sourceFolderTotal, charWidth))
                                End If

                                Dim targetFolderTotal As Integer = icounters.Counter(MapiSyncInt32Counters.TotalNumberOfDestinationFolders)
                                Dim targetFolderCollected As Integer = icounters.Counter(MapiSyncInt32Counters.TargetFolderEnumerated)
                                If Me.ShowPercentages Then
                                    p.AddNote("Target Folder Enumeration", makePercentage(targetFolderCollected, targetFolderTotal, 2))
                                Else
                                    p.AddNote("Target Folder Enumeration", makeProgress(targetFolderCollected, targetFolderTotal, charWidth))
                                End If


                                ' Folder analysis reuses the enumeration totals, so matched
                                ' folders are measured against all source or all target folders.
                                Dim sourceFoldersMatched As Integer = icounters.Counter(MapiSyncInt32Counters.SourceFoldersMatched)
                                If Me.ShowPercentages Then
                                    p.AddNote("Source Folder Analysis", makePercentage(sourceFoldersMatched, sourceFolderTotal, 2))
                                Else
                                    p.AddNote("Source Folder Analysis", makeProgress(sourceFoldersMatched, sourceFolderTotal, charWidth))
                                End If
                                Dim targetFoldersMatched As Integer = icounters.Counter(MapiSyncInt32Counters.TargetFoldersMatched)
                                If Me.ShowPercentages Then
                                    p.AddNote("Target Folder Analysis", makePercentage(targetFoldersMatched, targetFolderTotal, 2))
                                Else
                                    p.AddNote("Target Folder Analysis", makeProgress(targetFoldersMatched, targetFolderTotal, charWidth))
                                End If


                                ' SourceItemsEnumerated serves as the total and ItemsEnumerated as
                                ' the count; the target pair below follows the same pattern.
                                Dim sourceItemTotal As Integer = icounters.Counter(MapiSyncInt32Counters.SourceItemsEnumerated)
                                Dim sourceItemCount As Integer = icounters.Counter(MapiSyncInt32Counters.ItemsEnumerated)
                                If Me.ShowPercentages Then
                                    p.AddNote("Source Items Enumerated", makePercentage(sourceItemCount, sourceItemTotal, 2))
                                Else
                                    p.AddNote("Source Items Enumerated", makeProgress(sourceItemCount, sourceItemTotal, charWidth))
                                End If
                                Dim targetItemTotal As Integer = icounters.Counter(MapiSyncInt32Counters.TargetItemsEnumerated)
                                Dim targetItemCount = icounters.Counter(MapiSyncInt32Counters.ItemsEnumerated_Target)
                                If Me.ShowPercentages Then
                                    p.AddNote("Target Items Enumerated", makePercentage(targetItemCount, targetItemTotal, 2))
                                Else
                                    p.AddNote("Target Items Enumerated", makeProgress(targetItemCount, targetItemTotal, charWidth))
                                End If

                                Dim sourceItemAnalysisTotal As Integer = icounters.Counter(MapiSyncInt32Counters.TotalNumberOfSourceItems)
                                Dim sourceItemFingerprintCreated As Integer = icounters.Counter(MapiSyncInt32Counters.ItemsAnalyzed)
                                If Me.ShowPercentages Then
                                    p.AddNote("Source Item Analysis", makePercentage(sourceItemFingerprintCreated, sourceItemAnalysisTotal, 2))
                                Else
                                    p.AddNote("Source Item Analysis", makeProgress(sourceItemFingerprintCreated, sourceItemAnalysisTotal, charWidth))
                                End If
                                Dim targetItemAnalysisTotal As Integer = icounters.Counter(MapiSyncInt32Counters.TotalNumberOfDestinationItems)
                                Dim targetItemFingerprintCreated As Integer = icounters.Counter(MapiSyncInt32Counters.ItemsAnalyzed_Target)
                                If Me.ShowPercentages Then
                                    p.AddNote("Target Item Analysis", makePercentage(targetItemFingerprintCreated, targetItemAnalysisTotal, 2))
                                Else
                                    p.AddNote("Target Item Analysis", makeProgress(targetItemFingerprintCreated, targetItemAnalysisTotal, charWidth))
                                End If

                                ' Content collection is counted per folder, so the
                                ' comparison-started counters are set against the folder totals
                                ' from above.
                                Dim sourceFolderContentAnalysis As Integer = icounters.Counter(MapiSyncInt32Counters.ItemComparisonStarted)
                                If Me.ShowPercentages Then
                                    p.AddNote("Source Folder Content Collect", makePercentage(sourceFolderContentAnalysis, sourceFolderTotal, 2))
                                Else
                                    p.AddNote("Source Folder Content Collect", makeProgress(sourceFolderContentAnalysis, sourceFolderTotal, charWidth))
                                End If
                                Dim targetFolderContentAnalysis As Integer = icounters.Counter(MapiSyncInt32Counters.ItemComparisonStarted_Target)
                                If Me.ShowPercentages Then
                                    p.AddNote("Target Folder Content Collect", makePercentage(targetFolderContentAnalysis, targetFolderTotal, 2))
                                Else
                                    p.AddNote("Target Folder Content Collect", makeProgress(targetFolderContentAnalysis, targetFolderTotal, charWidth))
                                End If


                                ' Skipped duplicates are taken off the total; for example 100
                                ' items to process, 10 duplicates and 45 copied gives 45 / 90 =
                                ' 0.5.
                                Dim itemTotal As Integer = icounters.Counter(MapiSyncInt32Counters.ItemsToProcess) - icounters.Counter(MapiSyncInt32Counters.DuplicatedItemsSkipped)
                                Dim itemCount As Integer = icounters.Counter(MapiSyncInt32Counters.ItemsCopied)
                                If Me.ShowPercentages Then
                                    p.AddNote("Item Processing", makePercentage(itemCount, itemTotal, 2))
                                Else
                                    p.AddNote("Item Processing", makeProgress(itemCount, itemTotal, charWidth))
                                End If
                                ' Completion subtracts the same duplicate count from the finished
                                ' counter and is measured against the same total as Item
                                ' Processing.
                                Dim itemTotalComplete As Integer = icounters.Counter(MapiSyncInt32Counters.ItemsFinished) - icounters.Counter(MapiSyncInt32Counters.DuplicatedItemsSkipped)
                                If Me.ShowPercentages Then
                                    p.AddNote("Item Completion", makePercentage(itemTotalComplete, itemTotal, 2))
                                Else
                                    p.AddNote("Item Completion", makeProgress(itemTotalComplete, itemTotal, charWidth))
                                End If
                            Catch ex As Exception
                                ' A failure while reading counters still writes the object,
                                ' carrying the stages added before the error plus this note.
                                p.AddNote("Error", "Unable to get one or more stats for the task.")
                            End Try

                            MyBase.WriteObject(p)
                        End Sub

        ' An empty TaskID, the default when none is given, lists tasks from the working table
        ' first and then from the queue table.
        If Me.TaskID = Guid.Empty Then
            'no task id -- get them all
            If Me.PagingParameters.First < Int32.MaxValue AndAlso Me.PagingParameters.Skip > 0 Then
                Loader._ostTaskWorkingTable.ProcessItemsWithLimits(
                    Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task),
                    (Me.PagingParameters.Skip, Me.PagingParameters.First))
                Loader._ostTaskQueueTable.ProcessItemsWithLimits(
                    Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task),
                    Loader.QueueTablePaging(Me.PagingParameters.Skip, Me.PagingParameters.First))
            Else
                ' Only a limit is set here, so the skip side is -1.
                If Me.PagingParameters.First < Int32.MaxValue Then
                    Loader._ostTaskWorkingTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task),
                        (-1, Me.PagingParameters.First))
                    Loader._ostTaskQueueTable.ProcessItemsWithLimits(
                        Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task),
                        Loader.QueueTablePaging(-1, Me.PagingParameters.First))
                Else
                    ' Only a nonzero Skip can remain here, so the limit side is -1; with neither,
                    ' both tables are walked in full by ProcessItems.
                    If Me.PagingParameters.Skip Then
                        Loader._ostTaskWorkingTable.ProcessItemsWithLimits(
                            Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task),
                            (Me.PagingParameters.Skip, -1))
                        Loader._ostTaskQueueTable.ProcessItemsWithLimits(
                            Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task),
                            Loader.QueueTablePaging(Me.PagingParameters.Skip, -1))
                    Else
                        Loader._ostTaskWorkingTable.ProcessItems(
                            Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task))
                        Loader._ostTaskQueueTable.ProcessItems(
                            Sub(taskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean) writeTask(taskID, task))
                    End If
                End If
            End If
        Else
            'seek out the specific task by id
            Dim foundTask As ServiceTaskItem = Loader._ostTaskWorkingTable(Me.TaskID)
            ' Each table is checked on its own and a Nothing result is skipped, so the task is
            ' reported from whichever table holds it.
            If foundTask IsNot Nothing Then
                writeTask(Me.TaskID, foundTask)
            End If
            foundTask = Loader._ostTaskQueueTable(Me.TaskID)
            If foundTask IsNot Nothing Then
                writeTask(Me.TaskID, foundTask)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the fraction n / d rounded to the given number of places, not a value scaled to 100;
    ''' a zero or negative d gives 0.0 instead of dividing.
    ''' </summary>
    Private Function makePercentage(n As Double, d As Double, places As Integer) As Double
        If d <= 0.0 Then
            Return 0.0
        End If
        Return Math.Round(n / d, places)
    End Function

    ''' <summary>
    ''' Draws a bracketed bar with one 'o' per filled slot; for example n = 3, d = 4 and charWidth =
    ''' 20 give P = 0.75 and cp = 15, so 15 'o' characters followed by 5 spaces.
    ''' </summary>
    Private Function makeProgress(n As Integer, d As Integer, Optional charWidth As Integer = 20) As String
        Dim P As Double
        ' A zero or negative total counts as no progress, giving an all-space bar.
        If d <= 0 Then
            P = 0.0
        Else
            P = n / d
        End If
        ' Math.Round rounds halves to even, so 0.125 of a 20 wide bar is 2.5 and fills 2 slots.
        Dim cp As Double = Math.Round(charWidth * P)
        ' A negative ratio, from a negative count, draws the full width as '?' instead of a bar.
        If P >= 0 Then
            Return $"[{New String("o"c, cp)}{New String(" "c, (charWidth - cp))}]"
        End If
        Return $"[{New String("?"c, charWidth)}]"
    End Function

    ''' <summary>
    ''' Takes a task id by position, from the pipeline or from an input object's TaskID property;
    ''' each input runs ProcessRecord once.
    ''' </summary>
    <Parameter(Mandatory:=False, Position:=0, ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True)>
    Public Property TaskID As Guid

    ''' <summary>
    ''' Switches every stage from bars to rounded fractions.
    ''' </summary>
    <Parameter(Mandatory:=False)>
    Public Property ShowPercentages As SwitchParameter

    ''' <summary>
    ''' Bar width in characters; when given, it replaces any width measured from the host.
    ''' </summary>
    <Parameter(Mandatory:=False)>
    Public Property Width As UInt16?

End Class

' Shows the live progress of one sync process as a block of labels and progress bars inside the
' monitor form's panel. The constructor binds the control to the float and integer counter sets
' that the host form's Counters object returns for the given process id, then attaches itself to
' pnlMonitors. UpdateValues reads those counters and rewrites every label and bar, but nothing in
' this class calls it, so its caller decides how often the display refreshes. Each label whose
' text changes turns light green, and timerChange fades it back to white after as many ticks as
' changes were counted.
Imports ProgressAndPerformanceManger

Friend Class ctlActiveTask
    ''' <summary>
    ''' Process id of the monitored task; the constructor uses the same value to pick that process's
    ''' counter sets.
    ''' </summary>
    Public TaskPID As Integer
    Public HostForm As frmTaskMonitor
    ''' <summary>
    ''' Fractional counters; only the startup percentage is read here, as a 0 to 1 fraction.
    ''' </summary>
    Private _floatCounters As SharedMemoryCounter(Of MapiSyncFloatCounters)
    ''' <summary>
    ''' Integer counters holding the numerators and denominators behind every percentage in
    ''' UpdateValues.
    ''' </summary>
    Private _intCounters As SharedMemoryCounter(Of MapiSyncInt32Counters)
    ''' <summary>
    ''' True while UpdateValues runs; it is reset after the Catch, so a failed update still clears
    ''' it.
    ''' </summary>
    Private _updating As Boolean
    ''' <summary>
    ''' Maps each value label to the number of timer ticks it should stay green. Changes add to the
    ''' count and ticks subtract from it, and an entry at 0 means the label is already white again.
    ''' </summary>
    Private _changes As New Dictionary(Of Label, Integer)
    Public Sub New(ByVal processId As Integer, ByVal taskName As String, ByVal monitorForm As frmTaskMonitor)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.TaskPID = processId
        Me.HostForm = monitorForm
        ' Both counter sets are fetched once, by process id, so every later UpdateValues call
        ' reads the same process's counters.
        _floatCounters = monitorForm.Counters.GetCounter(Of MapiSyncFloatCounters)(processId)
        _intCounters = monitorForm.Counters.GetCounter(Of MapiSyncInt32Counters)(processId)

        lblSyncTaskName.Text = taskName
        ' Setting Parent adds this control to the host's monitor panel, and Dock Top stretches it
        ' across the panel's width.
        Parent = monitorForm.pnlMonitors
        Me.Dock = DockStyle.Top
    End Sub

    ''' <summary>
    ''' Builds each label as "percent (done of total)" from a pair of counters and moves the
    ''' matching bar to the same percent. Any exception is swallowed, so a bad reading stops the
    ''' current pass without reaching the caller.
    ''' </summary>
    Public Sub UpdateValues()
        _updating = True
        Try
        ' All counters are read into locals first, so each label and its bar use the same numbers
        ' within one pass.
        Dim sourceFolderCount As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceFolderCount))
        Dim sourceFoldersEnumerated As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceFoldersEnumerated))
        Dim targetFolderCount As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetFolderCount))
        Dim targetFoldersEnumerated As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetFoldersEnumerated))
        Dim sourceFoldersAnalyzed As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceFoldersAnalyzed))
        Dim targetFoldersAnalyzed As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetFoldersAnalyzed))
        Dim sourceTotalItems As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceTotalItems))
        Dim sourceItemsEnumerated As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceItemsEnumerated))
        Dim targetTotalItems As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetTotalItems))
        Dim targetItemsEnumerated As Object = _intCounters.Counter(MapiSyncInt32Counters.TargetItemsEnumerated)
        Dim sourceItemsToAnalyze As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceItemsToAnalyze))
        Dim sourceItemsAnalyzed As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceItemsAnalyzed))
        Dim targetItemsToAnalyze As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetItemsToAnalyze))
        Dim targetItemsAnalyzed As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetItemsAnalyzed))
        Dim sourceFoldersEnumerationCompleted As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.SourceFoldersEnumerationCompleted))
        Dim targetFoldersEnumerationCompleted As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetFoldersEnumerationCompleted))
        Dim targetTotalItemsToProcess As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetTotalItemsToProcess))
        Dim targetItemsProcessed As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.TargetItemsProcessed))
        Dim itemsCompleted As Integer = CInt(_intCounters.Counter(MapiSyncInt32Counters.ItemsCompleted))

            ' The startup value is a fraction, and P0 multiplies it by 100 and rounds it, so 0.456
            ' shows as about 46% (the exact layout depends on the culture).
            lblStartupProgressValue.Text = $"{_floatCounters.Counter(MapiSyncFloatCounters.SyncEngineStartupPercentage) / 1:P0}"
            ' A zero total would make the division below yield NaN or infinity, so an empty folder
            ' set is shown as complete, e.g. "100% (0 of 0)".
            If sourceFolderCount = 0 Then
                ' ChrW(160) is a non-breaking space, which keeps the "(x of y)" part on one line
                ' when the label wraps.
                lblSourceFolderEnumerationValue.Text = $"100%" & ChrW(160) & $"({sourceFoldersEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceFolderCount})"
                lblSourceFolderAnalysisValue.Text = $"100%" & ChrW(160) & $"({sourceFoldersAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceFolderCount})"
                lblSourceFolderContentCollectionValue.Text = $"100%" & ChrW(160) & $"({sourceFoldersEnumerationCompleted}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceFolderCount})"
            Else
                ' VB's / on integers gives a Double, so 3 of 8 folders yields 3 / 8 * 100 = 37.5,
                ' shown as "37.50%" through the N2 format.
                lblSourceFolderEnumerationValue.Text = $"{sourceFoldersEnumerated / sourceFolderCount * 100:N2}%" & ChrW(160) & $"({sourceFoldersEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceFolderCount})"
                lblSourceFolderAnalysisValue.Text = $"{sourceFoldersAnalyzed / sourceFolderCount * 100:N2}%" & ChrW(160) & $"({sourceFoldersAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceFolderCount})"
                lblSourceFolderContentCollectionValue.Text = $"{sourceFoldersEnumerationCompleted / sourceFolderCount * 100:N2}%" & ChrW(160) & $"({sourceFoldersEnumerationCompleted}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceFolderCount})"
            End If
            If targetFolderCount = 0 Then
                lblTargetFolderEnumerationValue.Text = $"100%" & ChrW(160) & $"({targetFoldersEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{targetFolderCount})"
                lblTargetFolderAnalysisValue.Text = $"100%" & ChrW(160) & $"({targetFoldersAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{targetFolderCount})"
                lblTargetFolderContentCollectionValue.Text = $"100%" & ChrW(160) & $"({targetFoldersEnumerationCompleted}" & ChrW(160) & $"of" & ChrW(160) & $"{targetFolderCount})"
            Else
                lblTargetFolderEnumerationValue.Text = $"{targetFoldersEnumerated / targetFolderCount * 100:N2}%" & ChrW(160) & $"({targetFoldersEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{targetFolderCount})"
                lblTargetFolderAnalysisValue.Text = $"{targetFoldersAnalyzed / targetFolderCount * 100:N2}%" & ChrW(160) & $"({targetFoldersAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{targetFolderCount})"
                lblTargetFolderContentCollectionValue.Text = $"{targetFoldersEnumerationCompleted / targetFolderCount * 100:N2}%" & ChrW(160) & $"({targetFoldersEnumerationCompleted}" & ChrW(160) & $"of" & ChrW(160) & $"{targetFolderCount})"
            End If
            If sourceTotalItems = 0 Then
                lblSourceItemsEnumerationValue.Text = $"100%" & ChrW(160) & $"({sourceItemsEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceTotalItems})"
            Else
                lblSourceItemsEnumerationValue.Text = $"{sourceItemsEnumerated / sourceTotalItems * 100:N2}%" & ChrW(160) & $"({sourceItemsEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceTotalItems})"
            End If
            If targetTotalItems = 0 Then
                lblTargetItemsEnumerationValue.Text = $"100%" & ChrW(160) & $"({targetItemsEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{targetTotalItems})"
            Else
                lblTargetItemsEnumerationValue.Text = $"{(targetItemsEnumerated / targetTotalItems * 100):N2}%" & ChrW(160) & $"({targetItemsEnumerated}" & ChrW(160) & $"of" & ChrW(160) & $"{targetTotalItems})"
            End If
            If sourceItemsToAnalyze = 0 Then
                lblSourceItemAnalysisValue.Text = $"100%" & ChrW(160) & $"({sourceItemsAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceItemsToAnalyze})"
            Else
                lblSourceItemAnalysisValue.Text = $"{sourceItemsAnalyzed / sourceItemsToAnalyze * 100:N2}%" & ChrW(160) & $"({sourceItemsAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{sourceItemsToAnalyze})"
            End If
            If targetItemsToAnalyze = 0 Then
                lblTargetItemAnalysisValue.Text = $"100%" & ChrW(160) & $"({targetItemsAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{targetItemsToAnalyze})"
            Else
                lblTargetItemAnalysisValue.Text = $"{(targetItemsAnalyzed / targetItemsToAnalyze * 100):N2}%" & ChrW(160) & $"({targetItemsAnalyzed}" & ChrW(160) & $"of" & ChrW(160) & $"{targetItemsToAnalyze})"
            End If
            ' Unlike the other checks, this one uses <= 0, so a negative total is also shown as
            ' 100% and no division happens.
            If targetTotalItemsToProcess <= 0 Then
                lblItemsProcessingValue.Text = $"100%" & ChrW(160) & $"({targetItemsProcessed}" & ChrW(160) & $"of" & ChrW(160) & $"{targetTotalItemsToProcess})"
            Else
                lblItemsProcessingValue.Text = $"{(targetItemsProcessed / targetTotalItemsToProcess * 100):N2}%" & ChrW(160) & $"({targetItemsProcessed}" & ChrW(160) & $"of" & ChrW(160) & $"{targetTotalItemsToProcess})"
            End If
            ' Completed items are measured against the same total as processed items, not against
            ' a counter of their own.
            If targetTotalItemsToProcess <= 0 Then
                lblItemsCompletedValue.Text = $"100%" & ChrW(160) & $"({itemsCompleted}" & ChrW(160) & $"of" & ChrW(160) & $"{targetTotalItemsToProcess})"
            Else
                lblItemsCompletedValue.Text = $"{(itemsCompleted / targetTotalItemsToProcess * 100):N2}%" & ChrW(160) & $"({itemsCompleted}" & ChrW(160) & $"of" & ChrW(160) & $"{targetTotalItemsToProcess})"
            End If
            ' The Double result is converted implicitly to the bar's Integer Value, so 0.456
            ' becomes 46. A value outside the bar's range makes the setter throw, and the Catch
            ' then skips every bar after it.
            progStartupProgress.Value = _floatCounters.Counter(MapiSyncFloatCounters.SyncEngineStartupPercentage) / 1 * 100
            ' Bars whose total is zero are left at their previous value, even though their labels
            ' read 100%.
            If sourceFolderCount <> 0 Then progSourceFolderEnumerationValue.Value = sourceFoldersEnumerated / sourceFolderCount * 100
            If targetFolderCount <> 0 Then progTargetFolderEnumerationValue.Value = targetFoldersEnumerated / targetFolderCount * 100
            If sourceFolderCount <> 0 Then progSourceFolderAnalysis.Value = sourceFoldersAnalyzed / sourceFolderCount * 100
            If targetFolderCount <> 0 Then progTargetFolderAnalysis.Value = targetFoldersAnalyzed / targetFolderCount * 100
            If sourceFolderCount <> 0 Then progSourceFolderContentCollection.Value = sourceFoldersEnumerationCompleted / sourceFolderCount * 100
            If targetFolderCount <> 0 Then progTargetFolderContentCollection.Value = targetFoldersEnumerationCompleted / targetFolderCount * 100
            If sourceTotalItems <> 0 Then progSourceItemsEnumeration.Value = sourceItemsEnumerated / sourceTotalItems * 100
            If targetTotalItems <> 0 Then progTargetItemsEnumeration.Value = targetItemsEnumerated / targetTotalItems * 100
            If sourceItemsToAnalyze <> 0 Then progSourceItemAnalysis.Value = sourceItemsAnalyzed / sourceItemsToAnalyze * 100
            If targetItemsToAnalyze <> 0 Then progTargetItemAnalysis.Value = targetItemsAnalyzed / targetItemsToAnalyze * 100
            If targetTotalItemsToProcess > 0 Then progItemsProcessing.Value = targetItemsProcessed / targetTotalItemsToProcess * 100
            If targetTotalItemsToProcess > 0 Then progItemsCompleted.Value = itemsCompleted / targetTotalItemsToProcess * 100
        Catch
        End Try
        ' This runs after the Try block whether or not an exception was swallowed.
        _updating = False
    End Sub

    ''' <summary>
    ''' Toggles between the full view, 259 pixels high with pnlMain shown, and a 26 pixel
    ''' header-only strip. Both limits are fixed so Dock Top cannot resize the height.
    ''' </summary>
    Private Sub btnExpandCollapse_Click(sender As Object, e As EventArgs) Handles btnExpandCollapse.Click
        ' A Boolean Tag marks the collapsed state. Expanding clears it to Nothing, so a Tag that
        ' is not a Boolean means the control is expanded and the next click collapses it.
        If TypeOf btnExpandCollapse.Tag Is Boolean Then
            pnlMain.Visible = True
            MinimumSize = New Size(500, 259)
            ' A maximum width of 0 leaves the width unlimited, so only the height is held fixed.
            MaximumSize = New Size(0, 259)
            btnExpandCollapse.Image = My.Resources.CollapseChevronDown_16x
            btnExpandCollapse.Tag = Nothing
        Else
            pnlMain.Visible = False
            btnExpandCollapse.Image = My.Resources.CollapseChevronLeft_16x
            MinimumSize = New Size(500, 26)
            MaximumSize = New Size(0, 26)
            btnExpandCollapse.Tag = True
        End If
    End Sub

    ''' <summary>
    ''' Works on a copy of the entries, because writing back to the dictionary while looping over it
    ''' directly would invalidate the enumerator.
    ''' </summary>
    Private Sub timerChange_Tick(sender As Object, e As EventArgs) Handles timerChange.Tick
        For Each c In _changes.ToArray
            ' A label changed three times has a count of 3, which drops to 2, then 1, and turns
            ' white on the third tick. Its entry then stays in the dictionary at 0.
            If c.Value <= 1 Then
                c.Key.ForeColor = Color.White
                _changes(c.Key) = 0
            Else
                _changes(c.Key) -= 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fires for every value label whenever UpdateValues gives it new text, and highlights that
    ''' label until timerChange fades it out.
    ''' </summary>
    Private Sub labelValue_TextChanged(sender As Object, e As EventArgs) Handles lblSourceFolderContentCollectionValue.TextChanged, lblTargetItemAnalysisValue.TextChanged, lblTargetItemsEnumerationValue.TextChanged, lblTargetFolderEnumerationValue.TextChanged, lblSourceItemsEnumerationValue.TextChanged, lblSourceItemAnalysisValue.TextChanged, lblTargetFolderContentCollectionValue.TextChanged, lblSourceFolderEnumerationValue.TextChanged, lblStartupProgressValue.TextChanged, lblSourceFolderAnalysisValue.TextChanged, lblTargetFolderAnalysisValue.TextChanged, lblItemsProcessingValue.TextChanged, lblItemsCompletedValue.TextChanged
        CType(sender, Label).ForeColor = Color.LightGreen
        ' Repeated changes add up, so a label that keeps changing stays green for more ticks than
        ' one that changed once.
        If _changes.ContainsKey(CType(sender, Label)) Then
            _changes(CType(sender, Label)) += 1
        Else
            _changes.Add(CType(sender, Label), 1)
        End If
    End Sub
End Class

''' <summary>
''' Shows one ctlActiveTask control per task, keyed by task Guid, and refreshes every control on a
''' timer whose interval and on/off state the user sets. AddTask and RemoveTask re-enter themselves
''' through Invoke when called off the UI thread, so the _tasks dictionary is changed only on the UI
''' thread. RemoveTask disposes a task's control before dropping its key.
''' </summary>
Friend Class frmTaskMonitor

    Public Counters As New ProgressAndPerformanceManger.CounterAndMessengerManager
    Private _tasks As New Dictionary(Of Guid, ctlActiveTask)

    Public Sub New()
        Application.EnableVisualStyles()
        InitializeComponent()
    End Sub

    Private Sub frmTaskMonitor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        timerUpdate.Interval = 1000
        timerUpdate.Start()
    End Sub

    Public Sub AddTask(taskID As Guid, taskPID As Integer, taskName As String)
        If Me.InvokeRequired Then
            Me.Invoke(Sub() AddTask(taskID, taskPID, taskName))
            Return
        End If

        ' A repeated taskID is ignored, so the first control and its PID and name are kept.
        If Not _tasks.ContainsKey(taskID) Then
            _tasks(taskID) = New ctlActiveTask(taskPID, taskName, Me)
        End If
    End Sub

    Public ReadOnly Property TaskIDs As IEnumerable(Of Guid)
        Get
            ' The live key collection is returned, so enumerating it while a task is added or
            ' removed throws.
            Return _tasks.Keys
        End Get
    End Property

    Public Sub RemoveTask(taskID As Guid)
        If Me.InvokeRequired Then
            Me.Invoke(Sub() RemoveTask(taskID))
            Return
        End If

        If _tasks.ContainsKey(taskID) Then
            _tasks(taskID).Dispose()
            _tasks.Remove(taskID)
        End If
    End Sub

    Private Sub timerUpdate_Tick(sender As Object, e As EventArgs) Handles timerUpdate.Tick
        ' Stopping first makes the next interval count from the end of this refresh.
        timerUpdate.Stop()
        For Each monitor In pnlMonitors.Controls.OfType(Of ctlActiveTask)()
            monitor.UpdateValues()
        Next
        timerUpdate.Start()
    End Sub

    Private Sub txtUpdateInterval_ValueChanged(sender As Object, e As EventArgs) Handles txtUpdateInterval.ValueChanged
        ' The seconds value becomes milliseconds, for example 2.5 gives 2500.
        timerUpdate.Interval = Convert.ToInt32(txtUpdateInterval.Value * 1000D)
    End Sub

    Private Sub chkAutoUpdate_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoUpdate.CheckedChanged
        timerUpdate.Enabled = chkAutoUpdate.Checked
        lblUpdateIntervalseconds.Enabled = chkAutoUpdate.Checked
        txtUpdateInterval.Enabled = chkAutoUpdate.Checked
    End Sub

    Private Sub btnCollapseAll_Click(sender As Object, e As EventArgs) Handles btnCollapseAll.Click
        For Each monitor In pnlMonitors.Controls.OfType(Of ctlActiveTask)()
            monitor.btnExpandCollapse.PerformClick()
        Next
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class

Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTaskMonitor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlOptions = New System.Windows.Forms.Panel()
        Me.btnCollapseAll = New System.Windows.Forms.Button()
        Me.txtUpdateInterval = New System.Windows.Forms.NumericUpDown()
        Me.lblUpdateIntervalseconds = New System.Windows.Forms.Label()
        Me.chkAutoUpdate = New System.Windows.Forms.CheckBox()
        Me.pnlFooter = New System.Windows.Forms.Panel()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.pnlMonitors = New System.Windows.Forms.Panel()
        Me.timerUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell = New System.Windows.Forms.Label()
        Me.pnlOptions.SuspendLayout()
        CType(Me.txtUpdateInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlOptions
        '
        Me.pnlOptions.Controls.Add(Me.btnCollapseAll)
        Me.pnlOptions.Controls.Add(Me.txtUpdateInterval)
        Me.pnlOptions.Controls.Add(Me.lblUpdateIntervalseconds)
        Me.pnlOptions.Controls.Add(Me.chkAutoUpdate)
        Me.pnlOptions.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlOptions.Location = New System.Drawing.Point(0, 0)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlOptions.Size = New System.Drawing.Size(800, 30)
        Me.pnlOptions.TabIndex = 1
        '
        'btnCollapseAll
        '
        Me.btnCollapseAll.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnCollapseAll.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnCollapseAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCollapseAll.Location = New System.Drawing.Point(1, 1)
        Me.btnCollapseAll.Name = "btnCollapseAll"
        Me.btnCollapseAll.Size = New System.Drawing.Size(75, 28)
        Me.btnCollapseAll.TabIndex = 3
        Me.btnCollapseAll.Text = "Collapse All"
        Me.btnCollapseAll.UseVisualStyleBackColor = False
        '
        'txtUpdateInterval
        '
        Me.txtUpdateInterval.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUpdateInterval.BackColor = System.Drawing.Color.Gray
        Me.txtUpdateInterval.Font = New System.Drawing.Font("Verdana", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUpdateInterval.ForeColor = System.Drawing.Color.White
        Me.txtUpdateInterval.Location = New System.Drawing.Point(725, 5)
        Me.txtUpdateInterval.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.txtUpdateInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtUpdateInterval.Name = "txtUpdateInterval"
        Me.txtUpdateInterval.Size = New System.Drawing.Size(64, 20)
        Me.txtUpdateInterval.TabIndex = 2
        Me.txtUpdateInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtUpdateInterval.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblUpdateIntervalseconds
        '
        Me.lblUpdateIntervalseconds.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUpdateIntervalseconds.AutoSize = True
        Me.lblUpdateIntervalseconds.ForeColor = System.Drawing.Color.White
        Me.lblUpdateIntervalseconds.Location = New System.Drawing.Point(591, 7)
        Me.lblUpdateIntervalseconds.Name = "lblUpdateIntervalseconds"
        Me.lblUpdateIntervalseconds.Size = New System.Drawing.Size(129, 13)
        Me.lblUpdateIntervalseconds.TabIndex = 1
        Me.lblUpdateIntervalseconds.Text = "Update Interval (seconds)"
        '
        'chkAutoUpdate
        '
        Me.chkAutoUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAutoUpdate.AutoSize = True
        Me.chkAutoUpdate.Checked = True
        Me.chkAutoUpdate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoUpdate.ForeColor = System.Drawing.Color.White
        Me.chkAutoUpdate.Location = New System.Drawing.Point(499, 6)
        Me.chkAutoUpdate.Name = "chkAutoUpdate"
        Me.chkAutoUpdate.Size = New System.Drawing.Size(86, 17)
        Me.chkAutoUpdate.TabIndex = 0
        Me.chkAutoUpdate.Text = "Auto Update"
        Me.chkAutoUpdate.UseVisualStyleBackColor = True
        '
        'pnlFooter
        '
        Me.pnlFooter.Controls.Add(Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell)
        Me.pnlFooter.Controls.Add(Me.btnClose)
        Me.pnlFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFooter.Location = New System.Drawing.Point(0, 420)
        Me.pnlFooter.Name = "pnlFooter"
        Me.pnlFooter.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlFooter.Size = New System.Drawing.Size(800, 30)
        Me.pnlFooter.TabIndex = 2
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClose.Location = New System.Drawing.Point(723, 2)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Padding = New System.Windows.Forms.Padding(2)
        Me.btnClose.Size = New System.Drawing.Size(75, 26)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "&Close"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'pnlMonitors
        '
        Me.pnlMonitors.AutoScroll = True
        Me.pnlMonitors.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMonitors.Location = New System.Drawing.Point(0, 30)
        Me.pnlMonitors.Name = "pnlMonitors"
        Me.pnlMonitors.Size = New System.Drawing.Size(800, 390)
        Me.pnlMonitors.TabIndex = 3
        '
        'timerUpdate
        '
        Me.timerUpdate.Interval = 1000
        '
        'lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell
        '
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.AutoSize = True
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.Font = New System.Drawing.Font("Eras Medium ITC", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.ForeColor = System.Drawing.Color.Cyan
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.Location = New System.Drawing.Point(11, 8)
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.Name = "lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell"
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.Size = New System.Drawing.Size(449, 15)
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.TabIndex = 1
        Me.lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell.Text = "Note: The use of PowerShell commands is blocked while this window exists..."
        '
        'frmTaskMonitor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.pnlMonitors)
        Me.Controls.Add(Me.pnlFooter)
        Me.Controls.Add(Me.pnlOptions)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmTaskMonitor"
        Me.Text = "Sync Task Monitor - Ellerix Inc."
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlOptions.PerformLayout()
        CType(Me.txtUpdateInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlFooter.ResumeLayout(False)
        Me.pnlFooter.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents pnlOptions As Panel
    Private WithEvents btnCollapseAll As Button
    Private WithEvents txtUpdateInterval As NumericUpDown
    Private WithEvents lblUpdateIntervalseconds As Label
    Private WithEvents chkAutoUpdate As CheckBox
    Private WithEvents pnlFooter As Panel
    Private WithEvents btnClose As Button
    Friend WithEvents pnlMonitors As Panel
    Private WithEvents timerUpdate As Timer
    Private WithEvents lblNoteThisWindowMustBeClosedInOrderToInteractWithPowerShell As Label
End Class

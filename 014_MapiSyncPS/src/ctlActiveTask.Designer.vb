<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ctlActiveTask
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If

            If disposing Then
                While _updating
                    System.Threading.Thread.Sleep(100)
                End While

                Parent = Nothing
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.TableLayoutPanel()
        Me.lblItemsCompleted = New System.Windows.Forms.Label()
        Me.lblItemsCompletedValue = New System.Windows.Forms.Label()
        Me.progItemsCompleted = New System.Windows.Forms.ProgressBar()
        Me.lblItemsProcessing = New System.Windows.Forms.Label()
        Me.lblItemsProcessingValue = New System.Windows.Forms.Label()
        Me.progItemsProcessing = New System.Windows.Forms.ProgressBar()
        Me.progTargetFolderEnumerationValue = New System.Windows.Forms.ProgressBar()
        Me.progSourceFolderEnumerationValue = New System.Windows.Forms.ProgressBar()
        Me.lblStartupProgressValue = New System.Windows.Forms.Label()
        Me.lblStartupProgress = New System.Windows.Forms.Label()
        Me.progStartupProgress = New System.Windows.Forms.ProgressBar()
        Me.lblSourceFolderEnumerationValue = New System.Windows.Forms.Label()
        Me.lblSourceFolderEnumeration = New System.Windows.Forms.Label()
        Me.lblTargetFolderEnumerationValue = New System.Windows.Forms.Label()
        Me.lblTargetFolderEnumeration = New System.Windows.Forms.Label()
        Me.lblSourceFolderAnalysis = New System.Windows.Forms.Label()
        Me.lblTargetFolderAnalysis = New System.Windows.Forms.Label()
        Me.progSourceFolderContentCollection = New System.Windows.Forms.ProgressBar()
        Me.progSourceFolderAnalysis = New System.Windows.Forms.ProgressBar()
        Me.lblSourceFolderAnalysisValue = New System.Windows.Forms.Label()
        Me.lblSourceFolderContentCollection = New System.Windows.Forms.Label()
        Me.progTargetFolderContentCollection = New System.Windows.Forms.ProgressBar()
        Me.lblSourceFolderContentCollectionValue = New System.Windows.Forms.Label()
        Me.lblTargetFolderContentCollection = New System.Windows.Forms.Label()
        Me.lblSourceItemsEnumeration = New System.Windows.Forms.Label()
        Me.lblTargetItemsEnumeration = New System.Windows.Forms.Label()
        Me.progSourceItemAnalysis = New System.Windows.Forms.ProgressBar()
        Me.progSourceItemsEnumeration = New System.Windows.Forms.ProgressBar()
        Me.lblSourceItemsEnumerationValue = New System.Windows.Forms.Label()
        Me.progTargetItemsEnumeration = New System.Windows.Forms.ProgressBar()
        Me.lblTargetItemsEnumerationValue = New System.Windows.Forms.Label()
        Me.lblTargetFolderContentCollectionValue = New System.Windows.Forms.Label()
        Me.lblTargetItemAnalysis = New System.Windows.Forms.Label()
        Me.lblSourceItemAnalysis = New System.Windows.Forms.Label()
        Me.lblSourceItemAnalysisValue = New System.Windows.Forms.Label()
        Me.progTargetFolderAnalysis = New System.Windows.Forms.ProgressBar()
        Me.lblTargetFolderAnalysisValue = New System.Windows.Forms.Label()
        Me.lblTargetItemAnalysisValue = New System.Windows.Forms.Label()
        Me.progTargetItemAnalysis = New System.Windows.Forms.ProgressBar()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblSyncTaskName = New System.Windows.Forms.Label()
        Me.btnExpandCollapse = New System.Windows.Forms.Button()
        Me.timerChange = New System.Windows.Forms.Timer(Me.components)
        Me.pnlMain.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(1003, 438)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(1, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "100%"
        '
        'pnlMain
        '
        Me.pnlMain.ColumnCount = 3
        Me.pnlMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 201.0!))
        Me.pnlMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 158.0!))
        Me.pnlMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlMain.Controls.Add(Me.lblItemsCompleted, 0, 12)
        Me.pnlMain.Controls.Add(Me.lblItemsCompletedValue, 0, 12)
        Me.pnlMain.Controls.Add(Me.progItemsCompleted, 0, 12)
        Me.pnlMain.Controls.Add(Me.lblItemsProcessing, 0, 11)
        Me.pnlMain.Controls.Add(Me.lblItemsProcessingValue, 0, 11)
        Me.pnlMain.Controls.Add(Me.progItemsProcessing, 0, 11)
        Me.pnlMain.Controls.Add(Me.progTargetFolderEnumerationValue, 2, 2)
        Me.pnlMain.Controls.Add(Me.progSourceFolderEnumerationValue, 2, 1)
        Me.pnlMain.Controls.Add(Me.lblStartupProgressValue, 1, 0)
        Me.pnlMain.Controls.Add(Me.lblStartupProgress, 0, 0)
        Me.pnlMain.Controls.Add(Me.progStartupProgress, 2, 0)
        Me.pnlMain.Controls.Add(Me.lblSourceFolderEnumerationValue, 1, 1)
        Me.pnlMain.Controls.Add(Me.lblSourceFolderEnumeration, 0, 1)
        Me.pnlMain.Controls.Add(Me.lblTargetFolderEnumerationValue, 1, 2)
        Me.pnlMain.Controls.Add(Me.lblTargetFolderEnumeration, 0, 2)
        Me.pnlMain.Controls.Add(Me.lblSourceFolderAnalysis, 0, 3)
        Me.pnlMain.Controls.Add(Me.lblTargetFolderAnalysis, 0, 4)
        Me.pnlMain.Controls.Add(Me.progSourceFolderContentCollection, 2, 5)
        Me.pnlMain.Controls.Add(Me.progSourceFolderAnalysis, 2, 3)
        Me.pnlMain.Controls.Add(Me.lblSourceFolderAnalysisValue, 1, 3)
        Me.pnlMain.Controls.Add(Me.lblSourceFolderContentCollection, 0, 5)
        Me.pnlMain.Controls.Add(Me.progTargetFolderContentCollection, 2, 6)
        Me.pnlMain.Controls.Add(Me.lblSourceFolderContentCollectionValue, 1, 5)
        Me.pnlMain.Controls.Add(Me.lblTargetFolderContentCollection, 0, 6)
        Me.pnlMain.Controls.Add(Me.lblSourceItemsEnumeration, 0, 7)
        Me.pnlMain.Controls.Add(Me.lblTargetItemsEnumeration, 0, 8)
        Me.pnlMain.Controls.Add(Me.progSourceItemAnalysis, 2, 9)
        Me.pnlMain.Controls.Add(Me.progSourceItemsEnumeration, 2, 7)
        Me.pnlMain.Controls.Add(Me.lblSourceItemsEnumerationValue, 1, 7)
        Me.pnlMain.Controls.Add(Me.progTargetItemsEnumeration, 2, 8)
        Me.pnlMain.Controls.Add(Me.lblTargetItemsEnumerationValue, 1, 8)
        Me.pnlMain.Controls.Add(Me.lblTargetFolderContentCollectionValue, 1, 6)
        Me.pnlMain.Controls.Add(Me.lblTargetItemAnalysis, 0, 10)
        Me.pnlMain.Controls.Add(Me.lblSourceItemAnalysis, 0, 9)
        Me.pnlMain.Controls.Add(Me.lblSourceItemAnalysisValue, 1, 9)
        Me.pnlMain.Controls.Add(Me.progTargetFolderAnalysis, 2, 4)
        Me.pnlMain.Controls.Add(Me.lblTargetFolderAnalysisValue, 1, 4)
        Me.pnlMain.Controls.Add(Me.lblTargetItemAnalysisValue, 1, 10)
        Me.pnlMain.Controls.Add(Me.progTargetItemAnalysis, 2, 10)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 24)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.pnlMain.RowCount = 13
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.692307!))
        Me.pnlMain.Size = New System.Drawing.Size(500, 235)
        Me.pnlMain.TabIndex = 1
        '
        'lblItemsCompleted
        '
        Me.lblItemsCompleted.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblItemsCompleted.AutoSize = True
        Me.lblItemsCompleted.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblItemsCompleted.ForeColor = System.Drawing.Color.White
        Me.lblItemsCompleted.Location = New System.Drawing.Point(23, 218)
        Me.lblItemsCompleted.Name = "lblItemsCompleted"
        Me.lblItemsCompleted.Size = New System.Drawing.Size(195, 15)
        Me.lblItemsCompleted.TabIndex = 36
        Me.lblItemsCompleted.Text = "Items Completed"
        '
        'lblItemsCompletedValue
        '
        Me.lblItemsCompletedValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblItemsCompletedValue.AutoSize = True
        Me.lblItemsCompletedValue.ForeColor = System.Drawing.Color.White
        Me.lblItemsCompletedValue.Location = New System.Drawing.Point(224, 219)
        Me.lblItemsCompletedValue.Name = "lblItemsCompletedValue"
        Me.lblItemsCompletedValue.Size = New System.Drawing.Size(152, 13)
        Me.lblItemsCompletedValue.TabIndex = 35
        Me.lblItemsCompletedValue.Text = "100%"
        '
        'progItemsCompleted
        '
        Me.progItemsCompleted.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progItemsCompleted.Location = New System.Drawing.Point(382, 219)
        Me.progItemsCompleted.Name = "progItemsCompleted"
        Me.progItemsCompleted.Size = New System.Drawing.Size(115, 13)
        Me.progItemsCompleted.TabIndex = 34
        '
        'lblItemsProcessing
        '
        Me.lblItemsProcessing.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblItemsProcessing.AutoSize = True
        Me.lblItemsProcessing.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblItemsProcessing.ForeColor = System.Drawing.Color.White
        Me.lblItemsProcessing.Location = New System.Drawing.Point(23, 199)
        Me.lblItemsProcessing.Name = "lblItemsProcessing"
        Me.lblItemsProcessing.Size = New System.Drawing.Size(195, 15)
        Me.lblItemsProcessing.TabIndex = 33
        Me.lblItemsProcessing.Text = "Items Processing"
        '
        'lblItemsProcessingValue
        '
        Me.lblItemsProcessingValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblItemsProcessingValue.AutoSize = True
        Me.lblItemsProcessingValue.ForeColor = System.Drawing.Color.White
        Me.lblItemsProcessingValue.Location = New System.Drawing.Point(224, 200)
        Me.lblItemsProcessingValue.Name = "lblItemsProcessingValue"
        Me.lblItemsProcessingValue.Size = New System.Drawing.Size(152, 13)
        Me.lblItemsProcessingValue.TabIndex = 32
        Me.lblItemsProcessingValue.Text = "100% (828,283 of 1,000,000)"
        '
        'progItemsProcessing
        '
        Me.progItemsProcessing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progItemsProcessing.Location = New System.Drawing.Point(382, 201)
        Me.progItemsProcessing.Name = "progItemsProcessing"
        Me.progItemsProcessing.Size = New System.Drawing.Size(115, 12)
        Me.progItemsProcessing.TabIndex = 31
        '
        'progTargetFolderEnumerationValue
        '
        Me.progTargetFolderEnumerationValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progTargetFolderEnumerationValue.Location = New System.Drawing.Point(382, 39)
        Me.progTargetFolderEnumerationValue.Name = "progTargetFolderEnumerationValue"
        Me.progTargetFolderEnumerationValue.Size = New System.Drawing.Size(115, 12)
        Me.progTargetFolderEnumerationValue.TabIndex = 8
        '
        'progSourceFolderEnumerationValue
        '
        Me.progSourceFolderEnumerationValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progSourceFolderEnumerationValue.Location = New System.Drawing.Point(382, 21)
        Me.progSourceFolderEnumerationValue.Name = "progSourceFolderEnumerationValue"
        Me.progSourceFolderEnumerationValue.Size = New System.Drawing.Size(115, 12)
        Me.progSourceFolderEnumerationValue.TabIndex = 5
        '
        'lblStartupProgressValue
        '
        Me.lblStartupProgressValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStartupProgressValue.AutoSize = True
        Me.lblStartupProgressValue.ForeColor = System.Drawing.Color.White
        Me.lblStartupProgressValue.Location = New System.Drawing.Point(224, 2)
        Me.lblStartupProgressValue.Name = "lblStartupProgressValue"
        Me.lblStartupProgressValue.Size = New System.Drawing.Size(152, 13)
        Me.lblStartupProgressValue.TabIndex = 1
        Me.lblStartupProgressValue.Text = "100%"
        '
        'lblStartupProgress
        '
        Me.lblStartupProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStartupProgress.AutoSize = True
        Me.lblStartupProgress.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartupProgress.ForeColor = System.Drawing.Color.White
        Me.lblStartupProgress.Location = New System.Drawing.Point(23, 1)
        Me.lblStartupProgress.Name = "lblStartupProgress"
        Me.lblStartupProgress.Size = New System.Drawing.Size(195, 15)
        Me.lblStartupProgress.TabIndex = 0
        Me.lblStartupProgress.Text = "Startup Progress"
        '
        'progStartupProgress
        '
        Me.progStartupProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progStartupProgress.Location = New System.Drawing.Point(382, 3)
        Me.progStartupProgress.Name = "progStartupProgress"
        Me.progStartupProgress.Size = New System.Drawing.Size(115, 12)
        Me.progStartupProgress.TabIndex = 2
        '
        'lblSourceFolderEnumerationValue
        '
        Me.lblSourceFolderEnumerationValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceFolderEnumerationValue.AutoSize = True
        Me.lblSourceFolderEnumerationValue.ForeColor = System.Drawing.Color.White
        Me.lblSourceFolderEnumerationValue.Location = New System.Drawing.Point(224, 20)
        Me.lblSourceFolderEnumerationValue.Name = "lblSourceFolderEnumerationValue"
        Me.lblSourceFolderEnumerationValue.Size = New System.Drawing.Size(152, 13)
        Me.lblSourceFolderEnumerationValue.TabIndex = 4
        Me.lblSourceFolderEnumerationValue.Text = "100%"
        '
        'lblSourceFolderEnumeration
        '
        Me.lblSourceFolderEnumeration.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceFolderEnumeration.AutoSize = True
        Me.lblSourceFolderEnumeration.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSourceFolderEnumeration.ForeColor = System.Drawing.Color.White
        Me.lblSourceFolderEnumeration.Location = New System.Drawing.Point(23, 19)
        Me.lblSourceFolderEnumeration.Name = "lblSourceFolderEnumeration"
        Me.lblSourceFolderEnumeration.Size = New System.Drawing.Size(195, 15)
        Me.lblSourceFolderEnumeration.TabIndex = 3
        Me.lblSourceFolderEnumeration.Text = "Source Folder Enumeration"
        '
        'lblTargetFolderEnumerationValue
        '
        Me.lblTargetFolderEnumerationValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetFolderEnumerationValue.AutoSize = True
        Me.lblTargetFolderEnumerationValue.ForeColor = System.Drawing.Color.White
        Me.lblTargetFolderEnumerationValue.Location = New System.Drawing.Point(224, 38)
        Me.lblTargetFolderEnumerationValue.Name = "lblTargetFolderEnumerationValue"
        Me.lblTargetFolderEnumerationValue.Size = New System.Drawing.Size(152, 13)
        Me.lblTargetFolderEnumerationValue.TabIndex = 7
        Me.lblTargetFolderEnumerationValue.Text = "100%"
        '
        'lblTargetFolderEnumeration
        '
        Me.lblTargetFolderEnumeration.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetFolderEnumeration.AutoSize = True
        Me.lblTargetFolderEnumeration.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTargetFolderEnumeration.ForeColor = System.Drawing.Color.White
        Me.lblTargetFolderEnumeration.Location = New System.Drawing.Point(23, 37)
        Me.lblTargetFolderEnumeration.Name = "lblTargetFolderEnumeration"
        Me.lblTargetFolderEnumeration.Size = New System.Drawing.Size(195, 15)
        Me.lblTargetFolderEnumeration.TabIndex = 6
        Me.lblTargetFolderEnumeration.Text = "Target Folder Enumeration"
        '
        'lblSourceFolderAnalysis
        '
        Me.lblSourceFolderAnalysis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceFolderAnalysis.AutoSize = True
        Me.lblSourceFolderAnalysis.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSourceFolderAnalysis.ForeColor = System.Drawing.Color.White
        Me.lblSourceFolderAnalysis.Location = New System.Drawing.Point(23, 55)
        Me.lblSourceFolderAnalysis.Name = "lblSourceFolderAnalysis"
        Me.lblSourceFolderAnalysis.Size = New System.Drawing.Size(195, 15)
        Me.lblSourceFolderAnalysis.TabIndex = 9
        Me.lblSourceFolderAnalysis.Text = "Source Folder Analysis"
        '
        'lblTargetFolderAnalysis
        '
        Me.lblTargetFolderAnalysis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetFolderAnalysis.AutoSize = True
        Me.lblTargetFolderAnalysis.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTargetFolderAnalysis.ForeColor = System.Drawing.Color.White
        Me.lblTargetFolderAnalysis.Location = New System.Drawing.Point(23, 73)
        Me.lblTargetFolderAnalysis.Name = "lblTargetFolderAnalysis"
        Me.lblTargetFolderAnalysis.Size = New System.Drawing.Size(195, 15)
        Me.lblTargetFolderAnalysis.TabIndex = 12
        Me.lblTargetFolderAnalysis.Text = "Target Folder Analysis"
        '
        'progSourceFolderContentCollection
        '
        Me.progSourceFolderContentCollection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progSourceFolderContentCollection.Location = New System.Drawing.Point(382, 93)
        Me.progSourceFolderContentCollection.Name = "progSourceFolderContentCollection"
        Me.progSourceFolderContentCollection.Size = New System.Drawing.Size(115, 12)
        Me.progSourceFolderContentCollection.TabIndex = 17
        '
        'progSourceFolderAnalysis
        '
        Me.progSourceFolderAnalysis.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progSourceFolderAnalysis.Location = New System.Drawing.Point(382, 57)
        Me.progSourceFolderAnalysis.Name = "progSourceFolderAnalysis"
        Me.progSourceFolderAnalysis.Size = New System.Drawing.Size(115, 12)
        Me.progSourceFolderAnalysis.TabIndex = 11
        '
        'lblSourceFolderAnalysisValue
        '
        Me.lblSourceFolderAnalysisValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceFolderAnalysisValue.AutoSize = True
        Me.lblSourceFolderAnalysisValue.ForeColor = System.Drawing.Color.White
        Me.lblSourceFolderAnalysisValue.Location = New System.Drawing.Point(224, 56)
        Me.lblSourceFolderAnalysisValue.Name = "lblSourceFolderAnalysisValue"
        Me.lblSourceFolderAnalysisValue.Size = New System.Drawing.Size(152, 13)
        Me.lblSourceFolderAnalysisValue.TabIndex = 10
        Me.lblSourceFolderAnalysisValue.Text = "100%"
        '
        'lblSourceFolderContentCollection
        '
        Me.lblSourceFolderContentCollection.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceFolderContentCollection.AutoSize = True
        Me.lblSourceFolderContentCollection.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSourceFolderContentCollection.ForeColor = System.Drawing.Color.White
        Me.lblSourceFolderContentCollection.Location = New System.Drawing.Point(23, 91)
        Me.lblSourceFolderContentCollection.Name = "lblSourceFolderContentCollection"
        Me.lblSourceFolderContentCollection.Size = New System.Drawing.Size(195, 15)
        Me.lblSourceFolderContentCollection.TabIndex = 15
        Me.lblSourceFolderContentCollection.Text = "Source Folder Content Collection"
        '
        'progTargetFolderContentCollection
        '
        Me.progTargetFolderContentCollection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progTargetFolderContentCollection.Location = New System.Drawing.Point(382, 111)
        Me.progTargetFolderContentCollection.Name = "progTargetFolderContentCollection"
        Me.progTargetFolderContentCollection.Size = New System.Drawing.Size(115, 12)
        Me.progTargetFolderContentCollection.TabIndex = 20
        Me.progTargetFolderContentCollection.Value = 1
        '
        'lblSourceFolderContentCollectionValue
        '
        Me.lblSourceFolderContentCollectionValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceFolderContentCollectionValue.AutoSize = True
        Me.lblSourceFolderContentCollectionValue.ForeColor = System.Drawing.Color.White
        Me.lblSourceFolderContentCollectionValue.Location = New System.Drawing.Point(224, 92)
        Me.lblSourceFolderContentCollectionValue.Name = "lblSourceFolderContentCollectionValue"
        Me.lblSourceFolderContentCollectionValue.Size = New System.Drawing.Size(152, 13)
        Me.lblSourceFolderContentCollectionValue.TabIndex = 16
        Me.lblSourceFolderContentCollectionValue.Text = "100%"
        '
        'lblTargetFolderContentCollection
        '
        Me.lblTargetFolderContentCollection.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetFolderContentCollection.AutoSize = True
        Me.lblTargetFolderContentCollection.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTargetFolderContentCollection.ForeColor = System.Drawing.Color.White
        Me.lblTargetFolderContentCollection.Location = New System.Drawing.Point(23, 109)
        Me.lblTargetFolderContentCollection.Name = "lblTargetFolderContentCollection"
        Me.lblTargetFolderContentCollection.Size = New System.Drawing.Size(195, 15)
        Me.lblTargetFolderContentCollection.TabIndex = 18
        Me.lblTargetFolderContentCollection.Text = "Target Folder Content Collection"
        '
        'lblSourceItemsEnumeration
        '
        Me.lblSourceItemsEnumeration.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceItemsEnumeration.AutoSize = True
        Me.lblSourceItemsEnumeration.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSourceItemsEnumeration.ForeColor = System.Drawing.Color.White
        Me.lblSourceItemsEnumeration.Location = New System.Drawing.Point(23, 127)
        Me.lblSourceItemsEnumeration.Name = "lblSourceItemsEnumeration"
        Me.lblSourceItemsEnumeration.Size = New System.Drawing.Size(195, 15)
        Me.lblSourceItemsEnumeration.TabIndex = 21
        Me.lblSourceItemsEnumeration.Text = "Source Items Enumeration"
        '
        'lblTargetItemsEnumeration
        '
        Me.lblTargetItemsEnumeration.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetItemsEnumeration.AutoSize = True
        Me.lblTargetItemsEnumeration.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTargetItemsEnumeration.ForeColor = System.Drawing.Color.White
        Me.lblTargetItemsEnumeration.Location = New System.Drawing.Point(23, 145)
        Me.lblTargetItemsEnumeration.Name = "lblTargetItemsEnumeration"
        Me.lblTargetItemsEnumeration.Size = New System.Drawing.Size(195, 15)
        Me.lblTargetItemsEnumeration.TabIndex = 24
        Me.lblTargetItemsEnumeration.Text = "Target Items Enumeration"
        '
        'progSourceItemAnalysis
        '
        Me.progSourceItemAnalysis.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progSourceItemAnalysis.Location = New System.Drawing.Point(382, 165)
        Me.progSourceItemAnalysis.Name = "progSourceItemAnalysis"
        Me.progSourceItemAnalysis.Size = New System.Drawing.Size(115, 12)
        Me.progSourceItemAnalysis.TabIndex = 29
        '
        'progSourceItemsEnumeration
        '
        Me.progSourceItemsEnumeration.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progSourceItemsEnumeration.Location = New System.Drawing.Point(382, 129)
        Me.progSourceItemsEnumeration.Name = "progSourceItemsEnumeration"
        Me.progSourceItemsEnumeration.Size = New System.Drawing.Size(115, 12)
        Me.progSourceItemsEnumeration.TabIndex = 23
        '
        'lblSourceItemsEnumerationValue
        '
        Me.lblSourceItemsEnumerationValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceItemsEnumerationValue.AutoSize = True
        Me.lblSourceItemsEnumerationValue.ForeColor = System.Drawing.Color.White
        Me.lblSourceItemsEnumerationValue.Location = New System.Drawing.Point(224, 128)
        Me.lblSourceItemsEnumerationValue.Name = "lblSourceItemsEnumerationValue"
        Me.lblSourceItemsEnumerationValue.Size = New System.Drawing.Size(152, 13)
        Me.lblSourceItemsEnumerationValue.TabIndex = 22
        Me.lblSourceItemsEnumerationValue.Text = "100%"
        '
        'progTargetItemsEnumeration
        '
        Me.progTargetItemsEnumeration.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progTargetItemsEnumeration.Location = New System.Drawing.Point(382, 147)
        Me.progTargetItemsEnumeration.Name = "progTargetItemsEnumeration"
        Me.progTargetItemsEnumeration.Size = New System.Drawing.Size(115, 12)
        Me.progTargetItemsEnumeration.TabIndex = 26
        '
        'lblTargetItemsEnumerationValue
        '
        Me.lblTargetItemsEnumerationValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetItemsEnumerationValue.AutoSize = True
        Me.lblTargetItemsEnumerationValue.ForeColor = System.Drawing.Color.White
        Me.lblTargetItemsEnumerationValue.Location = New System.Drawing.Point(224, 146)
        Me.lblTargetItemsEnumerationValue.Name = "lblTargetItemsEnumerationValue"
        Me.lblTargetItemsEnumerationValue.Size = New System.Drawing.Size(152, 13)
        Me.lblTargetItemsEnumerationValue.TabIndex = 25
        Me.lblTargetItemsEnumerationValue.Text = "100%"
        '
        'lblTargetFolderContentCollectionValue
        '
        Me.lblTargetFolderContentCollectionValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetFolderContentCollectionValue.AutoSize = True
        Me.lblTargetFolderContentCollectionValue.ForeColor = System.Drawing.Color.White
        Me.lblTargetFolderContentCollectionValue.Location = New System.Drawing.Point(224, 110)
        Me.lblTargetFolderContentCollectionValue.Name = "lblTargetFolderContentCollectionValue"
        Me.lblTargetFolderContentCollectionValue.Size = New System.Drawing.Size(152, 13)
        Me.lblTargetFolderContentCollectionValue.TabIndex = 19
        Me.lblTargetFolderContentCollectionValue.Text = "100%"
        '
        'lblTargetItemAnalysis
        '
        Me.lblTargetItemAnalysis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetItemAnalysis.AutoSize = True
        Me.lblTargetItemAnalysis.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTargetItemAnalysis.ForeColor = System.Drawing.Color.White
        Me.lblTargetItemAnalysis.Location = New System.Drawing.Point(23, 181)
        Me.lblTargetItemAnalysis.Name = "lblTargetItemAnalysis"
        Me.lblTargetItemAnalysis.Size = New System.Drawing.Size(195, 15)
        Me.lblTargetItemAnalysis.TabIndex = 30
        Me.lblTargetItemAnalysis.Text = "Target Item Analysis"
        '
        'lblSourceItemAnalysis
        '
        Me.lblSourceItemAnalysis.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceItemAnalysis.AutoSize = True
        Me.lblSourceItemAnalysis.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSourceItemAnalysis.ForeColor = System.Drawing.Color.White
        Me.lblSourceItemAnalysis.Location = New System.Drawing.Point(23, 163)
        Me.lblSourceItemAnalysis.Name = "lblSourceItemAnalysis"
        Me.lblSourceItemAnalysis.Size = New System.Drawing.Size(195, 15)
        Me.lblSourceItemAnalysis.TabIndex = 27
        Me.lblSourceItemAnalysis.Text = "Source Item Analysis"
        '
        'lblSourceItemAnalysisValue
        '
        Me.lblSourceItemAnalysisValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSourceItemAnalysisValue.AutoSize = True
        Me.lblSourceItemAnalysisValue.ForeColor = System.Drawing.Color.White
        Me.lblSourceItemAnalysisValue.Location = New System.Drawing.Point(224, 164)
        Me.lblSourceItemAnalysisValue.Name = "lblSourceItemAnalysisValue"
        Me.lblSourceItemAnalysisValue.Size = New System.Drawing.Size(152, 13)
        Me.lblSourceItemAnalysisValue.TabIndex = 28
        Me.lblSourceItemAnalysisValue.Text = "100%"
        '
        'progTargetFolderAnalysis
        '
        Me.progTargetFolderAnalysis.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progTargetFolderAnalysis.Location = New System.Drawing.Point(382, 75)
        Me.progTargetFolderAnalysis.Name = "progTargetFolderAnalysis"
        Me.progTargetFolderAnalysis.Size = New System.Drawing.Size(115, 12)
        Me.progTargetFolderAnalysis.TabIndex = 14
        '
        'lblTargetFolderAnalysisValue
        '
        Me.lblTargetFolderAnalysisValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetFolderAnalysisValue.AutoSize = True
        Me.lblTargetFolderAnalysisValue.ForeColor = System.Drawing.Color.White
        Me.lblTargetFolderAnalysisValue.Location = New System.Drawing.Point(224, 74)
        Me.lblTargetFolderAnalysisValue.Name = "lblTargetFolderAnalysisValue"
        Me.lblTargetFolderAnalysisValue.Size = New System.Drawing.Size(152, 13)
        Me.lblTargetFolderAnalysisValue.TabIndex = 13
        Me.lblTargetFolderAnalysisValue.Text = "100%"
        '
        'lblTargetItemAnalysisValue
        '
        Me.lblTargetItemAnalysisValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTargetItemAnalysisValue.AutoSize = True
        Me.lblTargetItemAnalysisValue.ForeColor = System.Drawing.Color.White
        Me.lblTargetItemAnalysisValue.Location = New System.Drawing.Point(224, 182)
        Me.lblTargetItemAnalysisValue.Name = "lblTargetItemAnalysisValue"
        Me.lblTargetItemAnalysisValue.Size = New System.Drawing.Size(152, 13)
        Me.lblTargetItemAnalysisValue.TabIndex = 28
        Me.lblTargetItemAnalysisValue.Text = "100%"
        '
        'progTargetItemAnalysis
        '
        Me.progTargetItemAnalysis.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progTargetItemAnalysis.Location = New System.Drawing.Point(382, 183)
        Me.progTargetItemAnalysis.Name = "progTargetItemAnalysis"
        Me.progTargetItemAnalysis.Size = New System.Drawing.Size(115, 12)
        Me.progTargetItemAnalysis.TabIndex = 14
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.lblSyncTaskName)
        Me.pnlHeader.Controls.Add(Me.btnExpandCollapse)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(500, 24)
        Me.pnlHeader.TabIndex = 2
        '
        'lblSyncTaskName
        '
        Me.lblSyncTaskName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSyncTaskName.Font = New System.Drawing.Font("Segoe UI Semibold", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSyncTaskName.ForeColor = System.Drawing.Color.White
        Me.lblSyncTaskName.Location = New System.Drawing.Point(23, 1)
        Me.lblSyncTaskName.Name = "lblSyncTaskName"
        Me.lblSyncTaskName.Size = New System.Drawing.Size(475, 23)
        Me.lblSyncTaskName.TabIndex = 1
        Me.lblSyncTaskName.Text = "Sync Task Name"
        '
        'btnExpandCollapse
        '
        Me.btnExpandCollapse.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnExpandCollapse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnExpandCollapse.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExpandCollapse.Image = My.Resources.Resources.CollapseChevronDown_16x
        Me.btnExpandCollapse.Location = New System.Drawing.Point(2, 2)
        Me.btnExpandCollapse.Margin = New System.Windows.Forms.Padding(0)
        Me.btnExpandCollapse.Name = "btnExpandCollapse"
        Me.btnExpandCollapse.Size = New System.Drawing.Size(19, 19)
        Me.btnExpandCollapse.TabIndex = 0
        Me.btnExpandCollapse.Text = " "
        Me.btnExpandCollapse.UseVisualStyleBackColor = False
        '
        'timerChange
        '
        Me.timerChange.Enabled = True
        Me.timerChange.Interval = 500
        '
        'ctlActiveTask
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlHeader)
        Me.MaximumSize = New System.Drawing.Size(0, 259)
        Me.MinimumSize = New System.Drawing.Size(500, 259)
        Me.Name = "ctlActiveTask"
        Me.Size = New System.Drawing.Size(500, 259)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlHeader.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Label7 As Label
    Private WithEvents pnlMain As TableLayoutPanel
    Private WithEvents lblItemsCompleted As Label
    Private WithEvents lblItemsCompletedValue As Label
    Private WithEvents progItemsCompleted As ProgressBar
    Private WithEvents lblItemsProcessing As Label
    Private WithEvents lblItemsProcessingValue As Label
    Private WithEvents progItemsProcessing As ProgressBar
    Private WithEvents progTargetFolderEnumerationValue As ProgressBar
    Private WithEvents progSourceFolderEnumerationValue As ProgressBar
    Private WithEvents lblStartupProgressValue As Label
    Private WithEvents lblStartupProgress As Label
    Private WithEvents progStartupProgress As ProgressBar
    Private WithEvents lblSourceFolderEnumerationValue As Label
    Private WithEvents lblSourceFolderEnumeration As Label
    Private WithEvents lblTargetFolderEnumerationValue As Label
    Private WithEvents lblTargetFolderEnumeration As Label
    Private WithEvents lblSourceFolderAnalysis As Label
    Private WithEvents lblTargetFolderAnalysis As Label
    Private WithEvents progSourceFolderContentCollection As ProgressBar
    Private WithEvents progSourceFolderAnalysis As ProgressBar
    Private WithEvents lblSourceFolderAnalysisValue As Label
    Private WithEvents lblSourceFolderContentCollection As Label
    Private WithEvents progTargetFolderContentCollection As ProgressBar
    Private WithEvents lblSourceFolderContentCollectionValue As Label
    Private WithEvents lblTargetFolderContentCollection As Label
    Private WithEvents lblSourceItemsEnumeration As Label
    Private WithEvents lblTargetItemsEnumeration As Label
    Private WithEvents progSourceItemAnalysis As ProgressBar
    Private WithEvents progSourceItemsEnumeration As ProgressBar
    Private WithEvents lblSourceItemsEnumerationValue As Label
    Private WithEvents progTargetItemsEnumeration As ProgressBar
    Private WithEvents lblTargetItemsEnumerationValue As Label
    Private WithEvents lblTargetFolderContentCollectionValue As Label
    Private WithEvents lblTargetItemAnalysis As Label
    Private WithEvents lblSourceItemAnalysis As Label
    Private WithEvents lblSourceItemAnalysisValue As Label
    Private WithEvents progTargetFolderAnalysis As ProgressBar
    Private WithEvents lblTargetFolderAnalysisValue As Label
    Private WithEvents lblTargetItemAnalysisValue As Label
    Private WithEvents progTargetItemAnalysis As ProgressBar
    Private WithEvents pnlHeader As Panel
    Private WithEvents lblSyncTaskName As Label
    Friend WithEvents btnExpandCollapse As Button
    Private WithEvents timerChange As Timer
End Class

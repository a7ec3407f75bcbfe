<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmModernAuth
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmModernAuth))
        web = New Microsoft.Web.WebView2.WinForms.WebView2()
        timerCheckPW = New Timer(components)
        CType(web, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' web
        ' 
        web.AllowExternalDrop = True
        web.CreationProperties = Nothing
        web.DefaultBackgroundColor = Color.White
        web.Dock = DockStyle.Fill
        web.Location = New Point(0, 0)
        web.Name = "web"
        web.Size = New Size(424, 601)
        web.TabIndex = 0
        web.ZoomFactor = 1.0R
        ' 
        ' timerCheckPW
        ' 
        ' 
        ' frmModernAuth
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(424, 601)
        ControlBox = False
        Controls.Add(web)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "frmModernAuth"
        StartPosition = FormStartPosition.CenterParent
        Text = "Modern Authentication Requested"
        CType(web, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents web As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents timerCheckPW As Timer
End Class

' Launches the user mode sync engine executable and reports its process id.
Imports System.Management.Automation

<Cmdlet(VerbsLifecycle.Start, "UserModeSyncEngine")>
Public Class StartUserModeSyncEngine : Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()
        Dim curAssembly As New System.IO.FileInfo(Me.[GetType]().Assembly.Location)
        ' The executable is found two folders above this assembly's folder, under SyncService;
        ' disposing the Process object does not stop the engine.
        Using umeEngine = System.Diagnostics.Process.Start(
            System.IO.Path.Combine(curAssembly.Directory.Parent.Parent.FullName, "SyncService", "UserModeSyncEngine.exe"))
            Me.WriteVerbose($"User mode sync engine has started with ProcessID: {umeEngine.Id}")
        End Using
    End Sub

End Class

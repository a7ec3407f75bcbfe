' Stores a new maximum task concurrency in the sync service settings, forcing zero up to one.
Imports System.Management.Automation

<Cmdlet(VerbsCommon.Set, "MaxConcurrency")>
Public Class SetMaxConcurrency
    Inherits PSCmdlet


    Protected Overrides Sub ProcessRecord()
        Dim Settings As New ServiceSettings.SyncServiceSettings()
        ' Because the parameter is a Byte, zero is the only value this test can catch.
        If Me.MaxConcurrency <= 0 Then Me.MaxConcurrency = 1
        Settings.MaxTaskConcurrency = Me.MaxConcurrency
    End Sub

    <Parameter(Mandatory:=True, Position:=0)>
    Public Property MaxConcurrency As Byte = 1

End Class

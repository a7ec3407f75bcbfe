' Writes the task concurrency setting as a MaxConcurrency key/value pair, read from a newly built
' settings object.
Imports System.Management.Automation

<Cmdlet(VerbsCommon.Get, "MaxConcurrency")> Public Class GetMaxConcurrency
    Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()
        Dim setting As New ServiceSettings.SyncServiceSettings
        Dim x As New KeyValuePair(Of String, Integer)("MaxConcurrency", setting.MaxTaskConcurrency)
        WriteObject(x)
    End Sub
End Class

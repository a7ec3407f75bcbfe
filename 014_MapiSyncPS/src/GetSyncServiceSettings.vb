' Returns one object that holds each SyncServiceSettings setting name as a note, sorted
' alphabetically, with its value read from the loader's settings.
Imports System.Management.Automation
Imports ServiceSettings

<Cmdlet(VerbsCommon.Get, "SyncServiceSettings")>
Public Class GetSyncServiceSettings
    Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()

        Dim sts As New PSObject

        For Each n In [Enum].GetValues(GetType(SyncServiceSettings.SettingNames)).OfType(Of SyncServiceSettings.SettingNames).OrderBy(Function(__) __.ToString)
            sts.AddNote(n.ToString, Loader._settings.Value(n))
        Next

        WriteObject(sts)

    End Sub

End Class

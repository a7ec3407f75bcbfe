' Checks that the current user has a credential.cache file under the APPDATA folder, then has
' CredCacheRPC either replace or append the cached service credentials once ShouldProcess
' confirms.
Imports System
Imports System.IO
Imports System.Management.Automation
Imports Mapi.Net.IDsAndFlags

''' <summary>
''' With ConfirmImpact High, the default $ConfirmPreference prompts on every run unless
''' -Confirm:$false is given; -WhatIf skips both updates.
''' </summary>
<Cmdlet("Update", "CachedCredential", SupportsShouldProcess:=True, ConfirmImpact:=ConfirmImpact.High)>
Public Class UpdateCachedCredential
    Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()
        ' A missing cache file ends the cmdlet with an error before any CredCacheRPC is created.
        If IO.File.Exists($"{Environment.GetEnvironmentVariable("appdata")}\credential.cache") = False Then
            Throw New FileNotFoundException("No cached credentials were found for the currently logged in user.")
        End If

        Dim _rpc As New CredCacheRPC()

        ' The switch picks the flag for UpdateCredentials: True replaces the existing credentials
        ' and False appends to them, each behind its own confirmation prompt.
        If ReplaceExistingCredentials.ToBool() Then
            If Me.ShouldProcess(
                "Existing credentials for the SuperExMerge service would be replaced.",
                "This action will replace any existing cached credentials that are used by the SuperExMerge service.  Continue?",
                "Overwrite existing credential cache?") Then
                _rpc.UpdateCredentials(True)
            End If
        Else
            If Me.ShouldProcess(
                "This action would append credentials to the cache",
                "This action will append credentials to the credentials used by the SuperExMergeService.",
                "Append credentials to the cache?") Then
                _rpc.UpdateCredentials(False)
            End If
        End If
    End Sub

    <Parameter(Mandatory:=False, Position:=0)>
    Public Property ReplaceExistingCredentials As SwitchParameter

End Class

' Lists cached credentials from two stores: the current user's cache, loaded locally, and the
' service's cache, fetched through CredCacheRPC. Each entry becomes a PSObject tagged with its
' store, with the server as CredName, the user name, and only whether a password is set, never the
' password itself. A failed fetch or an empty store gives a warning in place of output, and the
' other store is still listed.
Imports System.Management.Automation

<Cmdlet("Show", "CachedCredential")>
Public Class ShowCachedCredential
    Inherits BaseCmdlet

    Protected Overrides Sub ProcessRecord()
        Dim currentUserCredCache As System.Security.CustomCredentialCache
        Dim serviceCredCache As System.Security.CustomCredentialCache = Nothing

        currentUserCredCache = System.Security.CustomCredentialCache.Load

        ' Failure here is not fatal: serviceCredCache stays Nothing, so the service listing below
        ' falls through to its warning.
        Try
            Dim rpc As New CredCacheRPC
            serviceCredCache = rpc.GetServiceCredentials()
        Catch ex As Exception
            WriteWarning("Unable to retrive the SuperExMerge service's cached credential list.  Make sure the service is running.  Cached credentials only for the current user will be shown.")
        End Try

        If (currentUserCredCache IsNot Nothing) AndAlso (currentUserCredCache.Count <> 0) Then
            For Each credEntry In currentUserCredCache
                Dim creds As New PSObject
                creds.AddNote("CredentialStore", "CurrentUser")
                creds.Properties.Add(New PSNoteProperty("CredName", credEntry.Server))
                creds.Properties.Add(New PSNoteProperty("UserName", credEntry.Username))
                ' HasPassword is False for both a null and an empty password.
                creds.Properties.Add(New PSNoteProperty("HasPassword", Not String.IsNullOrEmpty(credEntry.Password)))

                WriteObject(creds)
            Next
        Else
            ForceVerbose = True
            WriteWarning("No cached credentials for the current user exist.")
        End If

        If (serviceCredCache IsNot Nothing) AndAlso (serviceCredCache.Count <> 0) Then
            For Each credEntry In serviceCredCache
                Dim creds As New PSObject
                creds.AddNote("CredentialStore", "SuperExMerge Service")
                creds.Properties.Add(New PSNoteProperty("CredName", credEntry.Server))
                creds.Properties.Add(New PSNoteProperty("UserName", credEntry.Username))
                creds.Properties.Add(New PSNoteProperty("HasPassword", Not String.IsNullOrEmpty(credEntry.Password)))

                WriteObject(creds)
            Next
        Else
            ForceVerbose = True
            WriteWarning("No cached credentials for the SuperExMerge service exist.")
        End If
    End Sub
End Class

' Copies Windows registry messaging profiles, under the same names, to the LocalSystem account,
' either every profile Profiles.ProfileNames lists or only the requested names that exist.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Management.Automation
Imports Mapi.Net.Profiles
Imports System.Security.Principal
<Cmdlet("Update", "ServiceProfiles")>
Public Class UpdateServiceProfiles
    Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()
        Dim userExistsCheck As Boolean

        If ProfilesToUpdate Is Nothing OrElse ProfilesToUpdate.Length = 0 Then
            ProfilesToUpdate = Profiles.ProfileNames
        Else
            ' The case-insensitive set drops names repeated in a different case and any name that
            ' Exists rejects; if none remain, the copy loop runs zero times.
            Dim goodProfiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each profile As String In ProfilesToUpdate
                userExistsCheck = False
                If RegistryProfile.Profile.Exists(profile, userExistsCheck) Then
                    goodProfiles.Add(profile)
                End If
            Next
            ProfilesToUpdate = goodProfiles.ToArray()
        End If

        For Each profile As String In ProfilesToUpdate
            Dim profileSource As New RegistryProfile.Profile(profile)
            ' Each profile is copied under its own name to the LocalSystem SID.
            profileSource.Copy(profile, New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing))
        Next
    End Sub

    <Parameter(Mandatory:=False, Position:=0)>
    Public Property ProfilesToUpdate As String()

End Class

' Lists MAPI profile names as PSObjects with a location label: first those from
' Profiles.ProfileNames, labelled CurrentUser, then those read through the LocalSystem SID,
' labelled LocalSystem.
Imports System.Management.Automation
Imports System.ServiceProcess
Imports System.Resources
Imports Ellerix.Common.Core
Imports Ellerix.Common.Utils
Imports Mapi.NET.Profiles
Imports MapiSyncTask
Imports Microsoft.Win32
Imports System.Security.Principal

<Cmdlet(VerbsCommon.Show, "ServiceProfiles")>
Public Class ShowServiceProfiles
  Inherits System.Management.Automation.PSCmdlet

#Region "Protected Methods"

  Protected Overrides Sub ProcessRecord()

    ' We need to add the LocalMachine profiles to the list - this is mainly for elevated rights
    Dim pf As New RegistryProfile.Profiles(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing))


    ' There is no de-duplication, so a name present in both sources is written twice, once per
    ' location.
    For Each currentProfile In Mapi.NET.Profiles.Profiles.ProfileNames

      Dim psObj As New PSObject

      psObj.AddNote("Profile Location", "CurrentUser")
      psObj.AddNote("Profile Name", currentProfile)

      WriteObject(psObj)

    Next

    For Each currentProfile In pf.GetProfileNames()


      Dim psObj As New PSObject

      psObj.AddNote("Profile Location", "LocalSystem")
      psObj.AddNote("Profile Name", currentProfile)

      WriteObject(psObj)

    Next

  End Sub

#End Region

End Class

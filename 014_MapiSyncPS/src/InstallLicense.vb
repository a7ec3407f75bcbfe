' Decodes a license key, shows its contents and, once confirmed, installs it on this host through
' a PowerShell cmdlet. The key comes from an argument, a file or the clipboard, and a short
' argument that names an existing file is replaced by that file's text. The cleaned key is decoded
' and shown as one object before the confirmation prompt. After confirmation the sync service is
' stopped, the prior license ID is saved and the new key is applied, leaving the service stopped.
#Region " Imports "
Imports System.Management.Automation
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Almevan
#End Region  'Imports

''' <summary>
''' ConfirmImpact High makes ShouldProcess prompt under the default confirm preference, and -WhatIf
''' skips the install branch.
''' </summary>
<Cmdlet(VerbsLifecycle.Install, "License", ConfirmImpact:=ConfirmImpact.High, SupportsShouldProcess:=True, DefaultParameterSetName:="key")>
Public Class InstallLicense
  Inherits PSCmdlet

#Region " Constructor "
#End Region  'Constructor

#Region " Properties "
#End Region  'Properties

#Region " Overloads "

  Protected Overrides Sub ProcessRecord()
    If GetLicenseKeyFromClipboard Then
      LicenseKey = Clipboard.GetText()
    End If
    Try
      ' A key under 260 characters is first tried as a path, so "C:\lic.txt", if it exists,
      ' becomes that file's text; any exception here, such as an invalid path, leaves LicenseKey
      ' as it was.
      If LicenseKey IsNot Nothing AndAlso LicenseKey.Length < 260 Then
        Dim pfi As New FileInfo(LicenseKey)
        If pfi.Exists Then
          LicenseKey = File.ReadAllText(pfi.FullName)
        End If
      ElseIf ParameterSetName = "file" Then
        Dim pfi As New FileInfo(FileName)
        If pfi.Exists Then
          LicenseKey = File.ReadAllText(pfi.FullName)
        End If
      End If
    Catch ex As Exception
    End Try
    ' Keeps only base64 characters, so "AB C+\r\n=" becomes "ABC+=", which lets pasted or wrapped
    ' keys decode.
    LicenseKey = Regex.Replace(LicenseKey, "[^a-zA-Z0-9+/=]", "")
    Dim mLicenseResponse As LicenseResponse = Loader.be.CrackLicense(LicenseKey)
    Dim mObject As New PSObject
    mObject.Properties.Add(New PSNoteProperty("Company", mLicenseResponse.CompanyName))
    mObject.Properties.Add(New PSNoteProperty("ContactName", mLicenseResponse.ContactName))
    mObject.Properties.Add(New PSNoteProperty("ContactEmail", mLicenseResponse.ContactEmail))
    mObject.Properties.Add(New PSNoteProperty("ContactPhone", mLicenseResponse.ContactPhone))
    ' Expiration is added only when the license carries ExpireDate, and Date.MaxValue is shown as
    ' "<No Expiration>".
    If mLicenseResponse.DateValue.ContainsKey("ExpireDate") Then
      If mLicenseResponse.DateValue("ExpireDate").Value = Date.MaxValue Then
        mObject.Properties.Add(New PSNoteProperty("Expiration", "<No Expiration>"))
      Else
        mObject.Properties.Add(New PSNoteProperty("Expiration", mLicenseResponse.DateValue("ExpireDate").Value))
      End If
    End If
    mObject.Properties.Add(New PSNoteProperty("PurchaseDate", mLicenseResponse.DateValue("PurchaseDate").Value))
    ' The operation is named in the property; any other operation adds no MaxCount property.
    Dim mMaxCntVal As ULongValue = mLicenseResponse.ULongValue("MaxCount")
    If mMaxCntVal.Operation = ValueOperation.Set Then
      mObject.Properties.Add(New PSNoteProperty("Max Count (SET)", mLicenseResponse.ULongValue("MaxCount").Value))
    ElseIf mMaxCntVal.Operation = ValueOperation.Add Then
      mObject.Properties.Add(New PSNoteProperty("Max Count (ADD)", mLicenseResponse.ULongValue("MaxCount").Value))
    ElseIf mMaxCntVal.Operation = ValueOperation.Subtract Then
      mObject.Properties.Add(New PSNoteProperty("Max Count (SUBTRACT)", mLicenseResponse.ULongValue("MaxCount").Value))
    End If
    ' A nonzero count converts to True, and each string value becomes its own note.
    If mLicenseResponse.StringValue.Count Then
      For Each kvp In mLicenseResponse.StringValue
        mObject.AddNote(kvp.Key, kvp.Value)
      Next
    End If

    ' Written before ShouldProcess so the user sees the decoded values when asked to confirm.
    WriteObject(mObject)

    If ShouldProcess("", "Should this license with the values shown be applied to this host? This action requires a restart of the SuperExMerge sync service.", "Confirm license installation:") Then
      Dim Shell As PowerShell = PowerShell.Create
      Shell.AddScript("stop-service SuperExMerge")
      Shell.Invoke()
      WriteObject("SuperExMerge service has been stopped.")
      ' Saved before SetLicense, while CurrentLicense still refers to the license being replaced.
      Loader.be.StringValue("PreviousLicenseID") = Loader.CurrentLicense.LicenseID.ToString()
      Loader.be.SetLicense(LicenseKey)
      WriteObject("License has been applied.  Please restart the SuperExMerge service when ready:  start-Service SuperExMerge")
      Shell.Dispose()
    Else
      WriteObject("License install has been cancelled.")
    End If

  End Sub

#End Region  'Overloads

#Region " Methods "
#End Region  'Methods

#Region " Parameters "

  ''' <summary>
  ''' Each parameter set has one mandatory positional parameter, and "key" is the default set.
  ''' </summary>
  <Parameter(
      Mandatory:=True,
      Position:=0,
      ParameterSetName:="key")>
  Public Property LicenseKey As String

  <Parameter(
      Mandatory:=True,
      Position:=0,
      ParameterSetName:="file"),
    ValidateNotNullOrEmpty()>
  Public Property FileName As String

  <Parameter(
      Mandatory:=True,
      Position:=0,
      ParameterSetName:="clip")>
  Public Property GetLicenseKeyFromClipboard As SwitchParameter

#End Region  'Parameters

#Region " Private "
#End Region  'Private

End Class  'InstallLicense

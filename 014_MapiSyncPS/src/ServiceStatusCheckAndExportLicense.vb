' Defines cmdlets that switch the service-status check setting on or off, and one that exports the
' current license to a file. Export refuses a license with an empty ID or an expired one, asks
' before overwriting an existing file unless ForceOverwrite is given, then confirms through
' ShouldProcess before writing the bytes produced for the given HostKey. After writing, the
' previous license ID is stored and the new file is returned to the pipeline.
Option Strict On
Imports System.Management.Automation
Imports MapiSyncEngine
Imports MapiSyncEngine.Engine

<Cmdlet("Disable", "ServiceStatusCheck")> _
Public Class DisableServiceStatusCheck
    Inherits BaseCmdlet

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub ProcessRecord()
        settings.CheckServiceStatus = False
    End Sub
End Class

<Cmdlet("Enable", "ServiceStatusCheck")> _
Public Class EnableServiceStatusCheck
    Inherits BaseCmdlet

    Public Sub New()
        MyBase.New()

    End Sub

    Protected Overrides Sub ProcessRecord()
        settings.CheckServiceStatus = True
    End Sub
End Class

<Cmdlet(VerbsData.Export, "License", SupportsShouldProcess:=True, ConfirmImpact:=ConfirmImpact.High)> _
Public Class ExportLicense
    Inherits PSCmdlet

    <Parameter(Mandatory:=True, Position:=0)> _
    <ValidateNotNullOrEmpty()> _
    Public Property FileName As String

    <Parameter(Mandatory:=True, Position:=1)> _
    <ValidateNotNullOrEmpty()> _
    Public Property HostKey As String

    <Parameter(Mandatory:=False, Position:=2)> _
    Public Property ForceOverwrite As SwitchParameter

    Protected Overrides Sub ProcessRecord()
        Dim l = Loader.be.GetCurrentLicense
        ' The error text treats an empty license ID as the free-use license.
        If l.LicenseID = Guid.Empty OrElse Loader.IsExpired = True Then
            Throw New SessionStateException("Cannot export a free-use or expired license.")
        End If
        Dim f As New System.IO.FileInfo(FileName)
        ' Short-circuit order matters, because ShouldContinue prompts only when the file exists
        ' and ForceOverwrite is absent.
        If f.Exists = False OrElse ForceOverwrite.ToBool OrElse ShouldContinue("The filename provided already exists.  Should the file be overwritten?", "Overwrite existing file?") Then
            If ShouldProcess("", "Exporting the license from this host will replace it with the free-use license that limits processing to a single sync task at a time. Once exported, the license can only be imported onto the host that generated the HostKey provided.", "Continue with export?") Then
                Using fo = f.Open(IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
                    ' The ID is read before the export call, since the confirmation message says
                    ' exporting replaces the current license.
                    Dim licid = Loader.be.GetCurrentLicense.LicenseID.ToString
                    Dim bw As New IO.BinaryWriter(fo)
                    bw.Write(Loader.be.ExportLicense(HostKey))
                    fo.Flush()
                    ' Records the exported license's ID under PreviousLicenseID once the bytes are
                    ' written and flushed.
                    Loader.be.StringValue("PreviousLicenseID", False) = licid
                End Using
                WriteObject(New IO.FileInfo(FileName))
            End If
        End If
    End Sub

End Class

' Builds a single object that describes the current license and writes it to the pipeline. An
' empty LicenseID takes the free-use path, which has a fixed data limit; otherwise contact, date,
' authorization and lock fields are read from the Dmett instance. Both paths report data processed
' and the host key.
Imports System.Management.Automation
Imports Almevan

<Cmdlet(VerbsCommon.Show, "License")>
Public Class ShowLicense
    Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()
        Dim sprotect As New Dmett("Ellerix", "SuperExMerge")
        Dim license As LicenseResponse = sprotect.GetCurrentLicense()

        Dim o As New PSObject()

        ' An empty license ID selects the free-use output and returns early, so none of the
        ' licensed fields below are added.
        If license.LicenseID = Guid.Empty Then
            AddNote(o, "LicenseID", "<FreeUseLicense>")
            AddNote(o, "Data Limit (MB)", 10240)
            ' The processed amount is divided by 1024^2 (1,048,576) to give the MB label, so
            ' 5,242,880 shows as 5.
            o.Properties.Add(New PSNoteProperty("Data Processed (MB)", Loader.DataProcessed / 1024 ^ 2))
            AddNote(o, "HostKey", Loader.HostKey)

            AddNote(o, "LicenseInfo", "Your use of this product is binds you to the terms of the EULA.  Use the command 'show-EULA' to view.")

            WriteObject(o)
            Exit Sub
        End If

        o.Properties.Add(New PSNoteProperty("Company", license.CompanyName))
        AddNote(o, "Contact Name", license.ContactName)
        AddNote(o, "Contact Email", license.ContactEmail)
        AddNote(o, "Contact Phone", license.ContactPhone)
        AddNote(o, "LicenseID", license.LicenseID)
        AddNote(o, "HostKey", Loader.HostKey)
        ' A real expiration date is shown only when it lies strictly between Date.MinValue and
        ' Date.MaxValue; either extreme shows the placeholder.
        If sprotect.DateValue("ExpireDate", True) < Date.MaxValue AndAlso sprotect.DateValue("ExpireDate", True) > Date.MinValue Then
            o.Properties.Add(New PSNoteProperty("Expiration", sprotect.DateValue("ExpireDate", True)))
        Else
            o.Properties.Add(New PSNoteProperty("Expiration", "<No Expire Date>"))
        End If

        If sprotect.DateValue("PurchaseDate", True) > Date.MinValue Then
            AddNote(o, "Purchase Date", sprotect.DateValue("PurchaseDate", True))
        Else
            AddNote(o, "Purchase Date", "<None>")
        End If

        If Not String.IsNullOrEmpty(sprotect.StringValue("PurchaseAuthorization", True)) Then
            AddNote(o, "Purchase Authorization", sprotect.StringValue("PurchaseAuthorization", True))
        Else
            AddNote(o, "Purchase Authorization", "<None>")
        End If

        ' The limit value is reported as stored, with no unit conversion, unlike the processed
        ' amount below.
        o.Properties.Add(New PSNoteProperty("Data Limit (MB)", sprotect.ULongValue("MaxCount", True)))
        o.Properties.Add(New PSNoteProperty("Data Processed (MB)", CDbl(Loader.DataProcessed / 1024 ^ 2)))

        ' The host and domain lock entries are added only when they are non-empty, so the object's
        ' property set varies from license to license.
        If Not String.IsNullOrEmpty(sprotect.StringValue("HostLock", True)) Then AddNote(o, "HostLock", sprotect.StringValue("HostLock", True))
        If Not String.IsNullOrEmpty(sprotect.StringValue("DomainLock", True)) Then AddNote(o, "DomainLock", sprotect.StringValue("DomainLock", True))

        AddNote(o, "LicenseInfo", "Your use of this product is binds you to the terms of the EULA.  Use the command 'show-EULA' to view.")

        WriteObject(o)
    End Sub


End Class

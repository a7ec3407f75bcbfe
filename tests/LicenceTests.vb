Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Almevan

''' <summary>
''' xUnit calls Dispose after each test, and with a fresh GUID product name per instance, no test
''' sees values stored by another.
''' </summary>
Public Class LicenceTests
    Implements IDisposable

    Private Const Vendor As String = "LicenceTestVendor"
    Private ReadOnly _product As String = "Product-" & Guid.NewGuid.ToString("N")

    Private ReadOnly Property Folder As String
        Get
            ' The folder for this product under the common application data folder;
            ' ForgedKeyIsRefused writes a license.key here by hand.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Vendor, _product)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the product folder and its contents, if a test created it.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Dim parent = Path.GetDirectoryName(Folder)
        ' The vendor folder is removed only when it is empty, so folders of other products under
        ' the same vendor stay.
        If Directory.Exists(parent) AndAlso Not Directory.EnumerateFileSystemEntries(parent).Any Then Directory.Delete(parent)
    End Sub

    <Fact>
    Public Sub FreeUseLicenceHasTheServicesTenGigabyteBudget()
        Dim d As New Dmett(Vendor, _product)
        ' No licence has been set for the new product, so the current licence has an empty ID.
        Assert.Equal(Guid.Empty, d.GetCurrentLicense().LicenseID)

        ' As MapiSync.DataThrottlingManager computes the limit.
        Dim maxMB As ULong = d.ULongValue("MaxCount", True)
        ' A MaxCount of 0 means no limit was stored, which gives 10737418240 bytes, 10 × 1024³;
        ' otherwise the value counts megabytes, so 5 gives 5 × 1024 × 1024 = 5242880.
        Dim limit = If(maxMB = 0, 10737418240.0, maxMB * 1024.0 * 1024.0)
        Assert.Equal(10737418240.0, limit)

        ' Usage added, then the decay of 745655 bytes a minute since the last decrement.
        d.DoubleValue("DataProcessed", True, False) += 2000000000.0
        Dim nowDate = Date.UtcNow
        d.DateValue("LastDecrementOfDataProcessed", True) = nowDate.AddMinutes(-60)
        ' The last decrement was set 60 minutes back, so adelta = 60 × 745655 = 44739300 and the
        ' total becomes 2000000000 − 44739300 = 1955260700.
        Dim adelta = nowDate.Subtract(d.DateValue("LastDecrementOfDataProcessed", True)).TotalMinutes * 745655
        d.DoubleValue("DataProcessed", True, True) -= adelta
        Assert.Equal(2000000000.0 - 60 * 745655, d.DoubleValue("DataProcessed", True, True), 0)
        ' 1955260700 stays below the 10737418240-byte limit.
        Assert.True(d.DoubleValue("DataProcessed", True, True) < limit)

        ' The decrement never takes the total below zero.
        d.DoubleValue("DataProcessed", True, True) -= 1.0E+12
        Assert.Equal(0.0, d.DoubleValue("DataProcessed", True, False))
    End Sub

    <Fact>
    Public Sub ValueWrittenByOneInstanceIsReadByAnother()
        Dim writer As New Dmett(Vendor, _product)
        ' The Boolean selects one of two separate stores; the one-argument form below is read back
        ' by the reader with False.
        writer.StringValue("job queue ID", False) = "1234"
        writer.StringValue("PreviousLicenseID") = Guid.Empty.ToString
        writer.ULongValue("Count", True) = 42UL
        writer.DoubleValue("DataProcessed", True, False) = 1.5
        writer.DateValue("LastDecrementOfDataProcessed", True) = New Date(2024, 5, 6, 7, 8, 9)

        ' A second instance for the same vendor and product reads what the first wrote, so the
        ' values are kept outside the instance.
        Dim reader As New Dmett(Vendor, _product)
        Assert.Equal("1234", reader.StringValue("job queue ID", False))
        Assert.Equal(Guid.Empty.ToString, reader.StringValue("PreviousLicenseID", False))
        Assert.Equal(42UL, reader.ULongValue("Count", True))
        Assert.Equal(1.5, reader.DoubleValue("DataProcessed", True, False))
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9), reader.DateValue("LastDecrementOfDataProcessed", True))
        ' Host values and licence-bound values are kept apart; unset values read as defaults.
        Assert.Null(reader.StringValue("job queue ID", True))
        Assert.Equal(0UL, reader.ULongValue("Count", False))
        Assert.Equal(Date.MinValue, reader.DateValue("ExpireDate", True))
    End Sub

    <Fact>
    Public Sub ForgedKeyIsRefused()
        Dim d As New Dmett(Vendor, _product)
        ' The key is the string form of a LicenseResponse made directly in the test, with a new
        ' ID, a large MaxCount and the latest possible expiry, and every entry point below must
        ' refuse it.
        Dim forged As New LicenseResponse With {.LicenseID = Guid.NewGuid, .CompanyName = "Forger", .ProductName = _product, .MaxCount = 1000000UL}
        forged.DateValue("ExpireDate") = Date.MaxValue
        Dim key = CType(forged, String)

        Assert.Throws(Of LicenseException)(Sub() d.CrackLicense(key))
        Assert.Throws(Of LicenseException)(Sub() d.SetLicense(key))
        ' ImportLicense takes the same string form carrying a HostKey and a LicenseKey, so the
        ' forged key is wrapped together with this host's key.
        Dim export As New LicenseResponse
        export.StringValue("HostKey") = d.GetHostKey()
        export.StringValue("LicenseKey") = key
        Assert.Throws(Of LicenseException)(Sub() d.ImportLicense(CType(export, String)))
        ' Exporting also throws here, with no licence accepted for this product.
        Assert.Throws(Of LicenseException)(Sub() d.ExportLicense(d.GetHostKey()))

        ' A key laid in the licence file by hand is not verified either.
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "license.key"), key)
        ' With the hand-written file in place, the licence ID stays empty and MaxCount reads 0,
        ' the free-use values.
        Assert.Equal(Guid.Empty, d.GetCurrentLicense().LicenseID)
        Assert.Equal(0UL, d.ULongValue("MaxCount", True))
    End Sub

    <Fact>
    Public Sub LicenseResponseSurvivesItsStringRoundTrip()
        Dim l As New LicenseResponse With {.RequestID = Guid.NewGuid, .LicenseID = Guid.NewGuid, .CompanyName = "Company",
            .ContactName = "Contact", .ContactPhone = "555", .ContactEmail = "a@b.c", .ProductName = "Product", .LicenseType = "Type"}
        ' Values are set either as value-and-operation tuples or as plain values, and the string
        ' round trip must keep both the value and the operation.
        l.ULongValue("MaxCount") = (2048UL, ValueOperation.Add)
        l.LongValue("Long") = (-5L, ValueOperation.Subtract)
        l.DoubleValue("Double") = 2.25
        l.DateValue("ExpireDate") = New Date(2030, 1, 2)

        ' The CType to String and the assignment back to LicenseResponse use the type's own
        ' conversions in both directions.
        Dim back As LicenseResponse = CType(l, String)
        Assert.Equal(l.RequestID, back.RequestID)
        Assert.Equal(l.LicenseID, back.LicenseID)
        ' A single array comparison checks all six text fields in order.
        Assert.Equal({"Company", "Contact", "555", "a@b.c", "Product", "Type"},
                     {back.CompanyName, back.ContactName, back.ContactPhone, back.ContactEmail, back.ProductName, back.LicenseType})
        Assert.Equal(2048UL, back.MaxCount)
        Assert.Equal(ValueOperation.Add, back.MaxCountOperation)
        Assert.Equal(-5L, back.LongValue("Long").Value)
        Assert.Equal(ValueOperation.Subtract, back.LongValue("Long").Operation)
        Assert.Equal(2.25, back.DoubleValue("Double").Value)
        Assert.Equal(New Date(2030, 1, 2), back.DateValue("ExpireDate").Value)

        ' A licence request is the same form.
        Dim d As New Dmett(Vendor, _product)
        ' CreateRequest returns the same LicenseResponse form, carrying a new request ID and this
        ' host's key.
        Dim request As LicenseResponse = d.CreateRequest("Company", "Contact", "a@b.c", "555")
        Assert.NotEqual(Guid.Empty, request.RequestID)
        Assert.Equal("a@b.c", request.ContactEmail)
        Assert.Equal(d.GetHostKey(), request.StringValue("HostKey").Value)
    End Sub

    <Fact>
    Public Sub NetworkTimeIsAskedOfTheServerTheSettingNames()
        Dim answer As New Date(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc)
        ' Port 0 lets the system pick a free loopback port, which is read back from LocalEndPoint
        ' for the NtpServer setting.
        Using server As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' The five-second receive timeout keeps the replier from blocking forever if no
            ' request comes, and the Join below waits a little longer than that.
            server.Client.ReceiveTimeout = 5000
            Dim replier As New Thread(
                Sub()
                    Dim client As IPEndPoint = Nothing
                    server.Receive(client)
                    ' A 48-byte NTP reply in which every field other than byte 0 and the transmit
                    ' seconds stays zero.
                    Dim reply(47) As Byte
                    reply(0) = &H1C
                    ' NTP counts whole seconds from its epoch in an unsigned 32-bit field.
                    Dim seconds = CUInt(answer.Subtract(New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
                    Dim b = BitConverter.GetBytes(seconds)
                    ' BitConverter gives the machine's byte order, which is little-endian on
                    ' common platforms, while NTP expects big-endian, so the bytes are reversed.
                    Array.Reverse(b)
                    ' Offset 40 holds the transmit timestamp's seconds, and its fraction at
                    ' offsets 44 to 47 stays zero, so the reply carries a whole second equal to
                    ' answer.
                    b.CopyTo(reply, 40)
                    server.Send(reply, reply.Length, client)
                End Sub)
            replier.Start()
            Environment.SetEnvironmentVariable("NtpServer", "127.0.0.1:" & CType(server.Client.LocalEndPoint, IPEndPoint).Port)
            Try
                ' The caller's default names a public time server; the setting sends it to loopback.
                Assert.Equal(answer, Almevan.Utils.GetNetworkTimeUTC())
            Finally
                ' Cleared in Finally so that other tests get the caller's default server again.
                Environment.SetEnvironmentVariable("NtpServer", Nothing)
                replier.Join(6000)
            End Try
        End Using
    End Sub
End Class

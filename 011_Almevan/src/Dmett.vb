Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' The licence engine of one vendor's product: the installed licence, the host key, licence
''' requests, export and import, and named values that every process of the machine sees (files under
''' the common application data folder, in vendor\product).
''' A licence key is accepted only when its vendor's signature is verified. This project holds no
''' vendor key, so no key is verified here: CrackLicense, SetLicense and ImportLicense refuse every
''' key, and GetCurrentLicense gives the free-use licence (LicenseID empty).
''' </summary>
Public Class Dmett

    Private Shared ReadOnly _fileLock As New Object
    Private ReadOnly _product As String
    Private ReadOnly _folder As String

    Public Sub New(vendor As String, product As String)
        _product = product
        _folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), vendor, product)
    End Sub

    Private ReadOnly Property LicenseFile As String
        Get
            Return Path.Combine(_folder, "license.key")
        End Get
    End Property

    ''' <summary>
    ''' The installed licence if its key is verified, else the free-use licence.
    ''' </summary>
    Public Function GetCurrentLicense() As LicenseResponse
        If File.Exists(LicenseFile) Then
            Try
                Return Verify(File.ReadAllText(LicenseFile))
            Catch ex As LicenseException
            End Try
        End If
        Return New LicenseResponse With {.ProductName = _product}
    End Function

    ''' <summary>
    ''' Checks the vendor's signature on a key and returns the licence it carries. No vendor key is
    ''' held in this project, so every key is refused.
    ''' </summary>
    Private Function Verify(key As String) As LicenseResponse
        Throw New LicenseException("The licence key cannot be verified on this host: it is refused.")
    End Function

    Public Function CrackLicense(key As String) As LicenseResponse
        Return Verify(key)
    End Function

    Public Sub SetLicense(key As String)
        Verify(key)
        Directory.CreateDirectory(_folder)
        File.WriteAllText(LicenseFile, key)
    End Sub

    ''' <summary>
    ''' Moves the installed licence out of this host, bound to the host key of the host that will
    ''' import it. This host falls back to the free-use licence.
    ''' </summary>
    Public Function ExportLicense(hostKey As String) As String
        If Not File.Exists(LicenseFile) Then Throw New LicenseException("No licence is installed on this host.")
        Dim key = File.ReadAllText(LicenseFile)
        Verify(key)
        Dim export As New LicenseResponse With {.ProductName = _product}
        export.StringValue("HostKey") = hostKey
        export.StringValue("LicenseKey") = key
        File.Delete(LicenseFile)
        Return CType(export, String)
    End Function

    ''' <summary>
    ''' Installs a licence exported for this host. False when that licence was imported here before.
    ''' </summary>
    Public Function ImportLicense(data As String) As Boolean
        Dim export As LicenseResponse = data
        Dim key As StringValue = Nothing, target As StringValue = Nothing
        If Not export.StringValue.TryGetValue("LicenseKey", key) OrElse Not export.StringValue.TryGetValue("HostKey", target) Then
            Throw New LicenseException("The data is not an exported licence.")
        End If
        If Not String.Equals(target.Value, GetHostKey(), StringComparison.OrdinalIgnoreCase) Then
            Throw New LicenseException("The exported licence was made for another host.")
        End If
        Dim license = Verify(key.Value)
        Dim imported = If(StringValue("ImportedLicenseIDs"), "")
        If imported.Contains(license.LicenseID.ToString & "•") Then Return False
        SetLicense(key.Value)
        StringValue("ImportedLicenseIDs") = imported & license.LicenseID.ToString & "•"
        Return True
    End Function

    ''' <summary>
    ''' Identifies this host for the product: a hash of the machine name.
    ''' </summary>
    Public Function GetHostKey() As String
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant & "•" & _product))
            Return BitConverter.ToString(hash, 0, 16).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' The request a customer sends to the vendor, who answers with a licence key.
    ''' </summary>
    Public Function CreateRequest(companyName As String, contactName As String, contactEmail As String, contactPhone As String) As String
        Dim request As New LicenseResponse With {.RequestID = Guid.NewGuid, .CompanyName = companyName, .ContactName = contactName,
            .ContactEmail = contactEmail, .ContactPhone = contactPhone, .ProductName = _product}
        request.StringValue("HostKey") = GetHostKey()
        request.StringValue("HostName") = Environment.MachineName
        request.StringValue("Domain") = Environment.UserDomainName
        Return CType(request, String)
    End Function

#Region " Values "

    ' A licence-bound value (licenseBound True) is read from what was written, else from the current
    ' licence; the others belong to the host. nonNegative stores a negative Double as 0.

    Public Property StringValue(name As String, Optional licenseBound As Boolean = False) As String
        Get
            Dim v As StringValue = Nothing
            If Access(licenseBound).StringValue.TryGetValue(name, v) OrElse
                (licenseBound AndAlso GetCurrentLicense().StringValue.TryGetValue(name, v)) Then Return v.Value
            Return Nothing
        End Get
        Set(value As String)
            Access(licenseBound, Sub(s) If value Is Nothing Then s.StringValue.Remove(name) Else s.StringValue(name) = value)
        End Set
    End Property

    Public Property ULongValue(name As String, licenseBound As Boolean) As ULong
        Get
            Dim v As ULongValue = Nothing
            If Access(licenseBound).ULongValue.TryGetValue(name, v) OrElse
                (licenseBound AndAlso GetCurrentLicense().ULongValue.TryGetValue(name, v)) Then Return v.Value
            Return 0
        End Get
        Set(value As ULong)
            Access(licenseBound, Sub(s) s.ULongValue(name) = value)
        End Set
    End Property

    Public Property DoubleValue(name As String, licenseBound As Boolean, nonNegative As Boolean) As Double
        Get
            Dim v As DoubleValue = Nothing
            If Access(licenseBound).DoubleValue.TryGetValue(name, v) OrElse
                (licenseBound AndAlso GetCurrentLicense().DoubleValue.TryGetValue(name, v)) Then Return v.Value
            Return 0
        End Get
        Set(value As Double)
            If nonNegative AndAlso value < 0 Then value = 0
            Access(licenseBound, Sub(s) s.DoubleValue(name) = value)
        End Set
    End Property

    Public Property DateValue(name As String, licenseBound As Boolean) As Date
        Get
            Dim v As DateValue = Nothing
            If Access(licenseBound).DateValue.TryGetValue(name, v) OrElse
                (licenseBound AndAlso GetCurrentLicense().DateValue.TryGetValue(name, v)) Then Return v.Value
            Return Nothing
        End Get
        Set(value As Date)
            Access(licenseBound, Sub(s) s.DateValue(name) = value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the values file, locked against every other thread and process, and writes it back
    ''' after change when one is given.
    ''' </summary>
    Private Function Access(licenseBound As Boolean, Optional change As Action(Of LicenseResponse) = Nothing) As LicenseResponse
        Directory.CreateDirectory(_folder)
        SyncLock _fileLock
            Using fs As New FileStream(Path.Combine(_folder, If(licenseBound, "license.values", "host.values")), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim waited = Stopwatch.StartNew
                Do
                    Try
                        fs.Lock(0, 1)
                        Exit Do
                    Catch ex As IOException When waited.ElapsedMilliseconds < 10000
                        Thread.Sleep(10)
                    End Try
                Loop
                Try
                    Dim values As LicenseResponse = New StreamReader(fs, Encoding.ASCII, False, 4096, True).ReadToEnd()
                    If change IsNot Nothing Then
                        change(values)
                        Dim bytes = Encoding.ASCII.GetBytes(CType(values, String))
                        fs.SetLength(0)
                        fs.Position = 0
                        fs.Write(bytes, 0, bytes.Length)
                        fs.Flush()
                    End If
                    Return values
                Finally
                    fs.Unlock(0, 1)
                End Try
            End Using
        End SyncLock
    End Function

#End Region

End Class

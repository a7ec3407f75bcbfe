Imports System.IO
Imports System.Net
Imports Microsoft.Win32

''' <summary>
''' Finds the installed Outlook (outlook.exe, olmapi32.dll, mso.dll and their versions) and runs
''' Exchange Autodiscover requests.
''' </summary>
Public Module AutoDiscoverUtils

    ''' <summary>
    ''' The Outlook install folder from the App Paths registration of OUTLOOK.EXE, or Nothing where
    ''' Outlook is not installed.
    ''' </summary>
    Private ReadOnly Property OutlookFolder As DirectoryInfo
        Get
            Try
                Using k = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\OUTLOOK.EXE")
                    Dim p = TryCast(k?.GetValue("Path"), String)
                    If String.IsNullOrEmpty(p) Then p = Path.GetDirectoryName(TryCast(k?.GetValue(""), String))
                    If Not String.IsNullOrEmpty(p) AndAlso Directory.Exists(p) Then Return New DirectoryInfo(p)
                End Using
            Catch
            End Try
            Return Nothing
        End Get
    End Property

    Private Function FileAndVersion(f As FileInfo) As (File As FileInfo, Version As Version)
        If f Is Nothing OrElse Not f.Exists Then Return (Nothing, New Version(0, 0))
        Dim v = FileVersionInfo.GetVersionInfo(f.FullName)
        Return (f, New Version(v.FileMajorPart, v.FileMinorPart, v.FileBuildPart, v.FilePrivatePart))
    End Function

    Public ReadOnly Property OutlookExe As (File As FileInfo, Version As Version)
        Get
            Dim d = OutlookFolder
            Return FileAndVersion(If(d Is Nothing, Nothing, New FileInfo(Path.Combine(d.FullName, "OUTLOOK.EXE"))))
        End Get
    End Property

    ''' <summary>"x64" or "x86" from the PE header of outlook.exe, or "" where Outlook is absent.</summary>
    Public ReadOnly Property OutlookExeBitness As String
        Get
            Dim f = OutlookExe.File
            If f Is Nothing Then Return ""
            Using r As New BinaryReader(f.OpenRead)
                r.BaseStream.Position = &H3C
                r.BaseStream.Position = r.ReadInt32() + 4
                Return If(r.ReadUInt16() = &H8664US, "x64", "x86")
            End Using
        End Get
    End Property

    Public ReadOnly Property MsoDLL As (File As FileInfo, Version As Version)
        Get
            Dim d = OutlookFolder
            Return FileAndVersion(If(d Is Nothing, Nothing, New FileInfo(Path.Combine(d.FullName, "MSO.DLL"))))
        End Get
    End Property

    ''' <summary>
    ''' The MAPI library all MAPI calls go to: Outlook's olmapi32.dll, else the system's mapi32
    ''' (mapi32.dll in the system folder; on other systems libmapi32.so beside this assembly or on
    ''' the library path).
    ''' </summary>
    Public ReadOnly Property OLMapi32DLL As (File As FileInfo, Version As Version)
        Get
            Dim d = OutlookFolder
            If d IsNot Nothing AndAlso File.Exists(Path.Combine(d.FullName, "OLMAPI32.DLL")) Then Return FileAndVersion(New FileInfo(Path.Combine(d.FullName, "OLMAPI32.DLL")))
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return FileAndVersion(New FileInfo(Path.Combine(Environment.SystemDirectory, "mapi32.dll")))
            Dim folders As New List(Of String) From {Path.GetDirectoryName(GetType(AutoDiscoverUtils).Assembly.Location)}
            folders.AddRange(If(Environment.GetEnvironmentVariable("LD_LIBRARY_PATH"), "").Split({":"c}, StringSplitOptions.RemoveEmptyEntries))
            Return FileAndVersion(folders.Select(Function(f) New FileInfo(Path.Combine(f, "libmapi32.so"))).FirstOrDefault(Function(f) f.Exists))
        End Get
    End Property

    ''' <summary>Outlook 2013 SP1 (15.0.4615) and later can connect with MAPI over HTTP.</summary>
    Public Function OutlookSupportsMapiHttp() As Boolean
        Return OutlookExe.Version >= New Version(15, 0, 4615)
    End Function

    ''' <summary>The MapiHttpDisabled policy of Outlook (HKCU\Software\Microsoft\Exchange).</summary>
    Public Function MapiHttpDisabled() As Boolean
        Try
            Using k = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Exchange")
                Return CInt(If(k?.GetValue("MapiHttpDisabled"), 0)) <> 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts an Outlook Autodiscover request for the mailbox (SMTP address or legacy DN) to the
    ''' server and returns the answer.
    ''' </summary>
    Public Function GetAutoDiscoverInfo(mailbox As String, server As String, credentials As NetworkCredential, useMapiHttp As Boolean, authToken As String, Optional resolveAlternativeMailboxes As Boolean = False) As AutoDiscoverInfo
        Dim addressElement = If(mailbox.Contains("@"), "EMailAddress", "LegacyDN")
        Dim body = $"<?xml version=""1.0"" encoding=""utf-8""?><Autodiscover xmlns=""http://schemas.microsoft.com/exchange/autodiscover/outlook/requestschema/2006""><Request><{addressElement}>{Global.System.Security.SecurityElement.Escape(mailbox)}</{addressElement}><AcceptableResponseSchema>http://schemas.microsoft.com/exchange/autodiscover/outlook/responseschema/2006a</AcceptableResponseSchema></Request></Autodiscover>"
        Dim req = CType(WebRequest.Create($"https://{server}/autodiscover/autodiscover.xml"), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "text/xml"
        If useMapiHttp Then req.Headers.Add("X-MapiHttpCapability", "1")
        If resolveAlternativeMailboxes Then req.Headers.Add("X-AnchorMailbox", mailbox)
        If Not String.IsNullOrEmpty(authToken) Then
            req.Headers.Add("Authorization", "Bearer " & authToken)
        ElseIf credentials IsNot Nothing Then
            req.Credentials = credentials
        Else
            req.UseDefaultCredentials = True
        End If
        Dim data = Text.Encoding.UTF8.GetBytes(body)
        Using s = req.GetRequestStream
            s.Write(data, 0, data.Length)
        End Using
        Using resp = req.GetResponse, r As New StreamReader(resp.GetResponseStream)
            Return AutoDiscoverInfo.FromXML(r.ReadToEnd, If(mailbox.Contains("@"), mailbox, ""), credentials, authToken)
        End Using
    End Function

    ''' <summary>An Autodiscover answer, as received or as cached by Outlook.</summary>
    Public Class AutoDiscoverInfo
        Public ReadOnly Property Xml As XDocument
        Public ReadOnly Property SmtpAddress As String
        Public ReadOnly Property Credentials As NetworkCredential
        Public ReadOnly Property AuthToken As String

        Private Sub New(xml As XDocument, smtp As String, creds As NetworkCredential, token As String)
            Me.Xml = xml
            SmtpAddress = smtp
            Credentials = creds
            AuthToken = token
        End Sub

        Public Shared Function FromXML(xml As String, smtpAddress As String, credentials As NetworkCredential, authToken As String) As AutoDiscoverInfo
            Return New AutoDiscoverInfo(XDocument.Parse(xml), smtpAddress, credentials, authToken)
        End Function
    End Class
End Module

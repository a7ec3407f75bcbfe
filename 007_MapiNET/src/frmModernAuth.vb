' A WinForms dialog hosts a WebView2 browser for an OAuth sign-in and captures the resulting
' authorization code. Load builds a WebView2 environment whose user-data folder sits under the
' temp directory. Once initialization succeeds, the URL stored by NavigateTo is opened. Both
' navigation events look in the URL and the page HTML for a code= or error= value, store it in
' authCode, set DialogResult to OK and hide the form. After each completed navigation, a timer
' waits for a page with password and submit inputs, fills in Password on the requested origin,
' submits the form and stops. Exceptions are appended to a text file beside the executable.
Imports Mapi.NET.UI
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.WinForms
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports System.Web
Imports Mapi.NET.DB

Public Class frmModernAuth

    ''' <summary>
    ''' Holds the requested URL; onCoreWebViewReady applies it once initialization succeeds, and
    ''' only pages of its origin receive the password.
    ''' </summary>
    Private initUrl As Uri
    ''' <summary>
    ''' Declared WithEvents so the navigation handlers attach when initialization assigns it; it
    ''' stays Nothing until then, which tells NavigateTo whether the browser can navigate yet.
    ''' </summary>
    Private WithEvents webCore As CoreWebView2

    ''' <summary>
    ''' Stays empty until a navigation yields a result, then holds the code, the whole unescaped URL
    ''' when error= is present, or the first query value.
    ''' </summary>
    Public authCode As String

    Private _Password As String
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Timer stage: 0 waits for a login page, 1 injects the password, 2 matches no Case, so later
    ''' ticks do nothing.
    ''' </summary>
    Private timerState As Integer = 0

    Public Property Title As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Always records the URL so onCoreWebViewReady can apply it after a late initialization;
    ''' navigates immediately only when the core is ready. A malformed URL throws from New Uri.
    ''' </summary>
    Public Sub NavigateTo(ByVal url As String)
        If webCore IsNot Nothing Then
            initUrl = New Uri(url)
            Me.web.Source = New Uri(url)
        Else
            initUrl = New Uri(url)
        End If
    End Sub

    Private Sub onCoreWebViewReady()
        Me.web.Source = initUrl
    End Sub


    ''' <summary>
    ''' On failure there is no browser to show, so the user is told Edge is required and the dialog
    ''' closes.
    ''' </summary>
    Private Sub web_CoreWebView2InitializationCompleted(ByVal sender As Object, ByVal e As CoreWebView2InitializationCompletedEventArgs) Handles web.CoreWebView2InitializationCompleted
        If e.IsSuccess Then
            webCore = web.CoreWebView2
            onCoreWebViewReady()
        Else
            MsgBox($"This application requires a compatible installation of Microsoft Edge browser.{vbCrLf}{If(e.InitializationException?.Message, "")}", MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "Edge Browser Required")
            Me.Close()
        End If
    End Sub

    Private Sub webCore_WebMessageReceived(
            ByVal sender As Object,
            ByVal e As CoreWebView2WebMessageReceivedEventArgs) _
            Handles webCore.WebMessageReceived

    End Sub

    ''' <summary>
    ''' Keeping user data in a fixed temp folder lets cookies persist between runs;
    ''' EnsureCoreWebView2Async raises CoreWebView2InitializationCompleted.
    ''' </summary>
    Private Async Sub frmModernAuth_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim userData = Path.Combine(Environ("temp"), "Ellerix.MMM.Web.Temp")
        Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userData)
        Await Me.web.EnsureCoreWebView2Async(env)


    End Sub

    Private Async Sub webCore_NavigationCompleted(ByVal sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles webCore.NavigationCompleted

        Try
            If String.IsNullOrEmpty(Me.authCode) Then
                Dim html As String = Await Me.webCore.ExecuteScriptAsync("document.documentElement.outerHTML;")
                If Regex.IsMatch(Me.webCore.Source, "code=[^&]*", RegexOptions.IgnoreCase) OrElse
                   Regex.IsMatch(html, "document\.location\.replace", RegexOptions.IgnoreCase) Then

                    Me.authCode = Regex.Match(html, "code=(.*?) \\u0026", RegexOptions.IgnoreCase).Groups(1).Value
                    If String.IsNullOrEmpty(Me.authCode) Then
                        If Regex.IsMatch(Me.webCore.Source, "error=[^&]*", RegexOptions.IgnoreCase) Then
                            Me.authCode = System.Uri.UnescapeDataString(Me.webCore.Source)
                        Else
                            Me.authCode = System.Uri.UnescapeDataString(HttpUtility.
                                          ParseQueryString((New Uri(Me.webCore.Source)).Query).Get(0))
                        End If
                    End If
                    Me.DialogResult = DialogResult.OK
                    Me.Hide()
                End If
            End If

            ' prepare  password
            timerCheckPW.Start()
        Catch ex As Exception
            File.AppendAllText($"{My.Application.Info.DirectoryPath}\ModernAuthExceptions.txt",
                                       $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: AutoDiscoverUtils.GetModernAuthToken" & vbCrLf & vbTab & ex.ToString & vbCrLf & vbCrLf & vbCrLf)
        End Try

    End Sub

    ''' <summary>
    ''' Out-of-band redirect URNs are cancelled so the browser never tries to load them. The code is
    ''' still read from e.Uri. The HTML read here belongs to the page being left. Unlike
    ''' NavigationCompleted, this handler overwrites any stored authCode.
    ''' </summary>
    Private Async Sub webCore_NavigationStarting(ByVal sender As Object, e As CoreWebView2NavigationStartingEventArgs) Handles webCore.NavigationStarting
        Try
            System.Diagnostics.Debug.WriteLine(String.Format("GetModernAuthToken -> Navigating to: {0}", e.Uri))
            If e.Uri.StartsWith("urn:ietf:wg:oauth") Then
                e.Cancel = True
            End If

            Dim html As String = Await Me.webCore.ExecuteScriptAsync("document.documentElement.outerHTML;")
            ' google.ashx format:  
            '  - \\u0026  -> unicode for "&"
            If Regex.IsMatch(e.Uri, "code=[^&]*", RegexOptions.IgnoreCase) OrElse
                   Regex.IsMatch(html, "document\.location\.replace", RegexOptions.IgnoreCase) Then

                Me.authCode = Regex.Match(html, "code=(.*?) \\u0026", RegexOptions.IgnoreCase).Groups(1).Value
                If String.IsNullOrEmpty(Me.authCode) Then
                    If Regex.IsMatch(e.Uri, "error=[^&]*", RegexOptions.IgnoreCase) Then
                        Me.authCode = System.Uri.UnescapeDataString(e.Uri)
                    Else
                        Me.authCode = System.Uri.UnescapeDataString(HttpUtility.
                                              ParseQueryString((New Uri(e.Uri)).Query).Get(0))
                    End If
                End If
                Me.DialogResult = DialogResult.OK
                Me.Hide()
            End If
        Catch ex As Exception
            File.AppendAllText($"{My.Application.Info.DirectoryPath}\ModernAuthExceptions.txt",
                                       $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: AutoDiscoverUtils.GetModernAuthToken" & vbCrLf & vbTab & ex.ToString & vbCrLf & vbCrLf & vbCrLf)
        End Try

    End Sub


    ''' <summary>
    ''' Ticks are Async Sub, so the timer keeps firing while a script is awaited.
    ''' </summary>
    Private Async Sub timerCheckPW_Tick(sender As Object, e As EventArgs) Handles timerCheckPW.Tick

        ' use situation to run

        Try

            Select Case timerState
                Case 0

                    Dim IsPasswordField As Boolean  'default even "" = false
                    ' The script returns "true" or "false". Despite its name, IsPasswordField is
                    ' True when no password input exists, and a failed parse leaves it False.
                    Boolean.TryParse(Await Me.web.ExecuteScriptAsync($"document.querySelector('input[type=password]') == null"), IsPasswordField)
                    Dim IsSubmitField As Boolean
                    Boolean.TryParse(Await Me.web.ExecuteScriptAsync($"document.querySelector('input[type=submit]') == null"), IsSubmitField)
                    If IsPasswordField OrElse IsSubmitField Then
                        Exit Sub  ' not input page
                    End If
                    ' no choice -  re-write timer for stage 1
                    Me.timerCheckPW.Interval = 500
                    Me.timerState = 1
                Case 1
                    If initUrl Is Nothing OrElse Me.web.Source Is Nothing OrElse
                       Me.web.Source.GetLeftPart(UriPartial.Authority) <> initUrl.GetLeftPart(UriPartial.Authority) Then
                        Exit Sub  ' not the requested sign-in origin
                    End If
                    Dim html As String = Await Me.web.ExecuteScriptAsync("document.documentElement.outerHTML;")

                    ' JavaScriptStringEncode escapes quotes and backslashes so the password stays
                    ' inside the single-quoted literal. Doubled braces emit literal braces. The
                    ' delayed submit targets a form whose action contains /common/login.
                    Dim passwordScript As String = $"document.querySelector('input[type=password]').value = '{HttpUtility.JavaScriptStringEncode(Me.Password)}';
document.querySelector('input[type=password]').readOnly = true;
setTimeout(function() {{document.querySelector('form[action*=""/common/login""]').submit()}}, 500);"
                    Await Me.web.ExecuteScriptAsync(passwordScript)

                    ' Stopping and moving to stage 2 ensures the password is injected only once.
                    Me.timerCheckPW.Stop()
                    Me.timerState = 2

            End Select

        Catch ex As Exception
            ' The logged method label is fixed text, not the handler's own name.
            File.AppendAllText($"{My.Application.Info.DirectoryPath}\ModernAuthExceptions.txt",
                                       $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: AutoDiscoverUtils.GetModernAuthToken" & vbCrLf & vbTab & ex.ToString & vbCrLf & vbCrLf & vbCrLf)
        End Try

    End Sub

End Class

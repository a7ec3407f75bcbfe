Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Collections.Concurrent

''' <summary>
''' The server side of HttpRpcClient: an HttpListener under http://{host}:{port}/{rootFolder}/ that answers
''' connect, disconnect, DO, GET and SET requests. Bodies and replies are objects frozen by FZ.
''' </summary>
Public Class HttpRpc
    ''' <summary>
    ''' Kept without leading or trailing slashes. Start adds them back when it builds the listener
    ''' prefix.
    ''' </summary>
    Private ReadOnly _rootFolder As String
    Private ReadOnly _useSsl As Boolean
    Private ReadOnly _localOnly As Boolean
    Private ReadOnly _port As Integer
    ''' <summary>
    ''' Maps each issued token to the UTC time of its last use. Serve runs on pool threads, so
    ''' several requests may read and update this map at once.
    ''' </summary>
    Private ReadOnly _tokens As New ConcurrentDictionary(Of String, Date)
    Private _listener As HttpListener

    ''' <summary>How long a token stays valid after its last use.</summary>
    Public Property TokenLifetime As TimeSpan = TimeSpan.FromMinutes(20)

    ''' <summary>
    ''' Handlers answer through the ByRef arguments. Setting accept or success to True grants the
    ''' request, and an exception left non-Nothing is frozen and sent back to the client.
    ''' </summary>
    Public Event ConnectionRequest(clientTimeOffset As Single, caller As IPAddress, authID As String, ByRef accept As Boolean, ByRef exception As Exception)
    Public Event DoRequest(clientTimeOffset As Single, actionName As String, parameters As Dictionary(Of String, Object), ByRef success As Boolean, ByRef exception As Exception)
    Public Event GetDataRequest(clientTimeOffset As Single, getDataName As String, parameters As Dictionary(Of String, Object), ByRef success As Boolean, ByRef exception As Exception, ByRef returnData As Object)
    Public Event SetDataRequest(clientTimeOffset As Single, setDataName As String, parameters As Dictionary(Of String, Object), valueToSet As Object, ByRef success As Boolean, ByRef exception As Exception)

    ''' <param name="rootFolder">The first path segment of every URL ("" for none).</param>
    ''' <param name="useSsl">Listen for https instead of http.</param>
    ''' <param name="localOnly">Listen on the loopback addresses only.</param>
    ''' <param name="port">The port; 0 picks a free one.</param>
    Public Sub New(rootFolder As String, Optional useSsl As Boolean = False, Optional localOnly As Boolean = True, Optional port As Integer = 0)
        ' For example, "/rpc/" becomes "rpc", and Nothing becomes "".
        _rootFolder = If(rootFolder, "").Trim("/"c)
        _useSsl = useSsl
        _localOnly = localOnly
        If port = 0 Then
            ' Binding a loopback listener to port 0 makes the OS assign a free port. The port is
            ' read from the endpoint and the probe is released before HttpListener uses the port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        _port = port
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    Public Sub Start()
        ' HttpListener prefixes must end in "/". So "rpc" gives "/rpc/", and an empty root gives
        ' "/".
        Dim root As String = If(_rootFolder = "", "/", $"/{_rootFolder}/")
        Dim scheme As String = If(_useSsl, "https", "http")
        _listener = New HttpListener()
        If _localOnly Then
            _listener.Prefixes.Add($"{scheme}://127.0.0.1:{_port}{root}")
            _listener.Prefixes.Add($"{scheme}://localhost:{_port}{root}")
        Else
            _listener.Prefixes.Add($"{scheme}://+:{_port}{root}")
        End If
        _listener.Start()
        Dim thr As New Thread(AddressOf Listen)
        thr.Name = "HttpRPC.HttpRpc.Listen"
        ' As a background thread, the listener does not keep the process alive.
        thr.IsBackground = True
        thr.Start()
    End Sub

    Private Sub Listen()
        Do While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ' GetContext blocks until a request arrives. Once the listener is stopped or
                ' closed it throws, and the loop ends.
                ctx = _listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            ' ctx is declared inside the loop, so each queued lambda captures its own context. A
            ' slow handler then does not hold up accepting the next request.
            ThreadPool.QueueUserWorkItem(Sub(state) Serve(ctx))
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim rq = ctx.Request
        Dim rs = ctx.Response
        Try
            Dim offset As Single = 0
            ' A missing or unparsable utcOffset leaves the offset at 0.
            Single.TryParse(rq.QueryString("utcOffset"), offset)
            Dim action As String = rq.Url.AbsolutePath.TrimEnd("/"c)
            ' The action is the last path segment, lower-cased. For example, "/rpc/GET/" gives
            ' "get".
            action = action.Substring(action.LastIndexOf("/"c) + 1).ToLowerInvariant()
            Dim exception As Exception = Nothing
            Dim success As Boolean = False

            If action = "connect" Then
                ' The local success variable is passed as the handler's accept argument.
                RaiseEvent ConnectionRequest(offset, rq.RemoteEndPoint.Address, rq.Headers("X-AuthID"), success, exception)
                If success Then
                    ' The token is 32 hex digits with no dashes. The client must send it back in
                    ' X-AuthToken on every later request.
                    Dim token As String = Guid.NewGuid().ToString("N")
                    _tokens(token) = Date.UtcNow
                    rs.Headers.Add("X-AuthToken", token)
                    Reply(rs, HttpStatusCode.OK, "text/plain", Text.Encoding.UTF8.GetBytes("AuthOK"))
                ElseIf exception IsNot Nothing Then
                    Reply(rs, HttpStatusCode.Forbidden, "object/exception", FZ.FreezeToBytes(exception, True, Nothing))
                Else
                    Reply(rs, HttpStatusCode.Forbidden, "text/plain", Text.Encoding.UTF8.GetBytes("Refused"))
                End If
                Return
            End If

            ' Every other request needs a live token.
            Dim tokenState As String = CheckToken(rq.Headers("X-AuthToken"))
            If tokenState IsNot Nothing Then
                ' The fault name appears both in the content type, such as
                ' "authentication/tokenexpired", and as the body text.
                Reply(rs, HttpStatusCode.Unauthorized, "authentication/" & tokenState, Text.Encoding.UTF8.GetBytes(tokenState))
                Return
            End If
            If action = "disconnect" Then
                Dim used As Date
                ' CheckToken has already confirmed the token is live, so this removes it.
                _tokens.TryRemove(rq.Headers("X-AuthToken"), used)
                Reply(rs, HttpStatusCode.OK, "text/plain", Text.Encoding.UTF8.GetBytes("OK"))
                Return
            End If

            ' The body is {parameters} or, for SET, {parameters, value}.
            Dim parameters As Dictionary(Of String, Object) = Nothing
            Dim value As Object = Nothing
            If rq.HasEntityBody Then
                Dim body As Object() = FZ.Thaw(rq.InputStream)
                ' The thawed body is an object array. Element 0 is the parameter dictionary, and
                ' element 1 is the value for SET. Missing elements leave Nothing.
                If body IsNot Nothing AndAlso body.Length > 0 Then parameters = body(0)
                If body IsNot Nothing AndAlso body.Length > 1 Then value = body(1)
            End If
            Dim name As String = rq.QueryString("objectName")
            Dim returnData As Object = Nothing

            Select Case action
                Case "do"
                    ' ConnectionTest succeeds without raising any event, so a client can probe the
                    ' link with no handler attached.
                    If String.Equals(name, "ConnectionTest", StringComparison.OrdinalIgnoreCase) Then
                        success = True
                    Else
                        RaiseEvent DoRequest(offset, name, parameters, success, exception)
                    End If
                Case "get"
                    If String.Equals(name, "Time", StringComparison.OrdinalIgnoreCase) Then
                        ' Time is answered directly with the current UTC ticks as the 8 bytes from
                        ' BitConverter, in this machine's byte order.
                        Reply(rs, HttpStatusCode.OK, "int64/datetime", BitConverter.GetBytes(Date.UtcNow.Ticks))
                        Return
                    End If
                    RaiseEvent GetDataRequest(offset, name, parameters, success, exception, returnData)
                Case "set"
                    RaiseEvent SetDataRequest(offset, name, parameters, value, success, exception)
                Case Else
                    Reply(rs, HttpStatusCode.NotFound, "text/plain", Text.Encoding.UTF8.GetBytes($"Unknown request '{action}'."))
                    Return
            End Select

            ' Precedence is an exception first, then failure, then success. A handler that sets an
            ' exception gets a 500 even if it also set success.
            If exception IsNot Nothing Then
                Reply(rs, HttpStatusCode.InternalServerError, "object/exception", FZ.FreezeToBytes(exception, True, Nothing))
            ElseIf Not success Then
                Reply(rs, HttpStatusCode.NotFound, "text/plain", Text.Encoding.UTF8.GetBytes($"No handler served '{name}'."))
            ElseIf action = "get" AndAlso returnData IsNot Nothing Then
                Reply(rs, HttpStatusCode.OK, "object/binary", FZ.FreezeToBytes(returnData, True, Nothing))
            ElseIf action = "get" Then
                Reply(rs, HttpStatusCode.OK, "object/null", New Byte() {})
            Else
                Reply(rs, HttpStatusCode.OK, "text/plain", Text.Encoding.UTF8.GetBytes("OK"))
            End If
        Catch ex As Exception
            ' If the error reply itself fails, for example because the response was already
            ' closed, the connection is aborted instead.
            Try
                Reply(rs, HttpStatusCode.InternalServerError, "object/exception", FZ.FreezeToBytes(ex, True, Nothing))
            Catch
                rs.Abort()
            End Try
        End Try
    End Sub

    ''' <summary>Returns Nothing for a live token (and renews it), else the name of the token's fault.</summary>
    Private Function CheckToken(token As String) As String
        If String.IsNullOrEmpty(token) Then Return "nulltoken"
        Dim lastUse As Date
        If Not _tokens.TryGetValue(token, lastUse) Then Return "tokennotfound"
        ' The lifetime slides. A token last used at 10:00 with the default 20 minutes is still
        ' accepted at 10:19, and that use moves its deadline to 10:39.
        If Date.UtcNow - lastUse > TokenLifetime Then
            _tokens.TryRemove(token, lastUse)
            Return "tokenexpired"
        End If
        _tokens(token) = Date.UtcNow
        Return Nothing
    End Function

    Private Shared Sub Reply(rs As HttpListenerResponse, status As HttpStatusCode, contentType As String, body As Byte())
        rs.StatusCode = status
        rs.ContentType = contentType
        ' The length is set before writing. Close then sends and ends the response, so each path
        ' in Serve calls Reply once and returns.
        rs.ContentLength64 = body.Length
        rs.OutputStream.Write(body, 0, body.Length)
        rs.Close()
    End Sub
End Class

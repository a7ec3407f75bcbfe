Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Runtime.CompilerServices

Public Class HttpRpcClient
    ''' <summary>
    ''' Token taken from the X-AuthToken header of a successful connect reply and sent back on every
    ''' Do, Get, Set and Disconnect request. GetRequest refuses to build a request while it is null
    ''' or empty, so Connect must succeed before any Do, Get or Set call. Disconnect clears it only
    ''' on a 200 reply.
    ''' </summary>
    Private _authToken As String
    ''' <summary>
    ''' After the constructor runs, this holds either an empty string or a path such as '/api', with
    ''' one leading slash and no trailing slash. That lets every URL append '/action' directly.
    ''' </summary>
    Private _baseUrl As String = ""
    ''' <summary>
    ''' Last known link state. Only Connect sets it True, on an 'AuthOK' reply that carries a token.
    ''' It goes False at the start of each Connect, in Disconnect, on transport-level failures in
    ''' Do, Get and Set, and on the monitor thread once the lost signal fires.
    ''' </summary>
    Private _connected As Boolean
    ''' <summary>
    ''' Background thread started by Connect that waits on the lost signal. Connect creates a new
    ''' one only when this is Nothing or the old thread has finished, so a second Connect while it
    ''' still waits keeps the existing thread.
    ''' </summary>
    Private _connectionMonitor As Thread
    ''' <summary>
    ''' Only two places write to this: a failed Disconnect and a failure while reading an
    ''' 'object/binary' reply in Get. All other failures are thrown or returned as False or Nothing
    ''' without touching it.
    ''' </summary>
    Private _lastException As Exception
    ''' <summary>
    ''' Host used in every URL. The constructor maps '.' to 'localhost'.
    ''' </summary>
    Private _remoteHost As String
    Private _remotePort As UInt16
    Private _lastActivity As DateTime

    ''' <summary>
    ''' Raised directly when Do, Get or Set see a transport failure, and again from the monitor
    ''' thread once the lost signal fires. While a monitor is running, one failure therefore raises
    ''' it twice, the second time off the caller's thread.
    ''' </summary>
    Public Event ConnectionFail()
    ''' <summary>
    ''' Shared, so a handler attached through any instance hears losses from every instance. The
    ''' host argument tells the sources apart, and the monitor thread always passes 'connect' as the
    ''' action.
    ''' </summary>
    Public Shared Event ConnectionLost(connectionHost As String, action As String)

    ''' <summary>
    ''' Each token event passes two ByRef flags, both False on entry. A handler sets retryRequest to
    ''' rebuild and resend the request from the top, or suppressExceptions to stop the matching
    ''' RpcAuthToken exception from being thrown. With no handler and no override, that exception is
    ''' thrown.
    ''' </summary>
    Public Event AuthTokenExpired(ByRef suppressExceptions As Boolean, ByRef retryRequest As Boolean)
    Public Event AuthTokenNull(ByRef suppressExceptions As Boolean, ByRef retryRequest As Boolean)
    Public Event AuthTokenNotFound(ByRef suppressExceptions As Boolean, ByRef retryRequest As Boolean)

    Public Sub New(ByVal remoteHostName As String, ByVal remotePort As UInt16, Optional ByVal urlBase As String = "")
        _remoteHost = remoteHostName
        If _remoteHost = "." Then _remoteHost = "localhost"
        _remotePort = remotePort
        _baseUrl = urlBase
        If Not _baseUrl.StartsWith("/") Then _baseUrl = "/" & _baseUrl
        _baseUrl = _baseUrl.TrimEnd("/")

        ' Process-wide ServicePointManager setting that applies to service points created
        ' afterwards. Every construction resets it to 2 for the whole application, which limits
        ' concurrent connections per host and port.
        ServicePointManager.DefaultConnectionLimit = 2
        ' Named, manual-reset handle that starts unsignaled. Its name is built from the host
        ' exactly as passed, before '.' is mapped. Every client in any process that uses the same
        ' host string opens the same system handle, and one Set stays visible to all of them until
        ' something calls Reset.
        _connectionLostSignaler = New EventWaitHandle(False, EventResetMode.ManualReset, String.Format("iDNSProxy.ConnectionLostEvent.{0}", remoteHostName))
    End Sub

    ''' <summary>
    ''' Overridable hooks that let a subclass handle token states before, or instead of, the public
    ''' events. An override that does not call the base method keeps the event from being raised,
    ''' and the flags it leaves decide whether the request is retried or an exception is thrown.
    ''' </summary>
    Protected Overridable Sub onAuthTokenExpired(ByRef suppressException As Boolean, ByRef retryRequest As Boolean)
        RaiseEvent AuthTokenExpired(suppressException, retryRequest)
    End Sub

    ''' <summary>
    ''' Hook for the null-token reply, following the same flag rules as the expired-token hook.
    ''' </summary>
    Protected Overridable Sub onAuthTokenNull(ByRef suppressException As Boolean, ByRef retryRequest As Boolean)
        RaiseEvent AuthTokenNull(suppressException, retryRequest)
    End Sub

    ''' <summary>
    ''' Hook for the token-not-found reply, following the same flag rules as the expired-token hook.
    ''' </summary>
    Protected Overridable Sub onAuthTokenNotFound(ByRef suppressException As Boolean, ByRef retryRequest As Boolean)
        RaiseEvent AuthTokenNotFound(suppressException, retryRequest)
    End Sub


#Region "Connection lost wait handle"
    Private _connectionLostSignaler As EventWaitHandle
    ''' <summary>
    ''' Same pattern text as the literal the constructor formats. Other code can open the handle by
    ''' name with String.Format(pattern, host), as long as it uses the host string originally given
    ''' to the constructor.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionLostWaitHandleNamePattern() As String
        Get
            Return "iDNSProxy.ConnectionLostEvent.{0}"
        End Get
    End Property
    ''' <summary>
    ''' Returns the EventWaitHandle typed as Object, so callers must cast it to WaitHandle before
    ''' waiting on it. It becomes signaled on a transport failure in Do, Get or Set. It stays
    ''' signaled until a later Connect starts a new monitor thread and resets it.
    ''' </summary>
    Public ReadOnly Property ConnectionLostWaitHandle As Object
        Get
            Return _connectionLostSignaler
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds the POST request shared by Do, Get and Set. The action goes into the path, the target
    ''' name into the query, and the token into a header. Both checks run before any network access,
    ''' so calling Do, Get or Set before Connect throws InvalidOperationException at once.
    ''' </summary>
    Private Function GetRequest(ByVal action As String, ByVal objectName As String) As System.Net.HttpWebRequest
        If String.IsNullOrEmpty(_authToken) Then Throw New InvalidOperationException("Cannot generate the request because the current authorization token is null or empty.  Call the connect method to get a token.")
        If String.IsNullOrEmpty(objectName) Then Throw New InvalidOperationException("Cannot generate the request because no 'objectName' value was provided.")

        Dim url As String = $"http://{_remoteHost}:{_remotePort}{_baseUrl}/{action}?objectName={Uri.EscapeDataString(objectName)}&utcOffset={TimeZoneInfo.Local.BaseUtcOffset.TotalHours}"

        Dim rq As HttpWebRequest = WebRequest.CreateHttp(url)
        ' Always POST, whatever the action name, so the body can carry the parameters. The caller
        ' sets ContentLength before writing.
        rq.Method = "POST"
        rq.Headers.Add("X-AuthToken", _authToken)

        ' Requests to the same scheme, host and port share one ServicePoint, so repeated hash
        ' values in this output show connection reuse.
        Debug.WriteLine($"New Request: URL={rq.RequestUri.ToString}; ServicePoint: {rq.ServicePoint.ConnectionName} [{rq.ServicePoint.GetHashCode.ToString("X")}]")

        Return rq
    End Function

    ''' <summary>
    ''' Requests a token for AuthID from the connect action. Returns True only for a 200
    ''' 'text/plain' reply whose body is 'AuthOK' and that carries a non-empty X-AuthToken header.
    ''' ThrowExceptions governs only failures raised while getting the reply. Problems found while
    ''' reading a successful reply (a missing token, an unknown content type, an exception payload)
    ''' throw regardless.
    ''' </summary>
    Public Overridable Function Connect(ByVal AuthID As String, Optional ByVal ThrowExceptions As Boolean = False) As Boolean
        ' Token-event retries jump back here, so each attempt builds a new request with a fresh
        ' clientTime but the same AuthID argument. Retries continue for as long as a handler keeps
        ' setting retryRequest.
        StartRequest:
        ' clientTime uses the round-trip 'o' format, which keeps fractional seconds and the local
        ' offset, and is escaped into the query by the URI.
        Dim u As String = $"http://{_remoteHost}:{_remotePort}{_baseUrl}/connect?clientTime={Date.Now.ToString("o")}&utcOffset={TimeZoneInfo.Local.BaseUtcOffset.TotalHours}"
        ' Built outside the Try, so a host or base path that makes an invalid URI throws here even
        ' when ThrowExceptions is False.
        Dim request As HttpWebRequest = WebRequest.CreateHttp(u)
        Debug.WriteLine($"New Request: URL={request.RequestUri.ToString}; ServicePoint: {request.ServicePoint.ConnectionName} [{request.ServicePoint.GetHashCode.ToString("X")}]")

        request.Headers.Add("X-AuthID", AuthID)
        ' Only the flag is cleared. Any token from an earlier Connect stays in _authToken, so Do,
        ' Get and Set keep sending it if this attempt fails.
        Me._connected = False

        Dim rsp As WebResponse

        Try
            rsp = request.GetResponse
            _lastActivity = Date.Now
        Catch ex As WebException
            If _connected Then RaiseEvent ConnectionFail()
            _connected = False
            ' Non-2xx replies arrive as a WebException with the reply in ex.Response. A Nothing
            ' response means no reply arrived at all, for example on a DNS or connect failure.
            rsp = ex.Response
            ' No reply, or a reply declaring an empty body, skips the content-type dispatch. A
            ' ContentLength of -1 (unknown) still enters it.
            If rsp IsNot Nothing AndAlso rsp.ContentLength <> 0 Then
                If rsp.ContentType = "object/exception" Then
                    'Deserialize the included object, toss it if ThrowExcetpions is False
                    Dim ob As Exception = Nothing
                    ' Any failure while buffering the body or passing it to FZ.Thaw is swallowed
                    ' and leaves ob as Nothing. This includes a result that cannot be converted to
                    ' Exception. The method then returns False instead of throwing, even with
                    ' ThrowExceptions.
                    Try
                        Using receiveStream As Stream = rsp.GetResponseStream
                            Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                receiveStream.CopyTo(ms)
                                ms.Position = 0
                                ' ob receives FZ.Thaw's result through an implicit conversion to
                                ' Exception.
                                ob = FZ.Thaw(ms)
                            End Using
                        End Using
                    Catch expEx As Exception
                    End Try
                    ' The server's exception is rethrown only when ThrowExceptions is True.
                    ' Otherwise the method reports plain failure.
                    If ThrowExceptions AndAlso ob IsNot Nothing Then Throw ob
                    Return False
                ElseIf rsp.ContentType = "authentication/tokenexpired" Then
                    ' Both flags start False. With no handler and no override,
                    ' RpcAuthTokenExpiredException is thrown whatever ThrowExceptions says.
                    Dim suppressExceptions As Boolean
                    Dim retryRequest As Boolean

                    onAuthTokenExpired(suppressExceptions, retryRequest)

                    If retryRequest Then GoTo StartRequest
                    ' When the handler suppresses the exception, control falls to the end of this
                    ' Catch. The reply is closed, and then the original WebException is rethrown
                    ' if ThrowExceptions is True, or False is returned.
                    If Not suppressExceptions Then
                        Throw New RpcAuthTokenExpiredException()
                    End If
                ElseIf rsp.ContentType = "authentication/nulltoken" Then
                    Dim suppressExceptions As Boolean
                    Dim retryRequest As Boolean

                    ' Same retry and suppress rules as the expired-token branch, for a reply
                    ' saying the token was null.
                    onAuthTokenNull(suppressExceptions, retryRequest)

                    If retryRequest Then GoTo StartRequest
                    If Not suppressExceptions Then
                        Throw New RpcAuthTokenNullException()
                    End If
                ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                    Dim suppressExceptions As Boolean
                    Dim retryRequest As Boolean

                    ' Same retry and suppress rules, for a reply saying the token is unknown to
                    ' the server.
                    onAuthTokenNotFound(suppressExceptions, retryRequest)

                    If retryRequest Then GoTo StartRequest
                    If Not suppressExceptions Then
                        Throw New RpcAuthTokenNotFoundException()
                    End If
                Else
                    'Some other kind of response, don't try to thaw it
                    If ThrowExceptions Then Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                End If
            Else
                ' No reply or an empty body: with ThrowExceptions, a new WebException naming the
                ' status (for example ConnectFailure) replaces the original one.
                If ThrowExceptions Then Throw New WebException($"Error during connection response from remote: {ex.Status}")
            End If
            If rsp IsNot Nothing Then rsp.Close()
            If ThrowExceptions Then
                ' With ThrowExceptions this is reached only after a suppressed token event,
                ' because every other branch above has already thrown or returned in that case.
                Throw ex
            Else
                Return False
            End If
        Catch ex As Exception
            If rsp IsNot Nothing Then rsp.Close()
            ' Failures other than WebException inside the Try follow the same ThrowExceptions
            ' rule.
            If ThrowExceptions Then
                Throw ex
            Else
                Return False
            End If
        End Try

        ' A successful reply is checked in layers. A non-200 success code, an empty body, or a
        ' text body other than 'AuthOK' falls through to the final Return False.
        If TypeOf (rsp) Is HttpWebResponse Then
            ' Using takes ownership of the reply, so it is closed on every exit from here,
            ' including Return True and the throws below.
            Using response As HttpWebResponse = rsp
                If response.StatusCode = HttpStatusCode.OK Then
                    If response.ContentLength <> 0 Then
                        If response.ContentType = "text/plain" Then
                            ' The reader wraps the response stream and closes it when done.
                            Using rStream As New IO.StreamReader(response.GetResponseStream)
                                Dim connectResponse As String = rStream.ReadToEnd
                                ' Any other body text, including 'AuthOK' with a trailing newline,
                                ' leaves this block and ends in Return False.
                                If connectResponse = "AuthOK" Then
                                    ' The token comes from the reply header, not the body.
                                    _authToken = rsp.Headers("X-AuthToken")
                                    If String.IsNullOrEmpty(_authToken) Then
                                        _connected = False
                                        ' This throw is outside the Try above, so ThrowExceptions
                                        ' does not suppress it.
                                        Throw New InvalidOperationException("The remote endpoint did not return an authorization token.")
                                    End If

                                    'Monitor the ConnectionLostEvent, with one thread until the connection is lost
                                    _connected = True
                                    ' A monitor from an earlier Connect that is still waiting is
                                    ' kept, and in that case the signal is not reset.
                                    If _connectionMonitor Is Nothing OrElse Not _connectionMonitor.IsAlive Then

                                        ' Reset comes before the new thread starts, so a signal
                                        ' left set by an earlier loss does not end the new monitor
                                        ' immediately.
                                        _connectionLostSignaler.Reset()
                                        ' The lambda captures this call's request so it can later
                                        ' report that request's host.
                                        _connectionMonitor = New Thread(Sub()
                                                                  ' Wakes every 5000 ms only to wait again. The loop
                                                                  ' ends when any holder of the named handle calls
                                                                  ' Set, which Do, Get and Set do on transport
                                                                  ' failures.
                                                                  Do Until _connectionLostSignaler.WaitOne(5000)
                                                                  Loop
                                                                  ' Runs on the monitor thread, so ConnectionFail and
                                                                  ' ConnectionLost handlers are called off the
                                                                  ' caller's thread.
                                                                  _connected = False

                                                                  RaiseEvent ConnectionFail()

                                                                  ' ConnectionLostEvent is the implicit delegate field
                                                                  ' behind the Shared ConnectionLost event. It is
                                                                  ' Nothing while no handler is attached.
                                                                  If ConnectionLostEvent IsNot Nothing Then
                                                                      ' The host comes from the request URI, so it is the
                                                                      ' mapped host (for example 'localhost' for '.')
                                                                      ' rather than the string used in the wait handle
                                                                      ' name.
                                                                      RaiseEvent ConnectionLost(request.RequestUri.Host, "connect")
                                                                  End If
                                                              End Sub)
                                        With _connectionMonitor
                                            .Name = "HttpRPC.HttpRpcClient.ConnectionLost"
                                            ' Background, so a waiting monitor does not keep the
                                            ' process alive at exit.
                                            .IsBackground = True
                                            .Start()
                                        End With
                                    End If

                                    Return True
                                End If
                            End Using
                        ElseIf response.ContentType = "object/exception" Then
                            'Deserialize the included object
                            Dim ob As Exception = Nothing
                            ' Inside a 200 reply, a recovered exception is thrown whatever
                            ' ThrowExceptions says. A payload that cannot be recovered yields
                            ' False.
                            Try
                                Using receiveStream As Stream = response.GetResponseStream
                                    Using ms As New MemoryStream(CInt(response.ContentLength))
                                        receiveStream.CopyTo(ms)
                                        ms.Position = 0
                                        ob = FZ.Thaw(ms)
                                    End Using
                                End Using
                            Catch expEx As Exception
                            End Try
                            If ob IsNot Nothing Then Throw ob
                            Return False
                        Else
                            ' An unknown content type in a 200 reply also throws regardless of
                            ' ThrowExceptions.
                            Throw New WebException($"Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                        End If
                    End If
                End If
            End Using
        End If
        Return False
    End Function

    ''' <summary>
    ''' Asks the server to drop the token, using a plain GET (the HttpWebRequest default method) to
    ''' the disconnect action. Any failure while getting the reply, including a non-2xx status, is
    ''' stored in LastException and gives False. The token is cleared only on a 200 reply. The lost
    ''' signal is not set, so a running monitor thread keeps waiting.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Dim request As HttpWebRequest = WebRequest.CreateHttp($"http://{_remoteHost}:{_remotePort}{_baseUrl}/disconnect")
        request.Headers.Add("X-AuthToken", _authToken)

        Try
            Using response As WebResponse = request.GetResponse
                If TypeOf (response) Is HttpWebResponse Then
                    Dim r As HttpWebResponse = response
                    If r.StatusCode = HttpStatusCode.OK Then
                        ' Clearing the token makes GetRequest refuse Do, Get and Set until Connect
                        ' runs again.
                        _authToken = ""
                        Me._connected = False
                        Return True
                    End If
                End If
            End Using
        Catch ex As Exception
            _lastException = ex
        End Try

        ' The flag drops even on failure, while the token is kept and is still sent by later
        ' calls.
        Me._connected = False
        Return False
    End Function

    ''' <summary>
    ''' Keys compare case-insensitively, so 'Id' and 'ID' name the same parameter.
    ''' </summary>
    Public Function CreateParametersObject() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Later tuples overwrite earlier ones with the same name in any case. For example, ('id', 1)
    ''' and then ('ID', 2) leaves one entry, 'id' =&gt; 2. A Nothing name makes the dictionary throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Function CreateParametersObject(ParamArray args As (parameterName As String, value As Object)()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In args
            d(kv.parameterName) = kv.value
        Next
        Return d
    End Function

    ''' <summary>
    ''' Same rules as the tuple ParamArray overload, for an enumerable. A Nothing sequence throws as
    ''' soon as it is enumerated.
    ''' </summary>
    Public Function CreateParametersObject(args As IEnumerable(Of (parameterName As String, value As Object))) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In args
            d(kv.parameterName) = kv.value
        Next
        Return d
    End Function

    ''' <summary>
    ''' KeyValuePair forms follow the same last-wins, case-insensitive rule.
    ''' </summary>
    Public Function CreateParametersObject(ParamArray args As KeyValuePair(Of String, Object)()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In args
            d(kv.Key) = kv.Value
        Next
        Return d
    End Function

    Public Function CreateParametersObject(args As IEnumerable(Of KeyValuePair(Of String, Object))) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In args
            d(kv.Key) = kv.Value
        Next
        Return d
    End Function

    ''' <summary>
    ''' Each inner array is a pair of one or two items: {'name', value} sets a value, {'name'} adds
    ''' the name with Nothing, and a Nothing inner array is skipped. An empty array, an array longer
    ''' than two, or a first item that is not a String throws, so no partial dictionary is returned.
    ''' </summary>
    Public Function CreateParametersObject(args As IEnumerable(Of Object())) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        For Each kv In args
            If kv Is Nothing Then Continue For
            If kv.Length > 2 Then Throw New ApplicationException("Input array has an elment with more than 2 values")
            If kv.Length = 0 Then Throw New ApplicationException("Input array has an element with no values")
            ' This test also rejects a Nothing name, because TypeOf Nothing Is String is False.
            If TypeOf kv(0) IsNot String Then Throw New InvalidCastException("Input array has an element where the first value is not a string")
            If kv.Length = 1 Then
                d(kv(0)) = Nothing
            Else
                d(kv(0)) = kv(1)
            End If
        Next

        Return d
    End Function

    ''' <summary>
    ''' ParamArray form of the overload above. For example, CreateParametersObject({'id', 5},
    ''' {'flag'}) gives id =&gt; 5 and flag =&gt; Nothing.
    ''' </summary>
    Public Function CreateParametersObject(ParamArray args As Object()()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        For Each kv In args
            If kv Is Nothing Then Continue For
            If kv.Length > 2 Then Throw New ApplicationException("Input array has an elment with more than 2 values")
            If kv.Length = 0 Then Throw New ApplicationException("Input array has an element with no values")
            If TypeOf kv(0) IsNot String Then Throw New InvalidCastException("Input array has an element where the first value is not a string")
            If kv.Length = 1 Then
                d(kv(0)) = Nothing
            Else
                d(kv(0)) = kv(1)
            End If
        Next

        Return d
    End Function

    ''' <summary>
    ''' Attempt to perform the named "DO" operation with the query string values provided by the 'parameters' variable.
    ''' </summary>
    ''' <param name="actionName"></param>
    ''' <param name="parameters">Each array value will be parsed into the query string with the value "value[index] = [valueOf(item)]", with the given index.  To specify a query string parameter name use a dictionary constructor.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function [Do](actionName As String, ParamArray parameters As Object()) As Boolean
        ' Positional arguments become keys value0, value1 and so on. For example, Do('Reset', 3,
        ' 'x') sends value0 => 3 and value1 => 'x' in a case-sensitive dictionary. The dictionary
        ' is never Nothing here, so a body is sent even with no arguments, unlike the dictionary
        ' overload called with Nothing.
        Dim d As New Dictionary(Of String, Object)
        For i As Integer = 0 To parameters.Length - 1
            d($"value{CStr(i)}") = parameters(i)
        Next
        Return [Do](actionName, d)
    End Function

    ''' <summary>
    ''' Attempt to perform the named "DO" operation with the query string values parsed into a dictionary (with the given Key becoming the name of the query string variable)
    ''' </summary>
    ''' <param name="actionName"></param>
    ''' <param name="parameters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function [Do](actionName As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As Boolean
' Token-event retries return here and call GetRequest again. If a handler reconnected, the retried
' request carries the new token.
StartRequest:
        ' DO passes its action name in the objectName query field.
        Dim req As HttpWebRequest = GetRequest("DO", actionName)
        If parameters IsNot Nothing Then
            ' The dictionary is wrapped in a one-element array before being handed to FZ.Freeze.
            ' Set sends a two-element array instead.
            Dim p() As Dictionary(Of String, Object) = {parameters}
            Dim fms As IO.MemoryStream = FZ.Freeze(p, True, Nothing)
            ' ContentLength must be set before GetRequestStream opens the upload.
            req.ContentLength = fms.Length
            Try
                ' Opening the request stream is where connection problems first show up, so
                ' failures here get the same status and content-type handling as failures reading
                ' the reply.
                Using reqStream As IO.Stream = req.GetRequestStream()
                    fms.CopyTo(reqStream)
                End Using
            Catch ex As WebException
                Select Case ex.Status
                    ' Only these transport statuses count as a lost link. ProtocolError (a non-2xx
                    ' reply) does not, and that reply is still examined below.
                    Case WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.Timeout, WebExceptionStatus.UnknownError
                        _connected = False
                        RaiseEvent ConnectionFail()
                        ' Releases the monitor thread started by Connect, which then raises
                        ' ConnectionFail again along with the shared ConnectionLost event.
                        _connectionLostSignaler.Set()
                End Select
                Using rsp As WebResponse = ex.Response
                    ' Unlike the reply-stage handler below, this stage does not test ContentLength
                    ' before dispatching on content type.
                    If rsp IsNot Nothing AndAlso rsp.ContentType = "object/exception" Then
                        If rsp.ContentType = "object/exception" Then
                            'Deserialize the included object
                            Dim ob As Exception = Nothing
                            Try
                                Using receiveStream As Stream = rsp.GetResponseStream
                                    Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                        receiveStream.CopyTo(ms)
                                        ms.Position = 0
                                        ob = FZ.Thaw(ms)
                                    End Using
                                End Using
                            Catch expEx As Exception
                            End Try
                            If ob IsNot Nothing Then Throw ob
                            Return False
                        Else
                            Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                        End If
                    Else
                        ' No reply at all: the transport status is reported, for example
                        ' 'ConnectFailure'.
                        If rsp Is Nothing Then Throw New WebException($"Error during connection request to remote: {ex.Status}")
                        If rsp.ContentType = "authentication/tokenexpired" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenExpired(suppressExceptions, retryRequest)

                            ' A GoTo out of the Using disposes this reply before the request is
                            ' rebuilt.
                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenExpiredException()
                            End If
                        ElseIf rsp.ContentType = "authentication/nulltoken" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenNull(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenNullException()
                            End If
                        ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenNotFound(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenNotFoundException()
                            End If
                        Else
                            ' Unrecognized content at this stage is reported by transfer status
                            ' only, without the HTTP code.
                            Throw New WebException($"Error during connection request to remote: {ex.Status}")
                        End If
                    End If
                End Using
                Return False    'Sometimes, with invalid request errors, the WebException doesn't throw a needed Status value, and we need to still return False in this case
            Catch ex As Exception
                ' Throw without an operand rethrows the exception with its original stack trace.
                Throw
            End Try
            fms = Nothing
        Else
            ' No body: an explicit zero length sends the POST empty.
            req.ContentLength = 0
        End If

        Try
            ' Only a 200 reply yields True. Other success codes fall through to False at the end.
            Using resp As WebResponse = req.GetResponse
                If TypeOf resp Is HttpWebResponse Then
                    Dim hresp As HttpWebResponse = resp
                    If hresp.StatusCode = HttpStatusCode.OK Then
                        Return True
                    End If
                End If
            End Using
        Catch ex As WebException
            Select Case ex.Status
                Case WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.Timeout, WebExceptionStatus.UnknownError
                    _connected = False
                    RaiseEvent ConnectionFail()
                    ' Same lost-link handling as the send stage: the flag, the event, and the
                    ' signal that ends the monitor thread.
                    _connectionLostSignaler.Set()
            End Select
            Using rsp As WebResponse = ex.Response
                ' At this stage, no reply or an empty body goes straight to a WebException naming
                ' the status.
                If rsp IsNot Nothing AndAlso rsp.ContentLength <> 0 Then
                    If rsp.ContentType = "object/exception" Then
                        'Deserialize the included object
                        Dim ob As Exception = Nothing
                        Try
                            Using receiveStream As Stream = rsp.GetResponseStream
                                Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                    receiveStream.CopyTo(ms)
                                    ms.Position = 0
                                    ob = FZ.Thaw(ms)
                                End Using
                            End Using
                        Catch expEx As Exception
                        End Try
                        If ob IsNot Nothing Then Throw ob
                        ' An exception payload that could not be recovered yields False.
                        Return False
                    ElseIf rsp.ContentType = "authentication/tokenexpired" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenExpired(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        ' When suppressed, control leaves the Catch and the method returns False.
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenExpiredException()
                        End If
                    ElseIf rsp.ContentType = "authentication/nulltoken" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenNull(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenNullException()
                        End If
                    ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenNotFound(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenNotFoundException()
                        End If
                    Else
                        ' Example message: 'ProtocolError+BadRequest. Server responded with a
                        ' content of: 'text/html'.'
                        Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                    End If
                Else
                    Throw New WebException($"Error during connection response from remote: {ex.Status}")
                End If
            End Using
        Catch ex As Exception
            Throw
        End Try

        ' Reached for non-200 success codes and for suppressed token errors.
        Return False
    End Function


    ''' <summary>
    ''' Attempt a named "GET" operation with the query string values provided by the 'parameters' variable.
    ''' </summary>
    ''' <param name="objectName"></param>
    ''' <param name="parameters">Each array value will be parsed into the query string with the value "value[index] = [valueOf(item)]", with the given index.  To specify a query string parameter name use a dictionary constructor.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function [Get](objectName As String, ParamArray parameters As Object()) As Object
        ' Same positional naming as Do. For example, Get('User', 42) sends value0 => 42.
        Dim d As New Dictionary(Of String, Object)
        For i As Integer = 0 To parameters.Length - 1
            d($"value{CStr(i)}") = parameters(i)
        Next
        Return [Get](objectName, d)
    End Function

    ''' <summary>
    ''' Attempt to perform the named "GET" operation with the query string values parsed into a dictionary (with the given Key becoming the name of the query string variable)
    ''' </summary>
    ''' <param name="objectName"></param>
    ''' <param name="parameters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function [Get](objectName As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As Object
' Retries rebuild the request through GetRequest, so a refreshed token is picked up.
StartRequest:
        Dim req As HttpWebRequest = GetRequest("GET", objectName)
        If parameters IsNot Nothing Then
            Dim p() As Dictionary(Of String, Object) = {parameters}
            Dim fms As IO.MemoryStream = FZ.Freeze(p, True, Nothing)
            req.ContentLength = fms.Length
            Try
                Using reqStream As IO.Stream = req.GetRequestStream()
                    fms.CopyTo(reqStream)
                End Using
            Catch ex As WebException
                Select Case ex.Status
                    Case WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.Timeout, WebExceptionStatus.UnknownError
                        _connected = False
                        RaiseEvent ConnectionFail()
                        _connectionLostSignaler.Set()
                End Select
                Using rsp As WebResponse = ex.Response
                    ' Unlike Do and Set at this stage, an error reply with an empty body is
                    ' treated as if no reply arrived.
                    If rsp IsNot Nothing AndAlso rsp.ContentLength <> 0 Then
                        If rsp.ContentType = "object/exception" Then
                            'Deserialize the included object
                            Dim ob As Exception = Nothing
                            Try
                                Using receiveStream As Stream = rsp.GetResponseStream
                                    Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                        receiveStream.CopyTo(ms)
                                        ms.Position = 0
                                        ob = FZ.Thaw(ms)
                                    End Using
                                End Using
                            Catch expEx As Exception
                            End Try
                            If ob IsNot Nothing Then Throw ob
                            ' A payload that could not be recovered gives Nothing rather than an
                            ' exception.
                            Return Nothing
                        ElseIf rsp.ContentType = "authentication/tokenexpired" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenExpired(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenExpiredException()
                            End If
                        ElseIf rsp.ContentType = "authentication/nulltoken" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenNull(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenNullException()
                            End If
                        ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenNotFound(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenNotFoundException()
                            End If
                        Else
                            Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                        End If
                    Else
                        Throw New WebException($"Error during connection request to remote: {ex.Status}")
                    End If
                End Using
            Catch ex As Exception
                Throw
            End Try
            fms = Nothing
        Else
            req.ContentLength = 0
        End If

        Try
            ' The reply's content type selects the decoding. A 200 reply with an empty body falls
            ' through to Return Nothing.
            Using resp As WebResponse = req.GetResponse
                If TypeOf resp Is HttpWebResponse Then
                    Dim hresp As HttpWebResponse = resp
                    If hresp.StatusCode = HttpStatusCode.OK Then
                        If hresp.ContentLength <> 0 Then
                            ' 'object/binary' bodies are buffered in full and handed to FZ.Thaw,
                            ' whose result is returned as is.
                            If hresp.ContentType = "object/binary" Then
                                Try
                                    'Deserialize the response content
                                    Using rStream As Stream = hresp.GetResponseStream
                                        Using ms As New MemoryStream(CInt(hresp.ContentLength))
                                            rStream.CopyTo(ms)
                                            ms.Position = 0
                                            Return FZ.Thaw(ms)
                                        End Using
                                    End Using
                                Catch ex As Exception
                                    ' Recorded for LastException, then rethrown unchanged.
                                    _lastException = ex
                                    Throw
                                End Try
                            ElseIf hresp.ContentType = "object/null" Then
                                ' Nothing is also returned for an empty body, a non-200 success
                                ' code, a suppressed token error or an unrecoverable error
                                ' payload, so callers cannot tell these cases apart.
                                Return Nothing
                            ElseIf hresp.ContentType = "text/plain" Then
                                Using rStream As New IO.StreamReader(hresp.GetResponseStream)
                                    ' Text bodies come back as a String, decoded by the
                                    ' StreamReader's default UTF-8 handling with byte-order-mark
                                    ' detection.
                                    Return rStream.ReadToEnd
                                End Using
                            ElseIf hresp.ContentType = "int64/datetime" Then
                                Using rstream As Stream = hresp.GetResponseStream
                                    ' An array declared with upper bound 7 holds 8 bytes, one
                                    ' Int64.
                                    Dim buffer(7) As Byte
                                    rstream.Read(buffer, 0, 8)
                                    ' The eight bytes are read in the machine's byte order
                                    ' (little-endian on x86 and x64) and used as DateTime ticks,
                                    ' with Kind Unspecified. For example, 10,000,000 ticks is one
                                    ' second past DateTime.MinValue.
                                    Return New DateTime(BitConverter.ToInt64(buffer, 0))
                                End Using
                            Else
                                ' Unknown content types are reported together with their declared
                                ' length.
                                Throw New WebException($"Unknown response data of '{hresp.ContentType}' of {hresp.ContentLength} bytes.", WebExceptionStatus.UnknownError)
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As WebException
            Select Case ex.Status
                Case WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.Timeout, WebExceptionStatus.UnknownError
                    _connected = False
                    RaiseEvent ConnectionFail()
                    ' Same lost-link handling as in Do: the flag, the event, and the signal that
                    ' ends the monitor thread.
                    _connectionLostSignaler.Set()
            End Select
            Using rsp As WebResponse = ex.Response
                If rsp IsNot Nothing AndAlso rsp.ContentLength <> 0 Then
                    If rsp.ContentType = "object/exception" Then
                        'Deserialize the included object
                        Dim ob As Exception = Nothing
                        Try
                            Using receiveStream As Stream = rsp.GetResponseStream
                                Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                    receiveStream.CopyTo(ms)
                                    ms.Position = 0
                                    ob = FZ.Thaw(ms)
                                End Using
                            End Using
                        Catch expEx As Exception
                        End Try
                        ' An unrecoverable payload does not return here. Control falls through to
                        ' Return Nothing at the end.
                        If ob IsNot Nothing Then Throw ob
                    ElseIf rsp.ContentType = "authentication/tokenexpired" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenExpired(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenExpiredException()
                        End If
                    ElseIf rsp.ContentType = "authentication/nulltoken" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenNull(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenNullException()
                        End If
                    ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenNotFound(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenNotFoundException()
                        End If
                    Else
                        Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                    End If
                Else
                    Throw New WebException($"Error during connection response from remote: {ex.Status}")
                End If
            End Using
        Catch ex As Exception
            Throw
        End Try

        ' Reached for empty or non-200 success replies and for suppressed token errors.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the date and time (UTC-relative) of the remote host.  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This is completely independent of any timezone calculations</remarks>
    Public Function GetTime() As DateTime?
        ' Calls Get for 'Time' with no parameters, so the request body is empty. Get's exceptions
        ' propagate to the caller.
        Dim res = [Get]("Time")
        ' Any result that is not a DateTime, including Nothing, reaches the end of the function
        ' and returns Nothing, the default value of DateTime?.
        If TypeOf res Is DateTime Then
            Return CType(res, DateTime)
        End If
    End Function

    ''' <summary>
    ''' Attempt to perform the named "SET" operation with the query string values provided by the 'parameters' variable and the value in the POST body.
    ''' </summary>
    ''' <param name="objectName"></param>
    ''' <param name="value"></param>
    ''' <param name="parameters">Each array value will be parsed into the query string with the value "value[index] = [valueOf(item)]", with the given index.  To specify a query string parameter name use a dictionary constructor.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function [Set](objectName As String, value As Object, ParamArray parameters As Object()) As Boolean
        ' Same positional naming as Do. The value is passed separately and goes into the body, not
        ' into the dictionary.
        Dim d As New Dictionary(Of String, Object)
        For i As Integer = 0 To parameters.Length - 1
            d($"value{CStr(i)}") = parameters(i)
        Next
        Return [Set](objectName, value, d)
    End Function

    ''' <summary>
    ''' Attempt to perform the named "SET" operation with the query string values parsed into a dictionary (with the given Key becoming the name of the query string variable)
    ''' </summary>
    ''' <param name="objectName"></param>
    ''' <param name="value"></param>
    ''' <param name="parameters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function [Set](objectName As String, value As Object, Optional parameters As Dictionary(Of String, Object) = Nothing) As Boolean
        ' Declared above the label so retries reuse the variable, and each pass assigns a fresh
        ' request.
        Dim req As HttpWebRequest
StartRequest:

        req = GetRequest("SET", objectName)
        ' A body is sent when either part is present. The request goes out empty only when both
        ' are Nothing.
        If parameters IsNot Nothing OrElse value IsNot Nothing Then
            ' The body is a two-element array: index 0 holds the parameters and index 1 the value,
            ' and either may be Nothing.
            Dim p() As Object = {parameters, value}
            Dim fms As IO.MemoryStream = FZ.Freeze(p, True, Nothing)
            req.ContentLength = fms.Length
            Try
                Using reqStream As IO.Stream = req.GetRequestStream()
                    fms.CopyTo(reqStream)
                End Using
            Catch ex As WebException
                Select Case ex.Status
                    Case WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.Timeout, WebExceptionStatus.UnknownError
                        _connected = False
                        RaiseEvent ConnectionFail()
                        ' Lost-link handling matching Do and Get.
                        _connectionLostSignaler.Set()
                End Select
                Using rsp As WebResponse = ex.Response
                    If rsp IsNot Nothing AndAlso rsp.ContentType = "object/exception" Then
                        If rsp.ContentType = "object/exception" Then
                            'Deserialize the included object
                            Dim ob As Exception = Nothing
                            Try
                                Using receiveStream As Stream = rsp.GetResponseStream
                                    Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                        receiveStream.CopyTo(ms)
                                        ms.Position = 0
                                        ob = FZ.Thaw(ms)
                                    End Using
                                End Using
                            Catch expEx As Exception
                            End Try
                            If ob IsNot Nothing Then Throw ob
                            Return False
                        Else
                            Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                        End If
                    Else
                        If rsp Is Nothing Then Throw New WebException($"Error during connection request to remote: {ex.Status}")
                        If rsp.ContentType = "authentication/tokenexpired" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenExpired(suppressExceptions, retryRequest)

                            ' A GoTo out of the Using disposes this reply before the request is
                            ' rebuilt.
                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenExpiredException()
                            End If
                        ElseIf rsp.ContentType = "authentication/nulltoken" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenNull(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenNullException()
                            End If
                        ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                            Dim suppressExceptions As Boolean
                            Dim retryRequest As Boolean

                            onAuthTokenNotFound(suppressExceptions, retryRequest)

                            If retryRequest Then GoTo StartRequest
                            If Not suppressExceptions Then
                                Throw New RpcAuthTokenNotFoundException()
                            End If
                        Else
                            Throw New WebException($"Error during connection request to remote: {ex.Status}")
                        End If
                    End If
                End Using
                ' The send stage ends here after a suppressed token error.
                Return False    'Sometimes, with invalid request errors, the WebException doesn't throw a needed Status value, and we need to still return False in this case
            Catch ex As Exception
                Throw
            End Try
            fms = Nothing
        Else
            req.ContentLength = 0
        End If

        Try
            Using resp As WebResponse = req.GetResponse
                If TypeOf resp Is HttpWebResponse Then
                    Dim hresp As HttpWebResponse = resp
                    If hresp.StatusCode = HttpStatusCode.OK Then
                        Return True
                    End If
                End If
            End Using
            ' A non-200 success code gives False.
            Return False
        Catch ex As WebException
            Select Case ex.Status
                Case WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ConnectFailure, WebExceptionStatus.SendFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.Timeout, WebExceptionStatus.UnknownError
                    _connected = False
                    RaiseEvent ConnectionFail()
                    ' Same signal as in Do and Get, which ends the monitor thread.
                    _connectionLostSignaler.Set()
            End Select
            Using rsp As WebResponse = ex.Response
                If rsp IsNot Nothing AndAlso rsp.ContentLength <> 0 Then
                    If rsp.ContentType = "object/exception" Then
                        'Deserialize the included object
                        Dim ob As Exception = Nothing
                        Try
                            Using receiveStream As Stream = rsp.GetResponseStream
                                Using ms As New MemoryStream(CInt(rsp.ContentLength))
                                    receiveStream.CopyTo(ms)
                                    ms.Position = 0
                                    ob = FZ.Thaw(ms)
                                End Using
                            End Using
                        Catch expEx As Exception
                        End Try
                        If ob IsNot Nothing Then Throw ob
                        Return False
                    ElseIf rsp.ContentType = "authentication/tokenexpired" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenExpired(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenExpiredException()
                        End If
                    ElseIf rsp.ContentType = "authentication/nulltoken" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenNull(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenNullException()
                        End If
                    ElseIf rsp.ContentType = "authentication/tokennotfound" Then
                        Dim suppressExceptions As Boolean
                        Dim retryRequest As Boolean

                        onAuthTokenNotFound(suppressExceptions, retryRequest)

                        If retryRequest Then GoTo StartRequest
                        If Not suppressExceptions Then
                            Throw New RpcAuthTokenNotFoundException()
                        End If
                    Else
                        Throw New WebException($"{ex.Status.ToString}+{CType(rsp, HttpWebResponse).StatusCode.ToString}. Server responded with a content of: '{rsp.ContentType}'.", WebExceptionStatus.UnknownError)
                    End If
                Else
                    Throw New WebException($"Error during connection response from remote: {ex.Status}")
                End If
            End Using
            ' Reached after a suppressed token error or an exception payload that could not be
            ' recovered.
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Test the remote connection for a valid response, but with slightly less traffic than a GetTime() call.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TestConnection() As Boolean
        ' The cast selects the dictionary overload, so no body is sent; the ParamArray overload
        ' would send an empty dictionary instead. Returns True only for a 200 reply. Do's
        ' exceptions propagate instead of becoming False, including the InvalidOperationException
        ' raised when no token is held.
        Return [Do]("ConnectionTest", CType(Nothing, Dictionary(Of String, Object)))
    End Function

    ''' <summary>
    ''' Reports the cached flag kept by Connect, Disconnect, the request methods and the monitor
    ''' thread. Reading it sends nothing to the server.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Try
                Return Me._connected
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Never cleared by later successful calls, so it can describe an old failure.
    ''' </summary>
    Public ReadOnly Property LastException() As Exception
        Get
            Return _lastException
        End Get
    End Property

    ''' <summary>
    ''' Returns the host after '.' has been mapped to 'localhost'.
    ''' </summary>
    Public ReadOnly Property RemoteHost() As String
        Get
            Return _remoteHost
        End Get
    End Property
End Class

Imports System.Net
Imports HttpRPC

''' <summary>
''' xUnit makes a new instance for each test, so every test gets its own server, handlers and
''' _setValue.
''' </summary>
Public Class HttpRpcTests
    Public Class Reply
        Public Text As String
        Public Count As Integer
    End Class

    ''' <summary>Opens the protected requests of the client to the tests.</summary>
    Private Class Client
        Inherits HttpRpcClient
        ''' <summary>
        ''' The third argument matches the name given to the server below, and the port is narrowed
        ''' to an unsigned 16-bit value.
        ''' </summary>
        Public Sub New(port As Integer)
            MyBase.New("localhost", CUShort(port), "rpc")
        End Sub
        Public Function CallGet(name As String, ParamArray args As Object()) As Object
            ' The server's handler sees these arguments in its parameters dictionary;
            ' GetReturnsAnObject expects a single argument to arrive under "value0".
            Return [Get](name, args)
        End Function
        Public Function CallSet(name As String, value As Object) As Boolean
            Return [Set](name, value, "p0")
        End Function
        Public Function CallDo(name As String) As Boolean
            Return [Do](name, "x")
        End Function
    End Class

    Private ReadOnly _server As New HttpRPC.HttpRpc("rpc")
    ''' <summary>
    ''' Written by the SetDataRequest handler on the server side and read back by
    ''' SetDeliversItsValue.
    ''' </summary>
    Private _setValue As Object

    Public Sub New()
        AddHandler _server.ConnectionRequest,
            Sub(offset As Single, caller As IPAddress, authID As String, ByRef accept As Boolean, ByRef exception As Exception)
                ' Only "good" is accepted; any other ID sets an exception whose message
                ' ConnectAcceptsAndRefusesAuthIDs checks at the client.
                If authID = "good" Then accept = True Else exception = New Exception("The AuthID was not valid")
            End Sub
        AddHandler _server.GetDataRequest,
            Sub(offset As Single, name As String, parameters As Dictionary(Of String, Object), ByRef success As Boolean, ByRef exception As Exception, ByRef returnData As Object)
                ' Returns before success is set, so the client receives the
                ' InvalidOperationException with the message "boom".
                If name = "fail" Then exception = New InvalidOperationException("boom") : Return
                ' Count reports how many parameters arrived, so one argument gives Count 1.
                returnData = New Reply With {.Text = CStr(parameters("value0")), .Count = parameters.Count}
                success = True
            End Sub
        AddHandler _server.SetDataRequest,
            Sub(offset As Single, name As String, parameters As Dictionary(Of String, Object), valueToSet As Object, ByRef success As Boolean, ByRef exception As Exception)
                _setValue = valueToSet
                success = True
            End Sub
        _server.Start()
    End Sub

    <Fact>
    Public Sub ConnectAcceptsAndRefusesAuthIDs()
        Assert.True(New Client(_server.Port).Connect("good"))
        ' A refused ID makes Connect return False by default; when the second argument is True,
        ' the server's exception is thrown at the client instead.
        Assert.False(New Client(_server.Port).Connect("bad"))
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New Client(_server.Port).Connect("bad", True))
        Assert.Equal("The AuthID was not valid", ex.Message)
        ' A client that connects again keeps one watch on its connection, so a loss is told once.
        Dim c As New Client(_server.Port), fails = 0
        AddHandler c.ConnectionFail, Sub() Threading.Interlocked.Increment(fails)
        Assert.True(c.Connect("good"))
        Assert.True(c.Connect("good"))
        ' Signals the handle by hand, as a lost connection would; the cast requires the handle to
        ' be an EventWaitHandle.
        CType(c.ConnectionLostWaitHandle, Threading.EventWaitHandle).Set()
        ' Gives the watcher time to raise ConnectionFail before the count is read.
        Threading.Thread.Sleep(500)
        Assert.Equal(1, fails)
    End Sub

    <Fact>
    Public Sub GetReturnsAnObject()
        Dim c As New Client(_server.Port)
        Assert.True(c.Connect("good"))
        Dim r = Assert.IsType(Of Reply)(c.CallGet("echo", "hello"))
        Assert.Equal("hello", r.Text)
        Assert.Equal(1, r.Count)
        ' GetTime returns a nullable date, which must lie within one minute of the local UTC
        ' clock.
        Assert.True(Math.Abs((c.GetTime().Value - Date.UtcNow).TotalMinutes) < 1)
    End Sub

    <Fact>
    Public Sub SetDeliversItsValue()
        Dim c As New Client(_server.Port)
        Assert.True(c.Connect("good"))
        Assert.True(c.CallSet("name", New Integer() {4, 5}))
        Assert.Equal(New Integer() {4, 5}, _setValue)
    End Sub

    <Fact>
    Public Sub ServerExceptionSurfacesAtTheClient()
        Dim c As New Client(_server.Port)
        Assert.True(c.Connect("good"))
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() c.CallGet("fail"))
        Assert.Equal("boom", ex.Message)
    End Sub

    <Fact>
    Public Sub ExpiredTokenIsRefused()
        ' The lifetime is cut to 50 ms and the test then sleeps 200 ms, so the token from Connect
        ' has expired by the time Do is called.
        _server.TokenLifetime = TimeSpan.FromMilliseconds(50)
        Dim c As New Client(_server.Port)
        Assert.True(c.Connect("good"))
        Threading.Thread.Sleep(200)
        Assert.Throws(Of RpcAuthTokenExpiredException)(Function() c.CallDo("anything"))
    End Sub
End Class

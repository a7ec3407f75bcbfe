''' <summary>The server no longer accepts the token: it was idle longer than the server's token lifetime.</summary>
Public Class RpcAuthTokenExpiredException
    Inherits Exception
    Public Sub New()
        MyBase.New("The RPC authorization token has expired. Connect again to get a new one.")
    End Sub
End Class

''' <summary>The request carried no token.</summary>
Public Class RpcAuthTokenNullException
    Inherits Exception
    Public Sub New()
        MyBase.New("The RPC request carried no authorization token.")
    End Sub
End Class

''' <summary>The server does not know the token the request carried.</summary>
Public Class RpcAuthTokenNotFoundException
    Inherits Exception
    Public Sub New()
        MyBase.New("The RPC authorization token is not known to the server.")
    End Sub
End Class

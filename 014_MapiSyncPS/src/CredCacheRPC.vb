Imports System.IO
Imports System.Security
Imports System.Management.Automation
Imports System.Diagnostics
Imports HttpRPC

'credcache rpc class has its own properites
Friend Class CredCacheRPC
    Inherits HttpRpcClient

    ' Fetches TCP port ID, pipe name, and auth ID from remote process's
    ' environment variables, as inherited from the service when it started the task.
    Private Shared _portAndAuth As (UShort, String)
    ''' <summary>
    ''' Throws when no MapiSyncServiceHost process exists. Returns (0, Nothing) when its
    ''' environment cannot be read or RpcPort is empty; UShort.Parse throws on a port outside 0
    ''' to 65535.
    ''' </summary>
    Private Shared Function GetRemotePortAndAuthID() As (UShort, String)
        If Process.GetProcessesByName("MapiSyncServiceHost").Length = 0 Then Throw New ApplicationException("The SuperExMerge service is not currently running.")

        ' Get the service's environment variables from its process object.
        Dim proc As Diagnostics.Process = Process.GetProcessesByName("MapiSyncServiceHost").FirstOrDefault()
        If proc IsNot Nothing Then  'service does not appear to be running, was it started?
            Dim envVars As ProcessEnvironmentTable.EnvironmentVariables = ProcessEnvironmentTable.TryReadEnvironmentVariables(proc)
            If envVars IsNot Nothing Then
                Dim tcpPort As String = envVars("RpcPort")
                Dim authID As String = envVars("AuthID")
                If Not String.IsNullOrEmpty(tcpPort) Then Return (UShort.Parse(tcpPort), authID)
            End If
        End If

        Return (CUShort(0), CStr(Nothing))
    End Function


    '''<summary>
    '''We need a special constructor for the client side so that the derived type knows
    '''the return types of the specific RPC.
    '''</summary>
    Public Sub New()
        ' Each call reads the service environment again, so the port and the auth ID come from
        ' separate reads.
        MyBase.New(".", GetRemotePortAndAuthID().Item1, "mapisyncsvc")

        Connect(GetRemotePortAndAuthID().Item2, True)
    End Sub

    ' Occurs if the service process is restarted and the AuthID changes.
    Protected Overrides Sub onAuthTokenExpired(ByRef suppressException As Boolean, ByRef retryRequest As Boolean)
        ' The connection is rebuilt with the AuthID the restarted service now holds before the
        ' base handler sees the flags, so the retried request uses it.
        suppressException = True
        retryRequest = True
        Connect(GetRemotePortAndAuthID().Item2, True)
        MyBase.onAuthTokenExpired(suppressException, retryRequest)
    End Sub

    '''<summary>
    ''' Updated the current service runtime's credential cache with the updated file.
    '''</summary>
    ''' <param name="Overwrite">Contains true to overwrite a credential in the cache.</param>
    Public Sub UpdateCredentials(Overwrite As Boolean)
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The whole cache file under the appdata folder is sent; if the file is missing, this
        ' throws before any RPC call.
        args("cachebytes") = File.ReadAllBytes(Environment.GetEnvironmentVariable("appdata") & "\credential.cache")
        args("overwrite") = Overwrite
        [Do]("updatecredentialcache", args)
    End Sub

    '''<summary>
    ''' Gets the current service runtime's credential cache as bytes so we can update the local cache file.
    ''' 
    ''' NOTE:  We write the file on the client OS.
    '''</summary>
    Public Function GetServiceCredentials() As CustomCredentialCache
        Dim b As Byte() = [Get]("credentialcache", CType(Nothing, Dictionary(Of String, Object)))

        ' A null reply yields Nothing rather than an empty cache.
        If b IsNot Nothing Then
            Return CustomCredentialCache.Load(b)
        Else
            Return Nothing

        End If
    End Function
End Class

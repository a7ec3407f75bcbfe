Namespace Profiles
    ''' <summary>
    ''' A server connection address in "protocol:endpoint" form, where the protocol is an RPC
    ''' protocol sequence.
    ''' </summary>
    Public Class ProfileServerAddress
        ''' <summary>
        ''' Public field that is set only when the parsed protocol matches a case below, so an
        ''' unmatched or missing protocol leaves the enum's default value.
        ''' </summary>
        Public ConnectionType As Mapi.NET.Flags.ProfileServerConnectionType
        ''' <summary>
        ''' After a string conversion, this holds the text after the first colon, or the whole input
        ''' when it has no colon.
        ''' </summary>
        Public Endpoint As String

        ''' <summary>
        ''' A Nothing string throws on Contains.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal addr As String) As ProfileServerAddress
            ' Each conversion builds a new instance, so instances returned by separate conversions
            ' share no state.
            Dim paddr As New ProfileServerAddress
            ' Splits at the first colon only, so the endpoint may contain colons. For example,
            ' "ncacn_ip_tcp:host:port" gives protocol "ncacn_ip_tcp" and endpoint "host:port".
            If addr.Contains(":") Then
                ' A leading colon gives an empty protocol that matches no case. For example,
                ' ":abc" keeps the default ConnectionType and sets Endpoint to "abc".
                Dim proto As String = addr.Substring(0, addr.IndexOf(":"))
                ' Adding 1 skips the colon itself. A trailing colon, as in "ncalrpc:", gives an
                ' empty endpoint rather than Nothing.
                Dim ep As String = addr.Substring(proto.Length + 1)
                ' Matching is case-sensitive. An unrecognised protocol keeps the default
                ' ConnectionType but is still stripped from Endpoint.
                Select Case proto
                    ' Each protocol string here must match the prefix written for the same
                    ' connection type in the narrowing operator, or a round trip through both
                    ' operators changes the text.
                    Case "ncacn_http"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Modern_HTTPS
                    Case "ncacn_at_dsp"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.AppleTalkDSP
                    Case "ncacn_dnet_nsp"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.DECnet
                    Case "ncacn_ip_tcp"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.TCP_IP
                    Case "ncacn_nb_ipx"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.SPX_IPX
                    Case "ncacn_spx"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Microsoft_SPX_IPX
                    Case "ncacn_nb_nb"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.NetBIOS_LAN_Manager
                    Case "ncacn_nb_tcp"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.NetBIOS_TCP
                    Case "ncacn_vns_spp"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Banyan_VINES
                    Case "ncalrpc"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Local_procedure_call
                    Case "ncadg_ipx"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Datagrams_IPX
                    Case "ncadg_ip_udp"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Datagrams_IP_UDP
                        Exit Select
                    Case "netbios"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.NetBIOS
                    Case "ncacn_np"
                        paddr.ConnectionType = Flags.ProfileServerConnectionType.Named_pipes
                End Select
                ' The endpoint is stored whether or not the protocol matched. This is why an
                ' unknown prefix is lost on the way back to a string: "foo:bar" becomes "bar"
                ' unless the default ConnectionType happens to be a listed case.
                paddr.Endpoint = ep
            Else
                ' A string without a colon is taken whole as the endpoint.
                paddr.Endpoint = addr
            End If

            ' Both fields are always assigned before returning, though ConnectionType may keep its
            ' default.
            Return paddr
        End Operator

        ''' <summary>
        ''' Inverse of the widening conversion. A connection type with no listed prefix yields the
        ''' bare endpoint, and a Nothing address throws.
        ''' </summary>
        Public Shared Narrowing Operator CType(ByVal addr As ProfileServerAddress) As String
            ' Each listed type writes its protocol, a colon and the endpoint. For example, TCP_IP
            ' with endpoint "host:port" gives "ncacn_ip_tcp:host:port", which parses back to the
            ' same pair.
            Select Case addr.ConnectionType
                Case Flags.ProfileServerConnectionType.Modern_HTTPS
                    ' Interpolation writes a Nothing endpoint as empty text, so the result is the
                    ' bare prefix, such as "ncacn_http:".
                    Return $"ncacn_http:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.TCP_IP
                    Return $"ncacn_ip_tcp:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.AppleTalkDSP
                    Return $"ncacn_at_dsp:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.DECnet
                    Return $"ncacn_dnet_nsp:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.SPX_IPX
                    Return $"ncacn_nb_ipx:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.Microsoft_SPX_IPX
                    Return $"ncacn_spx:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.NetBIOS_LAN_Manager
                    Return $"ncacn_nb_nb:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.NetBIOS_TCP
                    Return $"ncacn_nb_tcp:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.Banyan_VINES
                    Return $"ncacn_vns_spp:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.Local_procedure_call
                    Return $"ncalrpc:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.Datagrams_IPX
                    Return $"ncadg_ipx:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.Datagrams_IP_UDP
                    Return $"ncadg_ip_udp:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.Named_pipes
                    Return $"ncacn_np:{addr.Endpoint}"
                Case Flags.ProfileServerConnectionType.NetBIOS
                    Return $"netbios:{addr.Endpoint}"
                Case Else
                    ' This branch can return Nothing when Endpoint was never assigned. A Nothing
                    ' result throws if it is converted back to ProfileServerAddress.
                    Return addr.Endpoint
            End Select
        End Operator
    End Class
End Namespace

' Reads and writes settings stored on an Exchange global profile provider: server version, flag
' words, Outlook Anywhere proxy options, home server addresses, and user and server identities.
' Each getter first checks that its property tag exists and then reads through a typed accessor of
' the base Provider, while setters write through the same accessor without that check. Flag
' properties convert between a stored 32-bit value and the matching enum from Flags.
' GetServerFullVersion repeats the version decoding for a ProfileSection, so the version can be
' read without a provider instance.
Imports Mapi.NET.Profiles
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers

Namespace Profiles
Public Class GlobalExchangeProvider
    Inherits Provider

    Public Sub New(ByVal profileName As String, ByVal props As Wrappers.TableRow)
        MyBase.New(profileName, props)
    End Sub

    ''' <summary>
    ''' Decodes the binary property as four consecutive 16-bit integers at byte offsets 0, 2, 4 and
    ''' 6, in the machine's byte order, giving major, minor, build and revision. On a little-endian
    ''' machine the bytes 0F 00 00 00 47 03 00 00 give 15.0.839.0. BitConverter throws if there are
    ''' fewer than eight bytes. A field of 0x8000 or more reads as negative, and Version's
    ''' constructor rejects it with ArgumentOutOfRangeException. A missing property yields Version
    ''' 0.0.
    ''' </summary>
    Public ReadOnly Property ServerFullVersion As Version
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_SERVER_FULL_VERSION, Tags), False) Then
                Dim bytes As Byte() = BinaryProp(Mapi.NET.PropIDs.PR_SERVER_FULL_VERSION)
                Return New Version(BitConverter.ToInt16(bytes, 0), BitConverter.ToInt16(bytes, 2), BitConverter.ToInt16(bytes, 4), BitConverter.ToInt16(bytes, 6))
            End If
            Return New Version()
        End Get
    End Property
    ''' <summary>
    ''' Uses the same decoding as ServerFullVersion but reads from the given section; props must not
    ''' be Nothing, because HasProp is called on it directly.
    ''' </summary>
    Public Shared Function GetServerFullVersion(ByVal props As ProfileSection) As Version
        If props.HasProp(CType(Mapi.NET.PropIDs.PR_SERVER_FULL_VERSION, Tags), False) Then
            Dim bytes As Byte() = props.BinaryProp(Mapi.NET.PropIDs.PR_SERVER_FULL_VERSION)
            Return New Version(BitConverter.ToInt16(bytes, 0), BitConverter.ToInt16(bytes, 2), BitConverter.ToInt16(bytes, 4), BitConverter.ToInt16(bytes, 6))
        End If
        Return New Version()
    End Function
    ''' <summary>
    ''' Reads the stored unsigned 32-bit value through UInt32Prop and converts it to the flags enum,
    ''' and the setter writes the enum's numeric value back. TransportFlags, ConnectFlags, UIState
    ''' and AuthenticationPackage follow the same pattern for their own tags.
    ''' </summary>
    Public Property ConfigFlags As Flags.PR_PROFILE_CONFIG_FLAGS
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_CONFIG_FLAGS, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_CONFIG_FLAGS)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_PROFILE_CONFIG_FLAGS)
            UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_CONFIG_FLAGS) = value
        End Set
    End Property
    Public Property TransportFlags As Flags.PR_PROFILE_TRANSPORT_FLAGS
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_TRANSPORT_FLAGS, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_TRANSPORT_FLAGS)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_PROFILE_TRANSPORT_FLAGS)
            UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_TRANSPORT_FLAGS) = value
        End Set
    End Property
    Public Property ConnectFlags As Flags.PR_PROFILE_CONNECT_FLAGS
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_CONNECT_FLAGS, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_CONNECT_FLAGS)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_PROFILE_CONNECT_FLAGS)
            UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_CONNECT_FLAGS) = value
        End Set
    End Property
    Public Property UIState As Flags.PR_PROFILE_UI_STATE
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_UI_STATE, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_UI_STATE)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_PROFILE_UI_STATE)
            UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_UI_STATE) = value
        End Set
    End Property
    Public Property AuthenticationPackage As Flags.PR_PROFILE_AUTH_PACKAGE
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_AUTH_PACKAGE, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_AUTH_PACKAGE)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_PROFILE_AUTH_PACKAGE)
            UInt32Prop(Mapi.NET.PropIDs.PR_PROFILE_AUTH_PACKAGE) = value
        End Set
    End Property

#Region "outlook anywhere proxy settings"
    ''' <summary>
    ''' Keeps the Outlook Anywhere proxy flags as a bitmask of the same enum type that
    ''' OutlookAnywereSettings.Flags uses, which offers per-bit Boolean views over it.
    ''' </summary>
    Public Property OutlookAnywhereProxyServerFlags As Flags.PR_ROH_FLAGS
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_ROH_FLAGS, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_ROH_FLAGS)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_ROH_FLAGS)
            UInt32Prop(Mapi.NET.PropIDs.PR_ROH_FLAGS) = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the proxy authentication scheme as a single 32-bit value, read and written like the
    ''' flag words above.
    ''' </summary>
    Public Property OutlookAnywhereProxyAuthType As Flags.PR_ROH_PROXY_AUTH_SCHEME
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_ROH_PROXY_AUTH_SCHEME, Tags), False) Then
                Return UInt32Prop(Mapi.NET.PropIDs.PR_ROH_PROXY_AUTH_SCHEME)
            Else

            End If
        End Get
        Set(ByVal value As Flags.PR_ROH_PROXY_AUTH_SCHEME)
            UInt32Prop(Mapi.NET.PropIDs.PR_ROH_PROXY_AUTH_SCHEME) = value
        End Set
    End Property

#End Region

    Public Property ServerAddresses As ProfileServerAddress()
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_HOME_SERVER_ADDRS, Tags), False) Then
                Dim base = Me(CType(Mapi.NET.PropIDs.PR_PROFILE_HOME_SERVER_ADDRS, PropTag)).StringArray
                ' Converts each string of the multi-valued home server address property to
                ' ProfileServerAddress with CType, keeping the stored order.
                Return base.Select(Function(__) CType(__, ProfileServerAddress)).ToArray()
            Else

            End If
        End Get
        Set(ByVal value As ProfileServerAddress())
            Me(CType(Mapi.NET.PropIDs.PR_PROFILE_HOME_SERVER_ADDRS, Tags)).StringArray = value.Cast(Of String)().ToArray()
        End Set
    End Property
    Public Property ProfileProxyAddresses As String()
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_PROFILE_PROXY_ADDRS, Tags), False) Then
                ' Returns the stored string array from the indexer without conversion, and the
                ' setter replaces the whole array at once.
                Return Me(Mapi.NET.PropIDs.PR_PROFILE_PROXY_ADDRS).StringArray
            Else

            End If
        End Get
        Set(ByVal value As String())
            Me(Mapi.NET.PropIDs.PR_PROFILE_PROXY_ADDRS).StringArray = value
        End Set
    End Property
    ''' <summary>
    ''' Checks with HasPropID rather than HasProp and reads through AnsiProp, like ServerName and
    ''' ServerX500 below, whereas the two Outlook Anywhere name properties use StringProp.
    ''' </summary>
    Public Property UserX500 As String
        Get
            If HasPropID(CType(Mapi.NET.PropIDs.PR_PROFILE_USER, Tags)) Then
                Return AnsiProp(Mapi.NET.PropIDs.PR_PROFILE_USER)
            Else

            End If
        End Get
        Set(ByVal value As String)
            AnsiProp(Mapi.NET.PropIDs.PR_PROFILE_USER) = value
        End Set
    End Property
    Public Property ServerName As String
        Get
            If HasPropID(CType(Mapi.NET.PropIDs.PR_PROFILE_SERVER, Tags)) Then
                Return AnsiProp(Mapi.NET.PropIDs.PR_PROFILE_SERVER)
            Else

            End If
        End Get
        Set(ByVal value As String)
            AnsiProp(Mapi.NET.PropIDs.PR_PROFILE_SERVER) = value
        End Set
    End Property
    Public Property ServerX500 As String
        Get
            If HasPropID(CType(Mapi.NET.PropIDs.PR_PROFILE_SERVER_DN, Tags)) Then
                Return AnsiProp(Mapi.NET.PropIDs.PR_PROFILE_SERVER_DN)
            Else

            End If
        End Get
        Set(ByVal value As String)
            AnsiProp(Mapi.NET.PropIDs.PR_PROFILE_SERVER_DN) = value
        End Set
    End Property
    ''' <summary>
    ''' Read and written through StringProp, unlike the identity properties above, which use
    ''' AnsiProp.
    ''' </summary>
    Public Property OutlookAnywhereProxyServerName As String
        Get
            If HasPropID(CType(Mapi.NET.PropIDs.PR_ROH_PROXY_SERVER, Tags)) Then
                Return StringProp(Mapi.NET.PropIDs.PR_ROH_PROXY_SERVER)
            Else

            End If
        End Get
        Set(ByVal value As String)
            StringProp(Mapi.NET.PropIDs.PR_ROH_PROXY_SERVER) = value
        End Set
    End Property
    Public Property OutlookAnywhereCertificatePrincipalName As String
        Get
            If HasPropID(CType(Mapi.NET.PropIDs.PR_ROH_PROXY_CERT_PRINCIPAL, Tags)) Then
                Return StringProp(Mapi.NET.PropIDs.PR_ROH_PROXY_CERT_PRINCIPAL)
            Else

            End If
        End Get
        Set(ByVal value As String)
            StringProp(Mapi.NET.PropIDs.PR_ROH_PROXY_CERT_PRINCIPAL) = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only, with no setter; the value comes from the generic Prop accessor's String view
    ''' instead of AnsiProp or StringProp.
    ''' </summary>
    Public ReadOnly Property PrimarySMTP As String
        Get
            If HasPropID(CType(Mapi.NET.PropIDs.PR_PROFILE_USER_SMTP_EMAIL_ADDRESS, Tags)) Then
                Return Prop(CType(Mapi.NET.PropIDs.PR_PROFILE_USER_SMTP_EMAIL_ADDRESS, PropTag)).String
            Else

            End If
        End Get
    End Property

End Class
End Namespace

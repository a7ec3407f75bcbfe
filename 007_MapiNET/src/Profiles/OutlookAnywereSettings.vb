' Holds Outlook Anywhere settings as plain in-memory values with no link to a profile. The Boolean
' properties in the flags region are views over the Flags bitmask: each getter tests one bit, and
' each setter sets or clears only that bit, leaving the others untouched. UseSSL,
' UseOutlookAnywhere and UseCertificatePrincipalName are separate stored values and are not kept
' in step with those bits.
Imports Mapi.Net.Profiles
Imports Mapi.NET.Structs

Namespace Profiles
Public Class OutlookAnywereSettings
    Public Overloads Property UseOutlookAnywhere As Boolean


    Public Overloads Property UseSSL As Boolean

    Public Overloads Property UseCertificatePrincipalName As Boolean


    Public Overloads Property ServerName As String


    Public Overloads Property CertificatePrincipalName As String


    ''' <summary>
    ''' Backs every Boolean in the flags region below, so assigning it directly changes all of those
    ''' views at once.
    ''' </summary>
    Public Overloads Property Flags As Global.Mapi.NET.Flags.PR_ROH_FLAGS

    Public Overloads Property AuthenticationType As Global.Mapi.NET.Flags.PR_ROH_PROXY_AUTH_SCHEME

#Region "Getting at flags"

    ''' <summary>
    ''' Returns True only if this bit is set, whatever the other bits are. For example, with Flags =
    ''' ROH_USE_RPC_HTTP Or ROH_SSL_ONLY, setting UseSslOnly to False computes Flags And Not
    ''' ROH_SSL_ONLY, and UseRpcOnHttp still reads True.
    ''' </summary>
    Public Overloads Property UseRpcOnHttp As Boolean
        Get
            Return (Flags And Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_USE_RPC_HTTP) = Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_USE_RPC_HTTP
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Flags = Flags Or Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_USE_RPC_HTTP
            Else
                ' And Not clears just this bit. Clearing a bit that is already clear leaves Flags
                ' unchanged, as does setting an already set bit with Or.
                Flags = Flags And Not Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_USE_RPC_HTTP
            End If
        End Set
    End Property
    Public Overloads Property UseSslOnly As Boolean
        Get
            Return (Flags And Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_SSL_ONLY) = Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_SSL_ONLY
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Flags = Flags Or Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_SSL_ONLY
            Else
                Flags = Flags And Not Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_SSL_ONLY
            End If
        End Set
    End Property
    Public Overloads Property MutuallyAuthenticate As Boolean
        Get
            Return (Flags And Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_MUTUAL_AUTH_ONLY) = Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_MUTUAL_AUTH_ONLY
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Flags = Flags Or Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_MUTUAL_AUTH_ONLY
            Else
                Flags = Flags And Not Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_MUTUAL_AUTH_ONLY
            End If
        End Set
    End Property
    Public Overloads Property HttpFirstOnSlow As Boolean
        Get
            Return (Flags And Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_SLOW) = Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_SLOW
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Flags = Flags Or Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_SLOW
            Else
                Flags = Flags And Not Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_SLOW
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the same test, set and clear pattern as the properties above, applied to
    ''' ROH_HTTP_FIRST_ON_FAST.
    ''' </summary>
    Public Overloads Property HttpFirstOnFast As Boolean
        Get
            Return (Flags And Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_FAST) = Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_FAST
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Flags = Flags Or Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_FAST
            Else
                Flags = Flags And Not Global.Mapi.NET.Flags.PR_ROH_FLAGS.ROH_HTTP_FIRST_ON_FAST
            End If
        End Set
    End Property

#End Region

End Class
End Namespace

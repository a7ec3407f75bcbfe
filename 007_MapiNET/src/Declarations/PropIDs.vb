''' <summary>
''' Profile-section tags as the MAPI headers define them (PT_STRING8 where the header says so), for the
''' profile service and provider classes.
''' </summary>
Public Enum PropIDs As UInteger
    ''' <summary>
    ''' Each value puts the property ID in the high 16 bits and the property type in the low 16. For
    ''' example, &amp;H3D010102 is ID &amp;H3D01 with type &amp;H0102, which is PT_BINARY.
    ''' </summary>
    PR_AB_PROVIDERS = &H3D010102UI
    PR_FILTERING_HOOKS = &H3D080102UI
    PR_MDB_PROVIDER = &H34140102UI
    PR_STORE_PROVIDERS = &H3D000102UI
    PR_TRANSPORT_PROVIDERS = &H3D020102UI
    ''' <summary>
    ''' A low word of &amp;H0003 is PT_LONG, so this and the other ...0003 flags are 32-bit
    ''' integers.
    ''' </summary>
    PR_PROFILE_CONFIG_FLAGS = &H66010003UI
    ''' <summary>
    ''' A low word of &amp;H001E is PT_STRING8, so the user and server names are ANSI strings.
    ''' </summary>
    PR_PROFILE_USER = &H6603001EUI
    PR_PROFILE_CONNECT_FLAGS = &H66040003UI
    PR_PROFILE_TRANSPORT_FLAGS = &H66050003UI
    PR_PROFILE_UI_STATE = &H66060003UI
    PR_PROFILE_SERVER = &H660C001EUI
    ''' <summary>
    ''' &amp;H101E is PT_STRING8 with the multi-valued bit &amp;H1000 set. The value is a count plus
    ''' an array of ANSI string pointers, not a single string.
    ''' </summary>
    PR_PROFILE_HOME_SERVER_ADDRS = &H6613101EUI
    PR_PROFILE_SERVER_DN = &H6614001EUI
    PR_PROFILE_AUTH_PACKAGE = &H66190003UI
    ''' <summary>
    ''' A low word of &amp;H001F is PT_UNICODE. These RPC-over-HTTP and SMTP entries are wide
    ''' strings, unlike the PT_STRING8 server entries above.
    ''' </summary>
    PR_ROH_PROXY_SERVER = &H6622001FUI
    PR_ROH_FLAGS = &H66230003UI
    PR_ROH_PROXY_CERT_PRINCIPAL = &H6625001FUI
    PR_ROH_PROXY_AUTH_SCHEME = &H66270003UI
    PR_SERVER_FULL_VERSION = &H663B0102UI
    PR_PROFILE_USER_SMTP_EMAIL_ADDRESS = &H6641001FUI
    ''' <summary>Multi-valued ANSI list of proxy addresses (tag ID not checked against a header).</summary>
    PR_PROFILE_PROXY_ADDRS = &H6688101EUI
End Enum

Namespace Profiles
Namespace RegistryProfile
''' <summary>The registry profile's named tags (the registry stores a tag as its value name).</summary>
Partial Public Class PropID
    ''' <summary>
    ''' The plain name maps to the _A member of Tags, and the _W name maps to the unsuffixed member.
    ''' The other _W pairs below are split the same way, so choose the _W constant when the
    ''' unsuffixed Tags member is wanted.
    ''' </summary>
    Public Const PR_DISPLAY_NAME As Tags = Tags.PR_DISPLAY_NAME_A
    Public Const PR_DISPLAY_NAME_W As Tags = Tags.PR_DISPLAY_NAME
    Public Const PR_OBJECT_TYPE As Tags = Tags.PR_OBJECT_TYPE
    Public Const PR_PROFILE_NAME As Tags = Tags.PR_PROFILE_NAME_A
    Public Const PR_PROFILE_MAILBOX As Tags = Tags.PR_PROFILE_MAILBOX_A
    Public Const PR_PROFILE_UI_STATE As Tags = Tags.PR_PROFILE_UI_STATE
    Public Const PR_PROFILE_AUTH_TYPE As Tags = Tags.PR_PROFILE_AUTH_TYPE
    Public Const PR_PROVIDER_DISPLAY As Tags = Tags.PR_PROVIDER_DISPLAY_A
    Public Const PR_PROVIDER_DISPLAY_W As Tags = Tags.PR_PROVIDER_DISPLAY
    Public Const PR_PROVIDER_DLL_NAME As Tags = Tags.PR_PROVIDER_DLL_NAME_A
    Public Const PR_PROVIDER_DLL_NAME_W As Tags = Tags.PR_PROVIDER_DLL_NAME
    Public Const PR_RESOURCE_FLAGS As Tags = Tags.PR_RESOURCE_FLAGS
    Public Const PR_RESOURCE_TYPE As Tags = Tags.PR_RESOURCE_TYPE
    Public Const PR_SERVICE_NAME As Tags = Tags.PR_SERVICE_NAME_A
    Public Const PR_SERVICE_NAME_W As Tags = Tags.PR_SERVICE_NAME
    Public Const PR_SERVICE_UID As Tags = Tags.PR_SERVICE_UID
    Public Const PR_SERVICE_EXTRA_UIDS As Tags = Tags.PR_SERVICE_EXTRA_UIDS
    ''' <summary>
    ''' These provider lists take the Tags members of the same name, not the PropIDs values declared
    ''' above. Code that compares against both enums must convert explicitly.
    ''' </summary>
    Public Const PR_AB_PROVIDERS As Tags = Tags.PR_AB_PROVIDERS
    Public Const PR_STORE_PROVIDERS As Tags = Tags.PR_STORE_PROVIDERS
    Public Const PR_TRANSPORT_PROVIDERS As Tags = Tags.PR_TRANSPORT_PROVIDERS
    Public Const PR_FILTERING_HOOKS As Tags = Tags.PR_FILTERING_HOOKS
    Public Const PR_ODOA_AADOIDUPN As Tags = Tags.PR_ODOA_AADOIDUPN
    ''' <summary>
    ''' From here to the end, each constant has the value of the Tags member with the same name. The
    ''' registry value name is produced from that tag, not from the constant's identifier.
    ''' </summary>
    Public Const PROFILESERVERFULLVERSION As Tags = Tags.PROFILESERVERFULLVERSION
    Public Const ExchangeMailboxGuid As Tags = Tags.ExchangeMailboxGuid
    Public Const ProfileAddrInfo As Tags = Tags.ProfileAddrInfo
    Public Const ProfileOfflineInfo As Tags = Tags.ProfileOfflineInfo
    Public Const ProfileOfflineStorePath As Tags = Tags.ProfileOfflineStorePath
    Public Const ProfileUnresolvedName As Tags = Tags.ProfileUnresolvedName
    Public Const ProfileUnresolvedServer As Tags = Tags.ProfileUnresolvedServer
    Public Const ProfileUserSMTPEmailAddress As Tags = Tags.ProfileUserSMTPEmailAddress
    Public Const ROHAuthScheme As Tags = Tags.ROHAuthScheme
    Public Const ROHFlags As Tags = Tags.ROHFlags
    Public Const ROHProxyPrincipalName As Tags = Tags.ROHProxyPrincipalName
    Public Const ROHProxyServer As Tags = Tags.ROHProxyServer
    Public Const ServiceDllName As Tags = Tags.ServiceDllName
    Public Const ServiceEntryName As Tags = Tags.ServiceEntryName
    Public Const SupportFiles As Tags = Tags.SupportFiles
    Public Const XPBaseAuthPackage As Tags = Tags.XPBaseAuthPackage
End Class
End Namespace
End Namespace

' Wraps the global section of a profile service and exposes its stored values as typed properties
' that read and write through the inherited ProfileSection indexer, keyed by Tags or PropID
' members. Instances come only from the shared Open method. Open takes the owning ProfileService,
' requires its service name to be MSEMS, and picks which section UID to use from the major version
' reported by AutoDiscoverUtils.OutlookExe and a UID stored on the service. GUID-list properties
' are packed into one binary value by concatenating GuidToRegBytes output, and are unpacked with
' AsRegistryGuidArray. Two properties are aliases that share storage with another property.
Imports Mapi.NET.MAPIImports
Imports Mapi.NET.PropIDs
Imports Mapi.NET.PropIDs.TagsExtensions
Imports Mapi.NET.Profiles.RegistryProfile.Utility
Imports SettingsManager


Namespace Profiles.RegistryProfile
Public Class ProfileExchangeGlobalSection
	Inherits ProfileSection

	''' <summary>
	''' Private so that callers go through Open, which constructs with create False only after the
	''' chosen section has passed the service.Profile check.
	''' </summary>
	Private Sub New(ByVal service As ProfileService, ByVal uid As Guid, create As Boolean)
		MyBase.New(service, uid, create)
	End Sub

	''' <summary>
	''' The setter appends each GUID's GuidToRegBytes output in array order to form one binary
	''' value. An empty array stores a zero-length value rather than removing it. The getter decodes
	''' the same layout with AsRegistryGuidArray, and the other GUID-list properties below follow
	''' this pattern under their own tags.
	''' </summary>
	Public Property PR_STORE_PROVIDERS As Guid()
		Get
			Return Me(Tags.StoreProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			Dim data As New List(Of Byte)
			For Each app As Guid In value
				data.AddRange(GuidToRegBytes(app))
			Next
			Me(Tags.StoreProviders).Value = data.ToArray
		End Set
	End Property
	Public Property PR_AB_PROVIDERS As Guid()
		Get
			Return Me(Tags.ABProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			Dim data As New List(Of Byte)
			For Each app As Guid In value
				data.AddRange(GuidToRegBytes(app))
			Next
			Me(Tags.ABProviders).Value = data.ToArray
		End Set
	End Property
	Public Property PR_TRANSPORT_PROVIDERS As Guid()
		Get
			Return Me(Tags.TransportProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			Dim data As New List(Of Byte)
			For Each app As Guid In value
				data.AddRange(GuidToRegBytes(app))
			Next
			Me(Tags.TransportProviders).Value = data.ToArray
		End Set
	End Property
	Public Property PR_FILTERING_HOOKS As Guid()
		Get
			Return Me(Tags.FilteringHooks).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			Dim data As New List(Of Byte)
			For Each app As Guid In value
				data.AddRange(GuidToRegBytes(app))
			Next
			Me(Tags.FilteringHooks).Value = data.ToArray
		End Set
	End Property
	Public Property PR_SERVICE_EXTRA_UIDS As Guid()
		Get
			Return Me(Tags.ExtraUIDs).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			Dim data As New List(Of Byte)
			For Each app As Guid In value
				data.AddRange(GuidToRegBytes(app))
			Next
			Me(Tags.ExtraUIDs).Value = data.ToArray
		End Set
	End Property
	Public Property PR_IDENTITY_ENTRYID As Byte()
		Get
			Return Me(Tags.IdentityEntryID).Value
		End Get
		Set(value As Byte())
			Me(Tags.IdentityEntryID).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_VERSION As Integer
		Get
			Return Me(Tags.ProfileVersion)
		End Get
		Set(value As Integer)
			Me(Tags.ProfileVersion).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_CONFIG_FLAGS As Integer
		Get
			Return Me(Tags.ProfileConfigFlags)
		End Get
		Set(value As Integer)
			Me(Tags.ProfileConfigFlags).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_HOME_SERVER As String
		Get
			Return Me(Tags.ProfileHomeServer)
		End Get
		Set(value As String)
			Me(Tags.ProfileHomeServer).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_USER_SMTP_EMAIL_ADDRESS As String
		Get
			Return Me(Tags.ProfileUserSMTPEmailAddress)
		End Get
		Set(value As String)
			Me(PropID.ProfileUserSMTPEmailAddress).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_USER As String
		Get
			Return Me(Tags.ProfileUser)
		End Get
		Set(value As String)
			Me(Tags.ProfileUser).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_CONNECT_FLAGS As Integer
		Get
			Return Me(Tags.ProfileConnectFlags)
		End Get
		Set(value As Integer)
			Me(Tags.ProfileConnectFlags).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_TRANSPORT_FLAGS As Integer
		Get
			Return Me(Tags.ProfileTransportFlags)
		End Get
		Set(value As Integer)
			Me(Tags.ProfileTransportFlags).Value = value
		End Set
	End Property
	Public Property ModernAuthUPN As String
		Get
			Return Me(Tags.IMAPI_MODERN_AUTH_UPN)
		End Get
		Set(value As String)
			Me(Tags.IMAPI_MODERN_AUTH_UPN).Value = value
		End Set
	End Property
	''' <summary>
	''' Both halves are stored as a single string joined by an underscore, and the getter splits
	''' them apart again.
	''' </summary>
	Public Property ModernAuthObjectID As (String, String)
		Get
			Dim Result As (String, String)
			Dim fullData As String = Me(Tags.PR_ODOA_AADOIDUPN)
			' A missing or empty stored value leaves Result at its default, so both items come
			' back as Nothing, not as empty strings.
			If String.IsNullOrEmpty(fullData) = False Then
				' The value is split only at the first underscore, so "a_b_c" reads as ("a",
				' "b_c"). Without any underscore the whole value becomes Item1 and Item2 is "".
				If fullData.Contains("_") Then
					Result = (
						fullData.Substring(0, fullData.IndexOf("_")),
						fullData.Substring(fullData.IndexOf("_") + 1))
				Else
					Result = (fullData, "")
				End If
			End If
			Return Result
		End Get
		Set(value As (String, String))
			' The separator is always inserted, so ("a", "") is stored as "a_" and reads back as
			' ("a", ""). An Item1 that contains an underscore would not split back to the same
			' pair.
			Me(PropID.PR_ODOA_AADOIDUPN).Value = value.Item1 & "_" & value.Item2
		End Set
	End Property
	''' <summary>
	''' The GUID is stored as its raw 16-byte form.
	''' </summary>
	Public Property ExchangeMailboxGuid As Guid
		Get
			Dim Result As Guid
			Dim data = Me(PropID.ExchangeMailboxGuid).Value
			' Any value that is not a 16-byte array, including a missing value, yields Guid.Empty.
			If TypeOf data Is Byte() AndAlso DirectCast(data, Byte()).Length = 16 Then
				Result = New Guid(DirectCast(data, Byte()))
			End If
			Return Result
		End Get
		Set(value As Guid)
			' Uses Guid.ToByteArray directly rather than GuidToRegBytes, which matches the New
			' Guid(Byte()) call in the getter and gives an exact round trip.
			Me(PropID.ExchangeMailboxGuid).Value = value.ToByteArray
		End Set
	End Property
	Public Property PR_PROFILE_UI_STATE As Integer
		Get
			Return Me(PropID.PR_PROFILE_UI_STATE)
		End Get
		Set(value As Integer)
			Me(PropID.PR_PROFILE_UI_STATE).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_UNRESOLVED_NAME As String
		Get
			Return Me(Tags.ProfileUnresolvedName)
		End Get
		Set(value As String)
			Me(PropID.ProfileUnresolvedName).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_UNRESOLVED_SERVER As String
		Get
			Return Me(Tags.ProfileUnresolvedServer)
		End Get
		Set(value As String)
			Me(PropID.ProfileUnresolvedServer).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_OFFLINE_STORE_PATH As String
		Get
			Return Me(Tags.ProfileOfflineStorePath)
		End Get
		Set(value As String)
			Me(PropID.ProfileOfflineStorePath).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_OFFLINE_INFO As Byte()
		Get
			Return Me(PropID.ProfileOfflineInfo)
		End Get
		Set(value As Byte())
			Me(PropID.ProfileOfflineInfo).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_HOME_SERVER_DN As String
		Get
			Return Me(Tags.ProfileHomeServerDN)
		End Get
		Set(value As String)
			Me(Tags.ProfileHomeServerDN).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_HOME_SERVER_ADDRS As String()
		Get
			Return Me(Tags.ProfileHomeServerAddrs).Value
		End Get
		Set(value As String())
			Me(Tags.ProfileHomeServerAddrs).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_AUTH_PACKAGE As Integer
		Get
			Return Me(Tags.XPBaseAuthPackage)
		End Get
		Set(value As Integer)
			Me(PropID.XPBaseAuthPackage).Value = value
		End Set
	End Property
	Public Property PR_ROH_PROXY_SERVER As String
		Get
			Return Me(Tags.ROHProxyServer)
		End Get
		Set(value As String)
			Me(PropID.ROHProxyServer).Value = value
		End Set
	End Property
	Public Property PR_ROH_FLAGS As Integer
		Get
			Return Me(Tags.ROHFlags)
		End Get
		Set(value As Integer)
			Me(PropID.ROHFlags).Value = value
		End Set
	End Property
	''' <summary>
	''' Alias of PR_ROH_FLAGS: reading or writing either property touches the same stored value.
	''' </summary>
	Public Property PR_PROFILE_RPC_PROXY_SERVER_FLAGS As Integer
		Get
			Return PR_ROH_FLAGS
		End Get
		Set(value As Integer)
			PR_ROH_FLAGS = value
		End Set
	End Property
	Public Property PR_ROH_PROXY_PRINCIPAL_NAME As String
		Get
			Return Me(Tags.ROHProxyPrincipalName)
		End Get
		Set(value As String)
			Me(PropID.ROHProxyPrincipalName).Value = value
		End Set
	End Property
	''' <summary>
	''' Alias of PR_PROFILE_RPC_PROXY_SERVER_AUTH_PACKAGE, so both properties share the
	''' ROHAuthScheme value.
	''' </summary>
	Public Property PR_ROH_PROXY_AUTH_SCHEME As Integer
		Get
			Return PR_PROFILE_RPC_PROXY_SERVER_AUTH_PACKAGE
		End Get
		Set(value As Integer)
			PR_PROFILE_RPC_PROXY_SERVER_AUTH_PACKAGE = value
		End Set
	End Property
	Public Property PR_PROFILE_RPC_PROXY_SERVER_AUTH_PACKAGE As Integer
		Get
			Return Me(Tags.ROHAuthScheme)
		End Get
		Set(value As Integer)
			Me(PropID.ROHAuthScheme).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_SERVER_FULL_VERSION As Byte()
		Get
			Return Me(Tags.PROFILESERVERFULLVERSION)
		End Get
		Set(value As Byte())
			Me(PropID.PROFILESERVERFULLVERSION).Value = value
		End Set
	End Property
	Public Property PR_PROFILE_ADDR_INFO As Byte()
		Get
			Return Me(Tags.ProfileAddrInfo)
		End Get
		Set(value As Byte())
			Me(PropID.ProfileAddrInfo).Value = value
		End Set
	End Property

	''' <summary>
	''' Returns the section wrapper only when the service qualifies and the chosen UID passes
	''' service.Profile. Otherwise it returns Nothing, so callers must check the result.
	''' </summary>
	Public Shared Function Open(service As ProfileService) As ProfileExchangeGlobalSection
		Dim UID As Guid = Utility.LegacyGlobalSectionGuid
		' Any other service name returns Nothing at once; the comparison ignores case.
		If service.PR_SERVICE_NAME.Equals("MSEMS", StringComparison.OrdinalIgnoreCase) = False Then Return Nothing
		' Below major version 14, only the legacy UID from Utility.LegacyGlobalSectionGuid is
		' tried.
		If AutoDiscoverUtils.OutlookExe.Item2.Major < 14 Then
			If service.Profile(UID) Then Return New ProfileExchangeGlobalSection(service, UID, False)
		Else
			'If ProfileConfig::IsLegacySecuredMapiAvailable is true — UID=ProfileConfig::ReadMapiLegacyGlobalMailBoxUID();
			If service(Tags.UniversalMApiServiceSpecificGlobalSecureSectionUid).Exists Then
				' The UID stored on the service replaces the legacy one. If that section fails the
				' check, the method returns Nothing without falling back to the legacy UID.
				UID = service(Tags.UniversalMApiServiceSpecificGlobalSecureSectionUid).AsGuid(False).Value
				If service.Profile(UID) Then Return New ProfileExchangeGlobalSection(service, UID, False)
			ElseIf service.Profile(UID) Then
				Return New ProfileExchangeGlobalSection(service, UID, False)
			End If
		End If
		Return Nothing
	End Function
End Class
End Namespace

' Represents one service section of a profile, addressed by its GUID, and is the way to reach that
' service's global section and providers. Open and CreateOrOpen differ only in the create flag
' passed to ProfileSection. Its GUID-list properties return an empty array when the value is
' absent and delete the value when given Nothing or an empty array. Writing an empty list and
' reading it back therefore gives an empty array. ExchangeGlobalSection and Providers build a new
' wrapper on every access instead of caching one.
Imports Mapi.NET.Profiles.RegistryProfile.Utility

Namespace Profiles.RegistryProfile
Public Class ProfileService
	Inherits ProfileSection

	Private Sub New(ByVal profile As Profile, ByVal name As Guid, create As Boolean)
		MyBase.New(profile, name, create)
	End Sub

	Public Shared Function Open(profile As Profile, name As Guid) As ProfileService
		Return New ProfileService(profile, name, False)
	End Function
	Public Shared Function CreateOrOpen(profile As Profile, name As Guid) As ProfileService
		Return New ProfileService(profile, name, True)
	End Function

	''' <summary>
	''' Calls ProfileExchangeGlobalSection.Open on each read, so the result is Nothing unless the
	''' service name is MSEMS and the matching section passes the check there.
	''' </summary>
	Public ReadOnly Property ExchangeGlobalSection As ProfileExchangeGlobalSection
		Get
			Return ProfileExchangeGlobalSection.Open(Me)
		End Get
	End Property

	Public Property PR_SERVICE_ENTRY_NAME As String
		Get
			Return Me(Tags.ServiceEntryName)
		End Get
		Set(value As String)
			Me(PropID.ServiceEntryName).Value = value
		End Set
	End Property
	Public Property PR_AB_PROVIDERS As Guid()
		Get
			' Checking Exists first makes a missing value read as an empty array, instead of
			' depending on what AsRegistryGuidArray returns for it.
			If Me(Tags.ABProviders).Exists = False Then Return {}
			Return Me(Tags.ABProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			' Nothing or an empty array removes the value. Together with the Exists check in the
			' getter, this makes an empty list round-trip as {}.
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.ABProviders).Delete()
			Else
				' Each GUID's GuidToRegBytes output is appended in array order, giving the layout
				' that AsRegistryGuidArray decodes in the getter. The other list properties below
				' use the same layout.
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(GuidToRegBytes(app))
				Next
				Me(Tags.ABProviders).Value = data.ToArray
			End If
		End Set
	End Property
	Public Property PR_STORE_PROVIDERS As Guid()
		Get
			If Me(Tags.StoreProviders).Exists = False Then Return {}
			Return Me(Tags.StoreProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.StoreProviders).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(GuidToRegBytes(app))
				Next
				Me(Tags.StoreProviders).Value = data.ToArray
			End If
		End Set
	End Property
	Public Property PR_TRANSPORT_PROVIDERS As Guid()
		Get
			If Me(Tags.TransportProviders).Exists = False Then Return {}
			Return Me(Tags.TransportProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.TransportProviders).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(GuidToRegBytes(app))
				Next
				Me(Tags.TransportProviders).Value = data.ToArray
			End If
		End Set
	End Property
	Public Property PR_FILTERING_HOOKS As Guid()
		Get
			If Me(Tags.FilteringHooks).Exists = False Then Return {}
			Return Me(Tags.FilteringHooks).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.FilteringHooks).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(GuidToRegBytes(app))
				Next
				Me(Tags.FilteringHooks).Value = data.ToArray
			End If
		End Set
	End Property
	Public Property PR_SERVICE_EXTRA_UIDS As Guid()
		Get
			If Me(Tags.ExtraUIDs).Exists = False Then Return {}
			Return Me(Tags.ExtraUIDs).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.ExtraUIDs).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(GuidToRegBytes(app))
				Next
				Me(Tags.ExtraUIDs).Value = data.ToArray
			End If
		End Set
	End Property
	Public Property PR_SERVICE_DLL_NAME As String
		Get
			Return Me(Tags.ServiceDllName)
		End Get
		Set(value As String)
			Me(PropID.ServiceDllName).Value = value
		End Set
	End Property
	Public Property PR_SERVICE_SUPPORT_FILES As String()
		Get
			Return Me(Tags.SupportFiles).Value
		End Get
		Set(value As String())
			Me(PropID.SupportFiles).Value = value
		End Set
	End Property

	''' <summary>
	''' Returns a new ProfileProviders bound to this service on every access; nothing is cached on
	''' the service.
	''' </summary>
	Public ReadOnly Property Providers As ProfileProviders
		Get
			Return New ProfileProviders(Me)
		End Get
	End Property

End Class
End Namespace

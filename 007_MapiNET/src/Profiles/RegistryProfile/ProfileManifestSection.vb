' Wraps a profile's manifest section, which is always addressed by the fixed Utility.ManifestGuid,
' so every instance for a given profile refers to the same section. Open and CreateOrOpen differ
' only in the create flag passed to ProfileSection. Each property keeps a GUID list as one binary
' value built from concatenated GuidToRegBytes output and read back with AsRegistryGuidArray.
' Assigning Nothing or an empty array deletes the value instead of writing an empty one.
Namespace Profiles.RegistryProfile
Public Class ProfileManifestSection
	Inherits ProfileSection

	''' <summary>
	''' Private, and the section UID cannot be supplied, so callers must pick Open or CreateOrOpen.
	''' </summary>
	Private Sub New(profile As Profile, create As Boolean)
		MyBase.New(profile, Utility.ManifestGuid, create)
	End Sub

	Public Shared Function Open(profile As Profile) As ProfileManifestSection
		Return New ProfileManifestSection(profile, False)
	End Function

	''' <summary>
	''' Passes create True; how a missing section is then handled is decided in ProfileSection.
	''' </summary>
	Public Shared Function CreateOrOpen(profile As Profile) As ProfileManifestSection
		Return New ProfileManifestSection(profile, True)
	End Function

#Region "--- PROPERTIES ---"

	Public Property PR_AB_PROVIDERS As Guid()
		Get
			Return Me(Tags.ABProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			' Nothing and an empty array are treated alike: the stored value is removed, so a
			' later read finds no value rather than a zero-length one.
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.ABProviders).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(Utility.GuidToRegBytes(app))
				Next
				Me(Tags.ABProviders).Value = data.ToArray
			End If
		End Set
	End Property

	Public Property PR_STORE_PROVIDERS As Guid()
		Get
			Return Me(Tags.StoreProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.StoreProviders).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app As Guid In value
					data.AddRange(Utility.GuidToRegBytes(app))
				Next
				Me(Tags.StoreProviders).Value = data.ToArray
			End If
		End Set
	End Property

	Public Property PR_TRANSPORT_PROVIDERS As Guid()
		Get
			Return Me(Tags.TransportProviders).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.TransportProviders).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app In value
					data.AddRange(Utility.GuidToRegBytes(app))
				Next
				Me(Tags.TransportProviders).Value = data.ToArray
			End If
		End Set
	End Property

	Public Property PR_FILTERING_HOOKS As Guid()
		Get
			Return Me(Tags.FilteringHooks).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.FilteringHooks).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app In value
					data.AddRange(Utility.GuidToRegBytes(app))
				Next
				Me(Tags.FilteringHooks).Value = data.ToArray
			End If
		End Set
	End Property

	Public Property PR_SERVICE_EXTRA_UIDS As Guid()
		Get
			Return Me(Tags.ExtraUIDs).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.ExtraUIDs).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app In value
					data.AddRange(Utility.GuidToRegBytes(app))
				Next
				Me(Tags.ExtraUIDs).Value = data.ToArray
			End If
		End Set
	End Property

	''' <summary>
	''' The list of services follows the same delete-on-empty rule and byte layout as the provider
	''' lists above.
	''' </summary>
	Public Property PR_SERVICES As Guid()
		Get
			Return Me(Tags.Services).AsRegistryGuidArray
		End Get
		Set(value As Guid())
			If value Is Nothing OrElse value.Length = 0 Then
				Me(Tags.Services).Delete()
			Else
				Dim data As New List(Of Byte)
				For Each app In value
					data.AddRange(Utility.GuidToRegBytes(app))
				Next
				Me(Tags.Services).Value = data.ToArray
			End If
		End Set
	End Property

#End Region 'PROPERTIES

End Class ' ProfileManifestSection
End Namespace

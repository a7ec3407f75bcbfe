' Represents one section of a registry-backed profile as the subkey of the profile's key whose
' name is a GUID in 32-digit "n" form, with typed accessors that read and write properties through
' the inherited indexer. Open and CreateOrOpen differ only in the create flag handed to the base
' constructor. Exists and SectionExists look for the subkey by a case-insensitive scan of the
' profile key's subkey names. Delete first removes the section's GUID from the reference lists in
' the manifest section, in the owning service and in that service's Exchange global section, and
' only then deletes the subkey tree. Which lists it edits depends on whether the instance is a
' provider, a service or a plain section.
Namespace Profiles.RegistryProfile
    Public Class ProfileSection
        Inherits ProfilePropManager
        ''' <summary>
        ''' The profile this section lives under and the GUID that names its subkey. Both are set
        ''' once in the constructor and exposed through Profile, UID and the two narrowing
        ''' conversions.
        ''' </summary>
        Private _profile As Profile, _name As Guid
        ''' <summary>
        ''' Opens the subkey of profile.ProfileKey named by the GUID in "n" format, that is 32 hex
        ''' digits with no hyphens or braces, or creates it when create is True. The registry work
        ''' is done by the base class.
        ''' </summary>
        Protected Sub New(profile As Profile, name As Guid, create As Boolean)
            MyBase.New(profile.ProfileKey, name.ToString("n"), create)
            _profile = profile
            _name = name
        End Sub
        ReadOnly Property Profile As Profile
            Get
                Return _profile
            End Get
        End Property
        ReadOnly Property UID As Guid
            Get
                Return _name
            End Get
        End Property
        ''' <summary>
        ''' Reinterprets the stored bytes rather than returning UID. ToByteArray writes the first
        ''' three fields little-endian, and parsing the hyphen-free hex reads them big-endian, so
        ''' those fields come back byte-swapped. E.g. 01020304-0506-0708-090a-0b0c0d0e0f10 yields
        ''' bytes 04 03 02 01 06 05 08 07 09..., which parse to
        ''' 04030201-0605-0807-090a-0b0c0d0e0f10, while the last eight bytes stay unchanged.
        ''' </summary>
        ReadOnly Property GUID As Guid
            Get
                Dim result As New Guid(BitConverter.ToString(_name.ToByteArray).Replace("-", ""))
                Return result
            End Get
        End Property
        ''' <summary>
        ''' The getter reads PR_DISPLAY_NAME while the setter writes PR_DISPLAY_NAME_W, so the two
        ''' sides use different property IDs. PR_SERVICE_NAME below is split the same way.
        ''' </summary>
        Property PR_DISPLAY_NAME As String
            Get
                Return Me(PropID.PR_DISPLAY_NAME)
            End Get
            Set(value As String)
                Me(PropID.PR_DISPLAY_NAME_W).Value = value
            End Set
        End Property
        ''' <summary>
        ''' Backed by the raw tag &amp;H3D150102, and AlternateFormat is handed to AsGuid to pick
        ''' how the stored value becomes a Guid. Assigning Nothing throws InvalidOperationException,
        ''' because the setter reads value.Value of an empty Nullable.
        ''' </summary>
        Property PR_EMSMDB_SECTION_ID(Optional AlternateFormat As Boolean = False) As Guid?
            Get
                Return Me(&H3D150102).AsGuid(AlternateFormat)
            End Get
            Set(value As Guid?)
                Me(&H3D150102).Value = value.Value
            End Set
        End Property
        Property PR_OBJECT_TYPE As Integer
            Get
                Return Me(PropID.PR_OBJECT_TYPE)
            End Get
            Set(value As Integer)
                Me(PropID.PR_OBJECT_TYPE).Value = value
            End Set
        End Property

        Property PR_PROFILE_NAME As String
            Get
                Return Me(PropID.PR_PROFILE_NAME)
            End Get
            Set(value As String)
                Me(PropID.PR_PROFILE_NAME).Value = value
            End Set
        End Property
        ''' <summary>
        ''' Reports the stored flags with bit 1 added when this instance is a ProfileService named
        ''' MSEMS (any case) and is the profile's first Exchange service. E.g. stored 4 reads back
        ''' as 5 for that service and as 4 for any other. The nested Ifs mean
        ''' GetFirstExchangeService is called only once the name matches. The setter stores its
        ''' value as given, so the added bit is not written back by a read.
        ''' </summary>
        Property PR_RESOURCE_FLAGS As Integer
            Get
                Dim v As Integer = 0
                If TypeOf Me Is ProfileService Then
                    If PR_SERVICE_NAME.Equals("MSEMS", StringComparison.OrdinalIgnoreCase) Then
                        If UID = Profile.Services.GetFirstExchangeService.UID Then
                            v = 1
                        End If
                    End If
                End If
                Dim r As Integer = Me(PropID.PR_RESOURCE_FLAGS)
                Return r Or v
            End Get
            Set(value As Integer)
                Me(PropID.PR_RESOURCE_FLAGS).Value = value
            End Set
        End Property
        Property PR_SERVICE_INSTALL_ID As String
            Get
                Return Me(&H3D13001F)
            End Get
            Set(value As String)
                Me(&H3D13001F).Value = value
            End Set
        End Property
        Property PR_SERVICE_NAME As String
            Get
                Return Me(PropID.PR_SERVICE_NAME)
            End Get
            Set(value As String)
                Me(PropID.PR_SERVICE_NAME_W).Value = value
            End Set
        End Property

        ''' <summary>
        ''' Scans the profile key's subkey names for this section's GUID in "n" form, ignoring case.
        ''' The object can outlive its key, for example after Delete removed it, so callers check
        ''' this rather than relying on the instance.
        ''' </summary>
        Public Function Exists() As Boolean
            Dim names = _profile.ProfileKey.GetSubKeyNames
            For Each s In names
                If s.Equals(_name.ToString("n"), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' CreateOrOpen passes create True and Open passes False. ProfileProvider shadows both with
        ''' versions that also take a provider type.
        ''' </summary>
        Public Shared Function CreateOrOpen(profile As Profile, name As Guid) As ProfileSection
            Return New ProfileSection(profile, name, True)
        End Function
        Public Shared Function Open(profile As Profile, name As Guid) As ProfileSection
            Return New ProfileSection(profile, name, False)
        End Function
        ''' <summary>
        ''' Returns False without changing anything when the subkey is missing. Otherwise it edits
        ''' the GUID lists that refer to this section, then deletes the subkey tree and returns
        ''' True. The branch is chosen from the runtime type, so ProfileProvider and ProfileService
        ''' instances each take their own path.
        ''' </summary>
        Public Function Delete() As Boolean
            If Exists() Then
                If TypeOf Me Is ProfileProvider Then
                    'First take care of setting of manifest in profile
                    Try
                        'first profile section AB, message store, transport, hooks, UID
                        Dim lm As New List(Of Guid)
                        ' Each list is copied into lm and the GUID removed, and the array is
                        ' written back only if the GUID was present, so lists without it are not
                        ' rewritten. List.Remove drops only the first occurrence, so a GUID listed
                        ' twice still leaves one entry.
                        lm.AddRange(Profile.ManifestSection.PR_AB_PROVIDERS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_AB_PROVIDERS = lm.ToArray
                        End If
                        ' lm is reused for every list and must be cleared before the next
                        ' AddRange, or the next write-back would also carry the previous list's
                        ' GUIDs.
                        lm.Clear()

                        lm.AddRange(Profile.ManifestSection.PR_STORE_PROVIDERS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_STORE_PROVIDERS = lm.ToArray
                        End If
                        lm.Clear()
                        lm.AddRange(Profile.ManifestSection.PR_TRANSPORT_PROVIDERS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_TRANSPORT_PROVIDERS = lm.ToArray
                        End If
                        lm.Clear()
                        lm.AddRange(Profile.ManifestSection.PR_FILTERING_HOOKS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_FILTERING_HOOKS = lm.ToArray
                        End If
                        lm.Clear()
                        lm.AddRange(Profile.ManifestSection.PR_SERVICE_EXTRA_UIDS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_SERVICE_EXTRA_UIDS = lm.ToArray
                        End If
                        lm.Clear()


                        ' Finds the first service whose provider lists hold this UID and takes its
                        ' Exchange global section too. Only that one service is cleaned. espSect
                        ' stays Nothing when no service matches or ExchangeGlobalSection returns
                        ' Nothing. The search runs while the section's subkey still exists.
                        Dim profSvc As ProfileService = Nothing, espSect As ProfileExchangeGlobalSection = Nothing
                        For Each serviceNode In Profile.Services
                            If serviceNode.Providers.ProviderExists(Me.UID) Then
                                profSvc = serviceNode
                                espSect = profSvc.ExchangeGlobalSection
                                Exit For
                            End If
                        Next

                        ' The same remove-and-write-back step is applied to the service's own five
                        ' lists and then to its Exchange global section's lists.
                        If Not profSvc Is Nothing Then
                            lm.AddRange(profSvc.PR_AB_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_AB_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_STORE_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_STORE_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_TRANSPORT_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_TRANSPORT_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_FILTERING_HOOKS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_FILTERING_HOOKS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_SERVICE_EXTRA_UIDS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_SERVICE_EXTRA_UIDS = lm.ToArray
                            End If
                            lm.Clear()
                        End If

                        If Not espSect Is Nothing Then
                            lm.AddRange(espSect.PR_AB_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_AB_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_STORE_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_STORE_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_TRANSPORT_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_TRANSPORT_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_FILTERING_HOOKS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_FILTERING_HOOKS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_SERVICE_EXTRA_UIDS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_SERVICE_EXTRA_UIDS = lm.ToArray
                            End If
                            lm.Clear()
                        End If
                        ' The subkey tree is removed only after every list edit has succeeded. An
                        ' exception at any step skips the deletion but keeps the list changes
                        ' already written, and control falls through to the final Return False.
                        _profile.ProfileKey.DeleteSubKeyTree(_name.ToString("n"))
                        Return True

                    Catch ex As Exception

                    End Try
                ElseIf TypeOf Me Is ProfileService Then
                    'first profile section PR_SERVICES
                    Try

                        ' A service is removed only from the manifest's PR_SERVICES list before
                        ' its subkey tree is deleted. Its provider lists and the provider sections
                        ' they name are left as they are, and any exception returns False.
                        Dim lm As New List(Of Guid)
                        lm.AddRange(Profile.ManifestSection.PR_SERVICES)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_SERVICES = lm.ToArray
                        End If
                        _profile.ProfileKey.DeleteSubKeyTree(_name.ToString("n"))
                        Return True

                    Catch ex As Exception
                        Return False
                    End Try
                Else
                    ' A plain section is removed from PR_SERVICES and from all five provider lists
                    ' in the manifest. It is then removed from the owning service, found the same
                    ' way as for a provider, before its subkey is deleted. Exceptions fall through
                    ' to Return False.
                    Try
                        'first profile section PR_SERVICES, AB, message store, transport, hooks, UID
                        Dim lm As New List(Of Guid)
                        lm.AddRange(Profile.ManifestSection.PR_SERVICES)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_SERVICES = lm.ToArray
                        End If

                        lm.Clear()
                        lm.AddRange(Profile.ManifestSection.PR_AB_PROVIDERS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_AB_PROVIDERS = lm.ToArray
                        End If
                        lm.Clear()

                        lm.AddRange(Profile.ManifestSection.PR_STORE_PROVIDERS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_STORE_PROVIDERS = lm.ToArray
                        End If
                        lm.Clear()
                        lm.AddRange(Profile.ManifestSection.PR_TRANSPORT_PROVIDERS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_TRANSPORT_PROVIDERS = lm.ToArray
                        End If
                        lm.Clear()
                        lm.AddRange(Profile.ManifestSection.PR_FILTERING_HOOKS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_FILTERING_HOOKS = lm.ToArray
                        End If
                        lm.Clear()

                        lm.AddRange(Profile.ManifestSection.PR_SERVICE_EXTRA_UIDS)
                        If lm.Contains(_name) Then
                            lm.Remove(_name)
                            Profile.ManifestSection.PR_SERVICE_EXTRA_UIDS = lm.ToArray
                        End If
                        lm.Clear()

                        Dim profSvc As ProfileService = Nothing, espSect As ProfileExchangeGlobalSection = Nothing
                        For Each serviceNode In Profile.Services
                            If serviceNode.Providers.ProviderExists(Me.UID) Then
                                profSvc = serviceNode
                                espSect = profSvc.ExchangeGlobalSection
                                Exit For
                            End If
                        Next

                        'Then provider sections for profile section, exchange global section in profile section, exchange global section in service section, service section
                        If Not profSvc Is Nothing Then
                            lm.AddRange(profSvc.PR_AB_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_AB_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_STORE_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_STORE_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_TRANSPORT_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_TRANSPORT_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_FILTERING_HOOKS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_FILTERING_HOOKS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(profSvc.PR_SERVICE_EXTRA_UIDS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                profSvc.PR_SERVICE_EXTRA_UIDS = lm.ToArray
                            End If
                            lm.Clear()
                        End If

                        If Not espSect Is Nothing Then
                            lm.AddRange(espSect.PR_AB_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_AB_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_STORE_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_STORE_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_TRANSPORT_PROVIDERS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_TRANSPORT_PROVIDERS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_FILTERING_HOOKS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_FILTERING_HOOKS = lm.ToArray
                            End If
                            lm.Clear()
                            lm.AddRange(espSect.PR_SERVICE_EXTRA_UIDS)
                            If lm.Contains(_name) Then
                                lm.Remove(_name)
                                espSect.PR_SERVICE_EXTRA_UIDS = lm.ToArray
                            End If
                            lm.Clear()
                        End If
                        _profile.ProfileKey.DeleteSubKeyTree(_name.ToString("n"))
                        Return True

                    Catch ex As Exception

                    End Try
                End If
            End If
            ' Reached when the subkey does not exist, or when the provider or plain-section branch
            ' threw.
            Return False
        End Function
        ''' <summary>
        ''' Shared form of Exists for a bare GUID, without constructing a section. It uses the same
        ''' case-insensitive compare against the "n" form.
        ''' </summary>
        Public Shared Function SectionExists(profile As Profile, sectionName As Guid) As Boolean
            Dim names = profile.ProfileKey.GetSubKeyNames
            For Each s In names
                If s.Equals(sectionName.ToString("n"), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Explicit conversions to the owning profile and to the section GUID. Converting Nothing
        ''' throws NullReferenceException, because the field is read from v.
        ''' </summary>
        Public Shared Narrowing Operator CType(v As ProfileSection) As Profile
            Return v._profile
        End Operator

        Public Shared Narrowing Operator CType(v As ProfileSection) As Guid
            Return v._name
        End Operator
    End Class


End Namespace

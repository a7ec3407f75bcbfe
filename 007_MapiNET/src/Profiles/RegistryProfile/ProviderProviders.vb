' Exposes the providers listed by one profile service, and defines the provider section type built
' on ProfileSection. ProfileProviders reads the service's five GUID lists (address book, store,
' transport, filtering hooks, extra UIDs) to count, look up, enumerate and add providers. Each
' lookup opens a ProfileProvider tagged with the type of the list where the GUID was found. AddNew
' creates the provider subkey first, then appends its GUID to the matching list in the service, in
' the service's Exchange global section when there is one, and in the manifest section, and
' finally stamps the provider with the service's UID. The enumerator works from a sorted snapshot
' of the lists taken when it is created or reset.
Namespace Profiles.RegistryProfile
    Public Class ProfileProviders
        Implements IEnumerable(Of ProfileProvider)
        Private _svc As ProfileService
        Public Sub New(service As ProfileService)
            _svc = service
        End Sub
        ''' <summary>
        ''' Sum of the five list lengths. A GUID that appears in more than one list, or twice in one
        ''' list, is counted each time.
        ''' </summary>
        ReadOnly Property Count As Integer
            Get
                Return _svc.PR_AB_PROVIDERS.Length + _svc.PR_FILTERING_HOOKS.Length + _svc.PR_SERVICE_EXTRA_UIDS.Length + _svc.PR_STORE_PROVIDERS.Length + _svc.PR_TRANSPORT_PROVIDERS.Length
            End Get
        End Property
        ''' <summary>
        ''' Returns False at once when the _svc.Profile(providerID) check is false. Otherwise it
        ''' scans the five lists in order and returns True on the first match. A list is skipped
        ''' when its property is missing or null/empty, so AsRegistryGuidArray is called only on
        ''' lists that exist and hold data.
        ''' </summary>
        Public Function ProviderExists(providerID As Guid) As Boolean
            'First verify that the provider exists in manifest
            If _svc.Profile(providerID) Then
                Dim ps As Prop = _svc(PropID.PR_AB_PROVIDERS)
                If ps.Exists Then
                    If Not ps.IsNullOrEmpty Then
                        For Each g As Guid In ps.AsRegistryGuidArray
                            If g = providerID Then Return True
                        Next
                    End If
                End If
                ps = _svc(PropID.PR_STORE_PROVIDERS)
                If ps.Exists Then
                    If Not ps.IsNullOrEmpty Then
                        For Each g As Guid In ps.AsRegistryGuidArray
                            If g = providerID Then Return True
                        Next
                    End If
                End If
                ps = _svc(PropID.PR_TRANSPORT_PROVIDERS)
                If ps.Exists Then
                    If Not ps.IsNullOrEmpty Then
                        For Each g As Guid In ps.AsRegistryGuidArray
                            If g = providerID Then Return True
                        Next
                    End If
                End If
                ps = _svc(PropID.PR_FILTERING_HOOKS)
                If ps.Exists Then
                    If Not ps.IsNullOrEmpty Then
                        For Each g As Guid In ps.AsRegistryGuidArray
                            If g = providerID Then Return True
                        Next
                    End If
                End If
                ps = _svc(PropID.PR_SERVICE_EXTRA_UIDS)
                If ps.Exists Then
                    If Not ps.IsNullOrEmpty Then
                        For Each g As Guid In ps.AsRegistryGuidArray
                            If g = providerID Then Return True
                        Next
                    End If
                End If

            End If
            Return False
        End Function

        ''' <summary>
        ''' Each call creates a fresh GUID and its subkey, even for Unknown. Lists are edited only
        ''' for the five known types; any other value leaves them as they are, while PR_SERVICE_UID
        ''' is still written.
        ''' </summary>
        Public Function AddNew(Type As ProfileProvider.ProviderTypes) As ProfileProvider
            Dim providerID As Guid = Guid.NewGuid()
            Dim rtrn As ProfileProvider = ProfileProvider.CreateOrOpen(_svc, providerID, Type)
            If Not Type = 0 Then
                Select Case Type
                    Case ProfileProvider.ProviderTypes.AddressBook
                        ' Reads the service's list and returns early if the new GUID is already
                        ' there, otherwise appends it. The same sequence is repeated for each type
                        ' below.
                        Dim PR_AB_PROVIDERS As Guid() = _svc.PR_AB_PROVIDERS
                        For Each g As Guid In PR_AB_PROVIDERS
                            If g = providerID Then Return rtrn
                        Next
                        ' ReDim Preserve takes an upper bound, so passing the current length grows
                        ' the array by one. A list of 2 becomes 3 elements with the new GUID at
                        ' index 2, and an empty list becomes one element.
                        ReDim Preserve PR_AB_PROVIDERS(PR_AB_PROVIDERS.Length)
                        PR_AB_PROVIDERS(PR_AB_PROVIDERS.Length - 1) = providerID
                        _svc.PR_AB_PROVIDERS = PR_AB_PROVIDERS
                        ' The grown service list is written to the Exchange global section only
                        ' when the service has one, and to the manifest section unchanged. Both
                        ' therefore end up holding the service's list, not their own previous
                        ' contents plus the new GUID.
                        Dim esg As ProfileExchangeGlobalSection = _svc.ExchangeGlobalSection
                        If Not esg Is Nothing Then
                            esg.PR_AB_PROVIDERS = PR_AB_PROVIDERS
                        End If
                        _svc.Profile.ManifestSection.PR_AB_PROVIDERS = PR_AB_PROVIDERS
                    Case ProfileProvider.ProviderTypes.ExtraIDs
                        Dim PR_SERVICE_EXTRA_UIDS As Guid() = _svc.PR_SERVICE_EXTRA_UIDS
                        For Each g As Guid In PR_SERVICE_EXTRA_UIDS
                            If g = providerID Then Return rtrn
                        Next
                        ReDim Preserve PR_SERVICE_EXTRA_UIDS(PR_SERVICE_EXTRA_UIDS.Length)
                        PR_SERVICE_EXTRA_UIDS(PR_SERVICE_EXTRA_UIDS.Length - 1) = providerID
                        _svc.PR_SERVICE_EXTRA_UIDS = PR_SERVICE_EXTRA_UIDS
                        Dim esg As ProfileExchangeGlobalSection = _svc.ExchangeGlobalSection
                        If Not esg Is Nothing Then
                            esg.PR_SERVICE_EXTRA_UIDS = PR_SERVICE_EXTRA_UIDS
                        End If
                        _svc.Profile.ManifestSection.PR_SERVICE_EXTRA_UIDS = PR_SERVICE_EXTRA_UIDS
                    Case ProfileProvider.ProviderTypes.FilteringHooks
                        Dim PR_FILTERING_HOOKS As Guid() = _svc.PR_FILTERING_HOOKS
                        For Each g As Guid In PR_FILTERING_HOOKS
                            If g = providerID Then Return rtrn
                        Next
                        ReDim Preserve PR_FILTERING_HOOKS(PR_FILTERING_HOOKS.Length)
                        PR_FILTERING_HOOKS(PR_FILTERING_HOOKS.Length - 1) = providerID
                        _svc.PR_FILTERING_HOOKS = PR_FILTERING_HOOKS
                        Dim esg As ProfileExchangeGlobalSection = _svc.ExchangeGlobalSection
                        If Not esg Is Nothing Then
                            esg.PR_FILTERING_HOOKS = PR_FILTERING_HOOKS
                        End If
                        _svc.Profile.ManifestSection.PR_FILTERING_HOOKS = PR_FILTERING_HOOKS
                    Case ProfileProvider.ProviderTypes.MessageStore
                        Dim PR_STORE_PROVIDERS As Guid() = _svc.PR_STORE_PROVIDERS
                        For Each g As Guid In PR_STORE_PROVIDERS
                            If g = providerID Then Return rtrn
                        Next
                        ReDim Preserve PR_STORE_PROVIDERS(PR_STORE_PROVIDERS.Length)
                        PR_STORE_PROVIDERS(PR_STORE_PROVIDERS.Length - 1) = providerID
                        _svc.PR_STORE_PROVIDERS = PR_STORE_PROVIDERS
                        Dim esg As ProfileExchangeGlobalSection = _svc.ExchangeGlobalSection
                        If Not esg Is Nothing Then
                            esg.PR_STORE_PROVIDERS = PR_STORE_PROVIDERS
                        End If
                        _svc.Profile.ManifestSection.PR_STORE_PROVIDERS = PR_STORE_PROVIDERS
                    Case ProfileProvider.ProviderTypes.Transport
                        Dim PR_TRANSPORT_PROVIDERS As Guid() = _svc.PR_TRANSPORT_PROVIDERS
                        For Each g As Guid In PR_TRANSPORT_PROVIDERS
                            If g = providerID Then Return rtrn
                        Next
                        ReDim Preserve PR_TRANSPORT_PROVIDERS(PR_TRANSPORT_PROVIDERS.Length)
                        PR_TRANSPORT_PROVIDERS(PR_TRANSPORT_PROVIDERS.Length - 1) = providerID
                        _svc.PR_TRANSPORT_PROVIDERS = PR_TRANSPORT_PROVIDERS
                        Dim esg As ProfileExchangeGlobalSection = _svc.ExchangeGlobalSection
                        If Not esg Is Nothing Then
                            esg.PR_TRANSPORT_PROVIDERS = PR_TRANSPORT_PROVIDERS
                        End If
                        _svc.Profile.ManifestSection.PR_TRANSPORT_PROVIDERS = PR_TRANSPORT_PROVIDERS
                End Select
            End If
            ' Reached for every type except the early returns above. The provider is stamped with
            ' the owning service's UID, converted by Utility.GuidToRegBytes, whether or not a list
            ' was updated.
            rtrn(PropID.PR_SERVICE_UID).Value = Utility.GuidToRegBytes(_svc.UID)
            Return rtrn

        End Function

        ''' <summary>
        ''' Searches the lists in a fixed order: address book, store, transport, hooks, then extra
        ''' UIDs. It opens the provider without creating it, using the type of the first list that
        ''' holds the GUID, and returns Nothing when no list does.
        ''' </summary>
        Default Public ReadOnly Property Provider(name As Guid) As ProfileProvider
            Get
                Dim ids As New List(Of Guid)
                ids.AddRange(_svc.PR_AB_PROVIDERS)
                If ids.Contains(name) Then
                    Return ProfileProvider.Open(_svc, name, ProfileProvider.ProviderTypes.AddressBook)
                End If

                ids.Clear()
                ids.AddRange(_svc.PR_STORE_PROVIDERS)
                If ids.Contains(name) Then
                    Return ProfileProvider.Open(_svc, name, ProfileProvider.ProviderTypes.MessageStore)
                End If

                ids.Clear()
                ids.AddRange(_svc.PR_TRANSPORT_PROVIDERS)
                If ids.Contains(name) Then
                    Return ProfileProvider.Open(_svc, name, ProfileProvider.ProviderTypes.Transport)
                End If

                ids.Clear()
                ids.AddRange(_svc.PR_FILTERING_HOOKS)
                If ids.Contains(name) Then
                    Return ProfileProvider.Open(_svc, name, ProfileProvider.ProviderTypes.FilteringHooks)
                End If

                ids.Clear()
                ids.AddRange(_svc.PR_SERVICE_EXTRA_UIDS)
                If ids.Contains(name) Then
                    Return ProfileProvider.Open(_svc, name, ProfileProvider.ProviderTypes.ExtraIDs)
                End If

                ids.Clear()
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Each call builds a new enumerator, so each For Each takes its own snapshot of the lists.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of ProfileProvider) Implements IEnumerable(Of ProfileProvider).GetEnumerator
            Return New Enumerator(_svc)
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        ''' <summary>
        ''' Walks a SortedList keyed by provider GUID, so providers come out in Guid sort order
        ''' rather than in list order.
        ''' </summary>
        Private Class Enumerator
            Implements IEnumerator(Of ProfileProvider)
            Private _svc As ProfileService
            Public Sub New(service As ProfileService)
                _svc = service
                Initialize()
            End Sub
#Region "  Dictionary Enumerator  "


            ''' <summary>
            ''' Rebuilds the snapshot and rewinds the index to -1. SortedList.Add throws
            ''' ArgumentException on a repeated key, so a GUID present in two lists, or twice in
            ''' one, makes both construction and Reset throw.
            ''' </summary>
            Private Sub Initialize()
                _currentIndex = -1
                _Names = New SortedList(Of Guid, ProfileProvider.ProviderTypes)
                For Each k As Guid In _svc.PR_AB_PROVIDERS
                    _Names.Add(k, ProfileProvider.ProviderTypes.AddressBook)
                Next
                For Each k As Guid In _svc.PR_STORE_PROVIDERS
                    _Names.Add(k, ProfileProvider.ProviderTypes.MessageStore)
                Next
                For Each k As Guid In _svc.PR_TRANSPORT_PROVIDERS
                    _Names.Add(k, ProfileProvider.ProviderTypes.Transport)
                Next
                For Each k As Guid In _svc.PR_FILTERING_HOOKS
                    _Names.Add(k, ProfileProvider.ProviderTypes.FilteringHooks)
                Next
                For Each k As Guid In _svc.PR_SERVICE_EXTRA_UIDS
                    _Names.Add(k, ProfileProvider.ProviderTypes.ExtraIDs)
                Next
            End Sub

            ''' <summary>
            ''' Opens a new ProfileProvider on every access, from the key at the current index and
            ''' its stored type. Reading it before the first MoveNext or after the end fails with an
            ''' out-of-range index.
            ''' </summary>
            Public ReadOnly Property Current As ProfileProvider Implements IEnumerator(Of ProfileProvider).Current
                Get
                    Return ProfileProvider.Open(_svc, _Names.Keys(_currentIndex), _Names(_Names.Keys(_currentIndex)))
                End Get
            End Property
            Private ReadOnly Property CurrentE As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property
            ''' <summary>
            ''' The index starts at -1 so the first MoveNext lands on 0. MoveNext returns False once
            ''' the index reaches Count; e.g. on a two-provider snapshot the third call returns
            ''' False.
            ''' </summary>
            Private _currentIndex As Object = -1, _Names As SortedList(Of Guid, ProfileProvider.ProviderTypes)
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                _currentIndex += 1
                If _currentIndex >= _Names.Count Then Return False
                Return True
            End Function

            ''' <summary>
            ''' Reset re-reads the service lists, so it also picks up providers added or removed
            ''' since the enumerator was made.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                Initialize()
            End Sub
#End Region

#Region "IDisposable Support"
            Private disposedValue As Boolean

            ''' <summary>
            ''' Holds no resources, so Dispose only records that it ran.
            ''' </summary>
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then

                    End If

                End If
                Me.disposedValue = True
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

#End Region

        End Class
    End Class
    ''' <summary>
    ''' A provider section: a ProfileSection that also records which provider list it was opened
    ''' from. The constructor is private, so instances come only from the shadowing Open and
    ''' CreateOrOpen.
    ''' </summary>
    Public Class ProfileProvider
        Inherits ProfileSection
        ''' <summary>
        ''' Same GUID as the base class's private field, kept here so PR_PROVIDER_UID can return it.
        ''' </summary>
        Private _name As Guid
        Private _providerType As ProviderTypes
        Private Sub New(profile As Profile, name As Guid, create As Boolean, type As ProviderTypes)
            MyBase.New(profile, name, create)
            _providerType = type
            _name = name
        End Sub
        ''' <summary>
        ''' The type comes from the caller of Open or CreateOrOpen and is not read from the
        ''' registry, so it reflects whichever list the caller found the GUID in.
        ''' </summary>
        ReadOnly Property ProviderType As ProviderTypes
            Get
                Return _providerType
            End Get
        End Property
        ''' <summary>
        ''' Unknown is 0, the value AddNew tests to skip list updates. The other five each match one
        ''' of the service's provider lists.
        ''' </summary>
        Public Enum ProviderTypes
            Unknown = 0
            AddressBook = 1
            MessageStore = 2
            Transport = 3
            FilteringHooks = 4
            ExtraIDs = 5
        End Enum

        ''' <summary>
        ''' Shadow the base factories with an extra type argument. Open passes create False and
        ''' CreateOrOpen passes True.
        ''' </summary>
        Public Shared Shadows Function Open(profile As Profile, name As Guid, type As ProviderTypes) As ProfileProvider
            Return New ProfileProvider(profile, name, False, type)
        End Function
        Public Shared Shadows Function CreateOrOpen(profile As Profile, name As Guid, type As ProviderTypes) As ProfileProvider
            Return New ProfileProvider(profile, name, True, type)
        End Function

        Public ReadOnly Property PR_PROVIDER_UID As Guid
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string, without reading the value, when the property is missing.
        ''' </summary>
        Public Property PR_PROFILE_MAILBOX As String
            Get
                If Not Me(PropID.PR_PROFILE_MAILBOX).Exists Then
                    Return ""
                Else
                    Return Me(PropID.PR_PROFILE_MAILBOX)
                End If
            End Get
            Set(value As String)
                Me(PropID.PR_PROFILE_MAILBOX).Value = value
            End Set
        End Property

        Public Property PR_RESOURCE_TYPE As Integer
            Get
                Return Me(PropID.PR_RESOURCE_TYPE)
            End Get
            Set(value As Integer)
                Me(PropID.PR_RESOURCE_TYPE).Value = value
            End Set
        End Property

        ''' <summary>
        ''' Backed by the raw tag &amp;H662A001F, which also serves as the property's name.
        ''' </summary>
        Public Property x662A001F As String
            Get
                Return Me(&H662A001F)
            End Get
            Set(value As String)
                Me(&H662A001F).Value = value
            End Set
        End Property

        ''' <summary>
        ''' As with PR_DISPLAY_NAME, the getter and setter here and in PR_PROVIDER_DLL_NAME use
        ''' different property IDs, with the setter writing the _W form.
        ''' </summary>
        Public Property PR_PROVIDER_DISPLAY As String
            Get
                Return Me(PropID.PR_PROVIDER_DISPLAY)
            End Get
            Set(value As String)
                Me(PropID.PR_PROVIDER_DISPLAY_W).Value = value
            End Set
        End Property

        Public Property PR_PROVIDER_DLL_NAME As String
            Get
                Return Me(PropID.PR_PROVIDER_DLL_NAME)
            End Get
            Set(value As String)
                Me(PropID.PR_PROVIDER_DLL_NAME_W).Value = value
            End Set
        End Property
    End Class

End Namespace

' Keeps the list of providers that belong to one service of a profile and rebuilds it from MAPI's
' provider table. Converting a Service gives a new collection that fills itself at once. Under the
' profile mutex, RefreshProviders clears the list and walks profile, service and provider
' administration down to the table. It wraps each row in a Provider subclass chosen by resource
' type and store kind. Rebuilds that start under 500 ms apart are skipped, keyed on _lastRefresh,
' and AddProvider resets that key so a new provider shows up. Enumeration, Names, ProviderIDs and
' GetProvider read the cached list; only All refreshes first.
Imports System.Threading
Imports Mapi.NET.COM
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged

Namespace Profiles
    Public Class Providers
        Implements IEnumerable(Of Provider)

        ''' <summary>
        ''' Cached wrappers, cleared and refilled in place by RefreshProviders; the list object
        ''' itself is never replaced.
        ''' </summary>
        Private ReadOnly _providers As New List(Of Provider)
        ''' <summary>
        ''' Start time of the last rebuild. Its initial default lies far in the past, so the first
        ''' refresh runs, and setting Date.MinValue forces the next one.
        ''' </summary>
        Private _lastRefresh As Date
        Private _svc As Service
        ''' <summary>
        ''' Private: instances come only from the conversion below, and the list is loaded during
        ''' construction.
        ''' </summary>
        Private Sub New(svc As Service)
            _svc = svc
            RefreshProviders()
        End Sub

        ''' <summary>
        ''' Lets code pass a Service where Providers is expected; each conversion builds a new
        ''' collection and queries the profile.
        ''' </summary>
        Public Shared Widening Operator CType(svc As Service) As Providers
            Return New Providers(svc)
        End Operator

        ''' <summary>
        ''' Creates a provider in this service with MAPI_UNICODE, passing propsToSet or an empty
        ''' array, then rebuilds the list and returns the wrapper whose ID matches the new UID. Each
        ''' failure along the chain throws the exception built from its HResult.
        ''' </summary>
        Public Function AddProvider(ProviderName As String, Optional propsToSet As IEnumerable(Of Wrappers.PropValue) = Nothing) As Provider
            ' Marks a refresh as just begun, so RefreshProviders calls in the next 500 ms are
            ' skipped until the successful creation below resets the mark.
            _lastRefresh = Date.Now
            Dim pA As IProfAdmin = Nothing
            Try
                Try
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try

                Try
                    Dim hr As HResult = WIN32.Functions.MAPIAdminProfiles(0, pA)
                    If hr.Success Then
                        Dim pMSA As IMsgServiceAdmin = Nothing
                        Try
                            hr = pA.AdminServices(_svc.ProfileName, vbNullString, IntPtr.Zero, Nothing, pMSA)
                            If hr.Success Then
                                Dim pPA As IProviderAdmin = Nothing
                                Try
                                    ' CType(_svc, Guid) uses the service's conversion to a Guid to
                                    ' select whose providers are administered.
                                    hr = pMSA.AdminProviders(CType(_svc, Guid), 0, pPA)
                                    If hr.Success Then
                                        Dim newProviderUID As Guid
                                        Dim hrCreate As HResult
                                        Using tbl As IMAPITable = Nothing
                                            If propsToSet Is Nothing Then
                                                hrCreate = pPA.CreateProvider(ProviderName, {}, 0, CreateProviderFlags.MAPI_UNICODE, newProviderUID)
                                            Else
                                                hrCreate = pPA.CreateProvider(ProviderName, propsToSet.ToArray, 0, CreateProviderFlags.MAPI_UNICODE, newProviderUID)
                                            End If
                                            If hrCreate.Success Then
                                                ' Date.MinValue makes the elapsed time huge, so the
                                                ' 500 ms check passes and the list is rebuilt at
                                                ' once.
                                                _lastRefresh = Date.MinValue
                                                RefreshProviders()
                                                ' Can be Nothing when the rebuild leaves the new row
                                                ' out, as it does for global transports whose ID
                                                ' matches neither accepted UID.
                                                Dim ret = GetProvider(newProviderUID)

                                                Return ret
                                            Else
                                                Throw hrCreate(New Delegates.D_GETLASTERROR(AddressOf pPA.GETLASTERROR), "")
                                            End If
                                        End Using
                                    Else
                                        Throw hr(New Delegates.D_GETLASTERROR(AddressOf pMSA.GETLASTERROR), "")
                                    End If
                                Finally
                                    pPA?.Dispose()
                                End Try
                            Else
                                Throw hr(New Delegates.D_GETLASTERROR(AddressOf pA.GETLASTERROR), "")
                            End If
                        Finally
                            pMSA?.Dispose()
                        End Try
                    Else
                        ' MAPIAdminProfiles failed, so no interface exists to ask for error
                        ' details.
                        Throw hr(Nothing, "")
                    End If
                Finally
                    pA?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
            RefreshProviders()
        End Function

        Public Sub RefreshProviders()
            ' Throttle: a call 300 ms after the previous rebuild began returns with the list
            ' unchanged, while one 600 ms after rebuilds it.
            If Date.Now.Subtract(_lastRefresh).TotalMilliseconds < 500 Then
                'probably refreshed enough recently
                Exit Sub
            End If
            ' The time mark and the cleared list are set before any MAPI call, so if a later step
            ' throws, the list stays empty and calls within 500 ms do not retry.
            _lastRefresh = Date.Now

            _providers.Clear()

            Dim pA As IProfAdmin = Nothing
            Try
                Try
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try

                Try
                    Dim hr As HResult = WIN32.Functions.MAPIAdminProfiles(0, pA)
                    If hr.Success Then
                        Dim pMSA As IMsgServiceAdmin = Nothing
                        Try
                            hr = pA.AdminServices(_svc.ProfileName, vbNullString, IntPtr.Zero, Nothing, pMSA)
                            If hr.Success Then
                                Dim pPA As IProviderAdmin = Nothing
                                Try
                                    hr = pMSA.AdminProviders(CType(_svc, Guid), 0, pPA)
                                    If hr.Success Then
                                        Dim pTable As IMAPITable = Nothing
                                        Try
                                            hr = pPA.GetProviderTable(Nothing, pTable)
                                            If hr.Success Then
                                                Dim rows = pTable.AsMapiTable(20)
                                                    For Each row In rows
                                                        ' A plain Provider is built first only to read the
                                                        ' row's resource type and store kind; its
                                                        ' constructor reads its section, and a chosen
                                                        ' subclass is then built again from the same row.
                                                        Dim newProvider = Provider.FromProps(_svc.ProfileName, row)
                                                        'only handle certain provider types
                                                        Select Case newProvider.ResourceType
                                                            Case PR_RESOURCE_TYPE.MAPI_STORE
                                                                ' ?.AsGuid yields Nothing when PR_MDB_PROVIDER is
                                                                ' absent; no Case matches Nothing, so such a store
                                                                ' falls to Case Else and stays a plain Provider.
                                                                Select Case newProvider.Prop(PR_MDB_PROVIDER)?.AsGuid
                                                                    Case MapiGuids.Guids.MDB_PrimaryUser
                                                                        _providers.Add(CType(New PrimaryStoreProvider(_svc.ProfileName, row), Provider))
                                                                    Case MapiGuids.Guids.MDB_Personal
                                                                        'PST or Online Archive
                                                                        Select Case newProvider.AnsiProp(&H3D09001E).ToUpper
                                                                            Case "MSUPST MS"
                                                                                'file-based PST
                                                                                _providers.Add(CType(New UnicodePstProvider(_svc.ProfileName, row), Provider))
                                                                            Case "MSPST MS"
                                                                                'PST using old ANSI format
                                                                                'Online Archives are not?
                                                                                _providers.Add(CType(New AnsiPstProvider(_svc.ProfileName, row), Provider))
                                                                            Case Else
                                                                                'exchange-type archives?
                                                                                _providers.Add(newProvider)
                                                                        End Select
                                                                    Case MapiGuids.Guids.MDB_Public
                                                                        'public folders
                                                                        _providers.Add(CType(New PublicFolderStoreProvider(_svc.ProfileName, row), Provider))
                                                                    Case MapiGuids.Guids.MDB_Delegate
                                                                        'delegate store
                                                                        _providers.Add(CType(New DelegateStoreProvider(_svc.ProfileName, row), Provider))
                                                                    Case Else
                                                                        _providers.Add(newProvider)

                                                                End Select
                                                            Case PR_RESOURCE_TYPE.MAPI_AB
                                                                _providers.Add(CType(New AddrBookProvider(_svc.ProfileName, row), Provider))
                                                            Case PR_RESOURCE_TYPE.MAPI_GLOBAL_TRANSPORT
                                                                ' Global transport rows are kept only when their ID
                                                                ' equals PS_Global or the service's
                                                                ' PR_EMSMDB_SECTION_UID; any other such row is left
                                                                ' out of the list.
                                                                If newProvider.ProviderID = MapiGuids.Guids.PS_Global Then
                                                                    'exchange
                                                                    _providers.Add(CType(New GlobalExchangeProvider(_svc.ProfileName, row), Provider))
                                                                ElseIf newProvider.ProviderID = _svc.Prop(PR_EMSMDB_SECTION_UID)?.AsGuid Then
                                                                    '2016+
                                                                    _providers.Add(CType(New GlobalExchangeProvider(_svc.ProfileName, row), Provider))
                                                                End If
                                                            ' Every other resource type keeps the plain Provider
                                                            ' built above.
                                                            Case Else
                                                                _providers.Add(CType(newProvider, Provider))
                                                        End Select
                                                    Next
                                            Else
                                                Throw hr(New Delegates.D_GETLASTERROR(AddressOf pMSA.GETLASTERROR), "")
                                            End If
                                        Finally
                                            ' The table and the admin interfaces are released in
                                            ' nested Finally blocks, innermost first, and the
                                            ' mutex last.
                                            pTable?.Dispose()
                                        End Try
                                    Else
                                        Throw hr(New Delegates.D_GETLASTERROR(AddressOf pA.GETLASTERROR), "")
                                    End If
                                Finally
                                    pPA?.Dispose()
                                End Try
                            Else
                                Throw hr(New Delegates.D_GETLASTERROR(AddressOf pA.GETLASTERROR), "")
                            End If
                        Finally
                            pMSA?.Dispose()
                        End Try
                    Else
                        Throw hr(Nothing, "")
                    End If
                Finally
                    pA?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
        End Sub

        ''' <summary>
        ''' Names and ProviderIDs read the cached list without refreshing and keep list order.
        ''' </summary>
        Public ReadOnly Property Names As String()
            Get
                Return _providers.Select(Function(__) __.ProviderName).ToArray
            End Get
        End Property

        Public ReadOnly Property ProviderIDs As Guid()
            Get
                Return _providers.Select(Function(__) __.ProviderID).ToArray
            End Get
        End Property

        ''' <summary>
        ''' Refreshes first, subject to the 500 ms throttle, then returns a copy, so later rebuilds
        ''' do not alter the returned array.
        ''' </summary>
        Public ReadOnly Property All As Provider()
            Get
                RefreshProviders()
                Return _providers.ToArray
            End Get
        End Property

        Public Sub Refresh()
            RefreshProviders()
        End Sub

        ''' <summary>
        ''' First cached provider with that ID, or Nothing; no refresh is made.
        ''' </summary>
        Public Function GetProvider(ID As Guid) As Provider
            Return _providers.FirstOrDefault(Function(__) __.ProviderID = ID)
        End Function

        ''' <summary>
        ''' Returns the list's own enumerator: if a RefreshProviders call changes the list during
        ''' enumeration, the next MoveNext throws InvalidOperationException.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of Provider) Implements IEnumerable(Of Provider).GetEnumerator
            Return _providers.GetEnumerator
        End Function

        ''' <summary>
        ''' The non-generic form forwards to the generic enumerator.
        ''' </summary>
        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace

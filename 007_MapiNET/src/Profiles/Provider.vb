' Wraps one provider entry of a named MAPI profile as a property object, identified by the profile
' name and the provider's UID. Refresh, save, delete and copy follow the same steps. Each takes
' the profile mutex and opens profile administration, then service administration for the profile.
' It then opens the profile section whose UID equals the provider UID, binds that section as the
' property interface and hands off to the base class's internal routine. The typed properties read
' values through the base class's property accessors.
Imports System.Threading
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Wrappers

Namespace Profiles
    Public Class Provider
        Inherits Wrappers.MapiProps

        ''' <summary>
        ''' Key of the profile section that every operation here opens; set once by a constructor
        ''' and not changed afterwards.
        ''' </summary>
        Private _providerUID As Guid
        ''' <summary>
        ''' Name of the profile that holds the section; passed to AdminServices and used to reach
        ''' the owning Service and other sections.
        ''' </summary>
        Private _profileName As String
        ''' <summary>
        ''' Builds the wrapper from a provider-table row: the row's PR_PROVIDER_UID bytes become the
        ''' Guid, and the Guid constructor throws unless there are exactly 16 bytes. Both fields
        ''' must be set before RefreshProps, because it opens the section by them.
        ''' </summary>
        Protected Sub New(profileName As String, props As TableRow)
            MyBase.New(True)
            _providerUID = New Guid(props.BinaryProp(PR_PROVIDER_UID))
            _profileName = profileName
            RefreshProps()
        End Sub

        ''' <summary>
        ''' Builds the wrapper from a known provider UID and loads its properties at once, assigning
        ''' the fields before RefreshProps just as the row-based constructor does.
        ''' </summary>
        Protected Sub New(profileName As String, providerID As Guid)
            MyBase.New(True)
            _providerUID = providerID
            _profileName = profileName
            RefreshProps()
        End Sub

        Public ReadOnly Property ServiceID As Guid
            Get
                ' When the section has no PR_SERVICE_UID, the getter ends without a Return and
                ' yields the Guid type's default value.
                If HasProp(PR_SERVICE_UID) Then
                    Return Prop(PR_SERVICE_UID).AsGuid
                Else
                End If
            End Get
        End Property

        Public ReadOnly Property Service As Service
            Get
                ' Converts the profile name to a Profile through its conversion operator and asks
                ' it to open the service whose UID is ServiceID, so the result depends on
                ' PR_SERVICE_UID having been loaded.
                Return CType(_profileName, Profile).OpenProfileService(ServiceID)
            End Get
        End Property

        Public ReadOnly Property ProviderID As Guid
            Get
                Return _providerUID
            End Get
        End Property

        Public ReadOnly Property ProfileName As String
            Get
                Return _profileName
            End Get
        End Property

        Public ReadOnly Property ProviderName As String
            Get
                ' Checks by property ID rather than by full tag; a missing display name ends the
                ' getter without a Return, giving Nothing.
                If HasPropID(PR_PROVIDER_DISPLAY_A) Then
                    Return AnsiProp(PR_PROVIDER_DISPLAY_A)
                Else
                End If
            End Get
        End Property

        Public ReadOnly Property ObjectType As PR_OBJECT_TYPE
            Get
                ' Missing object type, resource flags or resource type give the enum's default
                ' value, since these getters end without a Return.
                If HasProp(Tags.PR_OBJECT_TYPE) Then
                    Return CType(Int32Prop(Tags.PR_OBJECT_TYPE), PR_OBJECT_TYPE)
                End If
            End Get
        End Property

        Public ReadOnly Property ResourceFlags As PR_RESOURCE_FLAGS
            Get
                If HasProp(Tags.PR_RESOURCE_FLAGS) Then
                    Return CType(Int32Prop(Tags.PR_RESOURCE_FLAGS), PR_RESOURCE_FLAGS)
                Else
                End If
            End Get
        End Property
        Public ReadOnly Property ResourceType As PR_RESOURCE_TYPE
            Get
                ' Providers.RefreshProviders reads this value to decide which Provider subclass
                ' wraps each table row.
                If HasProp(Tags.PR_RESOURCE_TYPE) Then
                    Return CType(Int32Prop(Tags.PR_RESOURCE_TYPE), PR_RESOURCE_TYPE)
                Else
                End If
            End Get
        End Property
        ''' <summary>
        ''' Default indexer: provider(sectionUID) returns the section with that UID in the same
        ''' profile, built by ProfileSection.FromUID; it does not use this provider's own section.
        ''' </summary>
        Default Public Overloads ReadOnly Property PropByID(SectionUID As Guid) As ProfileSection
            Get
                Return Global.Mapi.NET.Profiles.ProfileSection.FromUID(ProfileName, SectionUID)
            End Get
        End Property

        Public Property DisplayName As String
            Get
                If HasPropID(PR_DISPLAY_NAME_A) Then
                    Return AnsiProp(PR_DISPLAY_NAME_A)
                Else
                End If
            End Get
            Set(value As String)
                ' SaveChanges is the member here that reopens the section with MAPI_MODIFY and
                ' commits changes to the profile.
                AnsiProp(PR_DISPLAY_NAME_A) = value
            End Set
        End Property


        Public Overrides Sub RefreshProps()
            ' Passes Nothing as the tag list to the overload below.
            RefreshProps(Nothing)
        End Sub
        ''' <summary>
        ''' Loads properties under the profile mutex. An already bound, valid property interface is
        ''' reused; otherwise the provider's section is opened with MAPI_FORCE_ACCESS but without
        ''' MAPI_MODIFY, and bound first.
        ''' </summary>
        Public Overrides Sub RefreshProps(TagsToGet As IEnumerable(Of Tags))
            Dim pA As COM.IProfAdmin = Nothing
            Try
                Try
                    ' WaitOne raises AbandonedMutexException when a former owner ended without
                    ' releasing, yet the calling thread owns the mutex anyway, so the exception is
                    ' ignored and the outer Finally still releases it.
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try

                If _mapiProp IsNot Nothing AndAlso Not _mapiProp.IsInvalid Then
                    RefreshPropsInternal(TagsToGet)
                    ' Exit Sub inside the Try still runs the outer Finally, so the mutex is
                    ' released on this path too.
                    Exit Sub
                End If

                ' Each interface is disposed in the Finally of its own Try, innermost first, so a
                ' throw at any level still frees what was opened above it.
                Try
                    If WIN32.Functions.MAPIAdminProfiles(0, pA).Success Then
                        Dim pMSA As COM.IMsgServiceAdmin = Nothing
                        Try
                            ' If MAPIAdminProfiles or AdminServices fails, the method returns
                            ' without raising and the properties keep their previous values.
                            If pA.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, pMSA).Success Then
                                Dim pA_STUPID As COM.IProfSect = Nothing
                                Try
                                    Dim hr As HResult = pMSA.OpenProfileSection(_providerUID, Nothing, OpenProfileSectionFlags.MAPI_FORCE_ACCESS, pA_STUPID)
                                    If hr.Success Then
                                        SetIMapiPropInterface(pA_STUPID)
                                        RefreshPropsInternal(TagsToGet)
                                    Else
                                        ' NotFound ends the call with the current values kept
                                        ' instead of raising.
                                        If hr.MapiError = Enums.Mapi_Error.NotFound Then
                                            'we're probably refreshing, see sync code
                                        Else
                                            ' Any other failure throws the exception built by the
                                            ' HResult, with the service admin's GetLastError
                                            ' supplying details.
                                            Throw hr(New Delegates.D_GETLASTERROR(AddressOf pMSA.GETLASTERROR), "")
                                        End If
                                    End If
                                Finally
                                    pA_STUPID?.Dispose()
                                End Try
                            End If
                        Finally
                            pMSA?.Dispose()
                        End Try
                    End If
                Finally
                    pA?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
        End Sub


        ''' <summary>
        ''' Public factories, needed because both constructors are Protected; each reads the section
        ''' immediately through RefreshProps.
        ''' </summary>
        Public Shared Function FromProps(profileName As String, props As TableRow) As Provider
            Return New Provider(profileName, props)
        End Function
        Public Shared Function FromProfileAndProviderID(profileName As String, providerID As Guid) As Provider
            Return New Provider(profileName, providerID)
        End Function

        ''' <summary>
        ''' Reopens the section with MAPI_MODIFY added, binds it and saves with FORCE_SAVE and
        ''' KEEP_OPEN_READWRITE. If an open step fails, the call returns without saving and without
        ''' raising.
        ''' </summary>
        Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
            Dim pA As COM.IProfAdmin = Nothing
            Try
                Try
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try

                Try
                    If WIN32.Functions.MAPIAdminProfiles(0, pA).Success Then
                        Dim pMSA As COM.IMsgServiceAdmin = Nothing
                        Try
                            If pA.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, pMSA).Success Then
                                Dim pA_STUPID As COM.IProfSect = Nothing
                                Try
                                    Dim flags As OpenProfileSectionFlags = OpenProfileSectionFlags.MAPI_FORCE_ACCESS Or OpenProfileSectionFlags.MAPI_MODIFY
                                    If pMSA.OpenProfileSection(_providerUID, Nothing, flags, pA_STUPID).Success Then
                                        SetIMapiPropInterface(pA_STUPID)
                                        SaveChangesInternal(SaveChangesFlags.FORCE_SAVE Or SaveChangesFlags.KEEP_OPEN_READWRITE)
                                        ' RefreshProps waits on the same mutex this thread already
                                        ' holds; a Mutex lets its owner reenter, and each WaitOne
                                        ' is matched by its own ReleaseMutex.
                                        If RefreshCache Then RefreshProps()
                                    End If
                                Finally
                                    pA_STUPID?.Dispose()
                                End Try
                            End If
                        Finally
                            pMSA?.Dispose()
                        End Try
                    End If
                Finally
                    pA?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
        End Sub

        ''' <summary>
        ''' Removes the given tags from the provider's section, opened for modification under the
        ''' mutex; a failed open leaves the section untouched and raises nothing.
        ''' </summary>
        Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
            Dim pA As COM.IProfAdmin = Nothing
            Try
                Try
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try

                Try
                    If WIN32.Functions.MAPIAdminProfiles(0, pA).Success Then
                        Dim pMSA As COM.IMsgServiceAdmin = Nothing
                        Try
                            If pA.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, pMSA).Success Then
                                Dim pA_STUPID As COM.IProfSect = Nothing
                                Try
                                    If pMSA.OpenProfileSection(_providerUID, Nothing, OpenProfileSectionFlags.MAPI_FORCE_ACCESS Or OpenProfileSectionFlags.MAPI_MODIFY, pA_STUPID).Success Then
                                        SetIMapiPropInterface(pA_STUPID)
                                        DeletePropsInternal(PropsToRemove)
                                    End If
                                Finally
                                    pA_STUPID?.Dispose()
                                End Try
                            End If
                        Finally
                            pMSA?.Dispose()
                        End Try
                    End If
                Finally
                    pA?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
        End Sub

        Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
            Dim pA As COM.IProfAdmin = Nothing
            Try
                Try
                    _profileLocker.WaitOne()
                Catch ex As AbandonedMutexException
                End Try

                Try
                    If WIN32.Functions.MAPIAdminProfiles(0, pA).Success Then
                        Dim pMSA As COM.IMsgServiceAdmin = Nothing
                        Try
                            If pA.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, pMSA).Success Then
                                Dim pA_STUPID As COM.IProfSect = Nothing
                                Try
                                    If pMSA.OpenProfileSection(_providerUID, Nothing, OpenProfileSectionFlags.MAPI_FORCE_ACCESS Or OpenProfileSectionFlags.MAPI_MODIFY, pA_STUPID).Success Then
                                        SetIMapiPropInterface(pA_STUPID)
                                        ' OverwriteExisting True passes no flag, so destination
                                        ' values are replaced; False passes MAPI_NOREPLACE, which
                                        ' keeps any property the destination already has. The
                                        ' interface ID passed is that of a profile section.
                                        CopyPropsInternal(CType(toObject, COM.IMAPIProp), MapiGuids.Guids.IID_IProfSect, If(OverwriteExisting, CType(0, CopyToFlags), CopyToFlags.MAPI_NOREPLACE), propsToCopy, Nothing)
                                    End If
                                Finally
                                    pA_STUPID?.Dispose()
                                End Try
                            End If
                        Finally
                            pMSA?.Dispose()
                        End Try
                    End If
                Finally
                    pA?.Dispose()
                End Try
            Finally
                _profileLocker.ReleaseMutex()
            End Try
        End Sub
    End Class
End Namespace

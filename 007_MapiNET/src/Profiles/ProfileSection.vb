' Opens a MAPI profile section by its GUID and loads, saves, deletes or copies its properties
' through the MapiProps base. The section is reached either through a live Session or, when there
' is no session, through the profile administration API by profile name. Each operation takes the
' shared _profileLocker mutex, opens a message-service admin object, opens the section, hands it
' to SetIMapiPropInterface and calls the matching base Internal method, then disposes the COM
' objects and releases the mutex. Whether _session is set decides the path, except in DeleteProps,
' which always goes by profile name. Both constructors load the properties at once, so creating an
' instance already calls into MAPI.
Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers

Namespace Profiles


  Public Class ProfileSection
        Inherits MapiProps

        ''' <summary>
        ''' This is fixed by the profile-name constructor, or read from the section's
        ''' PR_PROFILE_NAME_A after loading in the session constructor.
        ''' </summary>
        ReadOnly _profileName As String
        ReadOnly _sectionUID As Guid
        ''' <summary>
        ''' This stays Nothing in profile-name mode; whether it is set picks the path in
        ''' RefreshProps, SaveChanges and CopyProps.
        ''' </summary>
        ReadOnly _session As Session

        Protected Sub New(profileName As String, ProfSectUID As Guid)
            MyBase.New(True)
            _profileName = profileName
            _sectionUID = ProfSectUID
            ' With _session still Nothing, RefreshProps either reuses a valid _mapiProp or takes
            ' the profile-name path.
            RefreshProps()
        End Sub

        Protected Sub New(sess As Session, SectionUID As Guid)
            MyBase.New(True)
            _session = sess
            _sectionUID = SectionUID
            ' The properties must be loaded before the next line reads the profile name from them;
            ' during this call _profileName is still Nothing, which the session path never uses.
            RefreshProps()
            _profileName = ansiProp(TagTypes.Strings.PR_PROFILE_NAME_A)
        End Sub

        ''' <summary>
        ''' These factories wrap the protected constructors, so each returned section already has
        ''' its properties loaded.
        ''' </summary>
        Public Shared Function FromUID(profileName As String, ID As Guid) As ProfileSection
            Return New ProfileSection(profileName, ID)
        End Function

        Public Shared Function FromUID(session As Session, ID As Guid) As ProfileSection
            Return New ProfileSection(session, ID)
        End Function

        Public ReadOnly Property UID As Guid
            Get
                Return _sectionUID
            End Get
        End Property

        Public ReadOnly Property ProfileName As String
            Get
                Return _profileName
            End Get
        End Property


        ''' <summary>
        ''' Maps a well-known section to a section GUID. StoreProvider and ProviderTable open the
        ''' same section, and an unlisted value returns Nothing rather than throwing.
        ''' </summary>
        Public Shared Function GetWellknownSection(profileName As String, WellknownSections As WellknownProfileSections) As ProfileSection
            Select Case WellknownSections
                Case WellknownProfileSections.GlobalIdentity
                    Return New ProfileSection(profileName, MapiGuids.Guids.PS_Accounts)
                Case WellknownProfileSections.RegistryProfile
                    ' CLSID_Registry Profile Section
                    Return New ProfileSection(profileName, MapiGuids.Guids.UID_AddrBookProvider)
                Case WellknownProfileSections.StoreProvider, WellknownProfileSections.ProviderTable
                    Return New ProfileSection(profileName, MapiGuids.Guids.IID_Capone_Prof)
                Case WellknownProfileSections.PrimaryStoreProvider
                    ' The primary store section has no fixed GUID here; it is taken from the
                    ' registry profile as the GUID of its default Exchange global provider.
                    Dim p = RegProfs.GetRegistryProfile(profileName)
                    Return New ProfileSection(profileName, p.GetDefaultExchangeGlobalProvider().GUID)
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Shared Function GetWellknownSection(session As Session, WellknownSections As WellknownProfileSections) As ProfileSection
            Select Case WellknownSections
                Case WellknownProfileSections.GlobalIdentity
                    Return New ProfileSection(session, MapiGuids.Guids.PS_Accounts)
                Case WellknownProfileSections.RegistryProfile
                    ' CLSID_Registry Profile Section
                    Return New ProfileSection(session, MapiGuids.Guids.UID_AddrBookProvider)
                Case WellknownProfileSections.StoreProvider, WellknownProfileSections.ProviderTable
                    Return New ProfileSection(session, MapiGuids.Guids.IID_Capone_Prof)
                Case WellknownProfileSections.PrimaryStoreProvider
                    ' This is the same registry lookup as in the profile-name overload, keyed by
                    ' the session's profile name.
                    Dim p = RegProfs.GetRegistryProfile(session.ProfileName)
                    Return New ProfileSection(session, p.GetDefaultExchangeGlobalProvider().GUID)
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Overrides Sub RefreshProps()
            ' Nothing is forwarded as the tag list unchanged to RefreshPropsInternal.
            RefreshProps(Nothing)
        End Sub

        Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))


            ' An AbandonedMutexException still gives this thread ownership of the mutex, so it is
            ' swallowed and the work goes on; the Finally below always releases the mutex.
            Try
                _profileLocker.WaitOne()
            Catch ex1 As Threading.AbandonedMutexException
            End Try

            Try

                ' A still-valid interface from an earlier open is reused, which skips the admin
                ' calls entirely.
                If Not _mapiProp Is Nothing AndAlso Not _mapiProp.IsInvalid Then

                    RefreshPropsInternal(PropsToGet)

                ElseIf Not _session Is Nothing Then

                    Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing
                    Dim hr = _session.IMapiSession.AdminServices(AdminServicesFlags.None, pMsgSrvAdmin)

                    If hr.Success Then
                        Dim pProfSect As COM.IProfSect = Nothing
                        Try
                            ' Reads open with Modify and NoCache, while saves, deletes and copies
                            ' open with Modify and FullWrite.
                            hr = pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.NoCache, pProfSect)
                            If hr.Success Then
                                SetIMapiPropInterface(pProfSect)
                                RefreshPropsInternal(PropsToGet)
                            Else
                                ' In session mode, a failed AdminServices or OpenProfileSection
                                ' call throws; here the error is built with the admin object's
                                ' GETLASTERROR.
                                Throw hr.GetException(AddressOf pMsgSrvAdmin.GETLASTERROR)
                            End If
                        Finally
                            pProfSect?.Dispose()
                            pMsgSrvAdmin?.Dispose()
                            pMsgSrvAdmin = Nothing
                        End Try
                    Else
                        Throw hr.GetException()
                    End If
                    ' pMsgSrvAdmin was set to Nothing in the Finally above, so this line does
                    ' nothing once the Try has run and the object is released only once.
                    pMsgSrvAdmin?.Dispose()

                Else

                    Dim pProfAdmin As COM.IProfAdmin = Nothing


                    ' In profile-name mode, a failure of MAPIAdminProfiles or AdminServices is
                    ' silent and leaves the cached properties as they were; only a failed
                    ' OpenProfileSection throws.
                    If Unmanaged.WIN32.Functions.MAPIAdminProfiles(0, pProfAdmin).Success Then

                        Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing

                        If pProfAdmin.AdminServices(_profileName, Nothing, IntPtr.Zero, AdminServicesFlags.None, pMsgSrvAdmin).Success Then

                            Dim pProfSect As COM.IProfSect = Nothing
                            Try
                                Dim hr = pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.NoCache, pProfSect)
                                If hr.Success Then
                                    SetIMapiPropInterface(pProfSect)
                                    RefreshPropsInternal(PropsToGet)
                                Else
                                    Throw hr.GetException(AddressOf pMsgSrvAdmin.GETLASTERROR)
                                End If
                            Finally
                                pProfSect?.Dispose()
                                pMsgSrvAdmin?.Dispose()
                                pMsgSrvAdmin = Nothing
                                ' When the section open was attempted, both admin objects are
                                ' released and cleared here, so the Dispose calls after this block
                                ' only act when AdminServices failed.
                                pProfAdmin?.Dispose()
                                pProfAdmin = Nothing
                            End Try
                        End If
                        pMsgSrvAdmin?.Dispose()

                    End If
                    pProfAdmin?.Dispose()

                End If

            Finally
                _profileLocker.ReleaseMutex()
            End Try

        End Sub

        ''' <summary>
        ''' SaveChanges opens the section anew on every call, even when a valid interface is already
        ''' held, unlike RefreshProps.
        ''' </summary>
        Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
            Try
                _profileLocker.WaitOne()
            Catch ex1 As Threading.AbandonedMutexException
            End Try

            Try

                If Not _session Is Nothing Then

                    Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing
                    Dim hr = _session.IMapiSession.AdminServices(AdminServicesFlags.None, pMsgSrvAdmin)

                    If hr.Success Then
                        Dim pProfSect As COM.IProfSect = Nothing
                        Try
                            hr = pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.FullWrite, pProfSect)
                            If hr.Success Then
                                SetIMapiPropInterface(pProfSect)
                                SaveChangesInternal(SaveChangesFlags.Commit Or SaveChangesFlags.ForceSave)
                                ' The reload runs while this thread still holds _profileLocker; a
                                ' Mutex can be entered again by its owner, and each WaitOne is
                                ' matched by its own ReleaseMutex.
                                If RefreshCache Then RefreshProps()
                            Else
                                Throw hr.GetException(AddressOf pMsgSrvAdmin.GETLASTERROR)
                            End If
                        Finally
                            pProfSect?.Dispose()
                            pMsgSrvAdmin?.Dispose()
                            pMsgSrvAdmin = Nothing
                        End Try
                    Else
                        Throw hr.GetException()
                    End If
                    pMsgSrvAdmin?.Dispose()

                Else

                    Dim pProfAdmin As COM.IProfAdmin = Nothing
                    ' In profile-name mode every failure, including the section open, is silent,
                    ' and RefreshCache is not acted on.
                    If Unmanaged.WIN32.Functions.MAPIAdminProfiles(0, pProfAdmin).Success Then

                        Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing

                        If pProfAdmin.AdminServices(_profileName, Nothing, IntPtr.Zero, AdminServicesFlags.None, pMsgSrvAdmin).Success Then

                            Dim pProfSect As COM.IProfSect = Nothing
                            Try
                                If pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.FullWrite, pProfSect).Success Then
                                    SetIMapiPropInterface(pProfSect)
                                    SaveChangesInternal(SaveChangesFlags.Commit Or SaveChangesFlags.ForceSave)
                                End If
                            Finally
                                pProfSect?.Dispose()
                            End Try
                        End If
                        pMsgSrvAdmin?.Dispose()

                    End If
                    pProfAdmin?.Dispose()

                End If

            Finally
                _profileLocker.ReleaseMutex()
            End Try

        End Sub

        ''' <summary>
        ''' DeleteProps ignores _session and always opens the section by _profileName, so in session
        ''' mode it depends on the name read in the constructor; every failed call here is silent.
        ''' </summary>
        Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)

            ' This is declared outside the Try so the Finally can dispose it whatever happens; the
            ' nested Finally blocks release the section, the admin object, the profile admin and
            ' then the mutex, in that order.
            Dim pProfAdmin As COM.IProfAdmin = Nothing

            Try

                Try
                    _profileLocker.WaitOne()
                Catch ex1 As Threading.AbandonedMutexException
                End Try

                Try

                    If Unmanaged.WIN32.Functions.MAPIAdminProfiles(0, pProfAdmin).Success Then

                        Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing

                        Try
                            If pProfAdmin.AdminServices(_profileName, vbNullString, IntPtr.Zero, 0, pMsgSrvAdmin).Success Then

                                Dim pProfSect As COM.IProfSect = Nothing
                                Try
                                    If pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.FullWrite, pProfSect).Success Then
                                        SetIMapiPropInterface(pProfSect)
                                        DeletePropsInternal(PropsToRemove)
                                    End If
                                Finally
                                    pProfSect?.Dispose()
                                End Try
                            End If
                        Finally
                            pMsgSrvAdmin?.Dispose()
                        End Try

                    End If

                Finally
                    pProfAdmin?.Dispose()
                End Try

            Finally
                _profileLocker.ReleaseMutex()
            End Try

        End Sub

        Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)

            Try
                _profileLocker.WaitOne()
            Catch ex1 As Threading.AbandonedMutexException
            End Try

            Try

                If Not _session Is Nothing Then

                    Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing
                    Dim hr = _session.IMapiSession.AdminServices(AdminServicesFlags.None, pMsgSrvAdmin)

                    If hr.Success Then
                        Dim pProfSect As COM.IProfSect = Nothing
                        Try
                            ' Unlike RefreshProps and SaveChanges, a failed section open in
                            ' session mode does not throw here; the copy is simply skipped.
                            hr = pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.FullWrite, pProfSect)
                            If hr.Success Then
                                SetIMapiPropInterface(pProfSect)
                                ' When OverwriteExisting is True, Nothing is passed and converts
                                ' to no flags; otherwise DontOverwrite is passed, together with
                                ' the interface GUID of IProfSect.
                                CopyPropsInternal(toObject, GetType(COM.IProfSect).GUID, If(OverwriteExisting, Nothing, CopyToFlags.DontOverwrite), propsToCopy, Nothing)
                            End If
                        Finally
                            pProfSect?.Dispose()
                        End Try
                    Else
                        Throw hr.GetException()
                    End If
                    pMsgSrvAdmin?.Dispose()

                Else

                    Dim pProfAdmin As COM.IProfAdmin = Nothing

                    If Unmanaged.WIN32.Functions.MAPIAdminProfiles(0, pProfAdmin).Success Then

                        Dim pMsgSrvAdmin As COM.IMsgServiceAdmin = Nothing

                        ' vbNullString and 0 are passed here where the other paths pass Nothing
                        ' and AdminServicesFlags.None.
                        If pProfAdmin.AdminServices(_profileName, vbNullString, IntPtr.Zero, 0, pMsgSrvAdmin).Success Then

                            Dim pProfSect As COM.IProfSect = Nothing

                            Try
                                If pMsgSrvAdmin.OpenProfileSection(_sectionUID, Nothing, OpenProfileSectionFlags.Modify Or OpenProfileSectionFlags.FullWrite, pProfSect).Success Then
                                    SetIMapiPropInterface(pProfSect)
                                    CopyPropsInternal(toObject, GetType(COM.IProfSect).GUID, If(OverwriteExisting, Nothing, CopyToFlags.DontOverwrite), propsToCopy, Nothing)
                                End If
                            Finally
                                pProfSect?.Dispose()
                            End Try

                        End If
                        pMsgSrvAdmin?.Dispose()

                    End If
                    pProfAdmin?.Dispose()

                End If

            Finally
                _profileLocker.ReleaseMutex()
            End Try

        End Sub

    End Class


End Namespace

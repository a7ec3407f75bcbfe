' Represents one message service inside a MAPI profile: it exposes the service's properties
' through the MapiProps base and writes changes back through the profile administration
' interfaces. Instances come from the shared factory functions, which wrap a table row, an
' existing property set or an open profile section. Each instance keeps the profile name and
' service UID that every later administrative call needs. Each operation that touches the profile
' (refresh, save, delete, copy, configure, remove provider) follows one sequence: take the shared
' profile mutex, open IProfAdmin, call AdminServices for the profile, open the section or provider
' admin for this UID, act, then dispose inner to outer and release the mutex last. The provider
' list and the modern-auth result are cached on the instance.
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Unmanaged.WIN32

Namespace Profiles
  Public Class Service
    Inherits MapiProps

#Region "Constructors"
    ''' <summary>
    ''' Identifies this service's profile section; each section open, AdminProviders and
    ''' ConfigureMsgService call uses it.
    ''' </summary>
    Private _serviceUID As Guid
    ''' <summary>
    ''' Selects the profile in every AdminServices call and is passed on to sections opened through
    ''' the default property.
    ''' </summary>
    Private _profileName As String

    ''' <summary>
    ''' Takes the UID from the row's binary PR_SERVICE_UID bytes, which the Guid constructor
    ''' requires to be 16 long. RefreshProps then fills the properties, going through the admin path
    ''' when no valid interface is bound.
    ''' </summary>
    Protected Sub New(profileName As String, props As Wrappers.TableRow)
      MyBase.New(True)
      _serviceUID = New Guid(props.BinaryProp(TagTypes.Binaries.PR_SERVICE_UID))
      _profileName = profileName

      RefreshProps()
    End Sub

    ''' <summary>
    ''' Shares an already loaded property set without refreshing, so values are only as current as
    ''' the supplied props.
    ''' </summary>
    Protected Sub New(profileName As String, svcUID As Guid, props As MapiProps)
      MyBase.New(props)
      _serviceUID = svcUID
      Me._profileName = profileName
    End Sub

    ''' <summary>
    ''' The refresh must run before PR_PROFILE_NAME is read, because the profile name is taken from
    ''' the section's own properties.
    ''' </summary>
    Protected Sub New(section As COM.IProfSect, sectionUID As Guid)
      MyBase.New(section)
      MyBase.RefreshPropsInternal(Nothing)
      _serviceUID = sectionUID
      _profileName = AnsiProp(TagTypes.Strings.PR_PROFILE_NAME)
    End Sub

#End Region

    Public Property DisplayName As String
      Get
        ' An absent display name returns Nothing rather than an empty string.
        If HasPropID(Tags.PR_DISPLAY_NAME_A) Then
          Return AnsiProp(TagTypes.Strings.PR_DISPLAY_NAME_A)
        Else

          Return Nothing
        End If
      End Get
      Set(value As String)
        AnsiProp(TagTypes.Strings.PR_DISPLAY_NAME_A) = value
      End Set
    End Property

    Public ReadOnly Property ServiceName As String
      Get
        If HasPropID(Tags.PR_SERVICE_NAME_A) Then
          Return AnsiProp(TagTypes.Strings.PR_SERVICE_NAME_A)
        Else

          Return Nothing
        End If
      End Get
    End Property

    Public ReadOnly Property ProfileName As String
      Get
        Return _profileName
      End Get
    End Property

    Public ReadOnly Property ServiceDLLName As String
      Get
        If HasPropID(Tags.PR_SERVICE_DLL_NAME_A) Then
          Return AnsiProp(TagTypes.Strings.PR_SERVICE_DLL_NAME_A)
        Else

          Return Nothing
        End If
      End Get
    End Property

    Public ReadOnly Property ServiceEntryName As String
      Get
        If HasPropID(Tags.PR_SERVICE_ENTRY_NAME_A) Then
          Return AnsiProp(TagTypes.Strings.PR_SERVICE_ENTRY_NAME_A)
        Else

          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' When the property is absent, Return Nothing yields the enum's zero value, so a missing value
    ''' cannot be told apart from a stored zero.
    ''' </summary>
    Public ReadOnly Property ObjectType As Flags.PR_OBJECT_TYPE
      Get
        If HasProp(Tags.PR_OBJECT_TYPE) Then
          Return CType(Int32Prop(TagTypes.Ints.PR_OBJECT_TYPE), Flags.PR_OBJECT_TYPE)
        Else

          Return Nothing
        End If
      End Get
    End Property

    ''' <summary>
    ''' A missing property gives zero flags, so IsDefaultStoreService reports False for it.
    ''' </summary>
    Public ReadOnly Property ResourceFlags As Flags.PR_RESOURCE_FLAGS
      Get
        If HasProp(Tags.PR_RESOURCE_FLAGS) Then
          Return CType(Int32Prop(TagTypes.Ints.PR_RESOURCE_FLAGS), Flags.PR_RESOURCE_FLAGS)
        Else

          Return Nothing
        End If
      End Get
    End Property

    Public ReadOnly Property ServiceUID As Guid
      Get
        Return _serviceUID
      End Get
    End Property


    ''' <summary>
    ''' Opens the Message Service Section.
    ''' </summary>
    ''' <param name="SectionUID">The GUID for the Provider.</param>
    Default Overloads ReadOnly Property PropByID(SectionUID As Guid) As ProfileSection
      Get
        ' Opens a section of the same profile, not of this service only; OpenServiceGlobalSection
        ' and ConfigureService reach sections through this indexer.
        Return ProfileSection.FromUID(Me.ProfileName, SectionUID)
      End Get
    End Property

    Dim _providers As Providers
    Public ReadOnly Property Providers As Providers
      Get
        ' The instance is created once from Me and cached, but RefreshProviders runs on every get,
        ' so each access reloads the provider list.
        If _providers Is Nothing Then _providers = CType(Me, Providers)
        _providers.RefreshProviders()
        Return _providers
      End Get
    End Property

    ''' <summary>
    ''' Uses the UID stored in PR_SERVICE_GLOBAL_SECTION_UID when the service has one, otherwise
    ''' opens the PS_Global section.
    ''' </summary>
    Public Function OpenServiceGlobalSection() As ProfileSection
      If HasPropID(Tags.PR_SERVICE_GLOBAL_SECTION_UID) Then
        Dim id = Prop(Tags.PR_SERVICE_GLOBAL_SECTION_UID)?.AsGuid
        Return Me(id.Value)
      Else
        Return Me(MapiGuids.Guids.PS_Global)
      End If
    End Function

    ''' <summary>
    ''' Nullable so the first IsModernAuth call can compute the answer and later calls reuse it;
    ''' profile changes made afterwards are not re-read.
    ''' </summary>
    Private _isModernAuth? As Boolean
    Public ReadOnly Property IsModernAuth As Boolean
      Get
        If _isModernAuth.HasValue Then Return _isModernAuth.Value

        _isModernAuth = False
        ' The second item of OutlookExe supplies a version; major 14 or lower always gives False
        ' without opening any section.
        If AutoDiscoverUtils.OutlookExe.Item2.Major <= 14 Then Return _isModernAuth.Value
        ' The comparison ignores case, so "msems" also continues; any other service name gives
        ' False.
        If Not String.Equals(ServiceName, "MSEMS", StringComparison.OrdinalIgnoreCase) Then Return _isModernAuth.Value

        Dim svcGlobal = OpenServiceGlobalSection()
        Dim MSEMS_MO_SVC_ONLINE_ROOTSITE = svcGlobal.AnsiProp(CType(&H3D1D001F, TagTypes.Strings))
        ' Only a non-empty value ending in "_ADAL" sets True; for example "abc_ADAL" gives True,
        ' while an empty or absent value stays False.
        If Not String.IsNullOrEmpty(MSEMS_MO_SVC_ONLINE_ROOTSITE) AndAlso MSEMS_MO_SVC_ONLINE_ROOTSITE.EndsWith("_ADAL") Then
          _isModernAuth = True
        End If


        Return _isModernAuth.Value
      End Get
    End Property

    ''' <summary>
    ''' Runs under the profile mutex and returns without error if MAPIAdminProfiles or AdminServices
    ''' fails. For MSEMS services PropsToSet is first written to the PS_Global section and saved,
    ''' then the same values go to ConfigureMsgService. Failures become MapiExceptions, mapped
    ''' through GETLASTERROR.
    ''' </summary>
    Public Sub ConfigureService(ConfigFlags As Flags.ConfigureMsgServiceFlags, creds As System.Net.NetworkCredential, ParamArray PropsToSet() As Wrappers.PropValue)
      Dim ProfAdmin As COM.IProfAdmin = Nothing
      Try

        Try
          ' Swallowing AbandonedMutexException is enough, because the waiting thread still owns
          ' the mutex when that exception is raised, so the ReleaseMutex in the outer Finally
          ' stays balanced.
          Profiles._profileLocker.WaitOne()
        Catch ex As Threading.AbandonedMutexException
        End Try


        Try

          Dim mapiErr = Functions.MAPIAdminProfiles(0, ProfAdmin)
          If mapiErr.Success Then
            Dim MsgServiceAdmin As COM.IMsgServiceAdmin = Nothing
            Try
              Dim retVal = ProfAdmin.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, MsgServiceAdmin)
              If retVal.Success Then

                If Me.AnsiProp(TagTypes.Strings.PR_SERVICE_NAME_A).Equals("MSEMS", StringComparison.OrdinalIgnoreCase) Then
                  Dim [global] = Me(MapiGuids.Guids.PS_Global)
                  For Each prop As Wrappers.PropValue In PropsToSet
                    [global].Prop(prop.PropTag) = prop
                  Next
                  [global].SaveChanges()

                End If


                Dim c As Security.CredShim = Nothing
                If creds IsNot Nothing Then

                  ' The credential shim is enabled only around ConfigureMsgService and disabled
                  ' right after it returns.
                  c = New Security.CredShim

                  c(False) = creds

                  ' Only when the caller includes PR_PROFILE_UNRESOLVED_SERVER is that value used
                  ' as the name under which the domain credential is stored.
                  Dim userNameProp = PropsToSet.FirstOrDefault(Function(__) __.PropTag = Tags.PR_PROFILE_UNRESOLVED_SERVER)
                  If userNameProp IsNot Nothing Then
                    ' Adds a credential to the windows credential store which autodiscover needs; outlook will have access to it as well.
                    Security.CredShim.SaveDomainCredential(CStr(userNameProp(False)), creds)
                  End If

                  c.Enabled = True
                End If

                Dim callRes = MsgServiceAdmin.ConfigureMsgService(Me.ServiceUID, IntPtr.Zero, ConfigFlags, PropsToSet)
                If c IsNot Nothing Then
                  c.Enabled = False
                  c = Nothing
                End If

                If callRes.Success Then
                  Return
                End If

                Dim mError As MapiError = Nothing
                ' GETLASTERROR supplies the component context: one specific context value maps to
                ' the password message. The HRESULT &H81002746 maps to not-found whether or not
                ' GETLASTERROR succeeds. Every other failure falls through to the generic
                ' exception below.
                Dim err2 = MsgServiceAdmin.GETLASTERROR(callRes.MapiError, Nothing, mError)
                If err2.Success Then
                  If mError IsNot Nothing AndAlso mError.ComponentContext = 805700609 Then
                    Throw New MapiException("Bad password given or no password supplied for the store.", Enums.Mapi_Error.BAD_VALUE)
                  ElseIf callRes.MapiError = &H81002746 Then
                    Throw New MapiException("The mailbox couldn't be found.", Enums.Mapi_Error.NOT_FOUND)
                  End If
                ElseIf callRes.MapiError = &H81002746 Then
                  Throw New MapiException("The mailbox couldn't be found.", Enums.Mapi_Error.NOT_FOUND)
                End If

                Throw callRes.GetException(AddressOf MsgServiceAdmin.GETLASTERROR, "")
              End If

            Finally
              ' Disposal runs inner to outer, MsgServiceAdmin before ProfAdmin, and the mutex is
              ' released after both.
              If MsgServiceAdmin IsNot Nothing Then MsgServiceAdmin.Dispose()
            End Try
          End If

        Finally
          If ProfAdmin IsNot Nothing Then ProfAdmin.Dispose()
        End Try
      Finally
        Profiles._profileLocker.ReleaseMutex()
      End Try
    End Sub

#Region "MapiProps"
    Public Overrides Sub RefreshProps()
      RefreshProps(Nothing)
    End Sub

    ''' <summary>
    ''' When a valid interface is already bound it refreshes directly without locking. Otherwise it
    ''' opens the section with fMapPublic only, binds it and refreshes. The Using block disposes the
    ''' section afterwards. Any failed admin call leaves the cached values unchanged and raises no
    ''' error.
    ''' </summary>
    Public Overrides Sub RefreshProps(TagsToGet As IEnumerable(Of Tags))

      If _mapiProp IsNot Nothing AndAlso Not _mapiProp.IsInvalid Then
        RefreshPropsInternal(TagsToGet)
        Return
      End If
      Dim ProfAdmin As COM.IProfAdmin = Nothing
      Try
        Try
          Profiles._profileLocker.WaitOne()
        Catch ex As Threading.AbandonedMutexException
        End Try

        Try
          Dim mapiErr = Functions.MAPIAdminProfiles(0, ProfAdmin)
          If mapiErr.Success Then
            Dim MsgServiceAdmin As COM.IMsgServiceAdmin = Nothing
            Try
              Dim retVal = ProfAdmin.AdminServices(ProfileName, Nothing, Nothing, Nothing, MsgServiceAdmin)
              If retVal.Success Then
                Dim profSection As COM.IProfSect = Nothing
                retVal = MsgServiceAdmin.OpenProfileSection(_serviceUID, Nothing, Flags.OpenProfileSectionFlags.fMapPublic, profSection)
                If retVal.Success Then
                  Using profSection
                    SetIMapiPropInterface(profSection)
                    RefreshPropsInternal(TagsToGet)
                  End Using
                End If
              End If
            Finally
              If MsgServiceAdmin IsNot Nothing Then MsgServiceAdmin.Dispose()
            End Try
          End If
        Finally
          If ProfAdmin IsNot Nothing Then ProfAdmin.Dispose()
        End Try
      Finally
        Profiles._profileLocker.ReleaseMutex()
      End Try

    End Sub

    ''' <summary>
    ''' Wraps an existing property set without contacting MAPI.
    ''' </summary>
    Public Shared Function FromProps(profileName As String, svcUID As Guid, props As MapiProps) As Service
      Return New Service(profileName, svcUID, props)
    End Function

    Public Shared Function FromProps(profileName As String, props As Wrappers.TableRow) As Service
      Return New Service(profileName, props)
    End Function

    ''' <summary>
    ''' Wraps an open section and loads its properties immediately through that constructor.
    ''' </summary>
    Public Shared Function FromProfileSection(section As COM.IProfSect, sectionUID As Guid) As Service
      Return New Service(section, sectionUID)
    End Function

    ''' <summary>
    ''' Reuses the section's own properties and profile name, paired with the service UID the caller
    ''' gives.
    ''' </summary>
    Public Shared Function FromProfileSection(section As ProfileSection, serviceUID As Guid) As Service
      Return FromProps(section.ProfileName, serviceUID, section)
    End Function

    Public ReadOnly Property IsDefaultStoreService As Boolean
      Get
        ' For example, flags containing SERVICE_DEFAULT_STORE together with other bits still give
        ' True, since only that bit is tested.
        Return (ResourceFlags And Flags.PR_RESOURCE_FLAGS.SERVICE_DEFAULT_STORE) <> 0
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns True only when AdminProviders and DeleteProvider both succeed; any earlier failure
    ''' falls through to the function's default False.
    ''' </summary>
    Public Function RemoveProvider(providerID As Guid) As Boolean
      Dim ProfAdmin As COM.IProfAdmin = Nothing
      Try

        Try
          Profiles._profileLocker.WaitOne()
        Catch ex As Threading.AbandonedMutexException
        End Try


        Try

          Dim mapiErr = Functions.MAPIAdminProfiles(0, ProfAdmin)
          If mapiErr.Success Then
            Dim MsgServiceAdmin As COM.IMsgServiceAdmin = Nothing
            Try
              Dim retVal = ProfAdmin.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, MsgServiceAdmin)
              If retVal.Success Then

                Dim ProvAdmin As COM.IProviderAdmin = Nothing
                Try
                  If MsgServiceAdmin.AdminProviders(Me.ServiceUID, 0, ProvAdmin).Success Then
                    Return ProvAdmin.DeleteProvider(providerID).Success
                  End If
                Finally
                  If ProvAdmin IsNot Nothing Then ProvAdmin.Dispose()
                End Try

              End If
            Finally
              If MsgServiceAdmin IsNot Nothing Then MsgServiceAdmin.Dispose()
            End Try
          End If

        Finally
          If ProfAdmin IsNot Nothing Then ProfAdmin.Dispose()
        End Try
      Finally
        Profiles._profileLocker.ReleaseMutex()
      End Try
    End Function

    ''' <summary>
    ''' Opens the section for modify, binds it and saves with KEEP_OPEN_READWRITE and FORCE_SAVE.
    ''' The optional RefreshProps runs while the mutex is still held; a Mutex may be re-acquired by
    ''' its owning thread, and each WaitOne there is paired with its own ReleaseMutex.
    ''' </summary>
    Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
      Dim ProfAdmin As COM.IProfAdmin = Nothing
      Try

        Try
          Profiles._profileLocker.WaitOne()
        Catch ex As Threading.AbandonedMutexException
        End Try


        Try

          Dim mapiErr = Functions.MAPIAdminProfiles(0, ProfAdmin)
          If mapiErr.Success Then
            Dim MsgServiceAdmin As COM.IMsgServiceAdmin = Nothing
            Try
              Dim retVal = ProfAdmin.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, MsgServiceAdmin)
              If retVal.Success Then
                Dim ProfSect As COM.IProfSect = Nothing
                Try
                  retVal = MsgServiceAdmin.OpenProfileSection(_serviceUID, Nothing, Flags.OpenProfileSectionFlags.fModify Or Flags.OpenProfileSectionFlags.fMapPublic, ProfSect)
                  If retVal.Success Then
                    SetIMapiPropInterface(ProfSect)
                    SaveChangesInternal(Flags.SaveChangesFlags.KEEP_OPEN_READWRITE Or Flags.SaveChangesFlags.FORCE_SAVE)
                    If RefreshCache Then
                      RefreshProps()
                    End If
                  End If
                Finally
                  If ProfSect IsNot Nothing Then ProfSect.Dispose()
                End Try
              End If
            Finally
              If MsgServiceAdmin IsNot Nothing Then MsgServiceAdmin.Dispose()
            End Try
          End If
        Finally
          If ProfAdmin IsNot Nothing Then ProfAdmin.Dispose()
        End Try
      Finally
        Profiles._profileLocker.ReleaseMutex()
      End Try
    End Sub

    ''' <summary>
    ''' Narrowing, so callers must convert explicitly; converting Nothing throws
    ''' NullReferenceException when the field is read.
    ''' </summary>
    Public Shared Narrowing Operator CType(value As Service) As Guid
      Return value._serviceUID
    End Operator


#Region "MapiProps Props"
    ''' <summary>
    ''' Binds a section opened for modify and removes the tags through it; the Using block disposes
    ''' the section when done.
    ''' </summary>
    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
      Dim ProfAdmin As COM.IProfAdmin = Nothing
      Try

        Try
          Profiles._profileLocker.WaitOne()
        Catch ex As Threading.AbandonedMutexException
        End Try


        Try

          Dim mapiErr = Functions.MAPIAdminProfiles(0, ProfAdmin)
          If mapiErr.Success Then
            Dim MsgServiceAdmin As COM.IMsgServiceAdmin = Nothing
            Try
              Dim retVal = ProfAdmin.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, MsgServiceAdmin)
              If retVal.Success Then
                Dim ProfSect As COM.IProfSect = Nothing
                retVal = MsgServiceAdmin.OpenProfileSection(_serviceUID, Nothing, Flags.OpenProfileSectionFlags.fModify Or Flags.OpenProfileSectionFlags.fMapPublic, ProfSect)
                If retVal.Success Then
                  Using ProfSect
                    SetIMapiPropInterface(ProfSect)
                    DeletePropsInternal(PropsToRemove)
                  End Using
                End If
              End If
            Finally
              If MsgServiceAdmin IsNot Nothing Then MsgServiceAdmin.Dispose()
            End Try
          End If
        Finally
          If ProfAdmin IsNot Nothing Then ProfAdmin.Dispose()
        End Try
      Finally
        Profiles._profileLocker.ReleaseMutex()
      End Try
    End Sub

    Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
      Dim ProfAdmin As COM.IProfAdmin = Nothing
      Try

        Try
          Profiles._profileLocker.WaitOne()
        Catch ex As Threading.AbandonedMutexException
        End Try


        Try
          Dim mapiErr = Functions.MAPIAdminProfiles(0, ProfAdmin)
          If mapiErr.Success Then
            Dim MsgServiceAdmin As COM.IMsgServiceAdmin = Nothing
            Try
              Dim retVal = ProfAdmin.AdminServices(ProfileName, Nothing, IntPtr.Zero, 0, MsgServiceAdmin)
              If retVal.Success Then
                Dim ProfSect As COM.IProfSect = Nothing
                Try
                  retVal = MsgServiceAdmin.OpenProfileSection(_serviceUID, Nothing, Flags.OpenProfileSectionFlags.fModify Or Flags.OpenProfileSectionFlags.fMapPublic, ProfSect)
                  If retVal.Success Then
                    Dim problems As Dictionary(Of Tags, Structs.HResult) = Nothing
                    ' OverwriteExisting True passes no flags so existing values are replaced;
                    ' False passes NoReplace so values already on the target are kept.
                    CopyPropsInternal(toObject, MapiGuids.Guids.IID_IProfSect, If(OverwriteExisting, CType(0, Flags.CopyToFlags), Flags.CopyToFlags.NoReplace), propsToCopy, problems)
                  End If
                Finally
                  If ProfSect IsNot Nothing Then ProfSect.Dispose()
                End Try
              End If
            Finally
              If MsgServiceAdmin IsNot Nothing Then MsgServiceAdmin.Dispose()
            End Try
          End If
        Finally
          If ProfAdmin IsNot Nothing Then ProfAdmin.Dispose()
        End Try
      Finally
        Profiles._profileLocker.ReleaseMutex()
      End Try
    End Sub
#End Region

  End Class

End Namespace

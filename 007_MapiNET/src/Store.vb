' Wraps one opened MAPI message store, such as an Exchange mailbox, delegate, public folder or
' personal store, and gives access to its folders, items, properties, server details and
' notifications. The constructor opens the store through the owning Session and records the
' connected server. It also hashes the store record key for equality and fills a shared table of
' well-known folder IDs keyed by the root folder ID; the folder getters, path handling and folder
' creation all read that table. Text folder paths are normalized into a root token plus names,
' then walked or created one level at a time, and two expiring caches map paths and folder IDs to
' each other. Store opens, and optionally folder opens, run under the session's server-binding
' lock so the server they bind to can be recorded. Dispose releases tracked tables, messages and
' folders before releasing the store interface itself.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Mapi.NET.Enums
Imports Mapi.NET.DataTypes
Imports Mapi.NET.EIDs
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids.Guids
Imports Mapi.NET.Profiles
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports SM = SettingsManager
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class Store
    Inherits MapiProps
    Implements IDisposable

#Region "Notification Variables"
    ''' <summary>
    ''' Tables, folders and messages opened through this store are tracked in these lists so
    ''' DisposeConnectedObjects can release them before the store interface is released.
    ''' </summary>
    Friend _connectedTables As New List(Of COM.IMAPITable)
    Friend _connectedFolders As New List(Of Folder)
    Friend _connectedItems As New List(Of Message)
#End Region

#Region "Private Variables"
    Private _resourceFlags As PR_RESOURCE_FLAGS = 0
    Private _store As COM.IMsgStore
    Private _session As Session
    ''' <summary>
    ''' Hash of the record key's string form, set once by the constructor; GetHashCode,
    ''' HashCodeString and both comparison operators are built on it.
    ''' </summary>
    Private _storeHashID As Integer
    Private _recordKey As StoreRecordKey
    ''' <summary>
    ''' Entry ID of the store root folder; the key into the shared well-known folder tables, so
    ''' every store opened on the same root shares one table.
    ''' </summary>
    Private _rootFolderID As EntryID
#End Region

#Region "Shared Variables"
    Private Shared __networkErrorRetryCount As Integer = 5
    Private Shared __networkErrorRetryDelayMS As Integer = 500
    Public Shared ReadOnly UserSettings As SM.CustomSettings
#End Region

    ''' <summary>
    ''' Reads the retry count and delay from the "MapiStore" child settings, with defaults 5 and 500
    ''' ms. It then writes each value straight back, so the keys are present in the settings store
    ''' after the first run.
    ''' </summary>
    Shared Sub New()
        UserSettings = Utils.Utils.Settings.ChildSettings("MapiStore")
        __networkErrorRetryCount = UserSettings.GetValue(Of Integer)("NetworkErrorRetryCount", 5)
        UserSettings.SetValue("NetworkErrorRetryCount", __networkErrorRetryCount)

        __networkErrorRetryDelayMS = UserSettings.GetValue(Of Integer)("NetworkErrorRetryDelayMS", 500)
        UserSettings.SetValue("NetworkErrorRetryDelayMS", __networkErrorRetryDelayMS)
    End Sub

    Public ReadOnly Property ConnectedServerName As String
        Get
            Return _connectedServerName
        End Get
    End Property


    Public ReadOnly Property ConnectedServerInfo As ServerBindingInfo
        Get
            Return _connectedServerInfo
        End Get
    End Property

    Public ReadOnly Property IsModernAuth As Boolean
        Get
            Return _isModernAuth
        End Get
    End Property

    Public ReadOnly Property IsOffice365Store As Boolean
        Get
            Return _isOffice365Store
        End Get
    End Property

    ''' <summary>
    ''' Reports the last-use time tracked by the store interface wrapper, or Date.MinValue when no
    ''' store interface is held.
    ''' </summary>
    Public ReadOnly Property LastUseOfObject As Date
        Get
            If _store IsNot Nothing Then
                Return _store.LastUseOfInterface
            Else
                Return Date.MinValue
            End If
        End Get
    End Property

    ''' <summary>
    ''' Marks the store interface as just used; it dereferences _store without a check, so it needs
    ''' an opened store.
    ''' </summary>
    Public Sub UpdateObjectUse()
        _store.UpdateLastUseOfInterface()
    End Sub

    Private _connectedServerName As String
    Private _connectedServerInfo As ServerBindingInfo

    Private _isModernAuth As Boolean
    Private _isOffice365Store As Boolean

    ''' <summary>
    ''' Returns the cached autodiscover XML for an exchange server.  If it doesn't exist, returns Nothing.
    ''' </summary>
    ''' <returns>The autodiscover XML cache for this store as a string</returns>
    ''' <remarks></remarks>
    Public Function GetCachedAutodiscoverXml() As String
        Dim result As String = Nothing
        ' The profile service UID becomes uppercase hex without dashes (bytes 0A 1B 2C give
        ' "0A1B2C"), which is the prefix of the cached file name.
        Dim serviceUID As String = System.BitConverter.ToString(GetProfileServiceSection().OpenServiceGlobalSection().UID.ToByteArray()).Replace("-", "")
        Dim ServTag As String = GetProfileServiceSection().OpenServiceGlobalSection().AnsiProp(TagTypes.Strings.PR_SERVICE_TAG)

        ' Looks first for "<UID> - Autodiscover.xml" in the local application data folder, then
        ' for "AutoD.<service tag>.xml" in a subfolder named after the major version of the
        ' installed client. Nothing is returned when neither file exists.
        If IO.File.Exists(IO.Path.Combine(Environ("localappdata"), "Microsoft\Outlook", $"{serviceUID} - Autodiscover.xml")) Then
            result = IO.File.ReadAllText(IO.Path.Combine(Environ("localappdata"), "Microsoft\Outlook", $"{serviceUID} - Autodiscover.xml"))
        ElseIf IO.File.Exists(IO.Path.Combine(Environ("localappdata"), "Microsoft\Outlook", CStr(AutoDiscoverUtils.OutlookExe.Item2.Major), $"AutoD.{ServTag}.xml")) Then
            result = IO.File.ReadAllText(IO.Path.Combine(Environ("localappdata"), "Microsoft\Outlook", CStr(AutoDiscoverUtils.OutlookExe.Item2.Major), $"AutoD.{ServTag}.xml"))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Prefers the cached XML when IncludeCached is set; otherwise, or when no cache file exists,
    ''' it asks AutoDiscoverUtils live. Returns Nothing only when the profile uses modern auth but
    ''' no token is available, because no interactive sign-in is attempted here.
    ''' </summary>
    Public Function GetAutoDiscoverInfo(Optional IncludeCached As Boolean = True,
                                        Optional ResolveAlternativeMailboxes As Boolean = False) As AutoDiscoverUtils.AutoDiscoverInfo

        If IncludeCached Then
            'Look for a cached version of the autodiscover response xml and just use that...
            Dim res As String = GetCachedAutodiscoverXml()
            Dim smtp As String = ""
            ' Only v3 mailbox entry IDs carry an SMTP address; every other ID type passes an empty
            ' string to the XML parser.
            If TypeOf EntryID Is MailboxStoreEntryIDv3 Then
                smtp = EntryID.Converters.AsMailboxStoreEntryIDv3.SmtpAddress
            End If

            If Not String.IsNullOrEmpty(res) Then
                Return AutoDiscoverUtils.AutoDiscoverInfo.FromXML(res, smtp, Session.LogonCredentials, ModernAuthToken)
            End If
        End If

        ' With modern auth, the current token goes to the live lookup. Without it, the MAPI/HTTP
        ' argument is True only when the client supports MAPI/HTTP and it has not been disabled.
        If Session.Profile.IsDefaultStoreModernAuth Then
            If Not String.IsNullOrEmpty(ModernAuthToken) Then
                'Call the interactive version of GetAutoDiscoverInfo, and pass in the current auth token...
                Return AutoDiscoverUtils.GetAutoDiscoverInfo(MailboxOwnerEntryID.Converters.AsMailboxStoreEntryID.MailboxX500, ConnectedServerName, Session.LogonCredentials, True, ModernAuthToken, ResolveAlternativeMailboxes)
            Else
                'Interactive logon to get a token is not supported here.
            End If
        Else
            Return AutoDiscoverUtils.GetAutoDiscoverInfo(MailboxOwnerEntryID.Converters.AsMailboxStoreEntryID.MailboxX500, ConnectedServerName, Session.LogonCredentials, AutoDiscoverUtils.OutlookSupportsMapiHttp() AndAlso Not AutoDiscoverUtils.MapiHttpDisabled(), "", ResolveAlternativeMailboxes)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A single lock object shared by every Store, so token reads are serialized across all stores
    ''' of all sessions in the process.
    ''' </summary>
    Private Shared ReadOnly Property __modernAuthTokenLocker As New Object
    ''' <summary>
    ''' Returns the current modern auth token for this mapi profile, or empty string if ModernAuth is not enabled for the profile.
    ''' </summary>
    Public ReadOnly Property ModernAuthToken As String
        Get
            SyncLock __modernAuthTokenLocker
                Dim displayNameValue As PropValue = PropExplicit(Tags.PR_DISPLAY_NAME)
                ' The token comes from the session's modern auth handler, so all stores of one
                ' session return the same value.
                Return Session.ModernAuthHandler.CurrentAuthToken
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns the smtp address for this store
    ''' </summary>
    Public ReadOnly Property SmtpAddress As String
        Get
            Return _smtpAddress
        End Get
    End Property


    ''' <summary>
    ''' Returns true if this mailbox has been opened with admin privilege.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' There is a very complicated way that you can see if the current user can open the store as admin here:
    ''' 1) Find GetCurrentACE and DelegateACE for the current user.
    ''' 2) The CurrentBits will be the mailbox admin opening (hopefully)
    ''' 3) The DefaultBits should be Author or higher so you can do normal admin things.
    ''' </remarks>
    Public ReadOnly Property OpenedWithAdminPrivilege As Boolean

    ''' <summary>
    ''' Set by the constructor; it stays empty when no caller-supplied address exists and the entry
    ''' ID yields none containing an '@'.
    ''' </summary>
    Private _smtpAddress As String = ""

    ''' <summary>
    ''' Opens the store described by EntryID, which must be a store or short-term entry ID, and
    ''' initializes all cached state. Order matters: the store must be open and its properties
    ''' refreshed before the record key, root folder ID, hash and well-known IDs can be derived. The
    ''' Store is added to the session's connected list only after those steps succeed, so a failure
    ''' part way through leaves it unregistered.
    ''' </summary>
    Friend Sub New(parentSession As Session, EntryID As EntryID, flags As OpenMsgStoreFlags, ResourceFlags As PR_RESOURCE_FLAGS, Optional EnableServerBindingHook As Boolean = True, Optional storeSmtpAddress As String = Nothing)
        MyBase.New(True)
        If EntryID.EntryIDType <> EntryIDTypes.Store AndAlso Not EntryID.EntryIDType = EntryIDTypes.ShortTermEntryID Then
            Throw New MapiException($"Error:  EntryID provided does not represent a MAPI Store object. @.ctor(): {MethodBase.GetCurrentMethod.DeclaringType.FullName}->{MethodBase.GetCurrentMethod.Name}", Mapi_Error.MAPI_E_INVALID_ENTRYID)
        End If
        _session = parentSession
        SessionID = parentSession.SessionInstanceID
        _resourceFlags = ResourceFlags
        ' Personal store opens always add Temporary and NoMail to the caller's flags.
        If TypeOf EntryID Is PersonalStoreEntryID Then flags = flags Or OpenMsgStoreFlags.Temporary Or OpenMsgStoreFlags.NoMail
        _storeOpenFlags = flags
        ' A mailbox X500 containing "/guid=" after its first character marks an archive mailbox;
        ' StoreType then reports ArchiveStore whatever the provider GUID says.
        If TypeOf EntryID Is MailboxStoreEntryID AndAlso DirectCast(EntryID, MailboxStoreEntryID).MailboxX500.IndexOf("/guid=", StringComparison.OrdinalIgnoreCase) > 0 Then _isArchiveMailbox = True

        If Not String.IsNullOrEmpty(storeSmtpAddress) Then
            _smtpAddress = storeSmtpAddress
        ElseIf TypeOf EntryID Is MailboxStoreEntryIDv3 Then
            _smtpAddress = EntryID.Converters.AsMailboxStoreEntryIDv3.SmtpAddress
        ElseIf TypeOf EntryID Is MailboxStoreEntryIDv2 Then
            _smtpAddress = EntryID.Converters.AsMailboxStoreEntryIDv2.ServerShortName
            If Not _smtpAddress.Contains("@") Then _smtpAddress = ""
        ElseIf TypeOf EntryID Is PublicStoreEntryID Then
            _smtpAddress = EntryID.Converters.AsPublicStoreID.ServerShortName
            If Not _smtpAddress.Contains("@") Then _smtpAddress = ""
        ElseIf TypeOf EntryID Is PublicStoreEntryIDv2 Then
            _smtpAddress = EntryID.Converters.AsPublicStoreIDv2.ServerShortName
            If Not _smtpAddress.Contains("@") Then _smtpAddress = ""
        End If

        ' For modern-auth profiles the UseAdminPrivilege bit is cleared from mailbox entry IDs
        ' before the open, so admin privilege is never requested then. The change is made on the
        ' EntryID object the caller passed in.
        If Session.Profile.IsDefaultStoreModernAuth Then
            If TypeOf EntryID Is MailboxStoreEntryID Then
                If (DirectCast(EntryID, MailboxStoreEntryID).MDBOpenFlags And PR_PROFILE_OPEN_FLAGS.UseAdminPrivilege) = PR_PROFILE_OPEN_FLAGS.UseAdminPrivilege Then
                    DirectCast(EntryID, MailboxStoreEntryID).MDBOpenFlags = DirectCast(EntryID, MailboxStoreEntryID).MDBOpenFlags And Not PR_PROFILE_OPEN_FLAGS.UseAdminPrivilege
                End If
            End If
        End If

        Dim hr As HResult
        Dim props As PropValue() = Nothing
        Try
            ' The session lock is taken before the binding hook is enabled and released last in
            ' the outer Finally. This lets only one open at a time own the hook, and the hook is
            ' off again before another thread can take the lock.
            If EnableServerBindingHook Then
                Monitor.Enter(Session.ServerBindingHookLocker)
                Session.EnableServerBindingHook = True
            End If
            Try
                hr = _session.IMapiSession.OpenMsgStore(IntPtr.Zero, EntryID, Nothing, flags, _store)
                If hr.Success Then
                    ' The store's own PR_ENTRYID replaces the caller's ID, so the server-info
                    ' cache and later steps use the ID the provider reports. hr now holds this
                    ' GetProps result, so a failed read also ends in the throw further down.
                    hr = _store.GetProps(New Tags() {Tags.PR_ENTRYID}, 0, props)
                    If hr.Success Then EntryID = props(0).AsEntryID
                    ' Server info comes from the binding hook when it captured one, and is then
                    ' cached per entry ID. Otherwise it comes from that cache, and failing that
                    ' from the session's default server with an Unknown connection type.
                    If Session.CurrentServerInfo Is Nothing Then
                        If Session.StoreConnectedServerInfoCache.ContainsKey(EntryID) Then
                            _connectedServerInfo = Session.StoreConnectedServerInfoCache(EntryID)
                            _connectedServerName = _connectedServerInfo.Server.HostName
                        Else
                            _connectedServerName = parentSession.DefaultStoreConnectedServer
                            _connectedServerInfo = New ServerBindingInfo(New System.Net.IPHostEntry() With {.HostName = _connectedServerName}, MapiServerBindingHook.ConnectionType.Unknown)
                        End If
                    Else
                        _connectedServerName = Session.CurrentServerInfo.Server.HostName
                        _connectedServerInfo = Session.CurrentServerInfo
                        Session.StoreConnectedServerInfoCache(EntryID) = Session.CurrentServerInfo
                    End If
                    ' Office 365 detection is a suffix test on the connected host name, and
                    ' personal stores are never flagged. Example: "outlook.office365.com" matches,
                    ' "mail.example.org" does not.
                    _isOffice365Store = Not TypeOf EntryID Is PersonalStoreEntryID AndAlso If(_connectedServerName, "").EndsWith(".office365.com", StringComparison.OrdinalIgnoreCase)
                End If
                Try
                    If hr.Success Then
                        SetIMapiPropInterface(_store)
                        Try
                            ' A property refresh failure is ignored for public folder stores and
                            ' initialization continues. Every other store type disposes the store
                            ' interface and rethrows.
                            RefreshProps()
                        Catch ex As Exception
                            If Not IsPublicFolderStore Then
                                _store.Dispose()
                                Throw
                            End If
                        End Try
                        ' Opening with the Online flag fixes IsCachedMode at False, so its lazy
                        ' StoreOffline check never runs for this store.
                        If (flags And OpenMsgStoreFlags.Online) = OpenMsgStoreFlags.Online Then _isCachedMode = False
                        ' The record key drives identity: its string form is hashed into
                        ' _storeHashID, and GetProfileProviderSection matches profile providers
                        ' against it.
                        _recordKey = CType(BinaryProp(TagTypes.Binaries.PR_STORE_RECORD_KEY), StoreRecordKey)
                        ' The root folder is opened only to learn its entry ID, which becomes the
                        ' key into the shared well-known ID tables.
                        Using rootFolder As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Read)
                            _rootFolderID = rootFolder.EntryID
                        End Using
                        _storeHashID = _recordKey.ToString().GetHashCode()
                        ' The first Store opened on a given root builds a table with one Nothing
                        ' slot per enum value and calculates it. Later Stores on the same root
                        ' reuse the table instead of recalculating.
                        If Not _wellKnownIDsCalculated.Contains(_rootFolderID) Then
                            _wellKnownIDs(_rootFolderID) = New Dictionary(Of WellKnownFolderTypes, EntryID)
                            For Each folderType In [Enum].GetValues(GetType(WellKnownFolderTypes))
                                _wellKnownIDs(_rootFolderID)(folderType) = Nothing
                            Next
                            CalcWellKnownIDs(False)
                            _wellKnownIDsCalculated.Add(_rootFolderID)
                        End If
                        _session._connectedStores.Add(Me)
                        ' Only Exchange mailbox and public folder stores set the EMSMDB section
                        ' UID and the admin-privilege flag. For other store types EmsmdbSectionUID
                        ' is never set and stays Guid.Empty, which makes GetGAL return Nothing.
                        If StoreType = StoreType.ExchangeMailbox OrElse StoreType = StoreType.PublicFolder Then
                            EmsmdbSectionUID = PropExplicit(Tags.PR_EMSMDB_SECTION_UID)?.AsGuid
                            OpenedWithAdminPrivilege = (EntryID.Converters.AsPublicStoreID.MDBOpenFlags And PR_PROFILE_OPEN_FLAGS.UseAdminPrivilege) <> 0
                        End If
                        StoreOpenTime = Now
                        ' Modern auth is detected from the profile's default Exchange global
                        ' section: an auth type string ending in "_ADAL", in any case, sets
                        ' IsModernAuth.
                        Dim exchangeGlobalSection As RegistryProfile.ProfileExchangeGlobalSection = RegProfs.GetRegistryProfile(parentSession.ProfileName).GetDefaultExchangeGlobalProvider()
                        If exchangeGlobalSection IsNot Nothing AndAlso exchangeGlobalSection(Tags.PR_PROFILE_AUTH_TYPE).Exists AndAlso exchangeGlobalSection(RegistryProfile.PropID.PR_PROFILE_AUTH_TYPE).AsString.EndsWith("_ADAL", StringComparison.OrdinalIgnoreCase) Then _isModernAuth = True
                    Else
                        Throw hr(AddressOf _session.IMapiSession.GETLASTERROR, "")
                    End If
                Finally
                    ' The entry ID's native pointer is released whether or not the open succeeded.
                    EntryID.ReleasePtr()
                End Try
            Finally
                If EnableServerBindingHook Then Session.EnableServerBindingHook = False
            End Try
        Finally
            If EnableServerBindingHook Then Monitor.Exit(Session.ServerBindingHookLocker)
        End Try
    End Sub

    ''' <summary>
    ''' Set to the local time once the store has finished opening.
    ''' </summary>
    Public ReadOnly Property StoreOpenTime As Date

    Public ReadOnly Property EmsmdbSectionUID As Guid

    ''' <summary>
    ''' Two stores are equal when their record-key hashes match, so separate Store objects opened on
    ''' the same store compare equal.
    ''' </summary>
    Public Shared Operator =(a As Store, b As Store) As Boolean
        Return a.GetHashCode() = b.GetHashCode()
    End Operator

    Public Shared Operator <>(a As Store, b As Store) As Boolean
        Return Not a.GetHashCode() = b.GetHashCode()
    End Operator

    Public Overrides Function GetHashCode() As Integer
        Return _storeHashID
    End Function

    Private _hashCodeString As String

    Public ReadOnly Property HashCodeString() As String
        Get
            ' Eight uppercase hex digits of the hash, computed on first read: 255 gives "000000FF"
            ' and -1 gives "FFFFFFFF".
            If String.IsNullOrEmpty(_hashCodeString) Then _hashCodeString = _storeHashID.ToString("X8")
            Return _hashCodeString
        End Get
    End Property

    Public ReadOnly Property RecordKey As StoreRecordKey
        Get
            Return _recordKey
        End Get
    End Property

    ''' <summary>
    ''' Both arguments go straight to OpenFolderCache, with this store as the owner.
    ''' </summary>
    Public Function CreateFolderCacheInstance(maxActiveFolders As Integer, Optional disposeAfterSecondsOfNoUse As Integer = 60) As OpenFolderCache
        Return New OpenFolderCache(Me, maxActiveFolders, disposeAfterSecondsOfNoUse)
    End Function

    ''' <summary>
    ''' Shows a modal, single-selection address dialog with the given title and returns the first
    ''' chosen recipient. Returns Nothing when the dialog gives no recipients or the user cancels.
    ''' Any other failure throws with the address book's last error, and the GAL container from
    ''' GetGAL is disposed when the method ends.
    ''' </summary>
    Public Function GetRecipientFromBrowser(initialContainer As COM.IABContainer, Optional OwnerWindowHandle As IntPtr = Nothing, Optional DialogTitle As String = "Select a recipient...") As Recipient
        Dim recipients As List(Of Recipient) = Nothing
        Using gal As COM.IABContainer = GetGAL()
            Dim galProps As New MapiPropClass(gal, False, Session.SessionInstanceID)
            Dim adrParams As New ADRParam
            adrParams.Caption = CType(DialogTitle, APIString)
            Try
                adrParams.Flags = ADRParamFlags.Modal Or ADRParamFlags.AddressOne Or ADRParamFlags.SelectOnly Or ADRParamFlags.Resolve
                Using addrBook As COM.IAddrBook = Session.GetAddrBook(OpenAddressBookFlags.NoDialog, Nothing)
                    Dim hr As HResult = addrBook.Address(OwnerWindowHandle, adrParams, recipients)
                    If hr.Success Then
                        If recipients.Count <> 0 Then Return recipients.First
                    Else
                        If hr.MapiError = Mapi_Error.MAPI_E_USER_CANCEL Then Return Nothing
                        Throw hr(AddressOf addrBook.GETLASTERROR, "")
                    End If
                End Using
            Finally
            End Try
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the global address list through the store's EMSMDB section UID, so it works only for
    ''' stores that have one; Guid.Empty returns Nothing. The opened container is added to the
    ''' session's connected address containers. A failed GAL lookup returns Nothing, while a failed
    ''' OpenEntry throws.
    ''' </summary>
    Public Function GetGAL() As COM.IABContainer
        Dim galID As EntryID = Nothing
        Dim objType As PR_OBJECT_TYPE = Nothing
        Dim gal As COM.IABContainer = Nothing
        Dim sectionUID As Guid = EmsmdbSectionUID
        If sectionUID = Guid.Empty Then
            Return Nothing
        Else
            Using addrBook As COM.IAddrBook = Session.GetAddrBook(OpenAddressBookFlags.NoDialog, Nothing)
                Dim hr As HResult = Unmanaged.__.HrGetGALFromEmsmdbUID(Session.IMapiSession, addrBook, sectionUID, galID)
                If hr.Success Then
                    hr = addrBook.OpenEntry(galID, Nothing, AddrBookOpenEntryFlags.BestAccess, objType, gal)
                    If hr.Success Then
                        Session._connectedAddressContainers.Add(gal)
                        Return gal
                    End If
                    Throw hr(AddressOf addrBook.GETLASTERROR, "")
                End If
            End Using
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets a server-side timestamp by changing a folder and reading back
    ''' PR_LAST_MODIFICATION_TIME, so every read writes to the store and needs write access.
    ''' </summary>
    Public ReadOnly Property ServerTimeUTC As Date
        Get
            If StoreType = StoreType.PSTStore Then
                Using ipmSubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
                    ' In a personal store the modification time is written explicitly from the
                    ' local UTC clock and read back, so the value comes from this machine.
                    ipmSubtree.DateProp(TagTypes.Dates.PR_LAST_MODIFICATION_TIME) = Date.UtcNow
                    Return ipmSubtree.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                End Using
            ElseIf StoreType = StoreType.PublicFolder Then
                Using pfRoot As Folder = GetPublicFoldersRoot(StoreOpenEntryFlags.Write)
                    Dim commentText As String = pfRoot.TextProp(TagTypes.Strings.PR_COMMENT)
                    ' Toggles one trailing space on the comment so repeated calls never make it
                    ' longer: "Team" becomes "Team ", and "Team " becomes "Team".
                    If commentText.EndsWith(" ") Then commentText = commentText.Substring(0, commentText.Length - 1) Else commentText &= " "
                    pfRoot.StringProp(TagTypes.UniStrings.PR_COMMENT_W) = commentText
                    pfRoot.SaveChanges()
                    Return pfRoot.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                End Using
            Else
                Using ipmSubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
                    Dim commentText As String = ipmSubtree.TextProp(TagTypes.Strings.PR_COMMENT)
                    If commentText.EndsWith(" ") Then commentText = commentText.Substring(0, commentText.Length - 1) Else commentText &= " "
                    ipmSubtree.StringProp(TagTypes.UniStrings.PR_COMMENT_W) = commentText
                    ipmSubtree.SaveChanges()
                    Return ipmSubtree.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                End Using
            End If
        End Get
    End Property

    Public ReadOnly Property MailboxGuid As Guid
        Get
            ' Loaded lazily from PR_MAILBOX_GUID; while the stored value is Guid.Empty, it is
            ' fetched again on every read.
            If _mailboxGuid = Guid.Empty Then _mailboxGuid = Prop(Tags.PR_MAILBOX_GUID)?.AsGuid
            Return _mailboxGuid
        End Get
    End Property

    Private _mailboxGuid As Guid

    ''' <summary>
    ''' Missing display or owner names show as empty text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"MapiStore: DisplayName={DisplayName}; Mailbox Owner={MailboxOwnerName}"
    End Function

    ''' <summary>
    ''' Per-instance lock, so only one CreateFolderPath call runs at a time on a given Store.
    ''' </summary>
    Private ReadOnly CreateFolderLocker As New Object

    ''' <summary>
    ''' Normalizes the path to learn its root, using the IPM subtree when none is detected, then
    ''' calls the overload below. Casting to WellKnownRootFolderTypes keeps the meaning because the
    ''' root members carry the same numbers in both enums.
    ''' </summary>
    Public Function CreateFolderPath(path As String, PathDelimiter As String, PathContainsWellKnownTokens As Boolean) As Folder
        Dim rootType As WellKnownFolderTypes = WellKnownFolderTypes.Unknown
        path = NormalizePath(path, PathDelimiter, rootType)
        If rootType = WellKnownFolderTypes.Unknown Then rootType = WellKnownFolderTypes.IPMSubtree
        Return CreateFolderPath(path, PathDelimiter, PathContainsWellKnownTokens, CType(rootType, WellKnownRootFolderTypes))
    End Function

    ''' <summary>
    ''' Walks the path from the chosen root. Each existing child is opened for write, each missing
    ''' one is created as an IPF.Note folder, and the last folder reached is returned. Intermediate
    ''' folders are disposed as the walk moves down; the returned folder belongs to the caller.
    ''' </summary>
    Public Function CreateFolderPath(path As String, PathDelimiter As String, PathContainsWellKnownTokens As Boolean, PathRoot As WellKnownRootFolderTypes) As Folder
        SyncLock CreateFolderLocker
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentNullException("path")
            If String.IsNullOrEmpty(PathDelimiter) Then Throw New ArgumentNullException("PathDelimiter")
            Dim folderNames As New List(Of String)(SplitFolderPath(path, PathDelimiter))
            ' Reached when splitting leaves no names, for example a path made only of delimiters.
            If folderNames.Count = 0 Then Throw New InvalidCastException("Cannot parse the path into a list of folders.  The path parameter only contains delimiter values.")
            Dim currentFolder As Folder
            ' The public folders root is opened for write when possible and falls back to read on
            ' MAPI_E_NO_ACCESS. Any other root is opened read-only, since only its children are
            ' opened for write.
            If PathRoot = WellKnownRootFolderTypes.PublicFolders Then
                Try
                    currentFolder = WellKnonwFolder(WellKnownFolderTypes.PublicFolders, StoreOpenEntryFlags.Write)
                Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_NO_ACCESS
                    currentFolder = WellKnonwFolder(WellKnownFolderTypes.PublicFolders, StoreOpenEntryFlags.Read)
                End Try
            Else
                currentFolder = WellKnonwFolder(CType(PathRoot, WellKnownFolderTypes), StoreOpenEntryFlags.Read)
            End If
            Try
                ' Taken before the root token is removed. The loop compares segments with Is
                ' against this reference, so only the list's last element ends the walk.
                Dim lastName As String = folderNames.Last
                ' Each case drops a leading root token that matches the selected root, either bare
                ' ("{IPMSubtree}") or with a display name ("{IPMSubtree:Top}"). Under StoreRoot, a
                ' public folder token also switches the root to the public folders folder.
                ' VisibleRoot, and any value outside the enum, reaches Case Else and throws.
                Select Case PathRoot
                    Case WellKnownRootFolderTypes.StoreRoot
                        If folderNames.First.Equals("{StoreRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{Non_IPMSubtree}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{NonVisibleRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf Regex.IsMatch(folderNames.First, "{StoreRoot:|{Non_IPMSubtree:|{NonVisibleRoot:", RegexOptions.IgnoreCase Or RegexOptions.Compiled) Then
                            folderNames.RemoveAt(0)
                        ElseIf Regex.IsMatch(folderNames.First, "{PublicFolders:|{PFRoot:|{PublicFolderRoot:|{PublicFoldersRoot:", RegexOptions.IgnoreCase Or RegexOptions.Compiled) Then
                            folderNames.RemoveAt(0)
                            PathRoot = WellKnownRootFolderTypes.PublicFolders
                            currentFolder.Dispose()
                            Try
                                currentFolder = WellKnonwFolder(WellKnownFolderTypes.PublicFolders, StoreOpenEntryFlags.Write)
                            Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_NO_ACCESS
                                currentFolder = WellKnonwFolder(WellKnownFolderTypes.PublicFolders, StoreOpenEntryFlags.Read)
                            End Try
                        End If
                    Case WellKnownRootFolderTypes.IPMSubtree
                        If folderNames.First.Equals("{IPMSubtree}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{VisibleRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf Regex.IsMatch(folderNames.First, "{VisibleRoot:|{IPMSubtree:", RegexOptions.IgnoreCase Or RegexOptions.Compiled) Then
                            folderNames.RemoveAt(0)
                        End If
                    Case WellKnownRootFolderTypes.NON_IPMSubtree
                        If folderNames.First.Equals("{NonVisibleRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{Non_IPMSubtree}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf Regex.IsMatch(folderNames.First, "{NonVisibleRoot:|{Non_IPMSubtree:", RegexOptions.IgnoreCase Or RegexOptions.Compiled) Then
                            folderNames.RemoveAt(0)
                        End If
                    Case WellKnownRootFolderTypes.PublicFolders
                        If folderNames.First.Equals("{PublicFolderRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{PublicFoldersRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{PFRoot}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf folderNames.First.Equals("{PublicFolders}", StringComparison.OrdinalIgnoreCase) Then
                            folderNames.RemoveAt(0)
                        ElseIf Regex.IsMatch(folderNames.First, "{PublicFolders:|{PFRoot:|{PublicFolderRoot:|{PublicFoldersRoot:", RegexOptions.IgnoreCase Or RegexOptions.Compiled) Then
                            folderNames.RemoveAt(0)
                        End If
                    Case Else
                        Throw New InvalidCastException($"The PathRoot parameter '{PathRoot}' is not one of the root folder types: StoreRoot, IPMSubtree, Non-IPMSubtree, or PublicFoldersRoot.")
                End Select

                ' An empty list means the path named only the root, which is reopened for write
                ' from its well-known ID and returned.
                If folderNames.Count <> 0 Then
                    For Each folderName As String In folderNames
                        ' The folder's default property returns its children keyed by name;
                        ' lookups try the token form of the segment first, then its display name.
                        Dim childIDs As Dictionary(Of String, EntryID) = currentFolder(PathContainsWellKnownTokens)
                        Dim tokenName As String = folderName
                        Dim folderDisplayName As String = folderName
                        ' Segment forms: "{Inbox:Posteingang}" gives token "{Inbox}" and display
                        ' name "Posteingang"; "{Inbox:}" gives display name "Inbox"; "{Inbox}"
                        ' gives token "{Inbox}" and display name "Inbox". "{{Name}}" escapes the
                        ' braces and gives display name "{Name}", and anything else is used as-is
                        ' for both.
                        If folderName.StartsWith("{") AndAlso Not folderName.StartsWith("{{") AndAlso folderName.Contains(":") AndAlso folderName.EndsWith("}") Then
                            tokenName = folderName.Substring(0, folderName.IndexOf(":")) & "}"
                            folderDisplayName = folderName.Substring(folderName.IndexOf(":") + 1, folderName.Length - (folderName.IndexOf(":") + 2))
                            If String.IsNullOrEmpty(folderDisplayName) Then folderDisplayName = tokenName.Substring(1, tokenName.Length - 2)
                        ElseIf folderName.StartsWith("{") AndAlso Not folderName.StartsWith("{{") AndAlso folderName.EndsWith("}") Then
                            tokenName = folderName
                            folderDisplayName = folderName.Substring(1, folderName.Length - 2)
                        Else
                            tokenName = folderName
                            folderDisplayName = folderName
                            If folderName.StartsWith("{{") AndAlso folderName.EndsWith("}}") Then folderDisplayName = folderName.Substring(1, folderName.Length - 2)
                        End If

                        ' An existing child is opened for write. When it is the last segment it is
                        ' returned, and the Finally disposes the parent.
                        If childIDs.ContainsKey(tokenName) Then
                            Dim childFolder As Folder = currentFolder.ChildFolderFromID(childIDs(tokenName), ContainerOpenEntryFlags.Write)
                            If folderName Is lastName Then Return childFolder
                            currentFolder.Dispose()
                            currentFolder = childFolder
                        ElseIf childIDs.ContainsKey(folderDisplayName) Then
                            Dim childFolder As Folder = currentFolder.ChildFolderFromID(childIDs(folderDisplayName), ContainerOpenEntryFlags.Write)
                            If folderName Is lastName Then Return childFolder
                            currentFolder.Dispose()
                            currentFolder = childFolder
                        Else
                            ' Missing children are created as Unicode IPF.Note folders with
                            ' OpenIfExists, so a folder with that name created elsewhere after the
                            ' child map was read is opened instead of raising a collision.
                            Dim newFolder As Folder = currentFolder.NewFolder(folderDisplayName, CreateFolderFlags.Unicode Or CreateFolderFlags.OpenIfExists, "IPF.Note", Nothing, False)
                            If folderName Is lastName Then Return newFolder
                            currentFolder.Dispose()
                            currentFolder = newFolder
                        End If
                    Next
                Else
                    Return FolderFromID(GetWellknownFolderID(PathRoot), StoreOpenEntryFlags.Write)
                End If
            Finally
                ' Disposes whichever folder is current when the method leaves: the parent of a
                ' returned folder, or the folder reached when an error occurred.
                If currentFolder IsNot Nothing Then currentFolder.Dispose()
            End Try
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Instance ID of the owning session, copied in the constructor.
    ''' </summary>
    Public ReadOnly SessionID As Guid

    Private _wkNames As HashSet(Of String)

    ''' <summary>
    ''' Built on first read: every WellKnownFolderTypes name in bare and braced form, compared
    ''' without case, so "inbox" and "{INBOX}" are both members.
    ''' </summary>
    Public ReadOnly Property WellKnownFolderIDNames() As HashSet(Of String)
        Get
            If _wkNames IsNot Nothing Then Return _wkNames
            'One time setup of the HashSet
            _wkNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim names() As String = [Enum].GetNames(GetType(WellKnownFolderTypes))
            For Each name As String In names
                _wkNames.Add(name)
                _wkNames.Add($"{{{name}}}")
            Next
            Return _wkNames
        End Get
    End Property

    ''' <summary>
    ''' Wraps one ID in an array for AddFolderFavorites.
    ''' </summary>
    Public Function AddFolderFavorite(folderID As EntryID, Optional ByRef ex As Exception = Nothing) As Boolean
        Return AddFolderFavorites(New EntryID() {folderID}, ex)
    End Function

    ''' <summary>
    ''' Opens the favorites folder named by PR_IPM_FAVORITES_ENTRYID through IExchangeFavorites and
    ''' adds all the IDs in one call. Returns True on success. On failure it returns False and puts
    ''' the MAPI error, from the favorites object or from the store, into ex instead of throwing.
    ''' </summary>
    Public Function AddFolderFavorites(folderIDs As IEnumerable(Of EntryID), Optional ByRef ex As Exception = Nothing) As Boolean
        Dim hr As HResult
        Dim favorites As COM.IExchangeFavorites = Nothing
        Dim favoritesID As EntryID = EntryIDProp(TagTypes.EntryIDs.PR_IPM_FAVORITES_ENTRYID)
        hr = IMsgStore.OpenEntry(favoritesID, IID_IExchangeFavorites, StoreOpenEntryFlags.Write, 0, favorites)
        If hr.Success Then
            Using favorites
                hr = favorites.AddFavorites(folderIDs)
                If Not hr.Success Then
                    ex = hr(AddressOf favorites.GETLASTERROR, "")
                Else
                    Return True
                End If
            End Using
        Else
            ex = hr(AddressOf IMsgStore.GETLASTERROR, "")
        End If
        Return False
    End Function

    Public Function RemoveFolderFavorite(folderID As EntryID, Optional ByRef ex As Exception = Nothing) As Boolean
        Return RemoveFolderFavorites(New EntryID() {folderID}, ex)
    End Function

    ''' <summary>
    ''' Same flow and error rules as AddFolderFavorites, but removes the IDs from favorites.
    ''' </summary>
    Public Function RemoveFolderFavorites(folderIDs As IEnumerable(Of EntryID), Optional ByRef ex As Exception = Nothing) As Boolean
        Dim hr As HResult
        Dim favorites As COM.IExchangeFavorites = Nothing
        Dim favoritesID As EntryID = EntryIDProp(TagTypes.EntryIDs.PR_IPM_FAVORITES_ENTRYID)
        hr = IMsgStore.OpenEntry(favoritesID, IID_IExchangeFavorites, StoreOpenEntryFlags.Write, 0, favorites)
        If hr.Success Then
            Using favorites
                hr = favorites.RemoveFavorites(folderIDs)
                If Not hr.Success Then
                    ex = hr(AddressOf favorites.GETLASTERROR, "")
                Else
                    Return True
                End If
            End Using
        Else
            ex = hr(AddressOf IMsgStore.GETLASTERROR, "")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps each resolved well-known folder ID back to its type, skipping Unknown and any type
    ''' whose ID is Nothing.
    ''' </summary>
    Public Function GetWellKnownFolderIDs() As Dictionary(Of EntryID, WellKnownFolderTypes)
        Dim results As New Dictionary(Of EntryID, WellKnownFolderTypes)
        For Each type As WellKnownFolderTypes In [Enum].GetValues(GetType(WellKnownFolderTypes))
            If type = WellKnownFolderTypes.Unknown Then Continue For
            Dim id As ExchangeFolderEntryID = GetWellknownFolderID(type)
            If id IsNot Nothing Then results.Add(id, type)
        Next

        Return results
    End Function

    Public ReadOnly Property Session() As Session
        Get
            Return _session
        End Get
    End Property

    Public ReadOnly Property ResourceFlags() As PR_RESOURCE_FLAGS
        Get
            Return _resourceFlags
        End Get
    End Property

    Private _storeOpenFlags As OpenMsgStoreFlags

    Public ReadOnly Property StoreOpenFlags() As OpenMsgStoreFlags
        Get
            Return _storeOpenFlags
        End Get
    End Property

    Private Shared _notifications As New Dictionary(Of Integer, List(Of NOTIFICATION))

    Public Function BeginNotification(Message As Message, UseNotificationList As Boolean, Optional notifyOn As AdviseFlags = AdviseFlags.AllFlags) As AdviseSink
        Return BeginNotification(UseNotificationList, notifyOn, Message.EntryID)
    End Function

    Public Function BeginNotification(Folder As Folder, UseNotificationList As Boolean, Optional notifyOn As AdviseFlags = AdviseFlags.AllFlags) As AdviseSink
        Return BeginNotification(UseNotificationList, notifyOn, Folder.EntryID)
    End Function

    Public Function BeginSelfNotification(UseNotificationList As Boolean, Optional notifyOn As AdviseFlags = AdviseFlags.AllFlags) As AdviseSink
        Return BeginNotification(UseNotificationList, notifyOn, Nothing)
    End Function

    ''' <summary>
    ''' Registers sink with the store for the events in notifyOn; a Nothing ObjectToMonitor advises
    ''' on the whole store, otherwise only on that object. On success, PR_TEST_LINE_SPEED is
    ''' refreshed and the session's store list reloaded before the sink is returned. On failure
    ''' Nothing is returned without an exception. The ConnectionID filled in by Advise is what
    ''' EndNotification needs later.
    ''' </summary>
    Public Function BeginNotification(UseNotificationList As Boolean, Optional notifyOn As AdviseFlags = AdviseFlags.AllFlags, Optional ObjectToMonitor As EntryID = Nothing) As AdviseSink
        Dim sink As New AdviseSink(UseNotificationList)
        Dim cbentry As Integer = 0
        If ObjectToMonitor IsNot Nothing Then cbentry = ObjectToMonitor.Length
        If _store.Advise(ObjectToMonitor, notifyOn, sink, sink.ConnectionID).Success Then
            sink.UseNotificationList = UseNotificationList
            RefreshProps(New Tags() {Tags.PR_TEST_LINE_SPEED})
            Session.MessageStores.RefreshStores()
            Return sink
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unregisters using the connection ID saved in the sink; a failure returns False rather than
    ''' throwing.
    ''' </summary>
    Public Function EndNotification(sink As AdviseSink) As Boolean
        Return _store.Unadvise(sink.ConnectionID).Success
    End Function

    ''' <summary>
    ''' Only Modify, BestAccess, QuotaExemptRead and NoCache reach OpenEntry; other bits, such as
    ''' DontThrowIfResource, are stripped. On failure the method throws, unless DontThrowIfResource
    ''' was set, in which case it returns Nothing. Example: a bad ID with DontThrowIfResource
    ''' returns Nothing, and without it throws.
    ''' </summary>
    Public Function PropsFromID(objectID As EntryID, flags As StoreOpenEntryFlags) As MapiPropClass
        Dim newFlags As StoreOpenEntryFlags = flags And (StoreOpenEntryFlags.Modify Or
                                                         StoreOpenEntryFlags.BestAccess Or
                                                         StoreOpenEntryFlags.QuotaExemptRead Or
                                                         StoreOpenEntryFlags.NoCache)

        Dim mapiProp As COM.IMAPIProp = Nothing
        Dim hr As HResult = _store.OpenEntry(objectID, IID_IMAPIProp, newFlags, 0, mapiProp)
        If hr.Success Then
            Return New MapiPropClass(mapiProp, True, _session.SessionInstanceID)
        Else
            If (flags And StoreOpenEntryFlags.DontThrowIfResource) = 0 Then Throw hr(AddressOf _store.GETLASTERROR, "")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same flag masking and failure rule as PropsFromID; the opened message is wrapped by
    ''' Message.FromIMessage with this store as owner.
    ''' </summary>
    Public Function ItemFromID(itemID As EntryID, flags As StoreOpenEntryFlags) As Message
        Dim newFlags As StoreOpenEntryFlags = flags And (StoreOpenEntryFlags.Modify Or
                                                         StoreOpenEntryFlags.BestAccess Or
                                                         StoreOpenEntryFlags.QuotaExemptRead Or
                                                         StoreOpenEntryFlags.NoCache)

        Dim item As COM.IMessage = Nothing
        Dim hr As HResult = _store.OpenEntry(itemID, Nothing, newFlags, Nothing, item)
        If hr.Success Then
            Return Message.FromIMessage(item, Me, False)
        Else
            If (flags And StoreOpenEntryFlags.DontThrowIfResource) = 0 Then Throw hr(AddressOf _store.GETLASTERROR, "")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when FolderFromPath finds the folder; exceptions from the lookup are not caught
    ''' and propagate. The found folder is disposed at once, and a full garbage collection is forced
    ''' on every call.
    ''' </summary>
    Public Function CheckFolderExists(Path As String, Optional Delimiter As String = "\") As Boolean
        Dim testFolder As Folder = Nothing
        Try
            testFolder = FolderFromPath(Path, Delimiter, SessionOpenEntryFlags.Read)
            If Not testFolder Is Nothing Then
                Return True
            Else
                Return False
            End If
        Finally
            If testFolder IsNot Nothing Then testFolder.Dispose()
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Creates or opens each of the six default folders in turn through CreateWellKnownFolder;
    ''' folders whose ID is already known are only opened.
    ''' </summary>
    Public Sub CreateDefaultOutlookFolders()
        CreateWellKnownFolder(WellKnownFolderTypes.Calendar)
        CreateWellKnownFolder(WellKnownFolderTypes.Contacts)
        CreateWellKnownFolder(WellKnownFolderTypes.Drafts)
        CreateWellKnownFolder(WellKnownFolderTypes.Journal)
        CreateWellKnownFolder(WellKnownFolderTypes.StickyNotes)
        CreateWellKnownFolder(WellKnownFolderTypes.Tasks)
    End Sub

    ''' <summary>
    ''' Recalculates the well-known IDs first, so folders created or deleted since the last
    ''' calculation are seen. Only the six folders CreateDefaultOutlookFolders can make are
    ''' reported, plus Junk when TestJunkFolder is set. Example: with Tasks and Junk missing and
    ''' TestJunkFolder False, MissingFolders holds only Tasks and the result is True.
    ''' </summary>
    Public Function DefaultFoldersAreMissing(TestJunkFolder As Boolean, Optional ByRef MissingFolders As List(Of WellKnownFolderTypes) = Nothing) As Boolean
        CalcWellKnownIDs(True)
        MissingFolders = New List(Of WellKnownFolderTypes)
        For Each WellKnownID As KeyValuePair(Of WellKnownFolderTypes, EntryID) In _wellKnownIDs(_rootFolderID).Where(Function(__) __.Value Is Nothing)
            'https://docs.microsoft.com/en-us/openspecs/exchange_server_protocols/ms-oxostore/20d22a3a-b740-4b3e-84a7-31c28f3ab015 lists the wellknown folders.
            'Only the folders that can be created by CreateDefaultOutlookFolders are reported, plus the Junk folder if requested.
            Select Case WellKnownID.Key
                Case WellKnownFolderTypes.Calendar, WellKnownFolderTypes.Contacts, WellKnownFolderTypes.Drafts, WellKnownFolderTypes.Journal, WellKnownFolderTypes.StickyNotes, WellKnownFolderTypes.Tasks
                    MissingFolders.Add(WellKnownID.Key)
                Case WellKnownFolderTypes.Junk
                    If TestJunkFolder Then MissingFolders.Add(WellKnownFolderTypes.Junk)
            End Select
        Next

        Return MissingFolders.Count <> 0
    End Function

    ''' <summary>
    ''' Returns the EntryID of a folder when the folder source key is known. 
    ''' Does NOT test to see if the folderID EntryID is real.  
    ''' </summary>
    ''' <param name="folderSourceKey"></param>
    ''' <returns></returns>
    ''' <remarks>Opening an entry with a bogus ID returns the correct Resource error.</remarks>
    Public Function GetFolderEntryIDFromSourceKey(folderSourceKey As PR_SOURCE_KEY) As EntryID
        ' Passes the key's counter and database GUID to GetFolderEntryIDFromCounter.
        Return GetFolderEntryIDFromCounter(folderSourceKey.GlobalCounter, folderSourceKey.DatabaseGuid)
    End Function

    ''' <summary>
    ''' Returns the EntryID of the folder with the specified counter/dbguid
    ''' Does NOT test to see if the folderID EntryID is real.  
    ''' </summary>
    ''' <param name="folderGlobalCounter"></param>
    ''' <param name="dbGuid"></param>
    ''' <returns></returns>
    ''' <remarks>Opening an entry with a bogus ID returns the correct Resource error.</remarks>
    Public Function GetFolderEntryIDFromCounter(folderGlobalCounter As Long, dbGuid As Guid) As EntryID
        ' Uses the IPM subtree's ID as a template and replaces its source key. The result keeps
        ' this store's ID layout but points at the folder named by dbGuid and the counter.
        Dim EID As EntryID = GetWellknownFolderID(WellKnownFolderTypes.IPMSubtree)
        EID.AsSourceKey = New PR_SOURCE_KEY(dbGuid, folderGlobalCounter)
        Return EID
    End Function

    ''' <summary>
    ''' Returns a folder object if it exists or nothing otherwise.
    ''' </summary>
    ''' <param name="folderSourceKey"></param>
    ''' <param name="flags"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FolderFromID(folderSourceKey As PR_SOURCE_KEY, flags As StoreOpenEntryFlags) As Folder
        Return FolderFromID(folderSourceKey.GlobalCounter, folderSourceKey.DatabaseGuid, flags)
    End Function

    ''' <summary>
    ''' Returns a folder object if it exists or nothing otherwise.
    ''' </summary>
    ''' <param name="folderID"></param>
    ''' <param name="flags"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FolderFromID(folderID As Long, dbGuid As Guid, flags As StoreOpenEntryFlags) As Folder
        ' Builds the ID the same way as GetFolderEntryIDFromCounter, then opens it with
        ' FolderFromID, so a missing folder follows that method's NOT_FOUND rule.
        Dim EID As EntryID = GetWellknownFolderID(WellKnownFolderTypes.IPMSubtree)
        EID.AsSourceKey = New PR_SOURCE_KEY(dbGuid, folderID)
        Return FolderFromID(EID, flags)
    End Function

    ''' <summary>
    ''' Returns the specified WellKnownFolderType 
    ''' </summary>
    ''' <param name="wellKnownFolderType"></param>
    ''' <param name="flags"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WellKnownFolder(wellKnownFolderType As WellKnownFolderTypes, flags As StoreOpenEntryFlags) As Folder
        ' Unknown returns Nothing straight away; any other type has its cached ID opened by
        ' FolderFromID.
        If wellKnownFolderType = WellKnownFolderTypes.Unknown Then Return Nothing
        Return FolderFromID(GetWellknownFolderID(wellKnownFolderType), flags)
    End Function

    ''' <summary>
    ''' Hidden, obsolete alias that only forwards to WellKnownFolder; CreateFolderPath still calls
    ''' it.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    <Obsolete("Note that this method is a misspelling.  Please use the correctly spelled method: WellKnownFolder()")>
    Public Function WellKnonwFolder(wellKnownFolderType As WellKnownFolderTypes, flags As StoreOpenEntryFlags) As Folder
        Return WellKnownFolder(wellKnownFolderType, flags)
    End Function


    ''' <summary>
    ''' Opens a folder by entry ID with the flags masked as in PropsFromID. Nothing returns Nothing,
    ''' and EntryID.Null opens the store root. MAPI_E_NOT_FOUND throws unless DontThrowIfResource is
    ''' set, while every other error throws and names the failing ID. The new Folder is always given
    ''' Session.CurrentServerInfo.
    ''' </summary>
    Public Function FolderFromID(folderID As EntryID, flags As StoreOpenEntryFlags) As Folder
        If folderID Is Nothing Then Return Nothing
        Dim NewFlags As StoreOpenEntryFlags = flags And (StoreOpenEntryFlags.Modify Or
                                                         StoreOpenEntryFlags.BestAccess Or
                                                         StoreOpenEntryFlags.QuotaExemptRead Or
                                                         StoreOpenEntryFlags.NoCache)

        If folderID = EntryID.Null Then folderID = Nothing 'This returns the storeRoot folder.

        'Enable the ServerBindingHook for this scope...
        Dim UseServerBindingHook As Boolean = EnableServerBindingHookOnFolderOpen
        Try
            If UseServerBindingHook Then
                Monitor.Enter(Session.ServerBindingHookLocker)
                Session.EnableServerBindingHook = True
            End If
            Try
                'Open the folder...
                Dim newFolder As COM.IMAPIFolder = Nothing
                Dim hr As HResult = _store.OpenEntry(folderID, Nothing, NewFlags, Nothing, newFolder)
                If hr.Success Then
                    ' With the hook enabled, CurrentServerInfo is read here, before the hook is
                    ' switched off and the lock released.
                    Return New Folder(newFolder, NewFlags, Me, Session.CurrentServerInfo)
                ElseIf hr.MapiError = Mapi_Error.MAPI_E_NOT_FOUND Then
                    If (flags And StoreOpenEntryFlags.DontThrowIfResource) = 0 Then Throw hr(AddressOf _store.GETLASTERROR, "")
                Else
                    Throw hr(AddressOf _store.GETLASTERROR, $"Failing folder ID is: {folderID.ToString}")
                End If
            Finally
                If UseServerBindingHook Then Session.EnableServerBindingHook = False
            End Try
        Finally
            If UseServerBindingHook Then Monitor.Exit(Session.ServerBindingHookLocker)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Enabling this setting causes the FolderFromID(folderID As EntryID, flags As StoreOpenEntryFlags) 
    ''' method to capture any binding events that occur during the opening of a folder and associate
    ''' that with the folder itself.  Works Ok, as long as there are currently no other active connections
    ''' for that server/store combination. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EnableServerBindingHookOnFolderOpen As Boolean

    ''' <summary>
    ''' Splitting is done by TokenizedFolderPath.SplitPath; an empty delimiter is passed on
    ''' unchanged.
    ''' </summary>
    Public Shared Function SplitFolderPath(Path As String, Optional Delimiter As String = "") As String()
        Return TokenizedFolderPath.SplitPath(Path, Delimiter)
    End Function

#Region "Folder from Path Helper Functions"

    ''' <summary>
    ''' Path cache: tokenized path mapped to (folder ID, well-known flag, root flag, time cached).
    ''' Both caches are concurrent dictionaries, but they are also used under their own locks so
    ''' each check, revalidate and update sequence runs as one step.
    ''' </summary>
    Friend folderPathCache As New ConcurrentDictionary(Of TokenizedFolderPath, (EntryID, Boolean, Boolean, Date))
    Private ReadOnly folderPathCacheLocker As New Object
    ''' <summary>
    ''' Reverse cache: folder ID mapped to (tokenized path, time cached).
    ''' </summary>
    Friend hierarchyCache As New ConcurrentDictionary(Of EntryID, (TokenizedFolderPath, Date))
    Private ReadOnly hierarchyCacheLocker As New Object

    ''' <summary>
    ''' Looks up a folder's cached path. Root entries never expire; well-known ones expire after
    ''' HierarchyRootCacheExpirySeconds (default 3600) and all others after
    ''' HierarchyCacheExpirySeconds (default 30). An expired entry is checked by reopening the
    ''' folder: the same path refreshes the timestamp and returns True, while a changed path removes
    ''' the entry and returns False. An error while reopening falls out of the Try and also returns
    ''' False.
    ''' </summary>
    Friend Function checkHierarchyCache(folderID As EntryID, ByRef folderPath As TokenizedFolderPath) As Boolean
        Dim cachedPair As (TokenizedFolderPath, Date)
        Dim cacheTimeoutSeconds As Integer
        SyncLock hierarchyCacheLocker
            If hierarchyCache.TryGetValue(folderID, cachedPair) Then
                If cachedPair.Item1.IsRoot Then
                    'Root folders never expire...
                    cacheTimeoutSeconds = Integer.MaxValue
                ElseIf cachedPair.Item1.IsWellKnown Then
                    cacheTimeoutSeconds = Utils.Utils.Settings.GetValue(Of Integer)("HierarchyRootCacheExpirySeconds", 3600)
                Else
                    cacheTimeoutSeconds = Utils.Utils.Settings.GetValue(Of Integer)("HierarchyCacheExpirySeconds", 30)
                End If
                If Now.Subtract(cachedPair.Item2).TotalSeconds > cacheTimeoutSeconds Then
                    'Reopen the folder and see if the path is still the same.
                    'if the path is still the same then update the Cache and return success
                    'if the path is different, remove the cache entry and return false.
                    Try
                        Using cachedFolder As Folder = FolderFromID(folderID, StoreOpenEntryFlags.Read)
                            Dim currentPath As TokenizedFolderPath = cachedFolder.TokenizedFullPath(False, True)
                            If cachedPair.Item1 = currentPath Then
                                'Update the hierarchy cache...
                                hierarchyCache(folderID) = (currentPath, Now)
                                ' Callers receive Clone() of the cached path, not the cached
                                ' instance.
                                folderPath = currentPath.Clone()
                                Return True
                            End If
                            hierarchyCache.TryRemove(folderID, Nothing)
                            Return False
                        End Using
                    Catch ex As Exception

                    End Try
                Else
                    'Found a fresh cache entry.  Just return the result.
                    folderPath = cachedPair.Item1.Clone()
                    Return True
                End If
            Else
                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Expiry uses FolderFromPath.RootPathCacheExpirySeconds (default 3600) for well-known entries
    ''' and FolderFromPath.PathCacheExpirySeconds (default 30) for others. The check rebuilds the
    ''' folder's current path with the same normalization and tokenizing FolderFromPath uses, so
    ''' both sides are compared in one form. As in checkHierarchyCache, an error while reopening
    ''' returns False.
    ''' </summary>
    Friend Function checkPathCache(pathToCheck As TokenizedFolderPath, ByRef CachedEntryID As EntryID) As Boolean
        'The pathCache maps a fully qualified path to a tuple composed of the folder entryID, a flag for well known
        'folders, a flag for root folders and the time that it was put in the cache.  Folders can be moved, renamed
        'or replaced, so a stale cache entry is checked against the current path of the folder.
        SyncLock folderPathCacheLocker
            Try
                If folderPathCache.ContainsKey(pathToCheck) Then
                    Dim cacheEntry As (EntryID, Boolean, Boolean, Date) = folderPathCache(pathToCheck)
                    Dim cacheTimeOutSeconds As Integer
                    If cacheEntry.Item3 Then
                        'Root folders never expire...
                        cacheTimeOutSeconds = Integer.MaxValue
                    ElseIf cacheEntry.Item2 Then
                        cacheTimeOutSeconds = Utils.Utils.Settings.GetValue(Of Integer)("FolderFromPath.RootPathCacheExpirySeconds", 3600)
                    Else
                        cacheTimeOutSeconds = Utils.Utils.Settings.GetValue(Of Integer)("FolderFromPath.PathCacheExpirySeconds", 30)
                    End If

                    ' Example: a plain entry cached 45 seconds ago is past the 30-second default
                    ' and is checked against the folder; one cached 10 seconds ago is returned
                    ' directly.
                    If Now.Subtract(cacheEntry.Item4).TotalSeconds > cacheTimeOutSeconds Then
                        'Reopen the folder and see if the path is still the same.
                        'if the path is still the same then update the Cache and return success
                        'if the path is different, remove the cache entry and return false.
                        Try
                            Using cachedFolder As Folder = FolderFromID(cacheEntry.Item1, StoreOpenEntryFlags.Read)
                                ' The same ChrW(&HFFFE) character is used to join the current path
                                ' and to parse it back, so the split matches the join.
                                Dim currentPath As String = cachedFolder.Pathname(ChrW(&HFFFE))
                                Dim pathDelimiter As String = ChrW(&HFFFE)
                                Dim normalizedPath As TokenizedFolderPath = TokenizedFolderPath.FromString(NormalizePath(currentPath, pathDelimiter), pathDelimiter)
                                If pathToCheck = normalizedPath Then
                                    'Update the pathCache...
                                    folderPathCache(pathToCheck) = (cacheEntry.Item1, cacheEntry.Item2, cacheEntry.Item3, Date.Now)
                                    CachedEntryID = cacheEntry.Item1
                                    Return True
                                End If
                                folderPathCache.TryRemove(pathToCheck, Nothing)
                                Return False
                            End Using
                        Catch ex As Exception

                        End Try
                    Else
                        CachedEntryID = cacheEntry.Item1
                        Return True
                    End If
                Else
                    Return False
                End If
            Finally
                'Cleanup expired pathCache nodes...
                For Each expiredPair In folderPathCache.Where(Function(__) Now.Subtract(__.Value.Item4).TotalMinutes > 60).ToArray
                    If expiredPair.Value.Item3 Then
                        'Never remove root folders from the cache...
                    Else
                        folderPathCache.TryRemove(expiredPair.Key, Nothing)
                    End If
                Next
            End Try
        End SyncLock
    End Function

#End Region

    ''' <summary>
    ''' Normalizes and tokenizes the text path, then hands it to the overload that takes a
    ''' TokenizedFolderPath.
    ''' </summary>
    Public Function FolderFromPath(path As String, delimiter As String, flags As SessionOpenEntryFlags, Optional UsePathCache As Boolean = True) As Folder
        Return FolderFromPath(TokenizedFolderPath.FromString(NormalizePath(path, delimiter), delimiter), flags, UsePathCache)
    End Function

    ''' <summary>
    ''' Turns a user path into one that starts with a delimiter and an explicit root token, and
    ''' reports that root through RootFolderType. Leading whitespace and all leading delimiters are
    ''' removed first; four leading delimiters always throw, and three throw for Exchange mailbox
    ''' stores. Example with "\" in a mailbox: "\\Inbox\Sub" becomes "\{VisibleRoot}\Inbox\Sub" with
    ''' IPMSubtree. In a public folder store, "Sales" becomes "\{PublicFolderRoot}\Sales" with
    ''' PublicFolders.
    ''' </summary>
    Public Function NormalizePath(path As String, delimiter As String, Optional ByRef RootFolderType As WellKnownFolderTypes = WellKnownFolderTypes.Unknown) As String
        ' An empty delimiter falls back to TokenizedFolderPath.DefaultDelimiter.
        If String.IsNullOrEmpty(delimiter) Then delimiter = TokenizedFolderPath.DefaultDelimiter
        path = path.TrimStart()
        If path.Length >= 4 AndAlso path.Substring(0, 4) = String.Concat(Enumerable.Repeat(delimiter, 4)) Then Throw New ArgumentException("The folder path provided starts with too many delimiters.  Max supported is 3 (public folder path) or 2 (mailbox path)")
        If path.Length >= 3 AndAlso IsExchangeMailboxStore AndAlso path.Substring(0, 3) = String.Concat(Enumerable.Repeat(delimiter, 3)) Then Throw New ArgumentException("The folder path provded starts with too many delimiters.  Max suported is 2 for a mailbox path.")

        'Before doing anything else, Trim delimiter characters from the start of the Path if there are any...
        Dim DelimiterCount As Integer = 0
        If Not String.IsNullOrEmpty(path) Then
            Do While path.Length AndAlso path.Substring(0, delimiter.Count) = delimiter
                path = path.Substring(delimiter.Length)
                DelimiterCount += 1
            Loop
        End If

        ' Public folder stores: a path that already starts with a store root, public folder,
        ' non-IPM or IPM token keeps its text and only gains a leading delimiter. Bare paths go
        ' under {PublicFolderRoot}, and an empty path becomes {PublicFoldersRoot} on its own.
        If StoreType = StoreType.PublicFolder Then
            'Start the path with {StoreRoot} if the path does not start with a wellknownfolder
            If path.StartsWith("{StoreRoot}", StringComparison.OrdinalIgnoreCase) OrElse
         path.StartsWith("{StoreRoot:", StringComparison.OrdinalIgnoreCase) Then
                'Full path already provided
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.StoreRoot
            ElseIf Regex.IsMatch(path, "^(?:{PublicFolders?(?:Root)?[:}]|{VisibleRoot[:}]|All\s*Public\s*Folders)", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.PublicFolders
            ElseIf Regex.IsMatch(path, "^(?:{NonVisibleRoot[:}]|{NonIPMSubtree[:}]|Non_IPMSubtree)", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.NON_IPMSubtree
            ElseIf Regex.IsMatch(path, "^(?:{IPMSubtree[:}])", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.IPMSubtree
            Else
                If String.IsNullOrEmpty(path) Then
                    path = $"{delimiter}{{PublicFoldersRoot}}"
                    RootFolderType = WellKnownFolderTypes.PublicFolders
                Else
                    path = $"{delimiter}{{PublicFolderRoot}}{delimiter}{path}"
                    RootFolderType = WellKnownFolderTypes.PublicFolders
                End If
            End If
        ElseIf StoreType = StoreType.ExchangeMailbox OrElse StoreType = StoreType.Delegate Then
            'Start the path with {StoreRoot} if the path does not start with a wellknownfolder
            If path.StartsWith("{StoreRoot}", StringComparison.OrdinalIgnoreCase) OrElse
         path.StartsWith("{StoreRoot:", StringComparison.OrdinalIgnoreCase) Then
                'Full path already provided
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.StoreRoot
            ElseIf Regex.IsMatch(path, "^(?:{VisibleRoot[:}]|{IPMSubtree[:}])", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.IPMSubtree
            ElseIf Regex.IsMatch(path, "^(?:{NonVisibleRoot[:}]|{NonIPMSubtree[:}]|Non_IPMSubtree)", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.NON_IPMSubtree
            ElseIf Regex.IsMatch(path, "^(?:{IPMSubtree[:}])", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.IPMSubtree
            Else
                If String.IsNullOrEmpty(path) Then
                    ' Mailbox and delegate stores: with no path left, the result is {VisibleRoot}
                    ' alone; otherwise the path is placed under it.
                    path = $"{delimiter}{{VisibleRoot}}"
                    RootFolderType = WellKnownFolderTypes.IPMSubtree
                Else
                    path = $"{delimiter}{{VisibleRoot}}{delimiter}{path}"
                    RootFolderType = WellKnownFolderTypes.IPMSubtree
                End If
            End If
        ElseIf StoreType = StoreType.PSTStore Then
            'Start the path with {StoreRoot} if the path does not start with a wellknownfolder
            If path.StartsWith("{StoreRoot}", StringComparison.OrdinalIgnoreCase) OrElse
         path.StartsWith("{StoreRoot:", StringComparison.OrdinalIgnoreCase) Then
                'Full path already provided
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.StoreRoot
            ElseIf Regex.IsMatch(path, "^(?:{VisibleRoot[:}]|{IPMSubtree[:}])", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.IPMSubtree
            ElseIf Regex.IsMatch(path, "^(?:{NonVisibleRoot[:}]|{NonIPMSubtree[:}]|Non_IPMSubtree)", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.NON_IPMSubtree
            ElseIf Regex.IsMatch(path, "^(?:{IPMSubtree[:}])", RegexOptions.IgnoreCase) Then
                'Full path already provided...
                path = delimiter & path
                RootFolderType = WellKnownFolderTypes.IPMSubtree
            Else
                If String.IsNullOrEmpty(path) Then
                    ' Personal stores follow the same rules as mailboxes.
                    path = $"{delimiter}{{VisibleRoot}}"
                    RootFolderType = WellKnownFolderTypes.IPMSubtree
                Else
                    path = $"{delimiter}{{VisibleRoot}}{delimiter}{path}"
                    RootFolderType = WellKnownFolderTypes.IPMSubtree
                End If
            End If
        End If

        ' Store types other than public folder, mailbox, delegate and personal arrive here with
        ' only their leading delimiters removed, no root token added, and RootFolderType left as
        ' passed in.
        Return path
    End Function

#Region "Properties"
    ''' <summary>
    ''' Dispose on this Store releases this same interface.
    ''' </summary>
    Public ReadOnly Property IMsgStore As COM.IMsgStore
        Get
            Return _store
        End Get
    End Property

#Region "Common Mapi Store Object Props"

    ''' <summary>
    ''' Returns 0 when PR_ACCESS_LEVEL is absent; like the other simple getters below, a missing
    ''' property gives a zero-like default rather than an exception.
    ''' </summary>
    Public ReadOnly Property AccessLevel As Flags.PR_ACCESS_LEVEL
        Get
            If HasProp(Tags.PR_ACCESS_LEVEL, False) Then
                Return Int32Prop(TagTypes.Ints.PR_ACCESS_LEVEL)
            Else : Return CType(0, Flags.PR_ACCESS_LEVEL)
            End If
        End Get
    End Property
    Public ReadOnly Property AssociatedContentsCount As Integer
        Get
            If HasProp(Tags.PR_ASSOC_CONTENT_COUNT, False) Then
                Return Int32Prop(TagTypes.Ints.PR_ASSOC_CONTENT_COUNT)
            Else : Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property AssociatedMessageSize As Integer
        Get
            If HasProp(Tags.PR_ASSOC_MESSAGE_SIZE, False) Then
                Return Int32Prop(TagTypes.Ints.PR_ASSOC_MESSAGE_SIZE)
            Else : Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property AssociatedMessageSizeEx As Long
        Get
            If HasProp(Tags.PR_ASSOC_MESSAGE_SIZE_EXTENDED, False) Then
                Return Int64Prop(TagTypes.LargeInts.PR_ASSOC_MESSAGE_SIZE_EXTENDED)
            Else : Return 0
            End If
        End Get
    End Property
    Public Property CodePage As Integer
        Get
            If HasProp(Tags.PR_CODE_PAGE_ID, False) Then
                Return Int32Prop(TagTypes.Ints.PR_CODE_PAGE_ID)
            Else : Return 0
            End If
        End Get
        Set(value As Integer)
            Int32Prop(TagTypes.Ints.PR_CODE_PAGE_ID) = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns Nothing when the property ID is absent, because the function ends without
    ''' a Return.
    ''' </summary>
    Public Property Comment As String
        Get
            If HasPropID(Tags.PR_COMMENT) Then Return AnsiProp(TagTypes.Strings.PR_COMMENT)
        End Get
        Set(value As String)
            AnsiProp(TagTypes.Strings.PR_COMMENT) = value
        End Set
    End Property
    ''' <summary>
    ''' PST and cached-mode stores count items by walking the IPM subtree with ExpandedContentCount,
    ''' which opens folders. Online stores read PR_CONTENT_COUNT.
    ''' </summary>
    Public ReadOnly Property ContentCount As Integer
        Get
            'In a PST store or in cached mode the IPM_SUBTREE contents are counted from the local folders...
            If StoreType = StoreType.PSTStore OrElse IsCachedMode Then
                Using ipmSubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
                    Return ipmSubtree.ExpandedContentCount(True)
                End Using
            Else
                If HasProp(Tags.PR_CONTENT_COUNT, False) Then
                    Return Int32Prop(TagTypes.Ints.PR_CONTENT_COUNT)
                Else : Return 0
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property CreationTime As DateTime
        Get
            If HasProp(Tags.PR_CREATION_TIME, False) Then
                Return DateProp(TagTypes.Dates.PR_CREATION_TIME).Value
            Else : Return Date.MinValue
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the stored offset when one is available; see CurrentTime(Refresh).
    ''' </summary>
    Public ReadOnly Property CurrentTime As Date
        Get
            Return CurrentTime(False)
        End Get
    End Property

    ''' <summary>
    ''' Entry ID of the hidden time-check message, found or created on first use and kept across
    ''' calls.
    ''' </summary>
    Private _currentTimeMsgID As EntryID
    Private _currentTimeFolder As EntryID

    ''' <summary>
    ''' Estimates store time by writing a new subject to a hidden associated time-check message and
    ''' reading back its PR_LAST_MODIFICATION_TIME; timeOffset is saved as UtcNow minus that time.
    ''' The Static locals belong to each Store instance. Once an offset and a message ID exist and
    ''' Refresh is False, it returns DateTime.UtcNow.Add(timeOffset) without touching the store.
    ''' </summary>
    Public ReadOnly Property CurrentTime(Refresh As Boolean) As Date
        Get
            Static timeOffset As TimeSpan
            Static lastCheckTime As Date
            'If the time offset is already known, use it...
            If Not Refresh AndAlso lastCheckTime <> Date.MinValue AndAlso _currentTimeMsgID IsNot Nothing Then
                Return DateTime.UtcNow.Add(timeOffset)
            End If
            Dim span As TimeSpan
            ' The four-hour rule is reached only when Refresh was requested or no time message is
            ' known yet, because the fast path returns earlier. Example: a previous slow-path call
            ' at 08:00 and this one at 13:00 give 5 hours, so Refresh becomes True.
            If lastCheckTime = Date.MinValue Then
                lastCheckTime = Date.Now
            Else
                span = Date.Now.Subtract(lastCheckTime)
                If span.TotalHours > 4 Then Refresh = True
            End If
            lastCheckTime = Date.Now

            ' With no known message, public folder stores, personal stores and all others take
            ' separate paths. The Else at the bottom touches the known message and jumps back here
            ' if that fails.
            If _currentTimeMsgID Is Nothing Then
CreateTimeMessage:
                If IsPublicFolderStore Then
                    Try
                        Dim serverName = ConnectedServerName
                        ' Public folder settings live under MapiStore > PublicFolderStores >
                        ' <connected server>, with TimeFolder and TimeMessageID remembered from
                        ' earlier runs.
                        Dim PublicFolderStoresSettings As SM.CustomSettings = UserSettings.ChildSettings("PublicFolderStores")
                        Dim PfStore As SM.CustomSettings = PublicFolderStoresSettings.ChildSettings(serverName)

                        Dim TimeFolderPath = PfStore.GetValue(Of String)("TimeFolder", "{StoreRoot}\{NONIPM_Subtree}")
                        Dim TimeMsgID As String = PfStore.GetValue(Of String)("TimeMessageID", Nothing)
                        ' A remembered message ID is tried first; any error falls through to the
                        ' discovery loop below.
                        If Not String.IsNullOrEmpty(TimeMsgID) Then
                            'Touch the time check message...
                            Try
                                Using TimeMsg As Message = ItemFromID(TimeMsgID, StoreOpenEntryFlags.Write)
                                    _currentTimeMsgID = TimeMsg.EntryID
                                    ' A fresh GUID subject guarantees a real change, so
                                    ' SaveChanges moves the modification time forward.
                                    TimeMsg.Subject = Guid.NewGuid.ToString
                                    TimeMsg.SaveChanges()
                                    'Synchronize with server...
                                    Dim modificationTime As Date = TimeMsg.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                                    timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                                    Return modificationTime
                                End Using
                            Catch ex As Exception

                            End Try
                        End If

                        Do
                            ' Default folder: each subfolder of the non-IPM subtree is tried in
                            ' turn, and the first one where an associated message can be created
                            ' is used. Its path and the new message ID are saved to settings. If
                            ' none works, the loop exits and local UTC time is returned.
                            If TimeFolderPath = "{StoreRoot}\{NONIPM_Subtree}" Then
                                'This should work with all versions of exchange...
                                Using NIRoot As Folder = GetNonIPMSubTreeFolder(StoreOpenEntryFlags.Read)
                                    For Each pfRow As FolderRow In NIRoot.IterateSubfolders(False, {})
                                        Using FixedFolderTimeFolder As Folder = FolderFromID(pfRow.EntryID, StoreOpenEntryFlags.Write)
                                            Try
                                                Using TimeMsg As Message = FixedFolderTimeFolder.NewItem(CreateMessageFlags.Associated,
                                                                                                    0,
                                                                                                    "Ellerix.CurrentTime.Message",
                                                                                                    "Ellerix Time Check Message")
                                                    ' The working folder's display-name path is saved so
                                                    ' later runs can go straight to it.
                                                    PfStore.SetValue("TimeFolder", FixedFolderTimeFolder.FullPath("\", FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, False))
                                                    TimeMsg.Subject = Guid.NewGuid.ToString
                                                    TimeMsg.SaveChanges()
                                                    _currentTimeMsgID = TimeMsg.EntryID
                                                    PfStore.SetValue("TimeMessageID", _currentTimeMsgID.ToString)
                                                    'Synchronize with server...
                                                    Dim modificationTime As Date = TimeMsg.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                                                    timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                                                    Return modificationTime
                                                End Using
                                            Catch ex As Exception

                                            End Try
                                        End Using
                                    Next
                                End Using
                                Exit Do
                            End If
                            ' A configured folder is searched for an associated message of the
                            ' time-check class, which is created when absent. If creating or
                            ' touching it fails, TimeFolderPath switches to the default and the
                            ' loop restarts, so this branch runs at most once per entry into the
                            ' loop.
                            Using timeFolder As Folder = FolderFromPath(TimeFolderPath, "\", SessionOpenEntryFlags.Write)
                                _currentTimeMsgID = timeFolder.SearchAssociated("pr_message_class -has Ellerix.CurrentTime.Message", False, {Tags.PR_LAST_MODIFICATION_TIME}).FirstOrDefault()?.EntryID
                                If _currentTimeMsgID Is Nothing Then
                                    Try
                                        Using TimeMsg As Message = timeFolder.NewItem(CreateMessageFlags.Associated, 0, "Ellerix.CurrentTime.Message", "")
                                            TimeMsg.Subject = Guid.NewGuid.ToString
                                            TimeMsg.SaveChanges()
                                            _currentTimeMsgID = TimeMsg.EntryID
                                            PfStore.SetValue("TimeMessageID", _currentTimeMsgID.ToString)
                                            'Synchronize with server...
                                            Dim modificationTime As Date = TimeMsg.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                                            timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                                            Return modificationTime
                                        End Using
                                    Catch ex As Exception
                                        'If we can't create or write to the message or folder specified in settings, then
                                        'fall back to the NonIPM_Subtree to create it...
                                        TimeFolderPath = "{StoreRoot}\{NONIPM_Subtree}"
                                        Continue Do
                                    End Try
                                End If
                                Try
                                    Using TimeMessage As Message = timeFolder.ItemFromID(_currentTimeMsgID, ContainerOpenEntryFlags.Write)
                                        TimeMessage.Subject = Guid.NewGuid.ToString
                                        TimeMessage.SaveChanges()
                                        Dim StoreTime = TimeMessage.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME)(False)
                                        timeOffset = DateTime.UtcNow.Subtract(StoreTime)
                                        Return StoreTime
                                    End Using
                                Catch ex As Exception
                                    'Something wrong with the current ID - possibly deleted...
                                    'Fall back to the NonIPM_Subtree to create it...
                                    TimeFolderPath = "{StoreRoot}\{NONIPM_Subtree}"
                                    Continue Do
                                End Try
                            End Using
                        Loop
                        'This shouldn't happen, but just return the current date on the local machine...
                        Return DateTime.UtcNow
                    Catch ex As Exception
                        ' Any unexpected error is appended to UnhandledExceptions.txt in the
                        ' application directory, after which the property falls through to return
                        ' local UTC time.
                        IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt", $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: StoreClass{vbCrLf}{vbTab}{ex.Message}{vbCrLf}{vbCrLf}{vbCrLf}")
                    End Try
                ElseIf IsPstStore Then
                    ' Personal stores return the local clock through DateAndTime.Now, which is
                    ' local time rather than UTC.
                    Return DateAndTime.Now
                Else
                    ' Mailbox-type stores keep their settings under MapiStore > MailboxStores >
                    ' <connected server>. The time message itself is searched for in the IPM
                    ' subtree, found by its well-known ID.
                    Dim serverName = ConnectedServerName
                    Dim MailboxStoresSettings As SM.CustomSettings = UserSettings.ChildSettings("MailboxStores")
                    Dim MailboxStore As SM.CustomSettings = MailboxStoresSettings.ChildSettings(serverName)

                    Dim TimeFolderPath = MailboxStore.GetValue(Of String)("TimeFolder", "{IPM_Subtree}")
                    Dim TimeMsgID As String = MailboxStore.GetValue(Of String)("TimeMessageID", Nothing)
                    If Not String.IsNullOrEmpty(TimeMsgID) Then
                        'Touch the time check message...
                        Try
                            Using TimeMsg As Message = ItemFromID(TimeMsgID, StoreOpenEntryFlags.Write)
                                TimeMsg.Subject = Guid.NewGuid.ToString
                                TimeMsg.SaveChanges()
                                'Synchronize with server...
                                _currentTimeMsgID = TimeMsgID
                                Dim modificationTime As Date = TimeMsg.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                                timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                                Return modificationTime
                            End Using
                        Catch ex As Exception

                        End Try
                    End If

                    _currentTimeFolder = GetWellknownFolderID(WellKnownFolderTypes.IPMSubtree)
                    Try
                        Using timeFolder As Folder = FolderFromID(_currentTimeFolder, StoreOpenEntryFlags.Write)
                            _currentTimeMsgID = timeFolder.SearchAssociated("pr_message_class -has Ellerix.CurrentTime.Message", False, {Tags.PR_LAST_MODIFICATION_TIME}).FirstOrDefault()?.EntryID
                            ' If no time-check message exists yet, one is created and its ID saved
                            ' to settings; otherwise the existing one is touched. Any error
                            ' returns local UTC time.
                            If _currentTimeMsgID Is Nothing Then
                                Using TimeMsg As Message = timeFolder.NewItem(CreateMessageFlags.Associated, 0, "Ellerix.CurrentTime.Message", "")
                                    TimeMsg.Subject = Guid.NewGuid.ToString
                                    TimeMsg.SaveChanges()
                                    _currentTimeMsgID = TimeMsg.EntryID
                                    MailboxStore.SetValue("TimeMessageID", _currentTimeMsgID.ToString)
                                    'Synchronize with server...
                                    Dim modificationTime = TimeMsg.DateProp(TagTypes.Dates.PR_LAST_MODIFICATION_TIME)
                                    timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                                    Return modificationTime
                                End Using
                            Else
                                Using TimeMsg As Message = timeFolder.ItemFromID(_currentTimeMsgID, ContainerOpenEntryFlags.Write)
                                    TimeMsg.Subject = Guid.NewGuid.ToString
                                    TimeMsg.SaveChanges()
                                    'Synchronize with server...
                                    Dim modificationTime = TimeMsg.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME)(False)
                                    timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                                    Return modificationTime
                                End Using
                            End If
                        End Using
                    Catch ex As Exception
                        Return DateTime.UtcNow
                    End Try
                End If
            Else
                Try
                    ' Known message: it is touched again. If it was deleted or cannot be opened,
                    ' GoTo restarts discovery at CreateTimeMessage.
                    Using TimeMsg As Message = ItemFromID(_currentTimeMsgID, StoreOpenEntryFlags.Write)
                        'Touch the message to get a new modification time.  
                        TimeMsg.Subject = Guid.NewGuid.ToString
                        TimeMsg.SaveChanges()
                        'Synchronize with server...
                        Dim modificationTime = TimeMsg.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME)(False)
                        timeOffset = DateTime.UtcNow.Subtract(modificationTime)
                        Return modificationTime
                    End Using
                Catch ex As Exception
                    'This can happen if the message was manually deleted...
                    GoTo CreateTimeMessage
                End Try
            End If
            ' Reached when the public folder branch has logged an error.
            Return DateTime.UtcNow
        End Get
    End Property

    Public ReadOnly Property DeletedAssociatedMessageSizeEx As Long
        Get
            ' Returns 0 when absent, because the getter has no Else and the Long default is 0.
            If HasProp(Tags.PR_DELETED_ASSOC_MESSAGE_SIZE_EXTENDED, False) Then
                Return Int64Prop(TagTypes.LargeInts.PR_DELETED_ASSOC_MESSAGE_SIZE_EXTENDED)
            End If
        End Get
    End Property
    Public ReadOnly Property DeletedAssociatedMessageCount As Integer
        Get
            If HasProp(Tags.PR_DELETED_ASSOC_MSG_COUNT, False) Then
                Return Int32Prop(TagTypes.Ints.PR_DELETED_ASSOC_MSG_COUNT)
            Else : Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property DeletedMessageSizeEx As Long
        Get
            If HasProp(Tags.PR_DELETED_MESSAGE_SIZE_EXTENDED, False) Then
                Return Int64Prop(TagTypes.LargeInts.PR_DELETED_MESSAGE_SIZE_EXTENDED)
            Else : Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property DeletedMessageCount As Integer
        Get
            If HasProp(Tags.PR_DELETED_MSG_COUNT, False) Then
                Return Int32Prop(TagTypes.Ints.PR_DELETED_MSG_COUNT)
            Else : Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property DeletedNormalMessageSizeEx As Long
        Get
            If HasProp(Tags.PR_DELETED_NORMAL_MESSAGE_SIZE_EXTENDED, False) Then
                Return Int64Prop(TagTypes.LargeInts.PR_DELETED_NORMAL_MESSAGE_SIZE_EXTENDED)
            Else : Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter returns Nothing when absent; the setter writes the ANSI string property.
    ''' </summary>
    Public Property DisplayName As String
        Get
            If HasPropID(Tags.PR_DISPLAY_NAME) Then Return AnsiProp(TagTypes.Strings.PR_DISPLAY_NAME)
        End Get
        Set(value As String)
            AnsiProp(TagTypes.Strings.PR_DISPLAY_NAME) = value
        End Set
    End Property

    Public ReadOnly Property EmailAddress As String
        Get
            If HasPropID(Tags.PR_EMAIL_ADDRESS) Then Return AnsiProp(TagTypes.Strings.PR_EMAIL_ADDRESS)
        End Get
    End Property

    Public ReadOnly Property ExtendedRuleSizeLimit As Integer
        Get
            If HasProp(Tags.PR_EXTENDED_RULE_SIZE_LIMIT, False) Then
                Return Int32Prop(TagTypes.Ints.PR_EXTENDED_RULE_SIZE_LIMIT)
            Else : Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Accepts a WellKnownFolderTypes name with or without braces, in any case, so "{inbox}" and
    ''' "Inbox" both resolve; names that cannot be parsed return Nothing. Enum.TryParse also accepts
    ''' numeric text, so "11" resolves as Inbox (&amp;HB).
    ''' </summary>
    Public Function GetWellknownFolderID(type As String) As ExchangeFolderEntryID
        'Accepts the name of a WellKnownFolderTypes value, with or without braces.
        If type.StartsWith("{") AndAlso type.EndsWith("}") Then type = type.Substring(1, type.Length - 2)
        Dim value As WellKnownFolderTypes
        If [Enum].TryParse(type, True, value) Then
            Return GetWellknownFolderID(value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Shared by all Store instances: root folder ID mapped to a table holding every well-known
    ''' type's entry ID. Stores opened on the same root share one table, so a recalculation by one
    ''' Store is seen by the others.
    ''' </summary>
    Private Shared _wellKnownIDs As New Dictionary(Of EntryID, Dictionary(Of WellKnownFolderTypes, EntryID))
    ''' <summary>
    ''' Root folder IDs whose table has been calculated; the constructor and CalcWellKnownIDs check
    ''' it to avoid repeating the work.
    ''' </summary>
    Private Shared _wellKnownIDsCalculated As New HashSet(Of EntryID)
    ''' <summary>
    ''' Serializes CalcWellKnownIDs across all stores.
    ''' </summary>
    Private Shared ReadOnly _calcWellKnownLocker As New Object

    ''' <summary>
    ''' Fills the well-known table for this store's root. Sources are tried in priority order, each
    ''' only filling slots that are still Nothing: store properties, the non-IPM root, the IPM
    ''' subtree, then the inbox. Public folder stores stop after their three roots. Every ID found
    ''' is then opened for write, and IDs reporting MAPI_E_NOT_FOUND are cleared.
    ''' </summary>
    Private Sub CalcWellKnownIDs(Optional ReCalc As Boolean = False)
        SyncLock _calcWellKnownLocker
            Dim hr As HResult
            If Not ReCalc AndAlso _wellKnownIDsCalculated.Contains(_rootFolderID) Then Exit Sub
            ' Every slot is reset to Nothing first, so a recalculation keeps no ID that its
            ' sources no longer report.
            For Each wellKnownID In _wellKnownIDs(_rootFolderID).ToArray
                _wellKnownIDs(_rootFolderID)(wellKnownID.Key) = Nothing
            Next

            'Get the inbox from the receive folder settings of the store...
            If Not StoreType = StoreType.PublicFolder Then
                ' The receive folder for the "IPM" message class supplies the inbox ID, written
                ' straight into its slot. Public folder stores skip this step.
                hr = IMsgStore.GetReceiveFolder("IPM", 0,
                                                _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Inbox), Nothing)
            End If
            ' Passing EntryID.Null opens the store root, whose ID fills the StoreRoot slot.
            Using sroot As Folder = FolderFromID(EntryID.Null, StoreOpenEntryFlags.Read)
                _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StoreRoot) = sroot.EntryID
            End Using


            ' Public folder stores: PublicFolders comes from PR_IPM_PUBLIC_FOLDERS_ENTRYID,
            ' falling back to the IPM subtree ID. The Exit Sub below means the OpenEntry check and
            ' the VisibleRoot assignment at the end run only for the other store types.
            If StoreType = StoreType.PublicFolder Then
                'Fill in the public folder roots from the store properties...
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.PublicFolders) Is Nothing Then
                    Dim PF_Root As EntryID = PropExplicit(Tags.PR_IPM_PUBLIC_FOLDERS_ENTRYID)?.AsEntryID
                    If PF_Root IsNot Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.PublicFolders) = PF_Root
                    If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.PublicFolders) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.PublicFolders) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
                End If

                Dim IPMSubTreeID As EntryID = PropExplicit(Tags.PR_IPM_SUBTREE_ENTRYID)?.AsEntryID
                If IPMSubTreeID IsNot Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) = IPMSubTreeID

                Dim NonIPMSubTreeID As EntryID = PropExplicit(Tags.PR_NON_IPM_SUBTREE_ENTRYID)?.AsEntryID
                If NonIPMSubTreeID IsNot Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.NON_IPMSubtree) = NonIPMSubTreeID
                Exit Sub
            End If

            'PST and Mailbox Stores...
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_COMMON_VIEWS_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_WASTEBASKET_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) = EntryIDProp(TagTypes.EntryIDs.PR_FINDER_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_OUTBOX_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_SENTMAIL_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) = EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID)
            'Get some values from the Non_IpmSubtree...
            Using nisf As Folder = GetNonIPMSubTreeFolder(StoreOpenEntryFlags.Read)
                ' For non-public stores, GetNonIPMSubTreeFolder opens the store root and records
                ' its ID as NON_IPMSubtree, so this step reads the root folder's copies of the
                ' folder entry ID properties.
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_COMMON_VIEWS_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_WASTEBASKET_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_FINDER_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_OUTBOX_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_SENTMAIL_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) = nisf.EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID)
                ' The extended additional REN IDs are refreshed and parsed from their binary form.
                ' Each FolderID code listed sets the slot named in its Case from the first
                ' element's EntryID, and other codes are ignored. These assignments overwrite the
                ' slot instead of filling only empty ones.
                nisf.RefreshProps({Tags.PR_ADDITIONAL_REN_ENTRYIDS_EX})
                Dim bytes As Byte() = nisf.BinaryProp(TagTypes.Binaries.PR_ADDITIONAL_REN_ENTRYIDS_EX)
                If bytes IsNot Nothing Then
                    Using mstream As New IO.MemoryStream(bytes)
                        'Loop through the list of provided values from the server...
                        For Each ren In AdditionalrenIDsEx.FromStream(mstream)
                            Select Case ren.FolderID
                                Case &H8001
                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.RSSFeeds) = ren.Elements(0).EntryID
                                Case &H8006
                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.ConversationActionSettings) = ren.Elements(0).EntryID
                                Case &H8008
                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SuggestedContacts) = ren.Elements(0).EntryID
                                Case &H8007
                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.QuickStepSettings) = ren.Elements(0).EntryID
                                Case &H8004
                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.ToDoSearch) = ren.Elements(0).EntryID
                                Case &H8002
                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.TrackedMailProcessing) = ren.Elements(0).EntryID
                            End Select
                        Next
                    End Using
                End If

            End Using

            'Get properties from the Ipm_subtree
            Using IpmSubTree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Read)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_COMMON_VIEWS_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_WASTEBASKET_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_FINDER_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_OUTBOX_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_SENTMAIL_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID)
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) = IpmSubTree.EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID)
#Region "Retrieve RSSFeeds, QuickSteps, TrackedMail, Todos, and Suggested Contacts folders if possible."
                With _wellKnownIDs(_rootFolderID)
                    ' The property is parsed again only while one of these five slots is still
                    ' empty. ConversationActionSettings is not part of the test, so it is not
                    ' looked up here once the other five are set.
                    If .Item(WellKnownFolderTypes.TrackedMailProcessing) IsNot Nothing AndAlso
                        .Item(WellKnownFolderTypes.ToDoSearch) IsNot Nothing AndAlso
                        .Item(WellKnownFolderTypes.QuickStepSettings) IsNot Nothing AndAlso
                        .Item(WellKnownFolderTypes.RSSFeeds) IsNot Nothing AndAlso
                        .Item(WellKnownFolderTypes.SuggestedContacts) IsNot Nothing Then
                        'All have been found already.
                    Else
                        IpmSubTree.RefreshProps({Tags.PR_ADDITIONAL_REN_ENTRYIDS_EX})
                        Dim bytes As Byte() = IpmSubTree.BinaryProp(TagTypes.Binaries.PR_ADDITIONAL_REN_ENTRYIDS_EX)
                        If bytes IsNot Nothing Then
                            Using mstream As New IO.MemoryStream(bytes)
                                'Loop through the list of provided values from the server...
                                For Each ren In AdditionalrenIDsEx.FromStream(mstream)
                                    Select Case ren.FolderID
                                        Case &H8001
                                            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.RSSFeeds) = ren.Elements(0).EntryID
                                        Case &H8006
                                            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.ConversationActionSettings) = ren.Elements(0).EntryID
                                        Case &H8008
                                            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SuggestedContacts) = ren.Elements(0).EntryID
                                        Case &H8007
                                            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.QuickStepSettings) = ren.Elements(0).EntryID
                                        Case &H8004
                                            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.ToDoSearch) = ren.Elements(0).EntryID
                                        Case &H8002
                                            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.TrackedMailProcessing) = ren.Elements(0).EntryID
                                    End Select
                                Next
                            End Using
                        End If
                    End If
                End With
#End Region
            End Using
            ' The inbox pass and the additional REN IDs run for non-public stores only. Any error
            ' in them is logged to UnhandledExceptions.txt, and the verification below still runs.
            If Not StoreType = StoreType.PublicFolder Then
                Try
                    'Get properties from the inbox folder...
                    Using inbox As Folder = FolderFromID(_wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Inbox), StoreOpenEntryFlags.Read)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Calendar) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.CommonViews) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_COMMON_VIEWS_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Contacts) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.DeletedItems) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_WASTEBASKET_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Drafts) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Finder) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_FINDER_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Journal) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Outbox) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_OUTBOX_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SentItems) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_SENTMAIL_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.StickyNotes) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID)
                        If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) Is Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Tasks) = inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID)
#Region "Retrieve RSSFeeds, QuickSteps, TrackedMail, Todos, and Suggested Contacts folders from the inbox if possible."
                        With _wellKnownIDs(_rootFolderID)
                            If .Item(WellKnownFolderTypes.TrackedMailProcessing) IsNot Nothing AndAlso
                                .Item(WellKnownFolderTypes.ToDoSearch) IsNot Nothing AndAlso
                                .Item(WellKnownFolderTypes.QuickStepSettings) IsNot Nothing AndAlso
                                .Item(WellKnownFolderTypes.RSSFeeds) IsNot Nothing AndAlso
                                .Item(WellKnownFolderTypes.SuggestedContacts) IsNot Nothing Then
                                'All have been found already.
                            Else
                                inbox.RefreshProps({Tags.PR_ADDITIONAL_REN_ENTRYIDS_EX})
                                Dim bytes As Byte() = inbox.BinaryProp(TagTypes.Binaries.PR_ADDITIONAL_REN_ENTRYIDS_EX)
                                If bytes IsNot Nothing Then
                                    Using mstream As New IO.MemoryStream(bytes)
                                        'Loop through the list of provided values from the server...
                                        For Each ren In AdditionalrenIDsEx.FromStream(mstream)
                                            Select Case ren.FolderID
                                                Case &H8001
                                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.RSSFeeds) = ren.Elements(0).EntryID
                                                Case &H8006
                                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.ConversationActionSettings) = ren.Elements(0).EntryID
                                                Case &H8008
                                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SuggestedContacts) = ren.Elements(0).EntryID
                                                Case &H8007
                                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.QuickStepSettings) = ren.Elements(0).EntryID
                                                Case &H8004
                                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.ToDoSearch) = ren.Elements(0).EntryID
                                                Case &H8002
                                                    _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.TrackedMailProcessing) = ren.Elements(0).EntryID
                                            End Select
                                        Next
                                    End Using
                                End If
                            End If
                        End With
#End Region

                        ' PR_ADDITIONAL_REN_ENTRYIDS positions map as 0 sync conflicts, 1 sync
                        ' issues, 2 local failures, 3 server failures and 4 junk. Example: a
                        ' three-element array fills the first three and leaves Junk empty. In the
                        ' first test, a nonzero Length counts as True.
                        Dim addEntryIDs As EntryID() = AdditionalEntryIDs
                        If addEntryIDs IsNot Nothing AndAlso addEntryIDs.Length Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SyncIssuesConflicts) = addEntryIDs(0)
                        If addEntryIDs IsNot Nothing AndAlso addEntryIDs.Length > 1 Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SyncIssues) = addEntryIDs(1)
                        If addEntryIDs IsNot Nothing AndAlso addEntryIDs.Length > 2 Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SyncIssuesLocalFailures) = addEntryIDs(2)
                        If addEntryIDs IsNot Nothing AndAlso addEntryIDs.Length > 3 Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.SyncIssuesServerFailures) = addEntryIDs(3)
                        If addEntryIDs IsNot Nothing AndAlso addEntryIDs.Length > 4 Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.Junk) = addEntryIDs(4)
                    End Using

                Catch ex As Exception
                    IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt", $"{Date.Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: Store.CalcWellKnownIDs{vbCrLf}{vbTab}{ex.ToString}{vbCrLf}{vbCrLf}{vbCrLf}")
                End Try
            End If
            'Verify the remaining folderIDs by trying to use OpenEntry on them...
            For Each WellKnownID As KeyValuePair(Of WellKnownFolderTypes, EntryID) In _wellKnownIDs(_rootFolderID).Where(Function(__) __.Value IsNot Nothing).ToArray
                Dim testFolder As COM.IMAPIFolder
                hr = _store.OpenEntry(WellKnownID.Value, Nothing, StoreOpenEntryFlags.Write, Nothing, testFolder)
                If hr.Success Then
                    testFolder.Dispose()
                ElseIf hr.MapiError = Mapi_Error.MAPI_E_NOT_FOUND Then
                    _wellKnownIDs(_rootFolderID)(WellKnownID.Key) = Nothing
                End If
            Next

            If StoreType = StoreType.PublicFolder Then
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.PublicFolders) IsNot Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.VisibleRoot) = _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.PublicFolders)
            Else
                ' For the store types that reach this point, VisibleRoot becomes an alias of the
                ' IPM subtree ID.
                If _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree) IsNot Nothing Then _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.VisibleRoot) = _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.IPMSubtree)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Wrapper function for the internal wellKnownIDs calls...  Gets the folderEntryID for the specified root folder type. 
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWellknownFolderID(type As WellKnownRootFolderTypes) As EntryID
        ' The cast keeps its meaning because each WellKnownRootFolderTypes member has the same
        ' number as the WellKnownFolderTypes member of the same name.
        Return GetWellknownFolderID(CType(type, WellKnownFolderTypes))
    End Function


    ''' <summary>
    ''' Wrapper function for the internal wellKnownIDs calls...  Returns a copy of the calculated folderEntryID for the wellKnownFolderType. 
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWellknownFolderID(type As WellKnownFolderTypes) As EntryID
        ' Reads this root's table and returns an EntryID built by EntryID.FromBytes from the
        ' stored ID's bytes. The constructor gives every enum value a slot, so any type can be
        ' asked for; an unresolved type holds Nothing.
        Return EntryID.FromBytes(CType(_wellKnownIDs(_rootFolderID)(type), Byte()))
    End Function

    Public Function IsWellKnownFolderID(databaseGuid As Guid, globalCounter As Long) As WellKnownFolderTypes
        Return IsWellKnownFolderID(New PR_SOURCE_KEY(databaseGuid, globalCounter))
    End Function

    ''' <summary>
    ''' Compares the key with each well-known folder's source key in a fixed order and returns the
    ''' first match; no match, or an error, gives Unknown. The order settles ties: in a public
    ''' folder store whose PublicFolders slot fell back to the IPM subtree ID, the IPM subtree test
    ''' comes first, so IPMSubtree is returned. VisibleRoot is not tested.
    ''' </summary>
    Public Function IsWellKnownFolderID(key As PR_SOURCE_KEY) As WellKnownFolderTypes
        Try
            If GetWellknownFolderID(WellKnownFolderTypes.Calendar)?.AsSourceKey = key Then Return WellKnownFolderTypes.Calendar
            If GetWellknownFolderID(WellKnownFolderTypes.CommonViews)?.AsSourceKey = key Then Return WellKnownFolderTypes.CommonViews
            If GetWellknownFolderID(WellKnownFolderTypes.Contacts)?.AsSourceKey = key Then Return WellKnownFolderTypes.Contacts
            If GetWellknownFolderID(WellKnownFolderTypes.DeletedItems)?.AsSourceKey = key Then Return WellKnownFolderTypes.DeletedItems
            If GetWellknownFolderID(WellKnownFolderTypes.Drafts)?.AsSourceKey = key Then Return WellKnownFolderTypes.Drafts
            If GetWellknownFolderID(WellKnownFolderTypes.Finder)?.AsSourceKey = key Then Return WellKnownFolderTypes.Finder
            If GetWellknownFolderID(WellKnownFolderTypes.Inbox)?.AsSourceKey = key Then Return WellKnownFolderTypes.Inbox
            If GetWellknownFolderID(WellKnownFolderTypes.IPMSubtree)?.AsSourceKey = key Then Return WellKnownFolderTypes.IPMSubtree
            If GetWellknownFolderID(WellKnownFolderTypes.Journal)?.AsSourceKey = key Then Return WellKnownFolderTypes.Journal
            If GetWellknownFolderID(WellKnownFolderTypes.Junk)?.AsSourceKey = key Then Return WellKnownFolderTypes.Junk
            If GetWellknownFolderID(WellKnownFolderTypes.PublicFolders)?.AsSourceKey = key Then Return WellKnownFolderTypes.PublicFolders
            If GetWellknownFolderID(WellKnownFolderTypes.SyncIssues)?.AsSourceKey = key Then Return WellKnownFolderTypes.SyncIssues
            If GetWellknownFolderID(WellKnownFolderTypes.SyncIssuesConflicts)?.AsSourceKey = key Then Return WellKnownFolderTypes.SyncIssuesConflicts
            If GetWellknownFolderID(WellKnownFolderTypes.SyncIssuesLocalFailures)?.AsSourceKey = key Then Return WellKnownFolderTypes.SyncIssuesLocalFailures
            If GetWellknownFolderID(WellKnownFolderTypes.SyncIssuesServerFailures)?.AsSourceKey = key Then Return WellKnownFolderTypes.SyncIssuesServerFailures
            If GetWellknownFolderID(WellKnownFolderTypes.NON_IPMSubtree)?.AsSourceKey = key Then Return WellKnownFolderTypes.NON_IPMSubtree
            If GetWellknownFolderID(WellKnownFolderTypes.Outbox)?.AsSourceKey = key Then Return WellKnownFolderTypes.Outbox
            If GetWellknownFolderID(WellKnownFolderTypes.SentItems)?.AsSourceKey = key Then Return WellKnownFolderTypes.SentItems
            If GetWellknownFolderID(WellKnownFolderTypes.StickyNotes)?.AsSourceKey = key Then Return WellKnownFolderTypes.StickyNotes
            If GetWellknownFolderID(WellKnownFolderTypes.StoreRoot)?.AsSourceKey = key Then Return WellKnownFolderTypes.StoreRoot
            If GetWellknownFolderID(WellKnownFolderTypes.Tasks)?.AsSourceKey = key Then Return WellKnownFolderTypes.Tasks
            If GetWellknownFolderID(WellKnownFolderTypes.RSSFeeds)?.AsSourceKey = key Then Return WellKnownFolderTypes.RSSFeeds
            If GetWellknownFolderID(WellKnownFolderTypes.ConversationActionSettings)?.AsSourceKey = key Then Return WellKnownFolderTypes.ConversationActionSettings
            If GetWellknownFolderID(WellKnownFolderTypes.QuickStepSettings)?.AsSourceKey = key Then Return WellKnownFolderTypes.QuickStepSettings
            If GetWellknownFolderID(WellKnownFolderTypes.SuggestedContacts)?.AsSourceKey = key Then Return WellKnownFolderTypes.SuggestedContacts
            If GetWellknownFolderID(WellKnownFolderTypes.ToDoSearch)?.AsSourceKey = key Then Return WellKnownFolderTypes.ToDoSearch
            If GetWellknownFolderID(WellKnownFolderTypes.TrackedMailProcessing)?.AsSourceKey = key Then Return WellKnownFolderTypes.TrackedMailProcessing
            Return WellKnownFolderTypes.Unknown
        Catch ex As Exception

        End Try
        Return WellKnownFolderTypes.Unknown
    End Function

    ''' <summary>
    ''' Folder-format entry IDs are matched by source key through the overload above. Other formats
    ''' are compared with Session.CompareIDs against each type in the same order, and any exception
    ''' gives Unknown.
    ''' </summary>
    Public Function IsWellKnownFolderID(folderID As EntryID) As WellKnownFolderTypes
        Try
            If folderID.Converters.AsFolderEntryID IsNot Nothing Then Return IsWellKnownFolderID(folderID.Converters.AsFolderEntryID.AsSourceKey)
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Calendar)) Then Return WellKnownFolderTypes.Calendar
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.CommonViews)) Then Return WellKnownFolderTypes.CommonViews
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Contacts)) Then Return WellKnownFolderTypes.Contacts
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.DeletedItems)) Then Return WellKnownFolderTypes.DeletedItems
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Drafts)) Then Return WellKnownFolderTypes.Drafts
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Finder)) Then Return WellKnownFolderTypes.Finder
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Inbox)) Then Return WellKnownFolderTypes.Inbox
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.IPMSubtree)) Then Return WellKnownFolderTypes.IPMSubtree
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Journal)) Then Return WellKnownFolderTypes.Journal
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Junk)) Then Return WellKnownFolderTypes.Junk
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.SyncIssues)) Then Return WellKnownFolderTypes.SyncIssues
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.SyncIssuesConflicts)) Then Return WellKnownFolderTypes.SyncIssuesConflicts
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.SyncIssuesLocalFailures)) Then Return WellKnownFolderTypes.SyncIssuesLocalFailures
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.SyncIssuesServerFailures)) Then Return WellKnownFolderTypes.SyncIssuesServerFailures
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.NON_IPMSubtree)) Then Return WellKnownFolderTypes.NON_IPMSubtree
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Outbox)) Then Return WellKnownFolderTypes.Outbox
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.SentItems)) Then Return WellKnownFolderTypes.SentItems
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.StickyNotes)) Then Return WellKnownFolderTypes.StickyNotes
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.StoreRoot)) Then Return WellKnownFolderTypes.StoreRoot
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.Tasks)) Then Return WellKnownFolderTypes.Tasks
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.RSSFeeds)) Then Return WellKnownFolderTypes.RSSFeeds
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.ConversationActionSettings)) Then Return WellKnownFolderTypes.ConversationActionSettings
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.QuickStepSettings)) Then Return WellKnownFolderTypes.QuickStepSettings
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.SuggestedContacts)) Then Return WellKnownFolderTypes.SuggestedContacts
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.ToDoSearch)) Then Return WellKnownFolderTypes.ToDoSearch
            If Session.CompareIDs(folderID, GetWellknownFolderID(WellKnownFolderTypes.TrackedMailProcessing)) Then Return WellKnownFolderTypes.TrackedMailProcessing
            Return WellKnownFolderTypes.Unknown
        Catch ex As Exception

        End Try
        Return WellKnownFolderTypes.Unknown
    End Function

    ''' <summary>
    ''' When the type's ID is already known, returns that folder opened for write. Otherwise it
    ''' creates the folder under the IPM subtree with its standard name and container class. The new
    ''' ID is written into the matching PR_IPM_*_ENTRYID on the IPM subtree, the store root and the
    ''' inbox, and into the table. Types without a Case return Nothing. The Finally recalculates the
    ''' table on every exit, including the collision returns.
    ''' </summary>
    Public Function CreateWellKnownFolder(wellKnownType As WellKnownFolderTypes) As Folder
        If _wellKnownIDs(_rootFolderID)(wellKnownType) IsNot Nothing Then Return FolderFromID(_wellKnownIDs(_rootFolderID)(wellKnownType), StoreOpenEntryFlags.Write)
        Dim sf As Folder = Nothing
        Using ipm As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
            Try
                Select Case wellKnownType
                    Case WellKnownFolderTypes.Calendar
                        Try
                            sf = ipm.NewFolder("Calendar", 0, "IPF.Appointment", Nothing, False)
                        Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_COLLISION
                            ' MAPI_E_COLLISION means a folder with that name already exists; the
                            ' cached ID is opened instead, which gives Nothing if that slot is
                            ' still empty.
                            Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Calendar), StoreOpenEntryFlags.Write)
                        End Try
                        ipm.EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID) = sf.EntryID
                        ipm.SaveChanges()
                        Using sroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                            sroot.EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID) = sf.EntryID
                            sroot.SaveChanges()
                        End Using
                        Using inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                            inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_APPOINTMENT_ENTRYID) = sf.EntryID
                            inbox.SaveChanges()
                        End Using
                        _wellKnownIDs(_rootFolderID)(wellKnownType) = sf.EntryID
                    Case WellKnownFolderTypes.Contacts
                        Try
                            sf = ipm.NewFolder("Contacts", 0, "IPF.Contact", Nothing, False)
                        Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_COLLISION
                            Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Contacts), StoreOpenEntryFlags.Write)
                        End Try
                        Using sroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                            sroot.EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID) = sf.EntryID
                            sroot.SaveChanges()
                        End Using
                        ipm.EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID) = sf.EntryID
                        ipm.SaveChanges()
                        Using inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                            inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_CONTACT_ENTRYID) = sf.EntryID
                            inbox.SaveChanges()
                        End Using
                        _wellKnownIDs(_rootFolderID)(wellKnownType) = sf.EntryID
                    Case WellKnownFolderTypes.Drafts
                        Try
                            sf = ipm.NewFolder("Drafts", 0, "IPF.Note", Nothing, False)
                        Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_COLLISION
                            Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Drafts), StoreOpenEntryFlags.Write)
                        End Try

                        Using sroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                            sroot.EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID) = sf.EntryID
                            sroot.SaveChanges()
                        End Using
                        ipm.EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID) = sf.EntryID
                        ipm.SaveChanges()
                        Using inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                            inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_DRAFTS_ENTRYID) = sf.EntryID
                            inbox.SaveChanges()
                        End Using
                        _wellKnownIDs(_rootFolderID)(wellKnownType) = sf.EntryID
                    Case WellKnownFolderTypes.Journal
                        Try
                            sf = ipm.NewFolder("Journal", 0, "IPF.Journal", Nothing, False)
                        Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_COLLISION
                            Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Journal), StoreOpenEntryFlags.Write)
                        End Try
                        Using sroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                            sroot.EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID) = sf.EntryID
                            sroot.SaveChanges()
                        End Using
                        ipm.EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID) = sf.EntryID
                        ipm.SaveChanges()
                        Using inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                            inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_JOURNAL_ENTRYID) = sf.EntryID
                            inbox.SaveChanges()
                        End Using
                        _wellKnownIDs(_rootFolderID)(wellKnownType) = sf.EntryID
                    Case WellKnownFolderTypes.StickyNotes
                        Try
                            sf = ipm.NewFolder("Notes", 0, "IPF.StickyNote", Nothing, False)
                        Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_COLLISION
                            Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.StickyNotes), StoreOpenEntryFlags.Write)
                        End Try
                        Using sroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                            sroot.EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID) = sf.EntryID
                            sroot.SaveChanges()
                        End Using
                        ipm.EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID) = sf.EntryID
                        ipm.SaveChanges()
                        Using inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                            inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_NOTE_ENTRYID) = sf.EntryID
                            inbox.SaveChanges()
                        End Using
                        _wellKnownIDs(_rootFolderID)(wellKnownType) = sf.EntryID
                    Case WellKnownFolderTypes.Tasks
                        Try
                            sf = ipm.NewFolder("Tasks", 0, "IPF.Task", Nothing, False)
                        Catch ex As MapiException When ex.Error = Mapi_Error.MAPI_E_COLLISION
                            Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Tasks), StoreOpenEntryFlags.Write)
                        End Try
                        Using sroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                            sroot.EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID) = sf.EntryID
                            sroot.SaveChanges()
                        End Using
                        ipm.EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID) = sf.EntryID
                        ipm.SaveChanges()
                        Using inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                            inbox.EntryIDProp(TagTypes.EntryIDs.PR_IPM_TASK_ENTRYID) = sf.EntryID
                            inbox.SaveChanges()
                        End Using

                        _wellKnownIDs(_rootFolderID)(wellKnownType) = sf.EntryID
                End Select
            Finally
                CalcWellKnownIDs(True)
            End Try
        End Using
        Return sf
    End Function


    ''' <summary>
    ''' Each getter in this group opens the type's ID from the shared table through FolderFromID
    ''' with the given flags, Write by default; the caller owns the returned folder.
    ''' </summary>
    Public Function GetFinderFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Finder), Flags)
    End Function

    Public Function GetInboxFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Inbox), Flags)
    End Function

    Public Function GetOutboxFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Outbox), Flags)
    End Function

    Public Function GetSentItemsFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.SentItems), Flags)
    End Function

    Public Function GetCalendarFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Calendar), Flags)
    End Function

    Public Function GetContactsFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Contacts), Flags)
    End Function

    Public Function GetDraftsFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Drafts), Flags)
    End Function

    Public Function GetJunkEmailFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        ' Junk is read straight from index 4 of AdditionalEntryIDs, not from the table; fewer than
        ' five entries returns Nothing.
        Dim ids As EntryID() = AdditionalEntryIDs
        If ids IsNot Nothing AndAlso ids.Length > 4 Then
            Return FolderFromID(ids(4), Flags)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetJournalFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Journal), Flags)
    End Function

    Public Function GetTasksFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.Tasks), Flags)
    End Function

    Public Function GetStickyNotesFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.StickyNotes), Flags)
    End Function

    Public Function GetCommonViewsFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        Return FolderFromID(GetWellknownFolderID(WellKnownFolderTypes.CommonViews), Flags)
    End Function

    'Retrieve the root folder of the store.
    Public Function GetStoreRootFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Read) As Folder
        ' EntryID.Null makes FolderFromID open the store root.
        Return FolderFromID(EntryID.Null, Flags)
    End Function

    Public Function GetNonIPMSubTreeFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        ' Public folder stores read PR_NON_IPM_SUBTREE_ENTRYID, refreshing once if the cached
        ' value is Nothing, and return Nothing if it still cannot be found. Other stores open the
        ' store root instead and record its ID as NON_IPMSubtree in the shared table.
        If StoreType = StoreType.PublicFolder Then
            If HasProp(Tags.PR_NON_IPM_SUBTREE_ENTRYID, False) Then
                Dim eid As EntryID = EntryIDProp(TagTypes.EntryIDs.PR_NON_IPM_SUBTREE_ENTRYID)
                If eid Is Nothing Then
                    RefreshProps({Tags.PR_NON_IPM_SUBTREE_ENTRYID})
                    eid = EntryIDProp(TagTypes.EntryIDs.PR_NON_IPM_SUBTREE_ENTRYID)
                End If
                If eid IsNot Nothing Then Return FolderFromID(eid, Flags)
            End If
        Else
            Dim result As Folder = FolderFromID(EntryID.Null, Flags)
            _wellKnownIDs(_rootFolderID)(WellKnownFolderTypes.NON_IPMSubtree) = result.EntryID
            Return result
        End If
        Return Nothing
    End Function

    Public Function GetIPMSubtreeFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        ' Returns Nothing unless PR_IPM_SUBTREE_ENTRYID is present; a cached Nothing value
        ' triggers one refresh of that property before giving up.
        If HasProp(Tags.PR_IPM_SUBTREE_ENTRYID, False) Then
            Dim eid As EntryID = EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
            If eid Is Nothing Then
                RefreshProps({Tags.PR_IPM_SUBTREE_ENTRYID})
                eid = EntryIDProp(TagTypes.EntryIDs.PR_IPM_SUBTREE_ENTRYID)
            End If
            If eid IsNot Nothing Then Return FolderFromID(eid, Flags)
        End If
        Return Nothing
    End Function

    'Retrieve the public folders root folder by first reading the entry id...
    Public Function GetPublicFoldersRoot(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        ' Same rule as GetIPMSubtreeFolder, applied to PR_IPM_PUBLIC_FOLDERS_ENTRYID.
        If HasProp(Tags.PR_IPM_PUBLIC_FOLDERS_ENTRYID, False) Then
            Dim eid As EntryID = EntryIDProp(TagTypes.EntryIDs.PR_IPM_PUBLIC_FOLDERS_ENTRYID)
            If eid Is Nothing Then
                RefreshProps({Tags.PR_IPM_PUBLIC_FOLDERS_ENTRYID})
                eid = EntryIDProp(TagTypes.EntryIDs.PR_IPM_PUBLIC_FOLDERS_ENTRYID)
            End If
            If eid IsNot Nothing Then Return FolderFromID(eid, Flags)
        End If
        Return Nothing
    End Function

    'Retrieve a MAPI IPM_WASTEBASKET folder by first reading the entry id...
    Public Function GetDeletedItemsFolder(Optional Flags As StoreOpenEntryFlags = StoreOpenEntryFlags.Write) As Folder
        ' No refresh here: only the cached PR_IPM_WASTEBASKET_ENTRYID is used.
        If HasProp(Tags.PR_IPM_WASTEBASKET_ENTRYID, False) Then
            Return FolderFromID(EntryIDProp(TagTypes.EntryIDs.PR_IPM_WASTEBASKET_ENTRYID), Flags)
        End If
        'Otherwise return nothing - the property doesn't exist.
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans every provider of every profile service and returns the first whose PR_RECORD_KEY
    ''' equals this store's record key, or Nothing when none match.
    ''' </summary>
    Public Function GetProfileProviderSection() As Provider
        For Each profileService As Service In Session.ProfileServices
            For Each prov As Provider In profileService.Providers
                If prov.HasProp(Tags.PR_RECORD_KEY, False) Then
                    Dim mdbGuid As StoreRecordKey = CType(prov.BinaryProp(TagTypes.Binaries.PR_RECORD_KEY), StoreRecordKey)
                    If mdbGuid = RecordKey Then
                        Return prov
                    End If
                End If
            Next
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Same scan as GetProfileProviderSection, but returns the service that holds the matching
    ''' provider.
    ''' </summary>
    Public Function GetProfileServiceSection() As Service
        For Each profileService As Service In Session.ProfileServices
            For Each prov As Provider In profileService.Providers
                If prov.HasProp(Tags.PR_RECORD_KEY, False) Then
                    Dim mdbGuid As StoreRecordKey = CType(prov.BinaryProp(TagTypes.Binaries.PR_RECORD_KEY), StoreRecordKey)
                    If mdbGuid = RecordKey Then
                        Return profileService
                    End If
                End If
            Next
        Next
        Return Nothing
    End Function

    Private _isCachedMode As Boolean?

    Public ReadOnly Property IsCachedMode As Boolean
        Get
            ' Computed once: Exchange mailbox and delegate stores use StoreOffline, all other
            ' types are False. The constructor has already set False for stores opened Online.
            If _isCachedMode Is Nothing Then
                _isCachedMode = False
                If StoreType = StoreType.ExchangeMailbox OrElse StoreType = StoreType.Delegate Then
                    _isCachedMode = StoreOffline
                End If
            End If
            Return _isCachedMode
        End Get
    End Property

    ''' <summary>
    ''' Gets and Sets the array of additional entryIds from the IPM_ROOT of the mailbox. 
    ''' These are the Sync Issues folders and the Junk folder.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AdditionalEntryIDs As EntryID()
        Get
            ' The getter returns the array from the first of store root, IPM subtree and inbox
            ' that has PR_ADDITIONAL_REN_ENTRYIDS, turning each byte array into an EntryID. It
            ' returns Nothing when none of them has it.
            Using stroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Read)
                If stroot.HasProp(Tags.PR_ADDITIONAL_REN_ENTRYIDS, False) Then
                    Dim eids As Byte()() = stroot.BinaryArrayProp(TagTypes.MV_Binary.PR_ADDITIONAL_REN_ENTRYIDS)
                    Dim eidList As New List(Of EntryID)
                    For Each item As Byte() In eids
                        eidList.Add(item)
                    Next
                    Return eidList.ToArray
                End If
            End Using

            Using IPMsubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Read)
                If IPMsubtree.HasProp(Tags.PR_ADDITIONAL_REN_ENTRYIDS, False) Then
                    Dim eids As Byte()() = IPMsubtree.BinaryArrayProp(TagTypes.MV_Binary.PR_ADDITIONAL_REN_ENTRYIDS)
                    Dim eidList As New List(Of EntryID)
                    For Each item As Byte() In eids
                        eidList.Add(item)
                    Next
                    Return eidList.ToArray
                End If
            End Using

            Using Inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Read)
                If Inbox.HasProp(Tags.PR_ADDITIONAL_REN_ENTRYIDS, False) Then
                    Dim eids As Byte()() = Inbox.BinaryArrayProp(TagTypes.MV_Binary.PR_ADDITIONAL_REN_ENTRYIDS)
                    Dim eidList As New List(Of EntryID)
                    For Each item As Byte() In eids
                        eidList.Add(item)
                    Next
                    Return eidList.ToArray
                End If
            End Using

            Return Nothing
        End Get
        Set(value As EntryID())
            ' The setter writes the array, in the same folder order, to each of the three folders
            ' that already has the property; folders without it are left unchanged.
            Using stroot As Folder = GetStoreRootFolder(StoreOpenEntryFlags.Write)
                If stroot.HasProp(Tags.PR_ADDITIONAL_REN_ENTRYIDS, False) Then
                    Dim eids As New List(Of Byte())
                    For Each eid As EntryID In value
                        eids.Add(eid.ToArray)
                    Next
                    stroot.BinaryArrayProp(TagTypes.MV_Binary.PR_ADDITIONAL_REN_ENTRYIDS) = eids.ToArray
                End If
            End Using

            Using IPMsubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
                If IPMsubtree.HasProp(Tags.PR_ADDITIONAL_REN_ENTRYIDS, False) Then
                    Dim eids As New List(Of Byte())
                    For Each eid As EntryID In value
                        eids.Add(eid.ToArray)
                    Next
                    IPMsubtree.BinaryArrayProp(TagTypes.MV_Binary.PR_ADDITIONAL_REN_ENTRYIDS) = eids.ToArray
                End If
            End Using

            Using Inbox As Folder = GetInboxFolder(StoreOpenEntryFlags.Write)
                If Inbox.HasProp(Tags.PR_ADDITIONAL_REN_ENTRYIDS, False) Then
                    Dim eids As New List(Of Byte())
                    For Each eid As EntryID In value
                        eids.Add(eid.ToArray)
                    Next
                    Inbox.BinaryArrayProp(TagTypes.MV_Binary.PR_ADDITIONAL_REN_ENTRYIDS) = eids.ToArray
                End If
            End Using
        End Set
    End Property

    Public ReadOnly Property LastLogon As DateTime
        Get
            If HasProp(Tags.PR_LAST_LOGON_TIME, False) Then
                Return DateProp(TagTypes.Dates.PR_LAST_LOGON_TIME).Value
            Else : Return Date.MinValue
            End If
        End Get
    End Property

    Public ReadOnly Property LocaleID As Integer
        Get
            If HasProp(Tags.PR_LOCALE_ID, False) Then
                Return Int32Prop(TagTypes.Ints.PR_LOCALE_ID)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shared cache keyed by EMSMDB section UID, so stores opened through the same profile section
    ''' reuse one organization GUID.
    ''' </summary>
    Private Shared _orgIDs As New Dictionary(Of Guid, Guid)
    Private _orgID As Guid

    ''' <summary>
    ''' Resolves the organization GUID from the mailbox X500 DN, whose first segment decides the
    ''' route. "/o=First Org/ou=..." gives "/o=First Org", which is looked up in the GAL. A segment
    ''' starting with "/o=ExchangeLabs", in any case, goes through the session identity's address
    ''' book entry instead. The GUID and organization name go into both shared caches, and failures
    ''' throw rather than returning Guid.Empty.
    ''' </summary>
    Public ReadOnly Property OrgID As Guid
        Get
            'If the UID is in the _orgIDs then return it from the table.
            If _orgIDs.ContainsKey(EmsmdbSectionUID) Then _orgID = _orgIDs(EmsmdbSectionUID)
            If _orgID <> Guid.Empty Then Return _orgID

            Dim globalSection As ProfileSection = ServiceGlobalSection

            'Here, we check for an Office365 Account by checking the organization part of the store DN
            Dim OrgDN = EntryID.Converters.AsMailboxStoreEntryID.MailboxX500

            If Not String.IsNullOrEmpty(OrgDN) AndAlso OrgDN.Length > 1 Then
                ' The search starts at index 2, past the leading slash, so the cut ends just
                ' before the second '/'.
                Dim OrgExchangeShortCode As String = OrgDN.Substring(0, OrgDN.IndexOf("/"c, 2))
                If OrgExchangeShortCode.StartsWith("/o=exchangelabs", StringComparison.OrdinalIgnoreCase) Then
                    Dim u As EntryID = Session.QueryIdentity()
                    If u IsNot Nothing Then
                        Using ab As COM.IAddrBook = Session.GetAddrBook(OpenAddressBookFlags.NoDialog, Nothing)
                            Dim SessionUser As Wrappers.AddressBookRecipient = Session.GetAddressBookEntry(ab, False, u)
                            ' If the session identity has no address book entry, the mailbox owner
                            ' is used for mailbox stores, and the default store's owner for
                            ' delegate and public folder stores.
                            If SessionUser Is Nothing Then
                                If StoreType = StoreType.ExchangeMailbox Then
                                    'For a regular mailbox store, we look this up based on the MailboxOwnerID 
                                    SessionUser = Session.GetAddressBookEntry(ab, False, MailboxOwnerEntryID)
                                ElseIf StoreType = StoreType.Delegate OrElse StoreType = StoreType.PublicFolder Then
                                    'For delegate/PF stores we don't have access to the mailbox owner, so we need to open the default store...
                                    Using defaultstore As Store = Session.OpenDefaultStore(OpenMsgStoreFlags.Online Or OpenMsgStoreFlags.NoMail Or OpenMsgStoreFlags.Temporary Or OpenMsgStoreFlags.BestAccess)
                                        SessionUser = Session.GetAddressBookEntry(ab, False, defaultstore.MailboxOwnerEntryID)
                                    End Using
                                End If
                            End If
                            If SessionUser IsNot Nothing Then
                                Using SessionUser
                                    OrgExchangeShortCode = ""
                                    'This gets the OrgDN for basic mailbox - not for office365...
                                    OrgExchangeShortCode = SessionUser.Prop(Tags.PR_PARENT_DISPLAY)?.String

                                    If String.IsNullOrEmpty(OrgExchangeShortCode) Then
                                        'For Office365 mailboxes, we don't have ParentDisplay, so we build it
                                        'from the onmicrosoft.com address of the currently connected user.
                                        Dim smtpaddy As String = SessionUser.AnsiProp(TagTypes.Strings.PR_SMTP_ADDRESS)
                                        Dim sessionUserEmailAddress As String
                                        If Regex.IsMatch(smtpaddy, "@[^.]+\.onmicrosoft\.com", RegexOptions.IgnoreCase) Then
                                            sessionUserEmailAddress = smtpaddy
                                        Else
                                            sessionUserEmailAddress = SessionUser.AnsiArrayProp(TagTypes.MV_Ansi.PR_EMS_AB_PROXY_ADDRESSES).FirstOrDefault(Function(__) Regex.IsMatch(__, "@[^.]+\.onmicrosoft\.com", RegexOptions.IgnoreCase))
                                        End If
                                        If Not String.IsNullOrEmpty(sessionUserEmailAddress) Then
                                            OrgExchangeShortCode = $"/o=ExchangeLabs/ou=Exchange Administrative Group (FYDIBOHF23SPDLT)/cn={sessionUserEmailAddress.Split("@"c)(1)}/cn=Configuration"
                                        Else
                                            Throw New Exception($"The current identity for the mapi session ({u.Converters.AsAddressBookEntryID.X500}) does not have an 'onmicrosoft.com' address.")
                                        End If
                                    End If

                                    'Use the OrgDN to open the organization object from AB...
                                    Dim Org As AddressBookEntryID = AddressBookEntryID.Create(OrgExchangeShortCode, AddrEntryDisplayType.MailUser)
                                    Using OrgUser As Wrappers.AddressBookRecipient = Session.GetAddressBookEntry(ab, False, Org)
                                        'This will set the OrgID for the rest of the processes.
                                        _orgID = OrgUser.Prop(Tags.PR_EMS_AB_OBJECT_GUID).AsGuid
                                        _orgIDs(EmsmdbSectionUID) = _orgID
                                        _orgName = OrgUser.DisplayName
                                        _orgNames(EmsmdbSectionUID) = _orgName
                                    End Using

                                End Using
                            End If
                            If _orgID = Guid.Empty Then Throw New MissingFieldException("The Office365 OrgDN value was not found and no OrgID could be retrieved.")
                        End Using
                    Else
                        Throw New Exception("Unable to get the current identity for the mapi session.  The mapi profile might not be configured correctly.")
                    End If
                Else
                    'This is just a normal exchange store - so get the GAL from store and lookup the Org object
                    Using gAddrBook As COM.IABContainer = GetGAL()
                        Dim Org As AddressBookEntryID = AddressBookEntryID.Create(OrgExchangeShortCode, AddrEntryDisplayType.MailUser)
                        Using OrgUser As Recipient = Session.GetRecipient(gAddrBook, Org)
                            'This will set the OrgID for the rest of the processes.
                            _orgName = OrgUser.AnsiProp(TagTypes.Strings.PR_USER_ACCOUNT_CONTROL)
                            If String.IsNullOrEmpty(_orgName) Then _orgName = OrgUser.DisplayName
                            _orgID = OrgUser.Prop(Tags.PR_EMS_AB_OBJECT_GUID).AsGuid
                            _orgIDs(EmsmdbSectionUID) = _orgID
                            _orgNames(EmsmdbSectionUID) = _orgName
                        End Using
                    End Using
                End If
            Else
                Throw New Exception("Unable to calculate the OrgID for the current connection.  Check the mapi profile and re-create it if necessary.")
            End If
            Return _orgID
        End Get
    End Property

    Private Shared _orgNames As New Dictionary(Of Guid, String)
    Private _orgName As String
    Public ReadOnly Property OrgName As String
        Get
            ' Reading OrgID fills _orgName as a side effect, so an empty name triggers a full
            ' OrgID resolution.
            If _orgNames.ContainsKey(EmsmdbSectionUID) Then _orgName = _orgNames(EmsmdbSectionUID)
            If Not String.IsNullOrEmpty(_orgName) Then
                Return _orgName
            Else
                'Populate the OrgName by calculating the OrgID value...
                Dim orgGuid As Guid = OrgID
                Return _orgName
            End If
        End Get
    End Property

    Private _serverVersion As Version
    Public ReadOnly Property ServerVersion As Version
        Get
            ' Resolved once from the profile's global section through GlobalExchangeProvider.
            If _serverVersion Is Nothing Then
                Dim globalSection As ProfileSection = ServiceGlobalSection
                _serverVersion = Profiles.GlobalExchangeProvider.GetServerFullVersion(globalSection)
            End If
            Return _serverVersion
        End Get
    End Property

    ''' <summary>
    ''' Serializes ServiceGlobalSection across all stores; ServiceProviderSection does not take this
    ''' lock.
    ''' </summary>
    Private Shared ReadOnly profileAccessLocker As New Object

    Public ReadOnly Property ServiceGlobalSection As ProfileSection
        Get
            SyncLock profileAccessLocker
                ' Opens the profile section named by this store's PR_EMSMDB_SECTION_UID.
                Return CType(Session.ProfileName, Profile).OpenProfileSection(Prop(Tags.PR_EMSMDB_SECTION_UID).AsGuid)
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property ServiceProviderSection As Provider
        Get
            Return CType(Session.ProfileName, Profile).OpenProfileProvider(Prop(Tags.PR_PROVIDER_UIDS).AsGuid)
        End Get
    End Property

    ''' <summary>
    ''' Looks up the mailbox owner's address book entry, or returns Nothing when the store has no
    ''' owner ID.
    ''' </summary>
    Public Function GetMailboxOwnerProperties(ab As COM.IAddrBook) As Recipient

        Dim MailboxOwner As EntryID = MailboxOwnerEntryID
        If MailboxOwner IsNot Nothing Then
            Dim MailBoxOwnerAddressBookEntry As Recipient = Session.GetRecipient(ab, MailboxOwner)
            Return MailBoxOwnerAddressBookEntry
        Else
            Return Nothing
        End If
    End Function

    Public ReadOnly Property MailboxOwnerName As String
        Get
            If HasPropID(Tags.PR_MAILBOX_OWNER_NAME) Then
                Return AnsiProp(TagTypes.Strings.PR_MAILBOX_OWNER_NAME)
            End If
        End Get
    End Property

    Public ReadOnly Property MailboxOwnerEntryID As EntryID
        Get
            ' Uses the cached property when present, otherwise fetches it explicitly from the
            ' store; Nothing when neither has it.
            If HasProp(Tags.PR_MAILBOX_OWNER_ENTRYID, False) Then
                Return EntryIDProp(TagTypes.EntryIDs.PR_MAILBOX_OWNER_ENTRYID)
            Else
                Dim tempProp As PropValue = PropExplicit(Tags.PR_MAILBOX_OWNER_ENTRYID)
                If tempProp IsNot Nothing Then
                    Return tempProp.AsEntryID
                Else
                    Return Nothing
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property MaxSubmitMessageSize As Integer
        Get
            If HasProp(Tags.PR_MAX_SUBMIT_MESSAGE_SIZE, False) Then
                Return Int32Prop(TagTypes.Ints.PR_MAX_SUBMIT_MESSAGE_SIZE)
            Else : Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Guid.Empty when PR_MDB_PROVIDER is missing, which StoreType reports as UnknownStoreType.
    ''' </summary>
    Public ReadOnly Property MDBTypeGuid As Guid
        Get
            If HasProp(Tags.PR_MDB_PROVIDER, False) Then
                Return Prop(Tags.PR_MDB_PROVIDER).AsGuid
            End If
        End Get
    End Property
    ''' <summary>
    ''' Delegate stores count as Exchange mailboxes here; NormalizePath uses this for the
    ''' three-delimiter rule.
    ''' </summary>
    Public ReadOnly Property IsExchangeMailboxStore As Boolean
        Get
            Return StoreType = StoreType.Delegate OrElse StoreType = StoreType.ExchangeMailbox
        End Get
    End Property

    Public ReadOnly Property IsPublicFolderStore As Boolean
        Get
            Return StoreType = StoreType.PublicFolder
        End Get
    End Property

    Public ReadOnly Property IsPstStore As Boolean
        Get
            Return StoreType = StoreType.PSTStore
        End Get
    End Property


    Private _isArchiveMailbox As Boolean
    Public ReadOnly Property IsArchiveMailbox As Boolean
        Get
            Return _isArchiveMailbox
        End Get
    End Property

    ''' <summary>
    ''' Archive detection from the constructor wins over the provider GUID; otherwise
    ''' PR_MDB_PROVIDER is matched against the known provider GUIDs. Computed on every read, not
    ''' stored.
    ''' </summary>
    Public ReadOnly Property StoreType As StoreType
        Get
            If IsArchiveMailbox Then Return StoreType.ArchiveStore
            Dim mdbProviderGuid As Guid = MDBTypeGuid
            If mdbProviderGuid = MDB_Iris Then Return StoreType.IrisStore
            If mdbProviderGuid = MDB_LocalStore Then Return StoreType.ESTStore
            If mdbProviderGuid = MDB_PersistStore Then Return StoreType.PersistStore
            If mdbProviderGuid = MDB_Personal Then Return StoreType.PSTStore
            If mdbProviderGuid = MDB_PrimaryUser Then Return StoreType.ExchangeMailbox
            If mdbProviderGuid = MDB_Public Then Return StoreType.PublicFolder
            If mdbProviderGuid = MDB_Delegate Then Return StoreType.Delegate
            Return StoreType.UnknownStoreType
        End Get
    End Property

    Public ReadOnly Property StoreSize As Integer
        Get
            ' PST and cached stores total folder sizes by walking the IPM subtree. A total above
            ' Int32.MaxValue returns -1, so 3,000,000,000 bytes gives -1. Online stores read
            ' PR_MESSAGE_SIZE.
            If StoreType = StoreType.PSTStore OrElse IsCachedMode Then
                'We need to just walk and sum all folder size fields...
                Using ipmSubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
                    Dim size As Long = ipmSubtree.SubtreeSize(True)
                    If size > Int32.MaxValue Then Return -1
                    Return CInt(size)
                End Using
            Else
                If HasProp(Tags.PR_MESSAGE_SIZE, False) Then
                    Return Int32Prop(TagTypes.Ints.PR_MESSAGE_SIZE)
                Else : Return 0
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property StoreSizeEx As Long
        Get
            If StoreType = StoreType.PSTStore OrElse IsCachedMode Then
                'We need to just walk and sum all folder size fields...
                Using ipmSubtree As Folder = GetIPMSubtreeFolder(StoreOpenEntryFlags.Write)
                    Return ipmSubtree.SubtreeSize(True)
                End Using
            Else
                ' Fallback order for online stores: the cached PR_MESSAGE_SIZE_EXTENDED, an
                ' explicit fetch of it, the 32-bit PR_MESSAGE_SIZE, then 0.
                If HasProp(Tags.PR_MESSAGE_SIZE_EXTENDED, False) Then
                    Return Int64Prop(TagTypes.LargeInts.PR_MESSAGE_SIZE_EXTENDED)
                Else
                    Dim p As PropValue = PropExplicit(Tags.PR_MESSAGE_SIZE_EXTENDED)
                    If p(False) IsNot Nothing Then
                        Return p.Long
                    Else
                        If HasProp(Tags.PR_MESSAGE_SIZE, False) Then
                            Return Int32Prop(TagTypes.Ints.PR_MESSAGE_SIZE)
                        Else : Return 0
                        End If
                    End If
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property StoreSizeNormal As Integer
        Get
            If HasProp(Tags.PR_NORMAL_MESSAGE_SIZE, False) Then
                Return Int32Prop(TagTypes.Ints.PR_NORMAL_MESSAGE_SIZE)
            Else : Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property StoreSizeNormalEx As Long
        Get
            If HasProp(Tags.PR_NORMAL_MESSAGE_SIZE_EXTENDED, False) Then
                Return Int64Prop(TagTypes.LargeInts.PR_NORMAL_MESSAGE_SIZE_EXTENDED)
            Else : Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ObjectType As PR_OBJECT_TYPE
        Get
            If HasProp(Tags.PR_OBJECT_TYPE, False) Then
                Return Int32Prop(TagTypes.Ints.PR_OBJECT_TYPE)
            Else : Return 0
            End If
        End Get
    End Property
    Public Property OutOfOffice As Boolean
        Get
            ' The getter returns False when PR_OOF_STATE is absent, because the function ends
            ' without a Return.
            If HasProp(Tags.PR_OOF_STATE, False) Then
                Return BooleanProp(TagTypes.Booleans.PR_OOF_STATE)
            End If
        End Get
        Set(value As Boolean)
            BooleanProp(TagTypes.Booleans.PR_OOF_STATE) = value
        End Set
    End Property

    Public ReadOnly Property ProhibitReceiveQuota As Integer
        Get
            If HasProp(Tags.PR_PROHIBIT_RECEIVE_QUOTA, False) Then
                Return Int32Prop(TagTypes.Ints.PR_PROHIBIT_RECEIVE_QUOTA)
            Else : Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property ProhibitSendQuota As Integer
        Get
            If HasProp(Tags.PR_PROHIBIT_SEND_QUOTA, False) Then
                Return Int32Prop(TagTypes.Ints.PR_PROHIBIT_SEND_QUOTA)
            Else : Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property SortLocale As Integer
        Get
            If HasProp(Tags.PR_STORE_SORT_LOCALE_ID, False) Then
                Return Int32Prop(TagTypes.Ints.PR_STORE_SORT_LOCALE_ID)
            Else : Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property StoreSizeLimit As Integer
        Get
            If HasProp(Tags.PR_STORAGE_QUOTA_LIMIT, False) Then
                Return Int32Prop(TagTypes.Ints.PR_STORAGE_QUOTA_LIMIT)
            Else : Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property StoreOffline As Boolean
        Get
            ' Refreshes PR_MDB_STORE_OFFLINE once when it is not cached, and returns False if the
            ' store still does not report it.
            If HasProp(Tags.PR_MDB_STORE_OFFLINE, False) Then
                Return BooleanProp(TagTypes.Booleans.PR_MDB_STORE_OFFLINE)
            Else
                RefreshProps({Tags.PR_MDB_STORE_OFFLINE})
                If HasProp(Tags.PR_MDB_STORE_OFFLINE, False) Then
                    Return BooleanProp(TagTypes.Booleans.PR_MDB_STORE_OFFLINE)
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property StoreState As Integer
        Get
            If HasProp(Tags.PR_STORE_STATE, False) Then
                Return Int32Prop(TagTypes.Ints.PR_STORE_STATE)
            Else : Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property StoreSupportMask As PR_STORE_SUPPORT_MASK
        Get
            ' Returns 0, meaning no support bits, when the mask is absent.
            If HasProp(Tags.PR_STORE_SUPPORT_MASK, False) Then
                Return CType(Int32Prop(TagTypes.Ints.PR_STORE_SUPPORT_MASK), PR_STORE_SUPPORT_MASK)
            Else : Return 0
            End If
        End Get
    End Property
#End Region

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposedValue
        End Get
    End Property

#End Region

#Region "Exposed Methods"

    Public Overrides Sub RefreshProps()
        MyBase.RefreshProps(Nothing)
    End Sub

    Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
        RefreshPropsInternal(PropsToGet)
    End Sub

    Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
        ' ForceSave with KeepOpenReadWrite leaves the store writable after saving; RefreshCache
        ' then reloads the properties.
        SaveChangesInternal(SaveChangesFlags.ForceSave Or SaveChangesFlags.KeepOpenReadWrite)
        If RefreshCache Then RefreshProps()
    End Sub

    ''' <summary>
    ''' Disposes tracked tables, then messages, then folders, removing each one from its list after
    ''' disposal; each loop runs until its list is empty.
    ''' </summary>
    Public Sub DisposeConnectedObjects()
        While _connectedTables.Count
            Dim table As COM.IMAPITable = _connectedTables.FirstOrDefault
            If table IsNot Nothing Then
                table.Dispose()
                _connectedTables.Remove(table)
            End If
        End While
        While _connectedItems.Count
            Dim item As Message = _connectedItems.FirstOrDefault
            If item IsNot Nothing Then
                item.Dispose()
                _connectedItems.Remove(item)
            End If
        End While
        While _connectedFolders.Count
            Dim connectedFolder As Folder = _connectedFolders.FirstOrDefault
            If connectedFolder IsNot Nothing Then
                connectedFolder.Dispose()
                _connectedFolders.Remove(connectedFolder)
            End If
        End While
    End Sub

    ' To detect redundant calls
    Private _disposedValue As Boolean

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' Errors from disposing connected objects are swallowed, so the store is still removed
        ' from the session's list and its interface released. _disposedValue is set at the end, so
        ' later calls do nothing.
        If Not _disposedValue Then
            'make sure that connected tables and objects are destroyed properly.
            Try
                DisposeConnectedObjects()
            Catch ex As Exception

            End Try

            'Remove the store from the connectedStores list for the session if necessary...
            If _session IsNot Nothing AndAlso _session._connectedStores.Contains(Me) Then
                _session._connectedStores.Remove(Me)
            End If
            If _store IsNot Nothing Then _store.Dispose()
        End If
        _disposedValue = True
    End Sub


    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' SuppressFinalize runs after cleanup.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
        DeletePropsInternal(PropsToRemove)
    End Sub

    Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
        Dim results As Dictionary(Of Tags, HResult) = Nothing
        ' OverwriteExisting True passes no CopyTo flags, and False passes
        ' DoNotOverwriteExistingProps. The source interface is identified as IMsgStore.
        CopyPropsInternal(toObject, IID_IMsgStore, If(OverwriteExisting, CType(0, CopyToFlags), CopyToFlags.DoNotOverwriteExistingProps), propsToCopy, results)
    End Sub

#End Region

    ''' <summary>
    ''' The numbers are fixed: WellKnownRootFolderTypes reuses 1, 2, 3, &amp;HF and &amp;H1C for the
    ''' same names, and CreateFolderPath and GetWellknownFolderID convert between the two enums by
    ''' number. Unknown (0) is skipped by GetWellKnownFolderIDs, and WellKnownFolder returns Nothing
    ''' for it.
    ''' </summary>
    Public Enum WellKnownFolderTypes
        Unknown = 0
        StoreRoot = &H1
        NON_IPMSubtree = &H2
        IPMSubtree = &H3
        Calendar = &H4
        CommonViews = &H5
        Contacts = &H6
        ConversationActionSettings = &H7
        DeletedItems = &H8
        Drafts = &H9
        Finder = &HA
        Inbox = &HB
        Journal = &HC
        Junk = &HD
        Outbox = &HE
        PublicFolders = &HF
        QuickStepSettings = &H10
        RSSFeeds = &H11
        SentItems = &H12
        StickyNotes = &H13
        SuggestedContacts = &H14
        SyncIssues = &H15
        SyncIssuesConflicts = &H16
        SyncIssuesLocalFailures = &H17
        SyncIssuesServerFailures = &H18
        Tasks = &H19
        ToDoSearch = &H1A
        TrackedMailProcessing = &H1B
        VisibleRoot = &H1C
    End Enum

    ''' <summary>
    ''' Subset of WellKnownFolderTypes with identical numbers, used to choose the root a folder path
    ''' starts from.
    ''' </summary>
    Public Enum WellKnownRootFolderTypes
        StoreRoot = &H1
        NON_IPMSubtree = &H2
        IPMSubtree = &H3
        PublicFolders = &HF
        VisibleRoot = &H1C
    End Enum

End Class

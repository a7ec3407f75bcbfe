Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

''' <summary>
''' A MAPI session: MAPIInitialize for the thread, then MAPILogonEx to a profile. It holds the
''' IMAPISession, the stores and address-book objects opened through it, and the server-binding
''' capture used when stores and folders open. Dispose logs off and uninitializes.
''' </summary>
Public Class Session
    Implements IDisposable

    Private _session As COM.IMAPISession
    Private _stores As Stores
    Private _hook As MapiServerBindingHook
    Private _hookUnavailable As Boolean
    Private _currentServerInfo As ServerBindingInfo
    Friend _profile As Profiles.Profile
    Friend _connectedStores As New List(Of Store)
    Friend _connectedRecipients As New List(Of Wrappers.AddressBookRecipient)
    Friend _connectedAddressContainers As New List(Of COM.IABContainer)

    Public ReadOnly Property SessionInstanceID As Guid = Guid.NewGuid
    Public ReadOnly Property ProfileName As String
    Public ReadOnly Property LogonCredentials As System.Net.NetworkCredential
    Public ReadOnly Property ServerBindingHookLocker As New Object
    Public ReadOnly Property StoreConnectedServerInfoCache As New Dictionary(Of EntryID, ServerBindingInfo)
    Public ReadOnly Property DefaultStoreConnectedServer As String
    ''' <summary>Supplies the modern-auth token of the profile (CurrentAuthToken), when one is set.</summary>
    Public Property ModernAuthHandler As Object

    ''' <summary>
    ''' Logs on to the named profile. A failed logon (for example MAPI_E_LOGON_FAILED where the
    ''' profile does not exist) throws a MapiException carrying MAPI's error code.
    ''' </summary>
    Public Sub New(profileName As String, Optional password As String = Nothing, Optional logonFlags As MapiLogonFlags = MapiLogonFlags.Extended Or MapiLogonFlags.NewSession Or MapiLogonFlags.ExplicitProfile Or MapiLogonFlags.NoMail, Optional credentials As System.Net.NetworkCredential = Nothing)
        Me.ProfileName = profileName
        LogonCredentials = credentials
        Utils.Utils.Initialize()
        Dim hr As HResult
        SyncLock ServerBindingHookLocker
            EnableServerBindingHook = True
            Try
                If IntPtr.Size = 8 Then
                    hr = Unmanaged.WIN64.Functions.MAPILogonEx(IntPtr.Zero, profileName, password, logonFlags, _session)
                Else
                    hr = Unmanaged.WIN32.Functions.MAPILogonEx(IntPtr.Zero, profileName, password, logonFlags, _session)
                End If
            Finally
                EnableServerBindingHook = False
            End Try
        End SyncLock
        If Not hr.Success Then
            Utils.Utils.Uninitialize(False)
            Throw hr.Exception(Nothing, $"Logon to the MAPI profile '{profileName}' failed")
        End If
        _DefaultStoreConnectedServer = CurrentServerInfo?.Server?.HostName
        _profile = CType(profileName, Profiles.Profile)
    End Sub

    Public ReadOnly Property IMapiSession As COM.IMAPISession
        Get
            Return _session
        End Get
    End Property

    Public ReadOnly Property Profile As Profiles.Profile
        Get
            Return _profile
        End Get
    End Property

    Public ReadOnly Property ProfileServices As Profiles.Services
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property MessageStores As Stores
        Get
            If _stores Is Nothing Then _stores = New Stores(Me)
            Return _stores
        End Get
    End Property

    ''' <summary>The binding captured since the hook was last enabled, or Nothing.</summary>
    Public ReadOnly Property CurrentServerInfo As ServerBindingInfo
        Get
            Return _currentServerInfo
        End Get
    End Property

    ''' <summary>
    ''' Turns the capture of the server a store or folder open binds to on or off. Where the hook
    ''' cannot be installed (no Windows networking DLLs) nothing is captured.
    ''' </summary>
    Public WriteOnly Property EnableServerBindingHook As Boolean
        Set(value As Boolean)
            If value Then _currentServerInfo = Nothing
            If _hook Is Nothing Then
                If Not value OrElse _hookUnavailable Then Return
                Try
                    _hook = New MapiServerBindingHook
                    AddHandler _hook.ServerConnect, Sub(info) _currentServerInfo = info
                Catch ex As Exception
                    _hookUnavailable = True
                    Return
                End Try
            End If
            _hook.Enabled = value
        End Set
    End Property

    Public Function OpenDefaultStore(flags As OpenMsgStoreFlags) As Store
        Dim ptable As COM.IMAPITable = Nothing
        Dim hr = _session.GetMsgStoresTable(0, ptable)
        If Not hr.Success Then Throw hr(AddressOf _session.GETLASTERROR, "")
        Using ptable
            For Each row In ptable.QuerryAllRows(Tags.PR_ENTRYID, Tags.PR_RESOURCE_FLAGS, Tags.PR_DEFAULT_STORE)
                If row.BooleanProp(TagTypes.Booleans.PR_DEFAULT_STORE) Then
                    Return New Store(Me, row.EntryIDProp(TagTypes.EntryIDs.PR_ENTRYID), flags, row.Int32Prop(TagTypes.Ints.PR_RESOURCE_FLAGS), True)
                End If
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>True when MAPI says both entry IDs name the same object.</summary>
    Public Function CompareIDs(id1 As EntryID, id2 As EntryID) As Boolean
        If id1 Is Nothing OrElse id2 Is Nothing Then Return False
        Dim result As Boolean
        Dim hr = _session.CompareEntryIDs(id1, id2, 0, result)
        If Not hr.Success Then Return id1 = id2
        Return result
    End Function

    Public Function QueryIdentity() As EntryID
        Dim id As EntryID = Nothing
        Dim hr = _session.QueryIdentity(id)
        If Not hr.Success Then Throw hr(AddressOf _session.GETLASTERROR, "")
        Return id
    End Function

    Public Function GetAddrBook(flags As OpenAddressBookFlags, parentWindow As IntPtr) As COM.IAddrBook
        Dim ab As COM.IAddrBook = Nothing
        Dim hr = _session.OpenAddressBook(parentWindow, Nothing, flags, ab)
        If Not hr.Success Then Throw hr(AddressOf _session.GETLASTERROR, "")
        Return ab
    End Function

    ''' <summary>Opens an address-book entry as a mail user or, for lists, a distribution list.</summary>
    Public Function GetAddressBookEntry(addrBook As COM.IAddrBook, modify As Boolean, entryID As EntryID) As Wrappers.AddressBookRecipient
        Return GetAddressBookEntry(addrBook, entryID, modify, False, False)
    End Function

    Public Function GetAddressBookEntry(addrBook As COM.IAddrBook, entryID As EntryID, modify As Boolean, bestAccess As Boolean, deferredErrors As Boolean) As Wrappers.AddressBookRecipient
        Dim unk As COM.IUnknown = Nothing
        Dim objType As Integer
        Dim flags = If(modify, AddrBookOpenEntryFlags.Modify, 0) Or If(bestAccess, AddrBookOpenEntryFlags.BestAccess, 0) Or If(deferredErrors, AddrBookOpenEntryFlags.DeferredErrors, 0)
        Dim hr = addrBook.OpenEntry(entryID, Nothing, flags, objType, unk)
        If Not hr.Success Then Throw hr(AddressOf addrBook.GETLASTERROR, "")
        If objType = PR_OBJECT_TYPE.MAPI_DISTLIST Then
            Return New Wrappers.AddressBookDistList(New COM.IDistList(unk.ToPointer(True)), Me)
        End If
        Return New Wrappers.AddressBookRecipient(Me, New COM.IMailUser(unk.ToPointer(True)))
    End Function

    ''' <summary>Opens an address-book distribution list; Nothing when the entry is not a list.</summary>
    Public Function GetAddressBookDistList(addrBook As COM.IAddrBook, entryID As EntryID, modify As Boolean, bestAccess As Boolean) As Wrappers.AddressBookDistList
        Return TryCast(GetAddressBookEntry(addrBook, entryID, modify, bestAccess, False), Wrappers.AddressBookDistList)
    End Function

    ''' <summary>Reads an address-book entry's properties into a Recipient.</summary>
    Public Function GetRecipient(addrBook As COM.IAddrBook, entryID As EntryID) As Recipient
        Using entry = GetAddressBookEntry(addrBook, False, entryID)
            Return New Recipient(entry.ToArray)
        End Using
    End Function

    ''' <summary>Reads an entry of an address-book container (e.g. the GAL) into a Recipient.</summary>
    Public Function GetRecipient(container As COM.IABContainer, entryID As EntryID) As Recipient
        Dim unk As COM.IUnknown = Nothing
        Dim hr = container.OpenEntry(entryID, Nothing, AddrBookOpenEntryFlags.BestAccess, Nothing, unk)
        If Not hr.Success Then Throw hr(AddressOf container.GETLASTERROR, "")
        Using entry As New Wrappers.AddressBookRecipient(Me, New COM.IMailUser(unk.ToPointer(True)))
            Return New Recipient(entry.ToArray)
        End Using
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            For Each s In _connectedStores.ToArray
                Try
                    s.Dispose()
                Catch
                End Try
            Next
            _stores?.Dispose()
            If _session IsNot Nothing Then
                Try
                    _session.Logoff(IntPtr.Zero, 0)
                    _session.Dispose()
                Catch
                End Try
                Utils.Utils.Uninitialize(False)
            End If
            _hook?.Dispose()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

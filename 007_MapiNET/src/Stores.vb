' Tracks one session's message stores, each keyed by the GUID in its PR_OST_GUID column. Three
' dictionaries share that key: opened Store objects, their resource flags and their entry IDs.
' RefreshStores fills and prunes all three together from the session's store table, and the
' constructor runs it once. The GUID lookup refreshes on a miss, and disposing the collection
' disposes each Store it holds.
Imports Mapi.NET.Tags
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers
Imports Mapi.NET.EIDs
Imports Mapi.NET.Flags

' ReSharper disable once CheckNamespace
Public Class Stores
    Implements IDisposable
    Implements IEnumerable(Of Store)

    ''' <summary>
    ''' Holds only stores that opened successfully, so Count and enumeration can be fewer than the
    ''' table's rows.
    ''' </summary>
    Private _storeList As New Dictionary(Of Guid, Store)
    Private _storeResourceFlags As New Dictionary(Of Guid, PR_RESOURCE_FLAGS)
    Private _storeEntrids As New Dictionary(Of Guid, EntryID)
    Private _session As Session
    Friend Sub New(sess As Session)
        _session = sess
        RefreshStores()
    End Sub
    Friend Sub RefreshStoreList()
        Dim ptable As COM.IMAPITable
        Dim HR = _session.IMapiSession.GetMsgStoresTable(0, ptable)
        If HR.Success Then
            Using ptable
            End Using
        Else
            Throw HR(AddressOf _session.IMapiSession.GETLASTERROR, "")
        End If
    End Sub
    Public Sub RefreshStores()
        Dim ptable As COM.IMAPITable
        Dim HR = _session.IMapiSession.GetMsgStoresTable(0, ptable)
        If HR.Success Then
            Using ptable
                Dim t As MapiTable(Of TableRow) = ptable.QuerryAllRows(PR_OST_GUID, PR_MSG_STORE_TYPE, PR_DEFAULT_STORE, PR_DISPLAY_NAME, PR_ENTRYID, Tags.PR_RESOURCE_FLAGS, Tags.PR_RESOURCE_TYPE, PR_STORE_RECORD_KEY, PR_MAILBOX_OWNER_ENTRYID, PR_MAILBOX_OWNER_NAME)
                ' Loops over a copy of the keys because removing from a Dictionary while
                ' enumerating its Keys throws.
                Dim kvp = _storeList.Keys.ToArray
                For i As Integer = 0 To kvp.Length - 1
                    Dim storeGuid = kvp(i)
                    ' A store whose GUID is in no row any more is disposed and removed from all
                    ' three dictionaries.
                    If Not t.Any(Function(__) New Guid(CType(__.BinaryProp(PR_OST_GUID), Byte())) = storeGuid) Then
                        _storeList(storeGuid).Dispose()
                        _storeList.Remove(storeGuid)
                        _storeResourceFlags.Remove(storeGuid)
                        _storeEntrids.Remove(storeGuid)
                    End If
                Next
                For Each a In t
                    ' Stores already open are kept as they are and are not reopened.
                    If _storeList.ContainsKey(New Guid(CType(a.BinaryProp(PR_OST_GUID), Byte()))) Then
                        Continue For
                    End If
                    ' If a row's store fails to open, that row is left out; its GUID stays absent,
                    ' so the next refresh tries it again.
                    Try
                        Dim AC As New Store(_session, a.EntryIDProp(PR_ENTRYID), OpenMsgStoreFlags.ReadWrite, a.Int32Prop(Tags.PR_RESOURCE_FLAGS), True)
                        _storeList.Add(New Guid(CType(a.BinaryProp(PR_OST_GUID), Byte())), AC)
                        _storeResourceFlags.Add(New Guid(CType(a.BinaryProp(PR_OST_GUID), Byte())), a.Int32Prop(Tags.PR_RESOURCE_FLAGS))
                        _storeEntrids.Add(New Guid(CType(a.BinaryProp(PR_OST_GUID), Byte())), a.EntryIDProp(PR_ENTRYID))
                    Catch ex As Exception

                    End Try
                Next
            End Using
        Else
            Throw HR(AddressOf _session.IMapiSession.GETLASTERROR, "")
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _storeList.Count
        End Get
    End Property
    Public Function GetPublicFolderStore() As Store
        ' Sets the public-store open flag on an entry ID parsed from a fixed hex string. The
        ' returned Store is new on each call and is never added to this collection, so disposing
        ' the collection leaves it open.
        Dim eid As PublicStoreEntryID = DirectCast(EntryID.FromHexString("0000000038A1BB1005E5101AA1BB08002B2A56C20000454D534D44422E444C4C00000000000000001C830210AA6611CD9BC800AA002FC45A0600000000"), PublicStoreEntryID)
        eid.MDBOpenFlags = eid.MDBOpenFlags Or Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC
        Return New Store(_session, eid, OpenMsgStoreFlags.MAPI_BEST_ACCESS, Flags.PR_RESOURCE_FLAGS.RESOURCE_CONTAINER, True, Nothing)
    End Function
    Public Function GetDefaultStore() As Store
        If Me.Count = 1 Then Return Me.First
        ' With several stores, picks the first whose flags contain either default-store bit. When
        ' nothing matches, FirstOrDefault gives a default pair, and its empty GUID means not
        ' found.
        Dim key = _storeResourceFlags.FirstOrDefault(Function(__) (__.Value And Flags.PR_RESOURCE_FLAGS.RESOURCE_DEFAULT_STORE) = Flags.PR_RESOURCE_FLAGS.RESOURCE_DEFAULT_STORE _
            OrElse (__.Value And Flags.PR_RESOURCE_FLAGS.RESOURCE_TYPE_DEFAULT_STORE) = Flags.PR_RESOURCE_FLAGS.RESOURCE_TYPE_DEFAULT_STORE)
        If key.Key = Guid.Empty Then Return Nothing '<<<couldn't find default store
        Return _storeList(key.Key)
    End Function
    Default Public ReadOnly Property Store(StoreEntryID As EntryID) As Store
        Get
            Dim key = _storeEntrids.FirstOrDefault(Function(__) __.Value = StoreEntryID)
            If key.Key = Guid.Empty Then Return Nothing
            Return _storeList(key.Key)
        End Get
    End Property

    Default Public ReadOnly Property Store(StoreID As Guid) As Store
        Get
            If _storeList.ContainsKey(StoreID) = False Then
                ' A miss runs one refresh, which may open new stores or dispose vanished ones,
                ' before checking again.
                RefreshStores()
            End If
            If _storeList.ContainsKey(StoreID) Then
                Return _storeList(StoreID)
            Else
                Return Nothing
            End If
        End Get
    End Property


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
            ' Swallows each store's exception so the rest are still disposed; disposedValue makes
            ' later calls do nothing.
            For Each ac In _storeList.Values
                Try
                    ac.Dispose()
                Catch : End Try
            Next
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Store) Implements System.Collections.Generic.IEnumerable(Of Store).GetEnumerator
        ' Enumerates the live dictionary, so a refresh that changes it, even one run by the GUID
        ' indexer, breaks an enumeration in progress.
        Return _storeList.Values.GetEnumerator
    End Function

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

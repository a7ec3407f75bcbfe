' Reads MAPI tables through one sequence: SetColumns when columns are given, SeekRow back to the
' beginning, then repeated QueryRows batches until a call fails or returns no rows.
' MapiTableProcessor streams each row to a delegate and can stop early. MapiTable(Of T) buffers
' every row into a list inside its constructor, so the table can be disposed right after
' construction. GALCollection keys address-book containers by server name and keeps a second index
' from entry ID to that key. TableRow and its subclasses hold one row's property values, built
' from an SRow or copied from another MapiProps, and expose typed read-only accessors.
Imports System.Collections.ObjectModel
Imports Mapi.NET.Flags
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.COM
Imports Mapi.NET.EIDs
Imports SettingsManager
Namespace Wrappers

    ''' <summary>
    ''' Streams rows one at a time to a D_RowProcessor delegate instead of keeping them, so memory
    ''' stays bounded on large tables.
    ''' </summary>
    Public Class MapiTableProcessor
        Dim _table As IMAPITable
        Dim _processor As D_RowProcessor

        ''' <summary>
        ''' TypeOf on Nothing is False, so a Nothing table gives Nothing here rather than a
        ''' processor that would fail later.
        ''' </summary>
        Public Shared Function FromIMAPITable(table As IMAPITable, rowProcessor As D_RowProcessor) As MapiTableProcessor
            If TypeOf table Is IMAPITable Then
                Return New MapiTableProcessor(table, rowProcessor)
            End If
            Return Nothing
        End Function
        Private Sub New(table As IMAPITable, rowProcessor As D_RowProcessor)
            _table = table
            _processor = rowProcessor
        End Sub
        ''' <param name="RowRequestCount">Number of rows to fetch at once</param>
        ''' <param name="tag">Object to pass to each iteration of delegate call</param>
        ''' <param name="RetrieveTheseProps">PropTags to limit callbacks to</param>
        ''' <returns>Count of rows processed.</returns>
        Public Function StartProcessor(RowRequestCount As Integer, tag As Object, ParamArray RetrieveTheseProps As Tags()) As Integer
            Dim RowCnt As Integer = 0
            ' For an Integer, comparing to Nothing is comparing to 0, so a batch size of 0 becomes
            ' 20; negative values pass through unchanged.
            If RowRequestCount = Nothing Then RowRequestCount = 20
            ' When tag is an array whose every element is a UInteger or a UInteger-based enum, it
            ' replaces the ParamArray as the column list. It is still passed to the delegate as
            ' tag. An empty array passes the check and leaves no columns to set.
            If tag IsNot Nothing AndAlso TypeOf tag Is Array Then
                Dim count As Integer = 0
                For Each item In tag
                    If TypeOf item Is UInteger OrElse (TypeOf item Is [Enum] AndAlso item.GetType().GetEnumUnderlyingType() Is GetType(UInteger)) Then count += 1
                Next
                If count = DirectCast(tag, Array).Length Then
                    RetrieveTheseProps = tag
                End If
            End If
            ' Count is used as a Boolean, so an empty list skips SetColumns and the table keeps
            ' whatever columns it already had.
            If RetrieveTheseProps IsNot Nothing AndAlso RetrieveTheseProps.Count Then
                Dim res As HResult = _table.SetColumns(RetrieveTheseProps.ToArray, SetColumnsFlags.None)
                ' A failed SetColumns throws the exception that the HResult builds from the
                ' table's GETLASTERROR, before any row is read.
                If Not res.Success Then Throw res(AddressOf _table.GETLASTERROR, "")
            End If
            ' The seek result is overwritten unchecked. The rewind makes processing start at the
            ' first row whatever the table's earlier position.
            Dim result As HResult = _table.SeekRow(Bookmarks.BEGINNING, 0, Nothing)

            Dim rows() As TableRow = Nothing
            ' The first batch is fetched before the loop; each later batch is fetched at the end
            ' of the loop body.
            result = _table.QueryRows(Of TableRow)(RowRequestCount, QueryRowsFlags.None, rows)
            Dim cancel As Boolean
            ' The loop ends on a failed QueryRows, on an empty batch, or on cancel. If the first
            ' batch is empty, one more QueryRows is made before the empty check exits.
            Do While result.Success
                For Each row In rows
                    ' The same cancel variable is passed for every row and never reset, so once it
                    ' is True the run stops after the current row.
                    _processor(row, tag, cancel)
                    RowCnt += 1
                    ' A full collection runs after every thousandth row (rows 1000, 2000, …),
                    ' counted across batches.
                    If RowCnt Mod 1000 = 0 Then GC.Collect()
                    ' Exit Do leaves both loops at once. The row whose call set cancel has already
                    ' been counted.
                    If cancel Then Exit Do
                Next
                result = _table.QueryRows(Of TableRow)(RowRequestCount, QueryRowsFlags.None, rows)
                If rows.Length = 0 Then Exit Do
            Loop
            Return RowCnt
        End Function

    End Class
    ''' <summary>
    ''' Containers are keyed by their PR_EMS_AB_SERVER_W value. A container with no readable server
    ''' name gets a Nothing key, which KeyedCollection stores without adding to its key lookup.
    ''' Adding a second container with an existing server name throws ArgumentException from the
    ''' base InsertItem.
    ''' </summary>
    Public Class GALCollection
        Inherits KeyedCollection(Of String, IABContainer)
        Implements IDisposable

        ''' <summary>
        ''' Maps each container's entry ID to the server-name key it was stored under. InsertItem
        ''' and RemoveItem keep it in step with the base collection.
        ''' </summary>
        Dim _eidIndex As New Dictionary(Of EntryID, String)
        Private disposedValue As Boolean

        ''' <summary>
        ''' Disposes every container, swallowing each exception so one failure does not stop the
        ''' rest. disposedValue makes a second call do nothing. The containers stay in the
        ''' collection afterwards.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If
                For Each folder As IABContainer In Me
                    Try
                        folder.Dispose()
                    Catch ex As Exception

                    End Try
                Next
                disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As IABContainer)
            MyBase.InsertItem(index, item)
            ' Runs after the base insert, so a duplicate-key failure leaves the index untouched.
            ' Assigning through the indexer overwrites an earlier entry for the same entry ID.
            _eidIndex(GetEntryIDForABContainer(item)) = GetKeyForItem(item)
        End Sub
        Public Overloads ReadOnly Property Item(key As EntryID) As IABContainer
            Get
                ' An entry ID not in the index makes the Dictionary lookup throw
                ' KeyNotFoundException.
                Return MyBase.Item(_eidIndex(key))
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when GetProps fails, returns no values, or returns an error value for
        ''' the tag; the caller cannot tell these cases apart.
        ''' </summary>
        Public Shared Function GetServerNameForABContainer(cont As IABContainer) As String
            Dim props As PropValue() = Nothing
            If cont.GetProps({Tags.PR_EMS_AB_SERVER_W}, GetPropsFlags.Unicode, props).Success Then
                If props IsNot Nothing AndAlso props.Count AndAlso Not props(0).IsError Then
                    Return props(0).[String]
                End If
            Else
                'HresultInvalidParameter error can be returned if container is Global Address Book
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Follows the same steps as GetServerNameForABContainer, but reads PR_ENTRYID and converts
        ''' it with AsEntryID.
        ''' </summary>
        Public Shared Function GetEntryIDForABContainer(cont As IABContainer) As EntryID
            Dim props As PropValue() = Nothing
            If cont.GetProps({Tags.PR_ENTRYID}, GetPropsFlags.Unicode, props).Success Then
                If props IsNot Nothing AndAlso props.Count AndAlso Not props(0).IsError Then
                    Return props(0).AsEntryID
                End If
            Else
                'HresultInvalidParameter error can be returned if container is Global Address Book
            End If
            Return Nothing
        End Function
        Protected Overrides Sub RemoveItem(index As Integer)
            Dim folder As IABContainer = Me(index)
            ' The entry ID is read before the base removal because the item can no longer be
            ' fetched by index afterwards.
            Dim eid As EntryID = GetEntryIDForABContainer(folder)
            MyBase.RemoveItem(index)
            _eidIndex.Remove(eid)

        End Sub
        Protected Overrides Function GetKeyForItem(item As IABContainer) As String
            If item Is Nothing Then Return Nothing
            ' The key comes from a live GetProps call on each insert, not from a cached value.
            Return GetServerNameForABContainer(item)
        End Function

    End Class
    ''' <summary>
    ''' Holds a snapshot of every row, read in full by the constructor. The table is not kept, so
    ''' later changes to it are not seen.
    ''' </summary>
    Public Class MapiTable(Of T As TableRow)
        Implements IEnumerable(Of T)
        Private _rows As New List(Of T)

        ''' <summary>
        ''' Child section "MapiTable" of the shared settings, read once per closed generic type in
        ''' the static constructor.
        ''' </summary>
        Public Shared ReadOnly MapiTableSettings As CustomSettings
        ''' <summary>
        ''' VB runs the field initializers below before this body, so the configured values read
        ''' here replace the 5 and 500 defaults in the fields. The settings store itself is then
        ''' written with the values read.
        ''' </summary>
        Shared Sub New()
            MapiTableSettings = Utils.Settings.ChildSettings("MapiTable")
            __networkErrorRetryCount = MapiTableSettings.GetValue("NetworkErrorRetryCount", 5)
            MapiTableSettings.SetValue("NetworkErrorRetryCount", __networkErrorRetryCount)
            __networkErrorRetryDelayMS = MapiTableSettings.GetValue("NetworkErrorRetryDelayMS", 500)
            MapiTableSettings.SetValue("NetworkErrorRetryDelayMS", __networkErrorRetryDelayMS)
        End Sub

        Friend Shared __networkErrorRetryCount As Integer = 5
        Friend Shared __networkErrorRetryDelayMS As Integer = 500


        ''' <summary>
        ''' Passes an empty list, which the next overload turns into Nothing, so the constructor
        ''' neither sets columns nor adds PR_DISPLAY_NAME_W.
        ''' </summary>
        Public Shared Shadows Function FromIMAPITable(table As IMAPITable) As MapiTable(Of T)
            Return FromIMAPITable(table, New List(Of Tags))
        End Function
        Public Shared Shadows Function FromIMAPITable(table As IMAPITable, ParamArray RetrieveTheseProps() As Tags) As MapiTable(Of T)
            Return FromIMAPITable(table, New List(Of Tags)(RetrieveTheseProps))
        End Function
        ''' <summary>
        ''' Mapping an empty list to Nothing is what keeps the table's existing columns. A non-empty
        ''' list is handed to the constructor as-is and may be extended there.
        ''' </summary>
        Public Shared Shadows Function FromIMAPITable(table As IMAPITable, RetrieveTheseProps As List(Of Tags), Optional RowRequestCount As Integer = 20) As MapiTable(Of T)
            If TypeOf table Is IMAPITable Then
                If RetrieveTheseProps IsNot Nothing AndAlso RetrieveTheseProps.Count = 0 Then RetrieveTheseProps = Nothing
                Return New MapiTable(Of T)(table, RetrieveTheseProps, RowRequestCount)
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' The Finally disposes the hierarchy table even on success. That works because the
        ''' constructor has already copied every row. With no tags, an empty list reaches the
        ''' constructor, which adds PR_DISPLAY_NAME_W, so the columns become just that one tag.
        ''' </summary>
        Public Shared Function HierarchyFromIMapiContainer(sessionid As Guid, container As IMAPIContainer, flags As GetHierarchyTableFlags, ParamArray RetrieveTheseProps() As Tags) As MapiTable(Of FolderRow)

            Dim table As IMAPITable = Nothing
            Try
                If container.GetHierarchyTable(flags, table).Success Then
                    Return New MapiTable(Of FolderRow)(table, New List(Of Tags)(RetrieveTheseProps))
                End If
            Finally
                If table IsNot Nothing Then DirectCast(table, IDisposable).Dispose()
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Mirrors HierarchyFromIMapiContainer for contents tables. Here the rows are built as
        ''' MessageRow and the table is again disposed in the Finally.
        ''' </summary>
        Public Shared Function ContentsFromIMapiContainer(sessionid As Guid, container As IMAPIContainer, flags As GetContentsTableFlags, ParamArray RetrieveTheseProps() As Tags) As MapiTable(Of MessageRow)

            Dim table As IMAPITable = Nothing
            Try
                If container.GetContentsTable(flags, table).Success Then
                    Return New MapiTable(Of MessageRow)(table, New List(Of Tags)(RetrieveTheseProps))
                End If
            Finally
                If table IsNot Nothing Then DirectCast(table, IDisposable).Dispose()
            End Try
            Return Nothing
        End Function
        Private Sub New(table As IMAPITable, propsToGet As List(Of Tags), Optional RowRequestCount As Integer = 20)
            ' This first SetColumns uses the caller's list as given, and its result is ignored.
            If propsToGet IsNot Nothing AndAlso propsToGet.Count Then
                Dim res As HResult = table.SetColumns(propsToGet.ToArray, SetColumnsFlags.None)
            End If

            ' A list with neither PR_DISPLAY_NAME_W nor PR_ENTRYID gets PR_DISPLAY_NAME_W
            ' appended. For example, {PR_SUBJECT_W} becomes {PR_SUBJECT_W, PR_DISPLAY_NAME_W}. The
            ' caller's List object itself is changed.
            If propsToGet IsNot Nothing AndAlso Not propsToGet.Contains(Tags.PR_DISPLAY_NAME_W) AndAlso Not propsToGet.Contains(Tags.PR_ENTRYID) Then propsToGet.Add(Tags.PR_DISPLAY_NAME_W)
            If propsToGet IsNot Nothing Then
                Dim res As HResult = table.SetColumns(propsToGet.ToArray, SetColumnsFlags.None)
                ' Only this second SetColumns throws on failure, using the table's GETLASTERROR.
                If Not res.Success Then Throw res(AddressOf table.GETLASTERROR, "")
            End If
            Dim result As HResult = table.SeekRow(Bookmarks.BEGINNING, 0, Nothing)

            Dim rows() As T = Nothing
            result = table.QueryRows(Of T)(RowRequestCount, QueryRowsFlags.None, rows)

            ' Batches are appended in order. The loop stops on a failed QueryRows or an empty
            ' batch, so a later failure keeps the rows gathered so far.
            Do While result.Success
                If rows.Length Then
                    _rows.AddRange(rows)
                End If
                result = table.QueryRows(Of T)(RowRequestCount, QueryRowsFlags.None, rows)
                If rows.Count = 0 Then Exit Do
            Loop
        End Sub
        ''' <summary>
        ''' Indexing returns the base TableRow, while enumeration yields T, so callers need a cast
        ''' to reach subclass members by index.
        ''' </summary>
        Default ReadOnly Property Row(index As Integer) As TableRow
            Get
                Return _rows(index)
            End Get
        End Property
        ReadOnly Property Count As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _rows.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TableRow
        Inherits MapiProps
        Implements ITableRow

        Friend Sub New()
            MyBase.New(True)
        End Sub
        ''' <summary>
        ''' Stores the given dictionary itself, so later changes to that dictionary show in this
        ''' row.
        ''' </summary>
        Friend Sub AssignFrom(props As Concurrent.ConcurrentDictionary(Of PropTag, PropValue))
            _props = props
        End Sub

        Friend Sub New(props As MapiProps, ParamArray PropsToGet As Tags())
            Me.New(props, CType(PropsToGet, IEnumerable(Of Tags)))
        End Sub

        ''' <summary>
        ''' Leaves Initializing True; the subclass constructors that call this one set it to False
        ''' when they finish.
        ''' </summary>
        Friend Sub New(props As MapiProps, PropsToGet As IEnumerable(Of Tags))
            MyBase.New(True)
            Initializing = True
            ' Nothing is treated as an empty list, which means copy every property of the source.
            If PropsToGet Is Nothing Then PropsToGet = {}
            If PropsToGet.Count = 0 Then
                For Each propval In props
                    _propTags.Add(propval.PropTag.Prop)
                    Me(propval.PropTag.Prop) = propval
                Next
            Else
                ' Every requested tag gets an entry. A MapiException becomes an error value with
                ' its code, and any other exception becomes HResult.Unrecognized, so one bad
                ' property does not stop the copy.
                For Each pp In PropsToGet
                    Try
                        Dim propval As PropValue = props.PropExplicit(CType(pp, Structs.PropTag))
                        Me(pp) = propval
                    Catch ex As MapiException
                        Me(pp) = New PropValue(pp, ex.Error)
                    Catch
                        Me(pp) = New PropValue(pp, Structs.HResult.Unrecognized)
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Initializing stays True while values are filled in, so storing them is not treated as an
        ''' edit, and is cleared at the end.
        ''' </summary>
        Public Sub New(row As SRow)
            MyBase.New(True)
            Initializing = True
            For Each sprop As Structs.SPropValue In row.Values.Props
                _propTags.Add(sprop.PropTag.Prop)
                Me(sprop.PropTag.Prop) = New PropValue(sprop)
            Next
            Initializing = False
        End Sub
        ''' <summary>
        ''' Rows are read-only: SaveChanges, DeleteProps and CopyProps throw, and both RefreshProps
        ''' overloads do nothing.
        ''' </summary>
        Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
            Throw New NotImplementedException($"Error:  Method not implemented for Tables. @SaveChanges: {System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName}->{System.Reflection.MethodBase.GetCurrentMethod.Name}")
        End Sub

        Public Overrides Sub RefreshProps()
        End Sub

        Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
        End Sub

        Public Shared Widening Operator CType(ByVal row As Structs.SRow) As TableRow
            Return New TableRow(row)
        End Operator

        Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
            Throw New NotImplementedException($"Error:  Method not implemented for Tables. @DeleteProps: {System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName}->{System.Reflection.MethodBase.GetCurrentMethod.Name}")
        End Sub

        Public Overrides Sub CopyProps(toObject As IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
            Throw New NotImplementedException($"Error:  Method not implemented for Tables. @CopyProps: {System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName}->{System.Reflection.MethodBase.GetCurrentMethod.Name}")
        End Sub
    End Class
    Public Class StoreRow
        Inherits TableRow
        Dim _isArchiveMailbox As Boolean
        Public Shared Widening Operator CType(row As Structs.SRow) As StoreRow
            Return New StoreRow(row)
        End Operator
        Friend Sub New()
            MyBase.New()
        End Sub
        Friend Sub New(store As Store, ParamArray PropsToGet() As Tags)
            Me.New(store, CType(PropsToGet, IEnumerable(Of Tags)))
        End Sub
        Friend Sub New(store As Store, PropsToGet As IEnumerable(Of Tags))
            MyBase.New(store, PropsToGet)
            'Indicates that after the call to ctor, init requirements are complete.  This will enable dirty props to initiate a save operation apart from simply changing the value in a prop
            Initializing = False
        End Sub

        Public Sub New(row As SRow)
            MyBase.New(row)
        End Sub
        ''' <summary>
        ''' Without the property the getter falls through and VB returns the default Guid.
        ''' </summary>
        Public ReadOnly Property EmsmdbSectionUID As Guid
            Get
                If HasProp(Tags.PR_EMSMDB_SECTION_UID) Then Return PropExplicit(Tags.PR_EMSMDB_SECTION_UID)?.AsGuid
            End Get
        End Property

        Public ReadOnly Property IsDefaultStore As Boolean
            Get
                ' Returns False when PR_DEFAULT_STORE is absent.
                If HasProp(Tags.PR_DEFAULT_STORE) Then
                    Return BooleanProp(Tags.PR_DEFAULT_STORE)
                End If
            End Get
        End Property

        Public ReadOnly Property ServiceUID As Guid
            Get
                If HasProp(Tags.PR_SERVICE_UID) Then Return Prop(Tags.PR_SERVICE_UID).AsGuid
            End Get
        End Property

        Public ReadOnly Property ProviderUID As Guid
            Get
                If HasProp(Tags.PR_PROVIDER_UID) Then Return Prop(Tags.PR_PROVIDER_UID).AsGuid
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                ' Returns Nothing when no display-name property is present.
                If HasPropID(Tags.PR_DISPLAY_NAME_W) Then Return AnsiProp(Tags.PR_DISPLAY_NAME_W)
            End Get
        End Property
        Public ReadOnly Property MDBTypeGuid As Guid
            Get
                If HasProp(Tags.PR_MDB_PROVIDER) Then Return Prop(Tags.PR_MDB_PROVIDER).AsGuid
            End Get
        End Property

        ''' <summary>
        ''' An archive mailbox reports StoreTypeArchive, so it never counts as an Exchange mailbox
        ''' here even when its provider GUID is a mailbox GUID.
        ''' </summary>
        Public ReadOnly Property IsExchangeMailboxStore As Boolean
            Get
                Return StoreType = StoreType.StoreTypePrivateMailbox OrElse StoreType = StoreType.StoreTypePrimaryMailbox
            End Get
        End Property
        Public ReadOnly Property IsPublicFolderStore As Boolean
            Get
                Return StoreType = StoreType.StoreTypePublic
            End Get
        End Property
        Public ReadOnly Property IsPstStore As Boolean
            Get
                Return StoreType = StoreType.StoreTypePst
            End Get
        End Property
        Public ReadOnly Property IsArchiveMailbox As Boolean
            Get
                ' A store is an archive when its entry ID is a MailboxStoreEntryID whose X500
                ' contains "/guid=" (case-insensitive) after the first character; a match at
                ' position 0 does not count.
                If TypeOf EntryID Is MailboxStoreEntryID AndAlso DirectCast(EntryID, MailboxStoreEntryID).MailboxX500.IndexOf("/guid=", StringComparison.OrdinalIgnoreCase) > 0 Then Return True
                Return False
            End Get
        End Property
        Public ReadOnly Property StoreType As StoreType
            Get
                ' The archive check comes first and overrides the provider GUID. Otherwise
                ' PR_MDB_PROVIDER picks the type, and unlisted GUIDs give StoreTypeUnknown.
                If IsArchiveMailbox Then Return StoreType.StoreTypeArchive
                Select Case MDBTypeGuid
                    Case MapiGuids.Guids.MDB_Iris
                        Return StoreType.StoreTypeIris
                    Case MapiGuids.Guids.MDB_LocalStore
                        Return StoreType.StoreTypeLocalStore
                    Case MapiGuids.Guids.MDB_PersistStore
                        Return StoreType.StoreTypeSharedPersistStore
                    Case MapiGuids.Guids.MDB_Personal
                        Return StoreType.StoreTypePst
                    Case MapiGuids.Guids.MDB_PrimaryUser
                        Return StoreType.StoreTypePrimaryMailbox
                    Case MapiGuids.Guids.MDB_Public
                        Return StoreType.StoreTypePublic
                    Case MapiGuids.Guids.MDB_Delegate
                        Return StoreType.StoreTypePrivateMailbox
                    Case Else
                        Return StoreType.StoreTypeUnknown
                End Select

            End Get
        End Property
    End Class
    Public Class AttachmentRow
        Inherits TableRow
        Public Shared Widening Operator CType(row As Structs.SRow) As AttachmentRow
            Return New AttachmentRow(row)
        End Operator
        Friend Sub New()
            MyBase.New()
        End Sub
        Public Sub New(row As Structs.SRow)
            MyBase.New(row)
        End Sub

        Friend Sub New(attachment As Attachment, PropsToGet As IEnumerable(Of Tags))
            MyBase.New(attachment, PropsToGet)
            Initializing = False
        End Sub
        Public ReadOnly Property Number As Integer
            Get
                ' -1 marks a missing PR_ATTACH_NUM, so it cannot be confused with attachment
                ' number 0.
                If HasProp(Tags.PR_ATTACH_NUM) Then Return Int32Prop(Tags.PR_ATTACH_NUM)
                Return -1
            End Get
        End Property
    End Class
    Public Class RecipientRow
        Inherits TableRow
        Public Shared Widening Operator CType(ByVal row As Structs.SRow) As RecipientRow
            Return New RecipientRow(row)
        End Operator
        Friend Sub New()
            MyBase.New()

        End Sub
        Public Sub New(row As Structs.SRow)
            MyBase.New(row)
        End Sub
        Friend Sub New(recip As Recipient, PropsToGet As IEnumerable(Of Tags))
            MyBase.New(recip, PropsToGet)
            Initializing = False
        End Sub
        Public ReadOnly Property DisplayName As String
            Get
                ' Returns Nothing when no display-name property is present.
                If HasPropID(Tags.PR_DISPLAY_NAME_W) Then Return AnsiProp(Tags.PR_DISPLAY_NAME_W)
            End Get
        End Property
    End Class
    Public Class FolderRow
        Inherits TableRow
        Implements ITableRow

        Public Shared Widening Operator CType(row As SRow) As FolderRow
            Return New FolderRow(row)
        End Operator
        Friend Sub New()
            MyBase.New()

        End Sub
        Public Sub New(row As SRow)
            MyBase.New(row)
        End Sub
        Friend Sub New(folder As Folder, ParamArray PropsToGet() As Tags)
            Me.New(folder, CType(PropsToGet, IEnumerable(Of Tags)))
        End Sub
        Friend Sub New(folder As Folder, PropsToGet As IEnumerable(Of Tags))
            MyBase.New(folder, PropsToGet)
            ' For cached-mode or PST stores, PR_ENTRYID and PR_PARENT_ENTRYID are overwritten with
            ' the source-key form of the folder's and its parent's entry IDs. The parent folder is
            ' opened only for this and disposed by the Using.
            If folder.Store.IsCachedMode OrElse folder.Store.StoreType = StoreType.StoreTypePst Then
                For Each pt As Tags In {Tags.PR_ENTRYID, Tags.PR_PARENT_ENTRYID}
                    Select Case pt
                        Case Tags.PR_ENTRYID
                            Me(pt) = {pt, folder.EntryID.AsSourceKey.ToArray}
                        Case Tags.PR_PARENT_ENTRYID
                            Using par = folder.GetParentFolder
                                Me(pt) = {pt, par.EntryID.AsSourceKey.ToArray}
                            End Using
                    End Select
                Next
            End If
            'Indicates that after the call to ctor, init requirements are complete.  This will enable dirty props to initiate a save operation apart from simply changing the value in a prop
            Initializing = False
        End Sub

        Public ReadOnly Property ParentID As EntryID
            Get
                ' Returns Nothing when PR_PARENT_ENTRYID is absent.
                If HasProp(Tags.PR_PARENT_ENTRYID) Then Return EntryIDProp(Tags.PR_PARENT_ENTRYID)
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Size As Long
            Get
                ' Prefers the 64-bit size when it is positive, then the 32-bit unsigned size, then
                ' 0. For example, an extended size of 0 and PR_MESSAGE_SIZE of 4096 gives 4096.
                If HasProp(Tags.PR_MESSAGE_SIZE_EXTENDED) AndAlso Int64Prop(Tags.PR_MESSAGE_SIZE_EXTENDED) > 0 Then Return Int64Prop(Tags.PR_MESSAGE_SIZE_EXTENDED)
                If HasProp(Tags.PR_MESSAGE_SIZE) Then Return Uint32Prop(Tags.PR_MESSAGE_SIZE)
                Return 0
            End Get
        End Property
        Public ReadOnly Property Depth As Integer
            Get
                ' Returns 0 when PR_DEPTH is absent.
                If HasProp(Tags.PR_DEPTH) Then Return Int32Prop(Tags.PR_DEPTH)
                Return 0
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                If HasPropID(Tags.PR_DISPLAY_NAME_W) Then Return AnsiProp(Tags.PR_DISPLAY_NAME_W)
            End Get
        End Property
        Public ReadOnly Property Comment As String
            Get
                If HasPropID(Tags.PR_COMMENT_W) Then Return AnsiProp(Tags.PR_COMMENT_W)
            End Get
        End Property
        Public ReadOnly Property ContainerClass As String
            Get
                If HasPropID(Tags.PR_CONTAINER_CLASS_W) Then Return AnsiProp(Tags.PR_CONTAINER_CLASS_W)
            End Get
        End Property
    End Class
    Public Class MessageRow
        Inherits TableRow

        Public Shared Widening Operator CType(row As SRow) As MessageRow
            Return New MessageRow(row)
        End Operator
        Friend Sub New()
            MyBase.New()
        End Sub
        Public Sub New(row As SRow)
            MyBase.New(row)
        End Sub
        Friend Sub New(message As Message, ParamArray PropsToGet() As Tags)
            Me.New(message, CType(PropsToGet, IEnumerable(Of Tags)))
        End Sub
        Friend Sub New(message As Message, PropsToGet As IEnumerable(Of Tags))
            MyBase.New(message, PropsToGet)
            'Indicates that after the call to ctor, init requirements are complete.  This will enable dirty props to initiate a save operation apart from simply changing the value in a prop
            Initializing = False
        End Sub

        Public ReadOnly Property Subject As String
            Get
                ' Returns Nothing when the subject property is absent.
                If HasPropID(Tags.PR_SUBJECT_W) Then Return AnsiProp(Tags.PR_SUBJECT_W)
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property MessageClass As String
            Get
                If HasPropID(Tags.PR_MESSAGE_CLASS_W) Then Return AnsiProp(Tags.PR_MESSAGE_CLASS_W)
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Size As Integer
            Get
                ' Reads PR_MESSAGE_SIZE as a signed 32-bit value and falls through to 0 when
                ' absent, unlike FolderRow.Size, which returns a Long and also checks the extended
                ' size.
                If HasProp(Tags.PR_MESSAGE_SIZE) Then Return Int32Prop(Tags.PR_MESSAGE_SIZE)
            End Get
        End Property
    End Class

End Namespace

Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Wrappers

''' <summary>Handler of Folder.ContentsChanged (a change in the contents table that BeginContentsNotify watches).</summary>
Public Delegate Sub ContentsChangedEventHandler(Notif As NOTIFICATION_TABLE, tag As Object)

''' <summary>The basic part of Folder: its interface, names, children, items, tables and moves.</summary>
Partial Public Class Folder
    Private _folderOpenFlag As ContainerOpenEntryFlags
    ''' <summary>
    ''' Handed unchanged to every Folder that ChildFolderFromID and NewFolder open.
    ''' </summary>
    Private _ConnectedServer As Utils.ServerBindingInfo

    Public ReadOnly Property IMapiFolder As COM.IMAPIFolder
        Get
            Return _folder
        End Get
    End Property

    Public ReadOnly Property ConnectedServer As Utils.ServerBindingInfo
        Get
            Return _ConnectedServer
        End Get
    End Property

    Public Property DisplayName As String
        Get
            ' Returns "" when the property is absent. The setter always writes the Unicode tag.
            If HasPropID(Tags.PR_DISPLAY_NAME) Then Return TextProp(Strings.PR_DISPLAY_NAME)
            Return ""
        End Get
        Set(value As String)
            Prop(Tags.PR_DISPLAY_NAME_W) = PropValue.Factory(Tags.PR_DISPLAY_NAME_W, value)
        End Set
    End Property

    Public Property Comment As String
        Get
            If HasPropID(Tags.PR_COMMENT) Then Return TextProp(Strings.PR_COMMENT)
            Return ""
        End Get
        Set(value As String)
            Prop(Tags.PR_COMMENT_W) = PropValue.Factory(Tags.PR_COMMENT_W, value)
        End Set
    End Property

    Public ReadOnly Property ContentCount As Integer
        Get
            ' Reads as 0 when the store did not supply the count.
            If HasProp(Tags.PR_CONTENT_COUNT) Then Return Int32Prop(Ints.PR_CONTENT_COUNT)
            Return 0
        End Get
    End Property

    ''' <summary>The folder's source key (database GUID and global counter).</summary>
    Public ReadOnly Property FolderID As PR_SOURCE_KEY
        Get
            ' This is worked out from the entry ID bytes, not read as a property. A 46-byte folder
            ' ID gives the GUID at byte 22 and the counter at byte 38.
            Return EntryID.AsSourceKey
        End Get
    End Property

    ''' <summary>The store's root folder has no parent (its parent entry ID is its own).</summary>
    Public ReadOnly Property IsRoot As Boolean
        Get
            Return WellKnownType = Store.WellKnownFolderTypes.StoreRoot
        End Get
    End Property

    Public ReadOnly Property WellKnownType As Store.WellKnownFolderTypes
        Get
            ' The store matches the entry ID against its well-known folders, and Unknown means no
            ' match.
            Return _store.IsWellKnownFolderID(EntryID)
        End Get
    End Property

    Public ReadOnly Property IsWellKnownFolder As Boolean
        Get
            Return WellKnownType <> Store.WellKnownFolderTypes.Unknown
        End Get
    End Property

    ''' <summary>The names of the child folders with their entry IDs (with tokens for well-known folders when asked).</summary>
    Default Public ReadOnly Property Children(includeWellKnownTokens As Boolean) As Dictionary(Of String, EntryID)
        Get
            ' Keys are compared case-insensitively. When two children share a name, the first row
            ' read keeps the key.
            Dim r As New Dictionary(Of String, EntryID)(StringComparer.OrdinalIgnoreCase)
            ' This reads one level only, asking for just the entry ID and display name.
            For Each row In IterateSubfolders(False, __hierarchyTableRowRequestCount, {Tags.PR_ENTRYID, Tags.PR_DISPLAY_NAME})
                Dim id = row.EntryID
                Dim name = row.TextProp(Strings.PR_DISPLAY_NAME)
                If Not r.ContainsKey(name) Then r(name) = id
                If includeWellKnownTokens Then
                    Dim wk = _store.IsWellKnownFolderID(id)
                    ' A well-known child gets a second key made of its type name in braces, next
                    ' to its display-name key. Both keys map to the same entry ID.
                    If wk <> Store.WellKnownFolderTypes.Unknown Then r("{" & wk.ToString & "}") = id
                End If
            Next
            Return r
        End Get
    End Property

    Public Function IterateSubfolders(includeSubTree As Boolean, propsToGet As IEnumerable(Of Tags)) As IEnumerable(Of FolderRow)
        ' Nothing and an empty tag list both go down as Nothing.
        Return IterateSubfolders(includeSubTree, __hierarchyTableRowRequestCount, If(propsToGet?.Any, propsToGet, Nothing))
    End Function

    Public Function ChildFolderFromID(childID As EntryID, flags As ContainerOpenEntryFlags) As Folder
        UpdateLastUseOfInterface()
        Dim child As COM.IMAPIFolder = Nothing
        ' The child is opened through this folder. On failure the exception carries the folder's
        ' last error text and the entry ID in hex.
        Dim hr = _folder.OpenEntry(childID, Nothing, flags, Nothing, child)
        If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, $"Failing folder ID is: {childID}")
        Return New Folder(child, flags, _store, _ConnectedServer)
    End Function

    Public Function ItemFromID(itemID As EntryID, flags As ContainerOpenEntryFlags) As Message
        UpdateLastUseOfInterface()
        Dim item As COM.IMessage = Nothing
        Dim hr = _folder.OpenEntry(itemID, Nothing, flags, Nothing, item)
        If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, $"Failing item ID is: {itemID}")
        Return Message.FromIMessage(item, _store, True)
    End Function

    Public Function ItemFromID(itemID As PR_SOURCE_KEY, flags As ContainerOpenEntryFlags) As Message
        ' The message entry ID is built from this folder's entry ID plus the source key. It is
        ' marked public when the store is a public folder store.
        Return ItemFromID(EntryID.CreateMessageID(itemID.DatabaseGuid.ToByteArray, itemID.GlobalCounter, _store.StoreType = StoreType.PublicFolder), flags)
    End Function

    ''' <summary>Creates a child folder (or, with OpenIfExists, opens the one of that name).</summary>
    Public Function NewFolder(name As String, flags As CreateFolderFlags, containerClass As String, comment As String, searchFolder As Boolean) As Folder
        UpdateLastUseOfInterface()
        Dim child As COM.IMAPIFolder = Nothing
        ' The Unicode flag is always added, so name and comment go down as Unicode whatever the
        ' caller passes.
        Dim hr = _folder.CreateFolder(If(searchFolder, FolderTypes.Search, FolderTypes.Generic), name, comment, Nothing, flags Or CreateFolderFlags.Unicode, child)
        If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, $"Creating folder '{name}'")
        Dim f As New Folder(child, ContainerOpenEntryFlags.Modify, _store, _ConnectedServer)
        ' The container class is written and saved only when it differs. This keeps an opened
        ' existing folder from being saved needlessly.
        If Not String.IsNullOrEmpty(containerClass) AndAlso f.TextProp(Strings.PR_CONTAINER_CLASS) <> containerClass Then
            f.Prop(Tags.PR_CONTAINER_CLASS_W) = PropValue.Factory(Tags.PR_CONTAINER_CLASS_W, containerClass)
            f.SaveChanges()
        End If
        Return f
    End Function

    ''' <summary>Creates a message in the folder with its class and subject (not yet saved).</summary>
    Public Function NewItem(flags As CreateMessageFlags, reserved As Integer, messageClass As String, subject As String) As Message
        UpdateLastUseOfInterface()
        Dim msg As COM.IMessage = Nothing
        Dim hr = _folder.CreateMessage(Nothing, flags, msg)
        If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, "Creating a message")
        Dim m = Message.FromIMessage(msg, _store, True)
        ' Class and subject are set but nothing is saved. The caller must save the message for it
        ' to persist.
        m.Prop(Tags.PR_MESSAGE_CLASS_W) = PropValue.Factory(Tags.PR_MESSAGE_CLASS_W, messageClass)
        m.Subject = subject
        Return m
    End Function

    ''' <summary>Opens one of the folder's tables with the given columns.</summary>
    Public Function GetTable(Of RowType As ITableRow)(tableType As FolderTableTypes, columns As IEnumerable(Of Tags)) As FolderTable(Of RowType)
        UpdateLastUseOfInterface()
        Dim table As COM.IMAPITable = Nothing
        Dim iemt As COM.IExchangeModifyTable = Nothing
        ' &H80000000 is added only when the store supports Unicode. The contents cases then add
        ' &H40 for associated and &H8 for deleted, so &H48 is both. The subtree hierarchy adds
        ' &H1.
        Dim flags As Integer = If(StoreSupportsUnicode, &H80000000, 0)
        Dim hr As HResult
        Select Case tableType
            Case FolderTableTypes.Contents
                hr = _folder.GetContentsTable(flags, table)
            Case FolderTableTypes.AssociatedContents
                hr = _folder.GetContentsTable(flags Or &H40, table)
            Case FolderTableTypes.DeletedContents
                hr = _folder.GetContentsTable(flags Or &H8, table)
            Case FolderTableTypes.DeletedAssociatedContents
                hr = _folder.GetContentsTable(flags Or &H48, table)
            Case FolderTableTypes.HierarchyOneLevel
                hr = _folder.GetHierarchyTable(flags, table)
            Case FolderTableTypes.HierarchySubtree
                hr = _folder.GetHierarchyTable(flags Or &H1, table)
            Case FolderTableTypes.DeletedFolders
                hr = _folder.GetHierarchyTable(flags Or &H8, table)
            Case Else
                ' Every table type not listed above goes through the modify-table interface. Rules
                ' opens the rules table and any other type opens the ACL table.
                hr = _folder.OpenProperty(If(tableType = FolderTableTypes.Rules, Tags.PR_RULES_TABLE, Tags.PR_ACL_TABLE), MapiGuids.Guids.IID_IExchangeModifyTable, 0, 0, iemt)
                ' The modify-table object is kept and passed to FolderTable along with the table
                ' read from it.
                If hr.Success Then hr = iemt.GetTable(0, table)
        End Select
        If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, $"Opening the {tableType} table")
        ' Without columns, the table keeps the provider's default column set.
        If columns IsNot Nothing AndAlso columns.Any Then table.SetColumns(columns.ToArray, 0)
        ' The store's table list is shared by all of its folders, hence the lock.
        SyncLock _store._connectedTables
            _store._connectedTables.Add(table)
        End SyncLock
        Return New FolderTable(Of RowType)(Me, tableType, table, iemt, columns)
    End Function

    ''' <summary>The entries of the folder's permissions (ACL) table.</summary>
    Public Iterator Function IteratePermissions() As IEnumerable(Of AccessControlEntry)
        ' The Using sits inside the iterator, so the table is released when enumeration ends or
        ' the enumerator is disposed, not when the method returns.
        Using tbl = GetTable(Of TableRow)(FolderTableTypes.Permissions, {Tags.PR_MEMBER_ID, Tags.PR_MEMBER_ENTRYID, Tags.PR_MEMBER_NAME_W, Tags.PR_MEMBER_RIGHTS})
            For Each row In tbl.IterateRows()
                Yield New AccessControlEntry(row.Int64Prop(LargeInts.PR_MEMBER_ID), row.BinaryProp(Binaries.PR_MEMBER_ENTRYID), row.TextProp(Strings.PR_MEMBER_NAME), CType(row.Int32Prop(Ints.PR_MEMBER_RIGHTS), FolderRights))
            Next
        End Using
    End Function

    ''' <summary>The rows of one folder's (associated) contents table that pass the query and, when a date tag is
    ''' given, lie within the non-empty date bounds.</summary>
    Private Iterator Function GetMessagesProcessor(folder As Folder, associated As Boolean, query As QueryParser.Parser, columns As IEnumerable(Of Tags),
                                                   dateTag As Dates, onOrAfter As Date, onOrBefore As Date) As IEnumerable(Of MessageRow)
        ' The date column is added so the filter can read it. Distinct avoids asking for it twice.
        If dateTag <> 0 Then columns = columns.Concat({CType(dateTag, Tags)}).Distinct
        Using tbl = folder.GetTable(Of MessageRow)(If(associated, FolderTableTypes.AssociatedContents, FolderTableTypes.Contents), columns)
            For Each row In tbl.IterateRows()
                If dateTag <> 0 Then
                    Dim d = row.DateProp(dateTag)
                    ' Date.MinValue means no bound on that side, and a row without the date is
                    ' skipped. For example, with only onOrAfter set, rows dated before it are
                    ' dropped and later ones pass.
                    If Not d.HasValue OrElse (onOrAfter <> Date.MinValue AndAlso d < onOrAfter) OrElse (onOrBefore <> Date.MinValue AndAlso d > onOrBefore) Then Continue For
                End If
                ' The query runs only on rows that passed the date filter.
                If query.Test(folder, row) Then Yield row
            Next
        End Using
    End Function

    ''' <summary>The folder's path from the store root, read up the parent chain.</summary>
    Public Function TokenizedFullPath(useHierarchyCache As Boolean, includeRoot As Boolean) As TokenizedFolderPath
        Dim cached As TokenizedFolderPath = Nothing
        ' On a cache hit the stored path is returned without opening any parent.
        If useHierarchyCache AndAlso _store.checkHierarchyCache(EntryID, cached) Then Return cached
        Dim names As New Stack(Of FolderPathToken)
        Dim wk = WellKnownType
        ' The stack starts with this folder. Ancestors are pushed on top, so iterating the stack
        ' yields them from the top-most ancestor down to this folder.
        names.Push(If(wk = Store.WellKnownFolderTypes.Unknown, New FolderPathToken(DisplayName), New FolderPathToken(wk, DisplayName)))
        If Not IsRoot Then
            Dim parent = GetParentFolder()
            ' The walk stops at the root or when no parent is returned, so the root itself is
            ' never pushed.
            Do Until parent Is Nothing OrElse parent.IsRoot
                Using parent
                    Dim pwk = parent.WellKnownType
                    names.Push(If(pwk = Store.WellKnownFolderTypes.Unknown, New FolderPathToken(parent.DisplayName), New FolderPathToken(pwk, parent.DisplayName)))
                    parent = parent.GetParentFolder
                End Using
            Loop
            ' Releases the root reached at the end of the walk, if any.
            parent?.Dispose()
        End If
        Dim path As New TokenizedFolderPath
        For Each token In names
            path = path.Concat(token)
        Next
        ' The result is stored with the current time, replacing any earlier entry for this entry
        ' ID.
        _store.hierarchyCache(EntryID) = (path, Now)
        Return path
    End Function

    Public Function Pathname(delimiter As String) As String
        ' Uses the hierarchy cache, so a rename that happened after caching may not show.
        Return TokenizedFullPath(True, True).ToString(FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, delimiter, False)
    End Function

    ''' <summary>The summed PR_MESSAGE_SIZE_EXTENDED of the folder and (if asked) its subfolders.</summary>
    Public Function SubtreeSize(includeSubfolders As Boolean) As Long
        ' The folder's own size plus one subtree row for each descendant. Rows without the
        ' property add nothing.
        Dim size As Long = If(HasProp(Tags.PR_MESSAGE_SIZE_EXTENDED), Int64Prop(LargeInts.PR_MESSAGE_SIZE_EXTENDED), 0)
        If includeSubfolders Then
            For Each row In IterateSubfolders(True, {Tags.PR_MESSAGE_SIZE_EXTENDED})
                If row.HasProp(Tags.PR_MESSAGE_SIZE_EXTENDED) Then size += row.Int64Prop(LargeInts.PR_MESSAGE_SIZE_EXTENDED)
            Next
        End If
        Return size
    End Function

    ''' <summary>The item count of the folder and (if asked) its subfolders.</summary>
    Public Function ExpandedContentCount(includeSubfolders As Boolean) As Long
        ' Accumulated in a Long so the sum over many subfolders does not overflow Int32.
        Dim count As Long = ContentCount
        If includeSubfolders Then
            For Each row In IterateSubfolders(True, {Tags.PR_CONTENT_COUNT})
                If row.HasProp(Tags.PR_CONTENT_COUNT) Then count += row.Int32Prop(Ints.PR_CONTENT_COUNT)
            Next
        End If
        Return count
    End Function

    ''' <summary>Copies this folder (with its subfolders and items) into destination, or moves it with CopyFolderFlags.Move.</summary>
    Public Sub MoveCopyTo(destination As Folder, flags As CopyFolderFlags)
        UpdateLastUseOfInterface()
        Using parent = GetParentFolder()
            ' CopyFolder is called on the parent with this folder's entry ID, so the parent is
            ' opened only for this call and disposed afterwards.
            Dim hr = parent.IMapiFolder.CopyFolder(EntryID, Nothing, destination.IMapiFolder, Nothing, IntPtr.Zero, Nothing, flags)
            If Not hr.Success Then Throw hr(AddressOf parent.IMapiFolder.GETLASTERROR, $"Copying folder {DisplayName}")
        End Using
    End Sub
End Class

Partial Public Class FolderTable(Of RowType As ITableRow)
    Friend Sub New(folder As Folder, tableType As FolderTableTypes, table As COM.IMAPITable, iemt As COM.IExchangeModifyTable, columns As IEnumerable(Of Tags))
        _folder = folder
        _tableType = tableType
        _table = table
        _iemt = iemt
        Me.Columns = columns
        ' Each FolderTable gets its own new identifier, even when it wraps the same kind of table.
        TableID = Guid.NewGuid
    End Sub
End Class

Imports System.Threading
Imports System.Text
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Enums
Imports System.Linq
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Interfaces
Imports Mapi.NET.MapiGuids.Guids
Imports Mapi.NET.stdIO
Imports System.Data

Imports System.Runtime.CompilerServices
Imports System.Security
Imports System.ComponentModel

Partial Public Class Folder : Inherits MapiProps : Implements IDisposable

  ''' <summary>
  ''' Wraps an open MAPI folder so callers can save its rules, watch its contents table for changes,
  ''' and add, change or remove its permission entries. Each public member first stamps the
  ''' interface's last-use time. Rule and permission writes go through the same path: build a row
  ''' list, open the folder's rules or ACL property as an Exchange modify table, and apply the rows,
  ''' retrying once when the server answers NO_ACCESS or NO_SUPPORT. Opened folders and notification
  ''' tables are registered in the owning store's shared lists under a lock. These shared tuning
  ''' values start with built-in defaults and are replaced by the static constructor.
  ''' </summary>
  Friend Shared __networkErrorRetryCount As Integer = 5
  Friend Shared __networkErrorRetryDelayMS As Integer = 500
  Friend Shared __contentsTableRowRequestCount As Integer = 20
  Friend Shared __permissionsTableRowRequestCount As Integer = 1
  Friend Shared __rulesTableRowRequestCount As Integer = 1
  Friend Shared __hierarchyTableRowRequestCount As Integer = 20
  Friend Shared __folderFullpathCacheExpireMS As Integer = 10
  Friend Shared __jan012021 As New Date(2021, 1, 1, 0, 0, 0)


  Public Shared ReadOnly FolderSettings As SettingsManager.CustomSettings = Utils.Utils.Settings.ChildSettings("MapiFolder")

  ''' <summary>
  ''' Runs once before the first use of the type; for each setting it reads the stored value,
  ''' falling back to the same default as the field initializer, then writes that value back so
  ''' every key is present in the "MapiFolder" settings afterwards.
  ''' </summary>
  Shared Sub New()
    __networkErrorRetryCount = FolderSettings.GetValue(Of Integer)("NetworkErrorRetryCount", 5)
    FolderSettings.SetValue(Of Integer)("NetworkErrorRetryCount", __networkErrorRetryCount)

    __networkErrorRetryDelayMS = FolderSettings.GetValue(Of Integer)("NetworkErrorRetryDelayMS", 500)
    FolderSettings.SetValue(Of Integer)("NetworkErrorRetryDelayMS", __networkErrorRetryDelayMS)

    __contentsTableRowRequestCount = FolderSettings.GetValue(Of Integer)("ContentsTableRowRequestCount", 20)
    FolderSettings.SetValue(Of Integer)("ContentsTableRowRequestCount", __contentsTableRowRequestCount)

    __permissionsTableRowRequestCount = FolderSettings.GetValue(Of Integer)("PermissionsTableRowRequestCount", 1)
    FolderSettings.SetValue(Of Integer)("PermissionsTableRowRequestCount", __permissionsTableRowRequestCount)

    __rulesTableRowRequestCount = FolderSettings.GetValue(Of Integer)("RulesTableRowRequestCount", 1)
    FolderSettings.SetValue(Of Integer)("RulesTableRowRequestCount", __rulesTableRowRequestCount)

    __hierarchyTableRowRequestCount = FolderSettings.GetValue(Of Integer)("HierarchyTableRowRequestCount", 20)
    FolderSettings.SetValue(Of Integer)("HierarchyTableRowRequestCount", __hierarchyTableRowRequestCount)

    __folderFullpathCacheExpireMS = FolderSettings.GetValue(Of Integer)("FolderFullPathCacheExpireMS", 10)
    FolderSettings.SetValue(Of Integer)("FolderFullPathCacheExpireMS", __folderFullpathCacheExpireMS)

  End Sub

  ''' <summary>
  ''' Loads the folder's properties and only then registers the instance in the store's
  ''' connected-folder list; if either step throws, the COM folder is disposed and the exception
  ''' rethrown, so a failed construction leaves no open interface behind.
  ''' </summary>
  Friend Sub New(folder As COM.IMAPIFolder, openWithFlags As ContainerOpenEntryFlags, store As Store, connectedServer As Utils.ServerBindingInfo)
    MyBase.New(folder)
    _folder = folder
    _store = store
    _folderOpenFlag = openWithFlags
    ' With no server given, the folder inherits the store's binding, so a folder is always tied to
    ' some server record.
    If connectedServer Is Nothing Then connectedServer = store.ConnectedServerInfo
    _ConnectedServer = connectedServer
    Try
      RefreshProps()
      SyncLock _store._connectedFolders
        _store._connectedFolders.Add(Me)
      End SyncLock
      ' Set after registration succeeds, so the open time is recorded only for folders that were
      ' fully constructed.
      _FolderOpenTime = Now
    Catch ex As Exception
      folder.Dispose()
      Throw
    End Try
  End Sub

  Public ReadOnly Property FolderOpenTime As Date

  Public ReadOnly Property InCall As Boolean
    Get
      Return _folder.InCall
    End Get
  End Property

  Public ReadOnly Property LastUseOfInterface As DateTime
    Get
      Return _folder.LastUseOfInterface
    End Get
  End Property

  Public Sub UpdateLastUseOfInterface()
    _folder.UpdateLastUseOfInterface()
  End Sub

  ''' <summary>
  ''' Store roots and the three well-known subtrees get fixed labels; any other folder is shown by
  ''' its path joined with backslashes.
  ''' </summary>
  Public Overrides Function ToString() As String
    UpdateLastUseOfInterface()
    If IsRoot Then Return "Mapifolder: StoreRoot"
    Select Case WellKnownType
      Case = Store.WellKnownFolderTypes.IPMSubtree
        Return "MapiFolder: VisibleRoot"
      Case = Store.WellKnownFolderTypes.NON_IPMSubtree
        Return "MapiFolder: Non-visibleRoot"
      Case = Store.WellKnownFolderTypes.PublicFolders
        Return "MapiFolder: All Public Folders"
      Case Else
        Return $"MapiFolder: {Pathname("\")}"
    End Select
  End Function
  Public ReadOnly Property Store As Store
    Get
      UpdateLastUseOfInterface()
      Return _store
    End Get
  End Property

  Friend ReadOnly Property IsValid As Boolean
    Get
      UpdateLastUseOfInterface()
      ' A folder counts as valid only while its wrapper exists and its handle has not been marked
      ' invalid.
      Return _folder IsNot Nothing AndAlso Not _folder.IsInvalid
    End Get
  End Property


  ''' <summary>
  ''' Array overload that forwards to the enumerable version and drops its result.
  ''' </summary>
  Public Sub SaveRules(rules() As Rule)
    UpdateLastUseOfInterface()
    SaveRules(rules.AsEnumerable())
  End Sub

  ''' <summary>
  ''' Added and modified rules are sent whole, while a removed rule is identified only by its
  ''' PR_RULE_ID; all rows go to the server in one ModifyTable call on the folder's rules table.
  ''' </summary>
  Public Function SaveRules(rules As IEnumerable(Of Rule), Optional ReplaceExisting As Boolean = False) As Long
    UpdateLastUseOfInterface()
    Dim rows As New RowListForModifyTable
    For Each currentRule In rules
      Select Case currentRule.RuleUpdateOperation
        Case RuleUpdateOperation.Add
          rows.Add(flags:=RowEntryFlags.ROW_ADD, currentRule)
        Case RuleUpdateOperation.Remove
          rows.Add(flags:=RowEntryFlags.ROW_REMOVE, PropValue.Factory(Tags.PR_RULE_ID, currentRule.ID))
        Case RuleUpdateOperation.Modify
          rows.Add(flags:=RowEntryFlags.ROW_MODIFY, currentRule)
      End Select
    Next

    Dim PropertyTable As COM.IExchangeModifyTable
    Dim tried As Boolean = False
    ' If the rules table cannot be opened the loop body never runs and the exception is built from
    ' the folder's own last error.
    Dim h As HResult = IMapiFolder.OpenProperty(Tags.PR_RULES_TABLE, IID_IExchangeModifyTable,
                                                       Nothing, 0, PropertyTable)
    While h.Success
      Using PropertyTable
        h = PropertyTable.ModifyTable(0, rows)
      End Using
      ' NO_ACCESS and NO_SUPPORT are treated as possibly transient: the first one waits 250 ms and
      ' loops, a second one throws; any other failure throws at once.
      If Not h.Success AndAlso (h.MapiError = Mapi_Error.NO_ACCESS OrElse h.MapiError = Mapi_Error.NO_SUPPORT) Then
        If tried Then Throw h.ToMapiException(AddressOf PropertyTable.GETLASTERROR, "")
        tried = True
        ' Joining the current thread with a timeout simply blocks it for 250 ms before the next
        ' attempt.
        Thread.CurrentThread.Join(250)
      ElseIf Not h.Success Then
        Throw h.ToMapiException(AddressOf PropertyTable.GETLASTERROR, "")
      Else
        ' Success returns Nothing, which for a Long result is 0.
        Return Nothing
      End If
    End While
    Throw h.ToMapiException(AddressOf IMapiFolder.GETLASTERROR, "")
  End Function

  ''' <summary>
  ''' At most one notification table exists per folder; it stays open and registered with the store
  ''' until EndContentsNotify releases it.
  ''' </summary>
  Private contentsTableForNotify As COM.IMAPITable
  Private contentsTableAdviseSink As AdviseSink
  Public Event ContentsChanged As ContentsChangedEventHandler

  ''' <summary>
  ''' Maps each advise connection ID to the caller's tag, so events can hand that tag back to
  ''' handlers.
  ''' </summary>
  Private contentsNotifyTags As New Dictionary(Of Integer, Object)
  Public Sub BeginContentsNotify()
    ' An empty column array makes the array overload skip SetColumns, so the table keeps its
    ' default columns.
    BeginContentsNotify(Nothing, New Tags() {})
  End Sub
  Public Sub BeginContentsNotify(tag As Object, TableColumns As IEnumerable(Of Tags))
    If TableColumns IsNot Nothing Then
      ' Zero property tags are filtered out before the columns are set; a Nothing column list is
      ' passed through unchanged.
      BeginContentsNotify(tag, TableColumns.Where(Function(__) CUInt(__) <> 0).ToArray())
    Else
      BeginContentsNotify(tag, Nothing)
    End If
  End Sub
  Public Sub BeginContentsNotify(tag As Object, TableColumns() As Tags)
    UpdateLastUseOfInterface()
    ' A second call while notifications are active returns at once, and its tag and columns are
    ' ignored.
    If contentsTableForNotify IsNot Nothing Then Return
    ' If the contents table cannot be opened, the method returns without raising an error and no
    ' notification is set up.
    Dim h As HResult = _folder.GetContentsTable(0, contentsTableForNotify)
    If h.Success Then
      SyncLock MyClass.Store._connectedTables
        MyClass.Store._connectedTables.Add(contentsTableForNotify)
      End SyncLock
      If TableColumns IsNot Nothing AndAlso TableColumns.Count <> 0 Then
        h = contentsTableForNotify.SetColumns(TableColumns, 0)
      End If
      Dim conID As Integer = 0
      contentsTableAdviseSink = New AdviseSink
      ' Subscribes only to table-modified events; the returned connection ID is kept on the sink
      ' so EndContentsNotify can unadvise it later.
      h = contentsTableForNotify.Advise(MapiConstants.fnevTableModified, contentsTableAdviseSink, conID)
      If h.Success Then
        Dim r As Integer = 0
        contentsTableForNotify.GetRowCount(r)
        contentsTableAdviseSink.ConnectionID = conID
      Else
        Throw h.ToMapiException(AddressOf contentsTableForNotify.GETLASTERROR, "")
      End If
      contentsNotifyTags(conID) = tag
      ' The handler is attached last, after the tag has been stored under the connection ID that
      ' tableNotify will look up.
      AddHandler contentsTableAdviseSink.TableNotification, AddressOf tableNotify
    End If
  End Sub

  ''' <summary>
  ''' Translates a sink callback into the public ContentsChanged event, passing along the tag that
  ''' was registered for that connection.
  ''' </summary>
  Private Sub tableNotify(n As NOTIFICATION_TABLE, connectionID As Integer)
    UpdateLastUseOfInterface()
    RaiseEvent ContentsChanged(n, contentsNotifyTags(connectionID))
  End Sub

  Public Sub EndContentsNotify()
    UpdateLastUseOfInterface()
    If contentsTableForNotify IsNot Nothing Then
      ' The result of Unadvise is not checked; the rest of the teardown runs whether or not it
      ' succeeded.
      If contentsTableForNotify.Unadvise(contentsTableAdviseSink.ConnectionID).Success Then
      End If
      ' Everything BeginContentsNotify set up is undone, so notifications can begin again.
      RemoveHandler contentsTableAdviseSink.TableNotification, AddressOf tableNotify
      ' Drops the tag for this connection so a later subscription does not inherit it.
      contentsNotifyTags.Remove(contentsTableAdviseSink.ConnectionID)
      SyncLock MyClass.Store._connectedTables
        MyClass.Store._connectedTables.Remove(contentsTableForNotify)
      End SyncLock
      contentsTableForNotify.Dispose()
      ' Clearing the field reopens the guard in BeginContentsNotify.
      contentsTableForNotify = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Each entry becomes one ROW_ADD row holding the member's entry ID and rights; every row is sent
  ''' in one ModifyTable call on the ACL table, using the same single retry as SaveRules.
  ''' </summary>
  Public Sub AddPermissions(ParamArray ACEs() As AccessControlEntry)
    UpdateLastUseOfInterface()
    Dim rows As New RowListForModifyTable
    For Each ace In ACEs
      Dim props As New List(Of PropValue)
      props.Add({Tags.PR_MEMBER_ENTRYID, ace.EntryID})
      props.Add({Tags.PR_MEMBER_RIGHTS, ace.Rights})
      rows.Add(flags:=RowEntryFlags.ROW_ADD, props.ToArray)
    Next

    Dim PropertyTable As COM.IExchangeModifyTable
    Dim tried As Boolean = False
    Dim h As HResult = IMapiFolder.OpenProperty(Tags.PR_ACL_TABLE, IID_IExchangeModifyTable,
                                                       Nothing, 0, PropertyTable)
    While h.Success
      Using PropertyTable
        h = PropertyTable.ModifyTable(0, rows)
      End Using
      If Not h.Success AndAlso (h.MapiError = Mapi_Error.NO_ACCESS OrElse h.MapiError = Mapi_Error.NO_SUPPORT) Then
        If tried Then Throw h.ToMapiException(AddressOf PropertyTable.GETLASTERROR, "")
        tried = True
        Thread.CurrentThread.Join(250)
      ElseIf Not h.Success Then
        Throw h.ToMapiException(AddressOf PropertyTable.GETLASTERROR, "")
      Else
        Return
      End If
    End While
    ' Reached only when the ACL table could not be opened, so the error comes from the folder.
    Throw h.ToMapiException(AddressOf IMapiFolder.GETLASTERROR, "")

  End Sub

  ''' <summary>
  ''' ParamArray form that always uses the atomic mode.
  ''' </summary>
  Public Sub SetPermissions(ParamArray entries() As AccessControlEntry)
    SetPermissions(entries.AsEnumerable(), True)
  End Sub
  ''' <summary>
  ''' Chooses one row per entry: adds name a member by entry ID, while modifies and removes name an
  ''' existing member by its member ID.
  ''' </summary>
  Public Sub SetPermissions(entries As IEnumerable(Of AccessControlEntry), Optional UseAtomicOperation As Boolean = True)
    UpdateLastUseOfInterface()
    Dim permissionsToAdd As New List(Of (EntryID, FolderRights))
    Dim modifyPermissions As New List(Of (Long, FolderRights))
    Dim removePermisions As New List(Of Long)
    Dim rows As New RowListForModifyTable
    For Each entry In entries
      Dim props As List(Of PropValue)
      Select Case entry.Modification
        Case ModifyRecipientsFlags.MODRECIP_ADD
          props = New List(Of PropValue)
          If entry.IsDefault Then
            ' The default member is addressed by member ID 0 and the anonymous member by -1
            ' instead of by entry ID.
            props.Add({Tags.PR_MEMBER_ID, CLng(0)})
          ElseIf entry.IsAnonymous Then
            props.Add({Tags.PR_MEMBER_ID, CLng(-1)})
          Else
            props.Add({Tags.PR_MEMBER_ENTRYID, entry.EntryID})
          End If
          props.Add({Tags.PR_MEMBER_RIGHTS, entry.Rights})
          rows.Add(flags:=RowEntryFlags.ROW_ADD, props.ToArray)
        Case ModifyRecipientsFlags.MODRECIP_MODIFY
          props = New List(Of PropValue)
          props.Add({Tags.PR_MEMBER_ID, entry.MemberID})
          props.Add({Tags.PR_MEMBER_RIGHTS, entry.Rights})
          rows.Add(flags:=RowEntryFlags.ROW_MODIFY, props.ToArray)
        Case ModifyRecipientsFlags.MODRECIP_REMOVE
          props = New List(Of PropValue)
          props.Add({Tags.PR_MEMBER_ID, entry.MemberID})
          rows.Add(flags:=RowEntryFlags.ROW_REMOVE, props.ToArray)
        ' Modification values 0, 1 and 3 are matched explicitly and add no row.
        Case = 0
        Case = 1
        Case = 3

      End Select

    Next
    ' With nothing to apply, the ACL table is never opened.
    If rows.Count = 0 Then Return
    Dim PropTable As COM.IExchangeModifyTable
    Dim x As HResult = IMapiFolder.OpenProperty(Tags.PR_ACL_TABLE, IID_IExchangeModifyTable,
                                                       Nothing, 0, PropTable)
    If x.Success Then
      Using PropTable
        Dim tried As Boolean = False
        Dim m As Integer = 0
        ' Atomic mode sends all rows in one call; on NO_ACCESS or NO_SUPPORT it waits 250 ms and
        ' tries once more, leaving the loop with the failing result after a second such error, and
        ' any other error throws.
        Do While UseAtomicOperation
          x = PropTable.ModifyTable(0, rows)

          If x.Success Then
            Exit Do
          ElseIf x.MapiError = Mapi_Error.NO_ACCESS OrElse
                 x.MapiError = Mapi_Error.NO_SUPPORT Then
            If tried Then Exit Do
            tried = True
            Thread.CurrentThread.Join(250)
            x = 0
          Else
            Throw x.ToMapiException(AddressOf PropTable.GETLASTERROR, "")
          End If

        Loop
        If UseAtomicOperation Then
          ' When the batch still fails, each row is retried on its own so the rows that can be
          ' applied still are; the last failure is kept and thrown after all rows. For three rows
          ' where only the second fails, rows one and three are applied, one log entry is written,
          ' and the second row's error is thrown.
          If Not x.Success Then
            Dim failed As HResult = 0
            For m = 0 To rows.Count - 1
              Dim r As New RowListForModifyTable
              ' Picks row m by enumerating the list from the start.
              Dim row As RowListForModifyTable.RowListItem = rows.Skip(m).First()
              r.Add(row.Operation, row.Properties)
              x = PropTable.ModifyTable(0, r)
              If Not x.Success Then
                failed = x
                ' Each failed row is appended to PFSync.Permissions.Errors.txt in the application
                ' folder, with a timestamp, process name, MAPI error text and the row's
                ' properties.
                System.IO.File.AppendAllText(String.Format("{0}\PFSync.Permissions.Errors.txt", My.Application.Info.DirectoryPath),
                                             String.Format("{0} - Current Method: Folder.SetPermissions{1} Error {2} while trying to set permission for '{3}' {4}",
                                                           Now.ToString("s") & ":: " & Process.GetCurrentProcess().ProcessName,
                                                           vbCrLf & vbTab,
                                                           x.MapiErrorString,
                                                           String.Join("; ", row.Properties.Select(Of String)(Function(__) __.ToString)),
                                                           vbCrLf & vbCrLf & vbCrLf))
              End If
            Next
            If Not failed.Success Then Throw failed.ToMapiException(AddressOf PropTable.GETLASTERROR, "")
          End If
        Else
          ' Non-atomic mode always applies rows one by one; every failure is logged to the same
          ' file and collected, and a single exception listing all failures is thrown only after
          ' every row has been tried.
          Dim errors As New StringBuilder
          For m = 0 To rows.Count - 1
            Dim r As New RowListForModifyTable
            Dim row As RowListForModifyTable.RowListItem = rows.Skip(m).First()
            r.Add(row.Operation, row.Properties)
            x = PropTable.ModifyTable(0, r)
            If Not x.Success Then
              System.IO.File.AppendAllText(String.Format("{0}\PFSync.Permissions.Errors.txt", My.Application.Info.DirectoryPath),
                                           String.Format("{0} - Current Method: Folder.SetPermissions{1} Error {2} while trying to set permission for '{3}' {4}",
                                                         Now.ToString("s") & ":: " & Process.GetCurrentProcess().ProcessName,
                                                         vbCrLf & vbTab,
                                                         x.MapiErrorString,
                                                         String.Join("; ", row.Properties.Select(Of String)(Function(__) __.ToString)),
                                                         vbCrLf & vbCrLf & vbCrLf))
              errors.AppendLine($"{vbTab}Failed [{x.MapiError }] to set the permission for '{String.Join("; ", row.Properties.Select(Of String)(Function(__) __.ToString))}'")
            End If
          Next
          If errors.Length <> 0 Then
            Throw New MapiException(String.Format("One or more ACL entries failed to be applied to the folder, as follows:{0}{1}", vbCrLf, errors.ToString))
          End If
        End If
      End Using
    Else
      ' The ACL table could not be opened, so the error is taken from the folder.
      Throw x.ToMapiException(AddressOf IMapiFolder.GETLASTERROR, "")
    End If

  End Sub

  ''' <summary>
  ''' Tuple form that forwards to the overload taking a Boolean first, passing True.
  ''' </summary>
  Public Sub SetPermissions(ParamArray ACEs() As (EntryID, FolderRights))
    SetPermissions(True, ACEs)
  End Sub
End Class

' Manages a folder's access-control list through the Exchange modify-table interface, which is
' opened on the folder's ACL table property. Each public method first builds a
' RowListForModifyTable of add, modify or remove rows. New entries are keyed by member entry ID,
' and existing ones by the numeric member ID the ACL already assigned. Methods that match caller
' entry IDs first read the current ACL through IteratePermissions, skipping anonymous and default
' entries. The rows are then submitted, and in most paths a busy result is retried once after a
' 250 millisecond wait before it becomes an exception carrying the interface's last-error detail.
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.API
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.COM
Imports Mapi.NET.Wrappers


Partial Public Class Folder
    Inherits Wrappers.MapiProps


#Region "Folder Permissions"
    ''' <summary>
    ''' Sets permissions on this folder: entries already in the ACL get their rights modified, the others are added.
    ''' </summary>
    ''' <param name="UseAtomicOperation">Whether to apply all ACL rows in a single operation, or to apply them row by row
    ''' so that partial success can happen without complete failure if some ACL entries are incorrect
    ''' and others succeed in being created</param>
    Public Sub SetPermissions(UseAtomicOperation As Boolean, ParamArray ACEs() As (EntryID, FolderRights))
        ' Tuples whose entry ID is not yet in the ACL; they become ROW_ADD rows carrying
        ' PR_MEMBER_ENTRYID.
        Dim _setPermWithEntryIDParams As New List(Of (EntryID, FolderRights))
        ' Tuples that match an existing entry, re-keyed by the member ID the ACL already holds;
        ' they become ROW_MODIFY rows.
        Dim _setPermWithMemberIDParams As New List(Of (Long, FolderRights))


        ' The current ACL is read once, before any change. Anonymous and default entries are left
        ' out, so a tuple can never match them and always lands in the add list instead.
        Dim _remainingEntries() As AccessControlEntry = IteratePermissions().Where(Function(__) Not __.IsAnonymous AndAlso Not __.IsDefault).ToArray
        Dim _aceToRemove As AccessControlEntry
        For Each _aceTuple In ACEs
            ' Example: the ACL holds user A with member ID 5 and the caller passes A and B. A
            ' matches and yields (5, rights) for modification, while B has no match and is queued
            ' for adding. A tuple repeated in ACEs produces one row per occurrence.
            _aceToRemove = _remainingEntries.FirstOrDefault(Function(__) __.EqualsRawEntryID(_aceTuple.Item1))
            If _aceToRemove IsNot Nothing Then
                _setPermWithMemberIDParams.Add((_aceToRemove.MemberID, _aceTuple.Item2))
            Else
                _setPermWithEntryIDParams.Add(_aceTuple)
            End If
        Next

        ' Add rows are queued before modify rows, so in the batch the new entries come first
        ' regardless of the caller's order.
        Dim _modTable As New RowListForModifyTable
        For Each _setPermByEntryID In _setPermWithEntryIDParams
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ENTRYID, _setPermByEntryID.Item1})
            _perms.Add({Tags.PR_MEMBER_RIGHTS, _setPermByEntryID.Item2})
            _modTable.Add(RowEntryFlags.ROW_ADD, _perms.ToArray)
        Next
        For Each _setPermByMemberID In _setPermWithMemberIDParams
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ID, _setPermByMemberID.Item1})
            _perms.Add({Tags.PR_MEMBER_RIGHTS, _setPermByMemberID.Item2})
            _modTable.Add(RowEntryFlags.ROW_MODIFY, _perms.ToArray)
        Next

        ' With no tuples nothing is queued, and the ACL table is never opened.
        If _modTable.Count = 0 Then
            Return
        Else
            Dim _modTbl As IExchangeModifyTable = Nothing
            ' Allows exactly one busy retry before the atomic path falls back to single rows.
            Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

            ' Opens the folder's ACL table through its property, requesting the Exchange
            ' modify-table interface by its IID.
            Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
            If _res.Success Then
                ' The Using block releases the modify-table interface on every exit, including the
                ' Exit Sub statements and the exceptions thrown below.
                Using _modTbl
' Re-entry point for the single busy retry; the same row list is resubmitted unchanged.
Start_Modify:
                    If UseAtomicOperation Then
                        ' Atomic mode sends every row in one call, so the batch either succeeds as
                        ' a whole or its error is handled below.
                        _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                        If _res.Success Then Exit Sub
                        Select Case _res.MapiError
                            Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                                ' Second busy result: rather than failing outright, the batch is
                                ' split and each row is submitted alone, so the rows that can be
                                ' applied are applied.
                                If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                                    ' 0 is the success HRESULT, so this reads as success until the
                                    ' first failing row overwrites it; later failures are only
                                    ' logged.
                                    Dim _firstRowFailure As HResult = 0UI
                                    For _ste As Int32 = 0 To _modTable.Count - 1
                                        Dim _singleRowModTbl As New RowListForModifyTable
                                        ' Takes the row at position _ste and copies its operation
                                        ' and properties into a one-row list.
                                        Dim _currRowToModify As RowListForModifyTable.RowListItem = _modTable.Skip(_ste).First
                                        _singleRowModTbl.Add(_currRowToModify.Operation, _currRowToModify.Properties)
                                        _res = _modTbl.ModifyTable(ModifyTableFlags.None, _singleRowModTbl)
                                        If Not _res.Success Then
                                            If _firstRowFailure.Success Then _firstRowFailure = _res
                                            ' Each failing row is appended to
                                            ' PFSync.Permissions.Errors.txt in the application's
                                            ' directory. The entry is stamped with the sortable
                                            ' time and process name and lists the row's property
                                            ' values with newlines removed.
                                            IO.File.AppendAllText(String.Format("{0}\PFSync.Permissions.Errors.txt", My.Application.Info.DirectoryPath),
                                                         String.Format("{0} - Current Method: Folder.SetPermissions{1} Error {2} while trying to set permission for '{3}' {4}",
                                                                       String.Concat(Now.ToString("s"), ":: ", Process.GetCurrentProcess().ProcessName), vbNewLine & vbTab _
                                                                       , _res.MapiErrorString _
                                                                       , String.Join("; ", _currRowToModify.Properties.Select(AddressOf vbNew.Replacers.SafeRemoveNewLine)) _
                                                                       , vbNewLine & vbNewLine & vbNewLine))
                                        End If
                                    Next
                                    ' Every row succeeded on its own, so the method returns
                                    ' normally even though the batch was reported busy twice.
                                    If _firstRowFailure.Success Then Exit Sub
                                    ' Only the first failing row's error is raised; the others are
                                    ' recorded only in the log file.
                                    _res = _firstRowFailure
                                    GoTo Throw_Error
                                Else
                                    ' First busy result: mark the retry as used, wait, and
                                    ' resubmit the whole batch.
                                    _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                                    ' Joining the current thread on itself cannot complete, so
                                    ' this simply blocks for the 250 millisecond timeout.
                                    Threading.Thread.CurrentThread.Join(250)
                                    ' Resets the result to success before jumping back, so the
                                    ' stale busy code is not carried into the retry.
                                    _res = 0UI
                                    GoTo Start_Modify
                                End If
                            ' Any other error is not retried and goes straight to the exception.
                            Case Else
                                GoTo Throw_Error
                        End Select
Throw_Error:
                        ' Builds the exception from the result, using the modify table's
                        ' GetLastError for detail.
                        Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
                    Else
                        'Attempt all, but then throw if any failed
                        Dim _sbFailures As New System.Text.StringBuilder
                        ' Non-atomic mode submits the rows one by one with no busy retry. Rows
                        ' that succeed stay applied even when others fail.
                        For _ste As Int32 = 0 To _modTable.Count - 1
                            Dim _singleRowModTbl As New RowListForModifyTable
                            Dim _currRowToModify As RowListForModifyTable.RowListItem = _modTable.Skip(_ste).First
                            _singleRowModTbl.Add(_currRowToModify.Operation, _currRowToModify.Properties)
                            _res = _modTbl.ModifyTable(ModifyTableFlags.None, _singleRowModTbl)
                            If Not _res.Success Then
                                IO.File.AppendAllText(String.Format("{0}\PFSync.Permissions.Errors.txt", My.Application.Info.DirectoryPath),
                                             String.Format("{0} - Current Method: Folder.SetPermissions{1} Error {2} while trying to set permission for '{3}' {4}",
                                                           String.Concat(Now.ToString("s"), ":: ", Process.GetCurrentProcess().ProcessName), vbNewLine & vbTab _
                                                           , _res.MapiErrorString _
                                                           , String.Join("; ", _currRowToModify.Properties.Select(AddressOf vbNew.Replacers.SafeRemoveNewLine)) _
                                                           , vbNewLine & vbNewLine & vbNewLine))
                                ' Collects one tab-indented line per failure, with the MAPI error
                                ' and the row's properties, for the aggregate exception.
                                _sbFailures.AppendLine(String.Format("{0}Failed [{1}] to set the permission for '{2}'", vbTab, _res.MapiError, String.Join("; ", _currRowToModify.Properties.Select(AddressOf vbNew.Replacers.SafeRemoveNewLine))))
                            End If
                        Next
                        ' The exception is thrown only after every row has been tried, and it
                        ' lists all failures, whereas the atomic fallback raises only the first.
                        If _sbFailures.Length <> 0 Then
                            Throw New MapiException(String.Format("One or more ACL entries failed to be applied to the folder, as follows:{0}{1}", vbCrLf, _sbFailures.ToString))
                        End If
                    End If
                End Using
            Else
                ' The ACL table could not be opened, so the error detail comes from the folder
                ' interface instead.
                Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds permissions to this folder
    ''' </summary>
    ''' <param name="ACEs">One or more permissions to add to the folder</param>
    Public Sub AddPermissions(ParamArray ACEs() As (EntryID, FolderRights))
        UpdateLastUseOfInterface()

        ' Every tuple becomes a ROW_ADD row keyed by entry ID, with no check against the current
        ' ACL, unlike SetPermissions.
        Dim _modTable As New RowListForModifyTable
        For Each _ace In ACEs
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ENTRYID, _ace.Item1})
            _perms.Add({Tags.PR_MEMBER_RIGHTS, _ace.Item2})
            _modTable.Add(RowEntryFlags.ROW_ADD, _perms.ToArray)
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        ' Same ACL table open as in SetPermissions; on failure the folder's GetLastError supplies
        ' the detail.
        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' The whole batch goes in one call; there is no per-row fallback here.
                _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    ' A busy result gets one retry after a 250 ms wait; a second busy result, or
                    ' any other error, falls through to Throw_Error.
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            GoTo Start_Modify
                        End If
                End Select
' Reached both by the GoTo and by falling out of the Select for non-busy errors.
Throw_Error:
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Modifies 1 or more ACL entries' rights. The Member ID MUST be set, otherwise these entries will be ignored!
    ''' </summary>
    ''' <param name="ACEs">1 or more ACL entries to modify, each with their new rights. At least one entry MUST have the Member ID set,
    ''' otherwise this whole method will have no effect</param>
    Public Sub ModifyPermissions(ParamArray ACEs() As AccessControlEntry)
        UpdateLastUseOfInterface()
        Dim _modTable As New RowListForModifyTable
        ' Entries whose MemberID is 0 are dropped, so only entries already identified in the ACL
        ' are modified. If every entry is 0, the table is still opened and an empty row list is
        ' submitted.
        For Each _ace In ACEs.Where(Function(__) __.MemberID <> 0)
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ID, _ace.MemberID})
            ' The entry's own Rights value becomes the new PR_MEMBER_RIGHTS for that member.
            _perms.Add({Tags.PR_MEMBER_RIGHTS, _ace.Rights})
            _modTable.Add(RowEntryFlags.ROW_MODIFY, _perms.ToArray)
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' Same one-retry-on-busy pattern as AddPermissions.
                _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            GoTo Start_Modify
                        End If
                End Select
Throw_Error:
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Modify 1 or more ACEs for the given Entry IDs, as long as that Entry ID is already an ACE in the folder
    ''' </summary>
    ''' <param name="ACEs">1 or more (EntryIDs, FolderRights) tuples to update the ACE's rights for</param>
    Public Sub ModifyPermissions(ParamArray ACEs() As (EntryID, FolderRights))
        UpdateLastUseOfInterface()
        Dim _modTable As New RowListForModifyTable
        ' Walks the current ACL, not the caller's tuples. Tuples with no matching entry, including
        ' ones matching only anonymous or default entries, are ignored, and each matching ACL
        ' entry yields one ROW_MODIFY row keyed by its member ID.
        For Each _ace In IteratePermissions().Where(Function(__) Not __.IsAnonymous AndAlso Not __.IsDefault)
            If ACEs.Any(Function(__) _ace.EqualsRawEntryID(__.Item1)) Then
                Dim _perms As New List(Of PropValue)
                _perms.Add({Tags.PR_MEMBER_ID, _ace.MemberID})
                ' When several tuples carry the same entry ID, the rights of the first one are
                ' used.
                _perms.Add({Tags.PR_MEMBER_RIGHTS, ACEs.First(Function(__) _ace.EqualsRawEntryID(__.Item1)).Item2})
                _modTable.Add(RowEntryFlags.ROW_MODIFY, _perms.ToArray)
            End If
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' If no tuple matched, this submits an empty row list; the busy retry works as in
                ' the other methods.
                _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            GoTo Start_Modify
                        End If
                End Select
Throw_Error:
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Removes permissions from this folder
    ''' </summary>
    ''' <param name="ACEs">One or more permissions to remove from the folder</param>
    Public Sub RemovePermissions(ParamArray ACEs As AccessControlEntry())
        UpdateLastUseOfInterface()
        Dim _modTable As New RowListForModifyTable
        ' Removal is keyed solely by each entry's MemberID; its rights and entry ID are not used.
        For Each _ace In ACEs
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ID, _ace.MemberID})
            _modTable.Add(RowEntryFlags.ROW_REMOVE, _perms.ToArray)
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' Same one-retry-on-busy pattern as AddPermissions.
                _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            GoTo Start_Modify
                        End If
                End Select
Throw_Error:
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Removes permissions from this folder
    ''' </summary>
    ''' <param name="MemberIDs">One or more Member IDs to remove from the folder's ACL</param>
    Public Sub RemovePermissions(ParamArray MemberIDs() As Long)
        UpdateLastUseOfInterface()
        Dim _modTable As New RowListForModifyTable
        ' Raw member IDs as the ACL assigned them, one ROW_REMOVE row each.
        For Each _ace In MemberIDs
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ID, _ace})
            _modTable.Add(RowEntryFlags.ROW_REMOVE, _perms.ToArray)
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' Same one-retry-on-busy pattern as AddPermissions.
                _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            GoTo Start_Modify
                        End If
                End Select
Throw_Error:
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Removes one or more permissions from this folder
    ''' </summary>
    ''' <param name="EntryIDs">A series of EntryIDs to remove from the folder's ACL</param>
    Public Sub RemovePermissions(ParamArray EntryIDs() As EIDs.AddressBookEntryID)
        UpdateLastUseOfInterface()
        Dim _modTable As New RowListForModifyTable
        ' As in the tuple overload of ModifyPermissions, the ACL is read first and only entries
        ' whose raw entry ID matches one of the given IDs are removed. Unmatched IDs are ignored.
        For Each _ace As Wrappers.AccessControlEntry In IteratePermissions().Where(Function(__) Not __.IsAnonymous AndAlso Not __.IsDefault)
            If EntryIDs.Any(Function(__) _ace.EqualsRawEntryID(__)) Then
                Dim _perms As New List(Of PropValue)
                _perms.Add({Tags.PR_MEMBER_ID, _ace.MemberID})
                _modTable.Add(RowEntryFlags.ROW_REMOVE, _perms.ToArray)
            End If
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' Same one-retry-on-busy pattern as AddPermissions.
                _res = _modTbl.ModifyTable(ModifyTableFlags.None, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            GoTo Start_Modify
                        End If
                End Select
Throw_Error:
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Replace current permissions with these.
    ''' </summary>
    Public Sub ReplacePermissions(ParamArray ACEs() As (EntryID, FolderRights))
        UpdateLastUseOfInterface()
        Dim _modTable As New RowListForModifyTable
        ' Rows are built exactly as in AddPermissions: one ROW_ADD row per tuple, keyed by entry
        ' ID.
        For Each _ace In ACEs
            Dim _perms As New List(Of PropValue)
            _perms.Add({Tags.PR_MEMBER_ENTRYID, _ace.Item1})
            _perms.Add({Tags.PR_MEMBER_RIGHTS, _ace.Item2})
            _modTable.Add(RowEntryFlags.ROW_ADD, _perms.ToArray)
        Next
        Dim _modTbl As IExchangeModifyTable = Nothing
        Dim _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification As Boolean = False

        Dim _res As HResult = IMapiFolder.OpenProperty(Of IExchangeModifyTable)(Tags.PR_ACL_TABLE, MapiGuids.Guids.IID_IExchangeModifyTable, Nothing, Nothing, _modTbl)
        If _res.Success Then
            Using _modTbl
Start_Modify:
                ' The only difference from AddPermissions is the SingleRow flag passed here
                ' instead of None.
                _res = _modTbl.ModifyTable(ModifyTableFlags.SingleRow, _modTable)
                If _res.Success Then Exit Sub
                Select Case _res.MapiError
                    Case Mapi_Error.OBJECT_BUSY, Mapi_Error.TABLE_BUSY
                        If _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification Then
                            GoTo Throw_Error
                        Else
                            _alreadyTriedOnceToJoinAnExistingThreadForPermissionsModification = True
                            Threading.Thread.CurrentThread.Join(250)
                            ' Resubmits with the same SingleRow flag after the 250 ms wait.
                            GoTo Start_Modify
                        End If
                End Select
Throw_Error:
                ' A second busy result or any other error is reported with the modify table's
                ' last-error detail.
                Throw _res.GetFailureException(AddressOf _modTbl.GETLASTERROR, "")
            End Using
        Else
            Throw _res.GetFailureException(AddressOf IMapiFolder.GETLASTERROR, "")
        End If
    End Sub
#End Region

End Class

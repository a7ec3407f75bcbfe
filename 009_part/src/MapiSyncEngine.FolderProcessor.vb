' Drains the folder processing queue on one worker lane and carries out each queued folder action
' (create, delete, update, move or log-only) against the source or target MAPI store. Each item
' taken is processed and marked Completed. It is then written back to, or removed from, the folder
' tracking table. For most actions it is also passed on as a contents item to the contents queue,
' and the contents analyzer is signaled. The lanes share the folder caches, the path dictionaries
' _foldersSrc and _foldersDst, the two-way ID mappings and the queue counters. Connection failures
' raise the reconnect flag and end the loop; on the way out MAPI is uninitialized and a waiter on
' the FolderProcessor lock is pulsed.
Imports System.Collections.Concurrent
Imports System.Security
Imports Mapi.NET
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Store
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports Microsoft.VisualBasic.CompilerServices
Imports Almevan
Imports SqlObjectStore
Imports XmlEventLogger

Partial Public Class MapiSyncEngine
    ''' <summary>
    ''' Runs until the queue yields nothing this lane may take, a reconnect is flagged or the engine
    ''' is exiting. MAPI is initialized first and uninitialized on every path out of the method.
    ''' </summary>
    Private Sub FolderProcessor()
        Mapi.NET.Utils.Utils.Initialize()
        ' Merge copies folder properties from its first folder to its second, with the well-known
        ' type passed through. The target-side create and update pass (source, target). The
        ' source-side create and update pass (target, source), so the argument order decides which
        ' store is the property source.
        Dim Merge As CopyCallback(Of Folder, Folder, WellKnownFolderTypes) = AddressOf SyncFolderProperties
        ' Item1 is the queue row key, used later to remove tracking rows for deletes. Item2 is the
        ' work item. No value means the queue held nothing this lane may take.
        Dim queuedEntry As ValueTuple(Of Guid, FolderTrackingItem)?
        ' Lane 1 may take any queued item. Every other lane filters out items whose Action column
        ' is CreateTargetFolder, so those items are only ever processed by lane 1.
        If ThreadLanes.LaneNumber = 1 Then
            queuedEntry = _ostProcessingTableFolders.TakeOneItem()
        Else
            ' The enum is cast to its byte value so the filter compares against the number stored
            ' in the Action column rather than the enum's name.
            queuedEntry = _ostProcessingTableFolders.TakeOneItem(String.Format("{0} != {1}", "Action", CByte(FolderTrackingItem.FolderActions.CreateTargetFolder)))
        End If
        Try
            ' The flags are rechecked only between items, so a reconnect or shutdown never
            ' interrupts an item halfway. Any exception thrown while an item is processed leaves
            ' that item unfinished and ends the loop through the outer handlers.
            Do While queuedEntry.HasValue AndAlso Not _mapiReconnect AndAlso Not _exiting
                Dim Item = queuedEntry.Value.Item2
                ' Only actions that finish their work set Completed. An item left in Processing is
                ' neither counted down nor written back to the tracking table below.
                Item.State = FolderTrackingItem.WorkStates.Processing
                Select Case Item.Action
                    Case FolderTrackingItem.FolderActions.CreateTargetFolder

                        If Settings.SyncTaskLoggingLevel > 1 Then
                            ' ChrW(&HFFFE) is the path separator used throughout this code. It is
                            ' swapped for a backslash only to make the log readable.
                            Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        End If

                        ' The folder's full path as it should exist in the target store. It is the
                        ' path created below unless a well-known type is used instead.
                        Dim dstPath = Item.FullPath(Environment.Target)
                        Dim cameFromGreyFolderTrick As String = ""
                        Dim operationOK As Boolean = False
                        Dim usesWellKnownFolders = False
                        ' operationOK decides whether anything is created at all.
                        ' usesWellKnownFolders decides whether the folder is created through the
                        ' store's well-known folder API instead of by path. Only an
                        ' Exchange-to-Exchange task with equal root paths gets special handling;
                        ' every other combination is allowed and created by path.
                        If Not Item.WellKnownType = WellKnownFolderTypes.Unknown Then
                            If _task.SourceStoreType = MapiSyncTask.SyncTask.StoreTypes.ExchangeServer AndAlso _task.TargetStoreType = MapiSyncTask.SyncTask.StoreTypes.ExchangeServer Then
                                If Item.RootPathsAreEqual Then
                                    Select Case Item.WellKnownType
                                        Case WellKnownFolderTypes.Junk
                                            'This is a special case WellknownFolder
                                            dstPath = dstPath.ChangeFolderName("Old Junk E-Mail")
                                            ' Example: Exchange to Exchange, same roots, source
                                            ' folder of type Junk. The target folder is created at
                                            ' the renamed path instead of the store's own junk
                                            ' folder, and this text becomes its Comment.
                                            cameFromGreyFolderTrick = "This folder was created by Ellerix's MapiSync and can be deleted without concern if undesired.  The folder was created this way so as not to break Outlook's ability to create the junk folder."
                                            operationOK = True
                                            usesWellKnownFolders = False
                                        Case WellKnownFolderTypes.PublicFolders,
                                             WellKnownFolderTypes.PublicFolders,
                                             WellKnownFolderTypes.Finder,
                                             WellKnownFolderTypes.PublicFolders,
                                             WellKnownFolderTypes.SyncIssues,
                                             WellKnownFolderTypes.SyncIssuesConflicts
                                            ' These types are opened or created by type rather
                                            ' than by path, which also skips the name-collision
                                            ' rename below.
                                            usesWellKnownFolders = True
                                            operationOK = True
                                        Case Else
                                            System.Diagnostics.Debugger.Break()
                                    End Select
                                Else
                                    'They are different, always allow
                                    operationOK = True
                                End If
                            Else
                                'It is a local source to either a local target or an exchange target.  Always allow it
                                operationOK = True
                            End If
                        Else
                            operationOK = True
                        End If

                        If operationOK Then
                            If Not usesWellKnownFolders Then
                                ' FirstOrDefault returns a pair whose Value is Nothing when no
                                ' known target folder has this display-name path, compared without
                                ' regard to case.
                                Dim existingFolder =
                                    (From folder In _foldersDst
                                     Where folder.Value.Path.EqualsIgnoreCase(dstPath.ToString(FolderPathToken.TokenStyle.SafeDisplayName, ChrW(&HFFFE)))).FirstOrDefault
                                If existingFolder.Value IsNot Nothing Then
                                    'Must rename destination folder since source folder is trying to overwrite it
                                    Dim c As Integer = 1
                                    ' Finds the first unused numeric suffix. Example: if both
                                    ' 'Inbox\Projects' and 'Inbox\Projects (1)' exist, c ends at
                                    ' 2, and the existing folder is renamed to 'Projects (2)' so
                                    ' the new folder can take the plain name.
                                    Do While _foldersDst.Any(Function(l) l.Value.Path.EqualsIgnoreCase(String.Format("{0} ({1})", dstPath.ToString(FolderPathToken.TokenStyle.SafeDisplayName, ChrW(&HFFFE)), c)))
                                        c += 1
                                    Loop
                                    ' The existing folder is renamed in the store first. Its
                                    ' cached path is then updated so later lookups in _foldersDst
                                    ' see the suffixed name rather than the freed one.
                                    With _folderCacheTarget.Folder(existingFolder.Value.FolderID)
                                        .DisplayName &= String.Format(" ({0})", c)
                                        .SaveChanges(False)
                                    End With
                                    existingFolder.Value.Path = String.Format("{0} ({1})", dstPath, c)
                                End If
                            End If

                            ' The source folder is fetched from the cache by its source key and
                            ' serves as the property source for Merge.
                            Dim fSrc = _folderCacheSource.Folder(Item.srcFolderID)
                            Dim fDst As Folder
                            If usesWellKnownFolders Then
                                Try
                                    ' If the well-known folder already exists, the ObjectExists
                                    ' error is caught and the existing folder is opened for
                                    ' modification instead. Running the action twice therefore
                                    ' reuses the folder rather than failing.
                                    fDst = _targetStore.CreateWellKnownFolder(Item.WellKnownType)
                                Catch ex As MapiException When ex.Error = Mapi_Error.ObjectExists
                                    fDst = _targetStore.FolderFromID(_targetStore.GetWellknownFolderID(Item.WellKnownType), StoreOpenEntryFlags.MAPI_MODIFY + StoreOpenEntryFlags.MAPI_BEST_ACCESS)
                                End Try
                                If fDst Is Nothing Then System.Diagnostics.Debugger.Break()
                            Else
                                ' Creates any missing folders along the path. The path is rendered
                                ' in the token-and-display-name style with the same separator that
                                ' is passed to CreateFolderPath to split it.
                                fDst = _targetStore.CreateFolderPath(dstPath.ToString(FolderPathToken.TokenStyle.TokenAndDisplayName, ChrW(&HFFFE)), ChrW(&HFFFE), True)
                            End If

                            If fDst IsNot Nothing Then

                                ' Caches the new folder under its source key, so later actions and
                                ' contents work can find it without reopening it.
                                _folderCacheTarget.Folder(fDst.EntryID.AsSourceKey) = fDst
                                ' The comment is assigned after the merge, and a single
                                ' SaveChanges then commits both the merged properties and the
                                ' comment.
                                Merge.Invoke(fSrc, fDst, Item.WellKnownType)
                                fDst.Comment = cameFromGreyFolderTrick
                                fDst.SaveChanges()
                                ' The modification time is re-read after the save, so the tracked
                                ' time matches the folder as it now stands.
                                fDst.RefreshProps(Tags.PR_LAST_MODIFICATION_TIME)
                                Item.dstLastModified = fDst.LastModificationTime
                                ' Both keys are read back from the store, so the tracking item now
                                ' pairs the source folder with its new target folder and that
                                ' folder's parent.
                                Item.dstFolderID = fDst.BinaryProp(TagTypes.Binaries.PR_SOURCE_KEY)
                                Item.dstParentID = fDst.BinaryProp(TagTypes.Binaries.PR_PARENT_SOURCE_KEY)
                                _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersCreated)
                                Item.State = FolderTrackingItem.WorkStates.Completed
                            Else
                                System.Diagnostics.Debugger.Break()
                            End If
                        End If
                    ' Mirror of the target create: builds a folder in the source store from one
                    ' that so far exists only in the target.
                    Case FolderTrackingItem.FolderActions.CreateSourceFolder
                        If Settings.SyncTaskLoggingLevel > 1 Then
                            Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        End If
                        Dim srcPath = Item.FullPath(Environment.Source)
                        Dim cameFromTrick As String = ""
                        Dim operationOK As Boolean = False
                        Dim usesWellKnownFolders = False
                        ' Same decision rules as the target create, except that the Junk case
                        ' renames the source path.
                        If Not Item.WellKnownType = WellKnownFolderTypes.Unknown Then
                            If _task.SourceStoreType = MapiSyncTask.SyncTask.StoreTypes.ExchangeServer AndAlso _task.TargetStoreType = MapiSyncTask.SyncTask.StoreTypes.ExchangeServer Then
                                If Item.RootPathsAreEqual Then
                                    Select Case Item.WellKnownType
                                        Case WellKnownFolderTypes.Junk
                                            'This is a special case WellknownFolder
                                            srcPath = srcPath.ChangeFolderName("Old Junk E-Mail")
                                            cameFromTrick = "This folder was created by Ellerix's MapiSync and can be deleted without concern if undesired.  The folder was created this way so as not to break Outlook's ability to create the junk folder."
                                            operationOK = True
                                        Case WellKnownFolderTypes.PublicFolders,
                                             WellKnownFolderTypes.PublicFolders,
                                             WellKnownFolderTypes.Finder,
                                             WellKnownFolderTypes.PublicFolders,
                                             WellKnownFolderTypes.SyncIssues
                                            usesWellKnownFolders = True
                                            operationOK = True
                                        Case Else
                                            System.Diagnostics.Debugger.Break()
                                    End Select
                                Else
                                    operationOK = True
                                End If
                            Else
                                operationOK = True
                            End If
                        Else
                            operationOK = True
                        End If

                        If operationOK Then
                            If Not usesWellKnownFolders Then
                                ' The collision lookup here compares against Item.WKPath rather
                                ' than a rendering of the built path.
                                Dim existingFolder =
                                    (From folder In _foldersSrc
                                     Where folder.Value.Path.EqualsIgnoreCase(Item.WKPath)).FirstOrDefault
                                If existingFolder.Value IsNot Nothing Then
                                    'Must rename source folder since target folder is trying to overwrite it
                                    Dim c As Integer = 1
                                    ' Same suffix search as the target side, e.g. c becomes 3 when
                                    ' the suffixes (1) and (2) are both taken.
                                    Do While _foldersSrc.Any(Function(l) l.Value.Path.EqualsIgnoreCase(String.Format("{0} ({1})", Item.WKPath, c)))
                                        c += 1
                                    Loop
                                    With _folderCacheSource.Folder(existingFolder.Value.FolderID)
                                        .DisplayName &= String.Format(" ({0})", c)
                                        .SaveChanges()
                                    End With
                                    existingFolder.Value.Path = String.Format("{0} ({1})", Item.WKPath, c)
                                End If
                            End If

                            ' The target folder is the property source here, so it is passed to
                            ' Merge first and the new source folder second.
                            Dim fDstFold = _folderCacheTarget.Folder(Item.dstFolderID)
                            Dim fSrcFold As Folder
                            If usesWellKnownFolders Then
                                fSrcFold = _sourceStore.CreateWellKnownFolder(Item.WellKnownType)
                            Else
                                fSrcFold = _sourceStore.CreateFolderPath(srcPath.ToString(FolderPathToken.TokenStyle.TokenAndDisplayName, ChrW(&HFFFE)), ChrW(&HFFFE), True)
                            End If
                            ' Caches the new source folder under its source key for later lookups.
                            _folderCacheSource.Folder(fSrcFold.EntryID.AsSourceKey) = fSrcFold

                            Merge.Invoke(fDstFold, fSrcFold, Item.WellKnownType)
                            fSrcFold.Comment = cameFromTrick
                            fSrcFold.SaveChanges()
                            fSrcFold.RefreshProps(Tags.PR_LAST_MODIFICATION_TIME)
                            ' Records the source-side time and keys, completing the pairing with
                            ' the existing target folder so the mapping below can be written.
                            Item.srcLastModified = fSrcFold.LastModificationTime
                            Item.srcFolderID = fSrcFold.BinaryProp(TagTypes.Binaries.PR_SOURCE_KEY)
                            Item.srcParentID = fSrcFold.BinaryProp(TagTypes.Binaries.PR_PARENT_SOURCE_KEY)
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersCreated)
                            Item.State = FolderTrackingItem.WorkStates.Completed
                        End If
                    Case FolderTrackingItem.FolderActions.DeleteTargetFolder
                        ' Deletes are logged whatever the logging level.
                        Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        ' Well-known folders are never deleted, but the action still completes and
                        ' is counted.
                        If Item.WellKnownType = WellKnownFolderTypes.Unknown Then
                            Try
                                ' The parent deletes its child by entry ID, converted from the
                                ' tracked source key. Subfolders go too. NotFound counts as done,
                                ' and partial completion is only logged as a warning.
                                _folderCacheTarget.Folder(Item.dstParentID).DeleteFolder(_targetStore.GetFolderEntryIDFromSourceKey(Item.dstFolderID), DeleteFolderFlags.FolderPartial + DeleteFolderFlags.Recursive)
                            Catch ex As MapiException When ex.Error = Mapi_Error.NotFound
                                'Already gone
                            Catch ex As MapiException When ex.Error = Mapi_Error.PartialComplete
                                Logger.Log(TraceEventType.Warning, EventSources.Mapi, String.Format("Failed to completely remove the requested target folder [MAPI_E_PARTIAL_COMPLETION]. {0}", Item.WKPath))
                            End Try
                        End If
                        ' Counted even when the folder was already gone or was skipped as
                        ' well-known.
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersDeleted)
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    Case FolderTrackingItem.FolderActions.DeleteSourceFolder
                        Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        If Item.WellKnownType = WellKnownFolderTypes.Unknown Then
                            Try
                                ' Same as the target delete, on the source side, with the stored
                                ' srcFolderID passed as the child ID.
                                _folderCacheSource.Folder(Item.srcParentID).DeleteFolder(Item.srcFolderID, DeleteFolderFlags.FolderPartial Or DeleteFolderFlags.Recursive)
                            Catch ex As MapiException When ex.Error = Mapi_Error.NotFound
                                'Already gone
                            Catch ex As MapiException When ex.Error = Mapi_Error.PartialComplete
                                Logger.Log(TraceEventType.Warning, EventSources.Mapi, String.Format("Failed to completely remove the requested source folder [MAPI_E_PARTIAL_COMPLETION]. {0}", Item.WKPath))
                            End Try
                        End If
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersDeleted)
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Needs no store work, but still goes through the completion steps below, so
                    ' it still queues a contents item.
                    Case FolderTrackingItem.FolderActions.NoChanges
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Copies properties from source to target unless the item is the starting
                    ' folder. The timestamp is refreshed either way, so the tracked time stays
                    ' current.
                    Case FolderTrackingItem.FolderActions.UpdateTargetFolder
                        If Settings.SyncTaskLoggingLevel > 1 Then
                            Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        End If
                        Dim fSrc = _folderCacheSource.Folder(Item.srcFolderID)
                        Dim fDst = _folderCacheTarget.Folder(Item.dstFolderID)
                        If Not Item.IsStartingFolder Then Merge.Invoke(fSrc, fDst, Item.WellKnownType)
                        fDst.RefreshProps(Tags.PR_LAST_MODIFICATION_TIME)
                        Item.dstLastModified = fDst.LastModificationTime
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersUpdated)
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Mirror of the target update, with the target as the property source.
                    Case FolderTrackingItem.FolderActions.UpdateSourceFolder
                        If Settings.SyncTaskLoggingLevel > 1 Then
                            Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        End If
                        Dim fSrc = _folderCacheSource.Folder(Item.srcFolderID)
                        Dim fDst = _folderCacheTarget.Folder(Item.dstFolderID)
                        If Not Item.IsStartingFolder Then Merge.Invoke(fDst, fSrc, Item.WellKnownType)
                        fSrc.RefreshProps(Tags.PR_LAST_MODIFICATION_TIME)
                        Item.srcLastModified = fSrc.LastModificationTime
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersUpdated)
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Moves a source folder under the parent named by its tracked path, creating
                    ' that parent if no known folder has its path.
                    Case FolderTrackingItem.FolderActions.MoveSourceFolder
                        Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        Dim ParentPath = Item.WKPath.ParentPath
                        ' On this dictionary FirstOrDefault yields a pair with Key 0 when nothing
                        ' matches, which the check below relies on.
                        Dim FoundParent = (From folder In _foldersSrc
                                           Where folder.Value.Path.EqualsIgnoreCase(ParentPath)).FirstOrDefault
                        Dim fParentSrc As Folder = Nothing
                        Dim fMovedSrc = _folderCacheSource.Folder(Item.srcFolderID)
                        If FoundParent.Key = 0 Then
                            'Create the parent folder instead
                            fParentSrc = _sourceStore.CreateFolderPath(ParentPath, ChrW(&HFFFE), True)
                            ' The newly created parent is cached so later actions can find it by
                            ' source key.
                            _folderCacheSource.Folder(fParentSrc.EntryID.AsSourceKey) = fParentSrc
                        Else
                            fParentSrc = _folderCacheSource.Folder(FoundParent.Value.FolderID)
                            ' Looks for another folder already at the destination path. The moved
                            ' folder is excluded by its own key so it is never renamed out of its
                            ' own way.
                            Dim folderAtParentPath = (From folder In _foldersSrc
                                        Where folder.Value.Path.EqualsIgnoreCase(Item.WKPath) AndAlso folder.Key <> CLng(Item.srcFolderID)
                                        Select folder).FirstOrDefault
                            If folderAtParentPath.Value IsNot Nothing Then
                                'Must rename the existing folder since the moved folder is trying to overwrite it
                                Dim c As Integer = 1
                                ' Same suffix search as in the creates; the colliding folder gets
                                ' the first free number.
                                Do While _foldersSrc.Any(Function(l) l.Value.Path.EqualsIgnoreCase(String.Format("{0} ({1})", Item.WKPath, c)))
                                    c += 1
                                Loop

                                With _folderCacheSource.Folder(folderAtParentPath.Value.FolderID)
                                    .DisplayName &= String.Format(" ({0})", c)
                                    .SaveChanges()
                                End With
                                folderAtParentPath.Value.Path = String.Format("{0} ({1})", Item.WKPath, c)
                            End If
                        End If
                        ' The move runs only after any rename, so the parent never holds two
                        ' children with the same name when the moved folder arrives.
                        fMovedSrc.MoveCopyTo(fParentSrc, CopyFolderFlags.DoMove)
                        fMovedSrc.RefreshProps(Tags.PR_LAST_MODIFICATION_TIME)
                        Item.srcLastModified = fMovedSrc.LastModificationTime
                        ' The new parent's entry ID, converted with AsSourceKey, becomes the
                        ' tracked parent key.
                        Item.srcParentID = fParentSrc.EntryID.AsSourceKey
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersMoved)
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Mirror of the source move, applied to the target store and its caches.
                    Case FolderTrackingItem.FolderActions.MoveTargetFolder
                        Logger.Log(TraceEventType.Information, EventSources.Main, CStr(<gray>[<%= ThreadLanes.LaneNumber %>] Processing folder action (<cyan><%= Item.Action.ToString() %></cyan>) for: <cyan><%= Item.FolderPath.Replace(ChrW(&HFFFE), "\") %></cyan></gray>))
                        Dim ParentPath = Item.WKPath.ParentPath
                        Dim FoundParent = (From folder In _foldersDst
                                           Where folder.Value.Path.EqualsIgnoreCase(ParentPath)).FirstOrDefault
                        Dim fParentDst As Folder = Nothing
                        ' Opened before the parent is resolved, so the folder to move comes from
                        ' the cache by its tracked key.
                        Dim fMovedDst = _folderCacheTarget.Folder(Item.dstFolderID)
                        If FoundParent.Key = 0 Then
                            'Create the parent folder instead
                            fParentDst = _targetStore.CreateFolderPath(ParentPath, ChrW(&HFFFE), True)
                            _folderCacheTarget.Folder(fParentDst.EntryID.AsSourceKey) = fParentDst
                        Else
                            fParentDst = _folderCacheTarget.Folder(FoundParent.Value.FolderID)
                            ' Excludes the moved folder by key, as on the source side.
                            Dim folderAtParentPath = (From folder In _foldersDst
                                        Where folder.Value.Path.EqualsIgnoreCase(Item.WKPath) AndAlso folder.Key <> CLng(Item.dstFolderID)
                                        Select folder).FirstOrDefault
                            If folderAtParentPath.Value IsNot Nothing Then
                                'Must rename the existing folder since the moved folder is trying to overwrite it
                                Dim c As Integer = 1
                                Do While _foldersDst.Any(Function(l) l.Value.Path.EqualsIgnoreCase(String.Format("{0} ({1})", Item.WKPath, c)))
                                    c += 1
                                Loop

                                With _folderCacheTarget.Folder(folderAtParentPath.Value.FolderID)
                                    .DisplayName &= String.Format(" ({0})", c)
                                    .SaveChanges()
                                End With
                                folderAtParentPath.Value.Path = String.Format("{0} ({1})", Item.WKPath, c)
                            End If
                        End If
                        ' Moves after any rename, as on the source side.
                        fMovedDst.MoveCopyTo(fParentDst, CopyFolderFlags.DoMove)
                        fMovedDst.RefreshProps(Tags.PR_LAST_MODIFICATION_TIME)
                        Item.dstLastModified = fMovedDst.LastModificationTime
                        Item.dstParentID = fParentDst.EntryID.AsSourceKey
                        _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersMoved)
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Log-only actions need no store work. They are completed so the tracking
                    ' table and counters below are still updated.
                    Case FolderTrackingItem.FolderActions.LogSourceFolderDeleted
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    Case FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                        Item.State = FolderTrackingItem.WorkStates.Completed
                    ' Any action value above 200 is completed without store work.
                    Case Is > 200
                        Item.State = FolderTrackingItem.WorkStates.Completed
                End Select

                ' The completion steps run only for items that reached Completed.
                If Item.State = FolderTrackingItem.WorkStates.Completed Then
                    ' The two-way mapping is written only when both keys are known, as after a
                    ' create, update or move. An item with either side empty leaves the mappings
                    ' untouched.
                    If Not Item.srcFolderID.IsEmpty AndAlso Not Item.dstFolderID.IsEmpty Then
                        _folderMappingSrcToDst(Item.srcFolderID) = Item.dstFolderID
                        _folderMappingDstToSrc(Item.dstFolderID) = Item.srcFolderID
                    End If

                    ' Decremented atomically because every lane updates the same count.
                    Threading.Interlocked.Decrement(_folderProcessQueueCount)

                    ' A deleted folder's tracking row is removed by its queue key. Every other
                    ' completed item is written back with its current keys and times.
                    If Item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder Then
                        _ostTrackingTableFolders.RemoveItem(queuedEntry.Value.Item1)
                    ElseIf Item.Action = FolderTrackingItem.FolderActions.DeleteTargetFolder Then
                        _ostTrackingTableFolders.RemoveItem(queuedEntry.Value.Item1)
                    Else
                        _ostTrackingTableFolders.AddOrUpdate(Item)
                    End If
                    ' Actions that remove or refuse a folder queue no contents work. The matching
                    ' contents-enumerated counter is bumped instead. Example:
                    ' TargetCreateDeniedBySettings bumps the source counter,
                    ' SourceCreateDeniedBySettings the target one.
                    Select Case Item.Action
                        Case _
                            FolderTrackingItem.FolderActions.DeleteTargetFolder,
                            FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetContentsEnumerated)
                        Case _
                            FolderTrackingItem.FolderActions.DeleteSourceFolder,
                            FolderTrackingItem.FolderActions.LogSourceFolderDeleted
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceContentsEnumerated)
                        Case FolderTrackingItem.FolderActions.TargetCreateDeniedBySettings
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceContentsEnumerated)
                        Case FolderTrackingItem.FolderActions.SourceCreateDeniedBySettings
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetContentsEnumerated)
                        Case Else
                            ' Every other completed action, including NoChanges, updates, moves
                            ' and creates, hands a contents item to the contents queue. The isNew
                            ' flags mark which side was just created.
                            Dim cItem As New ContentsProcessingItem
                            cItem.srcFolder = Item.srcFolderID
                            If Item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder Then cItem.srcIsNew = True
                            If Item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder Then cItem.dstIsNew = True
                            cItem.dstFolder = Item.dstFolderID
                            cItem.Path = Item.FolderPath
                            _ostProcessingTableContents.AddOrUpdate(cItem)
                            ' Incremented atomically, like the folder count above, because several
                            ' lanes add to it.
                            Threading.Interlocked.Increment(_contentsProcessQueueCount)
                    End Select
                    ' The analyzer is signaled after every completed item, even when no contents
                    ' item was queued.
                    _contentsAnalyzerEvent.Set()
                End If

                ' Takes the next item. Lane 1 may take anything, and other lanes again exclude
                ' CreateTargetFolder.
                If ThreadLanes.LaneNumber <= 1 Then
                    queuedEntry = _ostProcessingTableFolders.TakeOneItem()
                Else
                    queuedEntry = _ostProcessingTableFolders.TakeOneItem(String.Format("{0} != {1}", "Action", CByte(FolderTrackingItem.FolderActions.CreateTargetFolder)))
                End If
            Loop
        Catch ex As MapiException When ex.Error = Mapi_Error.Offline OrElse ex.Error = Mapi_Error.NetworkError OrElse ex.Error = Mapi_Error.LogonFailed
            ' Connection failures end the loop and flag a reconnect, unless the service is already
            ' stopping. In that case MAPI is uninitialized and the method returns.
            If _stopRequested OrElse _exiting Then
                ' Uninitialized here because Exit Sub skips the shared cleanup below, and with it
                ' the pulse.
                Mapi.NET.Utils.Utils.Uninitialize()
                Exit Sub
            End If
            ' The flag is raised before logging. The method then falls through to the shared
            ' cleanup and pulse.
            _mapiReconnect = True
            Logger.Log(TraceEventType.Warning, EventSources.Main, ex.Message)
        Catch ex As Exception
            If _stopRequested OrElse _exiting Then
                Mapi.NET.Utils.Utils.Uninitialize()
                Exit Sub
            End If
            ' Any other error is logged with its full text and ends the loop. The item being
            ' processed is left unfinished.
            Logger.Log(TraceEventType.Error, EventSources.Mapi, ex.ToString, , True)

        End Try
        ' Reached after the queue empties, after a reconnect is flagged or after a logged error.
        Mapi.NET.Utils.Utils.Uninitialize()
        ' Pulse must be called while holding the lock on the same object, hence the SyncLock. It
        ' wakes one thread waiting on the FolderProcessor lock.
        SyncLock _lockers(Lockers.FolderProcessor)
            Threading.Monitor.Pulse(_lockers(Lockers.FolderProcessor))
        End SyncLock
    End Sub

End Class

' Plans one folder synchronization pass between a source and a destination mailbox folder tree.
' FolderAnalyzer first fills _foldersSrc and _foldersDst, either by enumerating both subtrees at
' once on _folderProcessingThreadPool or by reading only the two starting folders. It then marks
' tracked folders missing from the destination as Deleted, and gives each folder still Unknown a
' disposition: Modified for the two starting folders, New for all others. A source pass and then a
' target pass build one FolderTrackingItem per folder, with per-path rights when a path matches
' and task-wide rights otherwise, and a local set of paired destination IDs keeps the target pass
' to unpaired folders. UpdateActionByPreference settles the cases where both sides changed, and
' the queue count and _folderProcessingEvent are written only after both passes finish.
Imports System.Threading
Imports System.Data.NoSQL.ObjectStore

Imports Mapi.NET
Imports ExtensionsAndUtils.MiscExtensions
Imports ExtensionsAndUtils
Imports SettingsManager

Partial Public Class MapiSyncEngine

    ''' <summary>
    ''' Reads the source and destination folder trees, gives each folder a disposition, and decides
    ''' one action per folder. It records the source/destination ID mappings and queues the
    ''' non-excluded items in _ostProcessingTableFolders. When the analysis finishes, it signals
    ''' _folderProcessingEvent; when it fails, it ends the run.
    ''' </summary>
    Private Sub FolderAnalyzer(sourceFolder As Folder, targetFolder As Folder, IncludeSubfolders As Boolean)
        Try
            ' A new CountdownEvent with a count of two is made on each call, one count per side.
            ' Wait below returns only after both enumerations have signalled. The signal sits in a
            ' Finally block, so a failing enumeration cannot leave this thread blocked.
            _folderEnumerationBarrier = New CountdownEvent(2)
            ' An enumeration that fails still signals; its error is thrown after the wait.
            Dim enumerationError As Exception = Nothing
            ' Holds the destination folder IDs that the source pass has already paired with a
            ' source folder. The target pass filters on this set; without it, a paired destination
            ' folder would get a second, conflicting tracking item.
            Dim targetFoldersToSkip As New HashSet(Of PR_SOURCE_KEY)
            ' The context carries both starting folders and this engine. It is used for
            ' single-folder enumeration when subfolders are off, and its ReconcileFolder method is
            ' handed to the tracking table below.
            Dim folders As New FolderSyncContext(Nothing) With {.SourceFolder = sourceFolder, .TargetFolder = targetFolder, .Engine = Me}
            ' With subfolders, both trees are read at once on the pool; without them, only the two
            ' starting folders are read, one after the other, on this thread.
            If IncludeSubfolders = True Then
                Logger.Log(TraceEventType.Information, EventSources.Main, <gray>Requesting folder hierarchy from source and destination mailboxes...</gray>, -1, False)
                'Get folder info from the source folder and destination folder
                Dim enumerate = Sub(folder As Folder, side As Environment)
                                    Try
                                        FolderEnumerator(folder, side, True)
                                    Catch ex As Exception
                                        enumerationError = ex
                                    Finally
                                        _folderEnumerationBarrier.Signal()
                                    End Try
                                End Sub
                ' The two work items are queued together, so the source and destination
                ' hierarchies can be read at the same time while this thread blocks on the
                ' barrier.
                _folderProcessingThreadPool.QueueWork(Sub() enumerate(sourceFolder, Environment.Source))
                _folderProcessingThreadPool.QueueWork(Sub() enumerate(targetFolder, Environment.Target))
                _folderEnumerationBarrier.Wait()
                ' Rethrowing here sends an enumeration failure into the Catch handlers at the end
                ' of the method, which end the run; the queue event is never set on this path.
                If enumerationError IsNot Nothing Then Throw enumerationError
                Thread.Sleep(100)

                Logger.Log(TraceEventType.Information, EventSources.Main, "Folder subtrees received.", -1, False)
                ' The counts are those of the dictionaries the enumerations just filled, which the
                ' classification loops below walk.
                Logger.Log(TraceEventType.Information, EventSources.Main, $"  Source starting folder has {_foldersSrc.Count} subfolders.", -1, False)
                Logger.Log(TraceEventType.Information, EventSources.Main, $"  Destination starting folder has {_foldersDst.Count} subfolders.", -1, False)
            Else    'Selecting only the starting folder(s).  No subfolders.
                Logger.Log(TraceEventType.Information, EventSources.Main, $"Subfolders not requested for this folder: {sourceFolder.FullPath("\", FolderPathToken.TokenStyle.SafeDisplayName, False)}", -1, False)
                ' This branch never touches the barrier, so only the single-folder methods of the
                ' context fill the folder dictionaries here.
                folders.EnumerateSourceFolder()
                folders.EnumerateTargetFolder()
            End If

            ' Reset puts the countdown back to its initial count of two, so the barrier holds the
            ' same state whichever branch ran.
            _folderEnumerationBarrier.Reset()
            ' Levels above 2 add these progress lines; at lower levels the analysis runs the same
            ' way, with only the log lines left out.
            If Settings.SyncTaskLoggingLevel > 2 Then Logger.Log(TraceEventType.Information, EventSources.Main, <gray><br/>Analyzing folders to determine state changes, if any...</gray>, -1, False)
            'Check to see if any tracking folders have been deleted since the last run.
            If IncludeSubfolders Then
                ' Deleted items are gathered first and written back only after ProcessItems
                ' returns, so the tracking table is not changed while it is being walked.
                Dim deletedFolders As New List(Of (Guid, FolderTrackingItem))
                ' A tracked folder whose destination GlobalCounter is not a key of _foldersDst is
                ' marked destination Deleted. Only the destination side is checked in this loop,
                ' so a folder missing only from the source is left to the reconcile step.
                _ostTrackingTableFolders.ProcessItems(Sub(key As Guid, ftk As FolderTrackingItem, state As Object, ByRef cancel As Boolean)
                                                          If Not _foldersDst.ContainsKey(ftk.dstFolderID.GlobalCounter) Then
                                                              ftk.dstFolderDisposition = FolderTrackingItem.FolderDisposition.Deleted
                                                              deletedFolders.Add((key, ftk))
                                                          End If
                                                      End Sub)  'End of _ostTrackingTableFolders Processor
                ' Persists each Deleted mark under its original Guid key, so the reconcile step
                ' that follows reads the updated disposition.
                For Each df In deletedFolders
                    _ostTrackingTableFolders.AddOrUpdate(df.Item1, df.Item2)
                Next
                ' The tracked folders against the fresh trees: each found folder gets its
                ' disposition (unchanged, modified or moved) and its link to the other side; a
                ' missing one comes back as Deleted.
                _ostTrackingTableFolders.ProcessItems(AddressOf folders.ReconcileFolder)

            End If 'End of check for deleted folders

            'Determine what to do with next reconciliation of folders
            For Each sf As FolderInfo In _foldersSrc.Values.Where(Function(__ As FolderInfo) __.Disposition = FolderTrackingItem.FolderDisposition.Unknown)
                ' A folder still Unknown here matched no tracked item. The source starting folder
                ' is linked to the destination starting folder and marked Modified, and every
                ' other such folder becomes New. On a run where no tracked item matched, that
                ' means every source folder except the root is New and heads for the create
                ' branches.
                If sf.Disposition <> FolderTrackingItem.FolderDisposition.SkippedNotSupported Then
                    ' The root is found by comparing source keys derived from the starting
                    ' folder's EntryID, not by path, so a renamed root is still recognized.
                    If sf.FolderID = sourceFolder.EntryID.AsSourceKey Then
                        'Starting parent folder
                        sf.LinkedID = targetFolder.EntryID.AsSourceKey
                        ' With LinkedID set and the destination root also made Modified below, the
                        ' source pass finds the pair through TryGetValue and reaches the
                        ' Modified/Modified case, which calls UpdateActionByPreference.
                        sf.Disposition = FolderTrackingItem.FolderDisposition.Modified
                    Else
                        sf.Disposition = FolderTrackingItem.FolderDisposition.New
                    End If
                End If
            Next sf
            ' Mirrors the source loop for the destination tree, so the two starting folders always
            ' end up linked to each other whenever they were still Unknown.
            For Each df As FolderInfo In _foldersDst.Values.Where(Function(__ As FolderInfo) __.Disposition = FolderTrackingItem.FolderDisposition.Unknown)
                If df.Disposition <> FolderTrackingItem.FolderDisposition.SkippedNotSupported Then
                    If df.FolderID = targetFolder.EntryID.AsSourceKey Then
                        'Starting folder
                        df.LinkedID = sourceFolder.EntryID.AsSourceKey
                        ' Marking the destination root Modified as well means the root pair never
                        ' falls into the create or delete branches on a run where neither root was
                        ' tracked.
                        df.Disposition = FolderTrackingItem.FolderDisposition.Modified
                    Else
                        df.Disposition = FolderTrackingItem.FolderDisposition.New
                    End If
                End If
            Next df

            If Settings.SyncTaskLoggingLevel > 2 Then Logger.Log(TraceEventType.Information, EventSources.Main, <gray>Comparing source to target to determine synchronization actions to be performed...</gray>, -1, False)
            ' Source pass: every source folder except unsupported ones gets exactly one tracking
            ' item, whose action depends on its own disposition and that of its linked destination
            ' folder.
            For Each srcFolder As FolderInfo In _foldersSrc.Values
                ' Unsupported folders still raise the analyzed and enumerated counters, so the
                ' progress totals match the dictionary size even though no item is built for them.
                If srcFolder.Disposition = FolderTrackingItem.FolderDisposition.SkippedNotSupported Then
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersSkippedNotSupported)
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersAnalyzed)
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceContentsEnumerated)
                    Continue For    'Don't want to process this one
                End If
                ' The new item starts with the source fields and the starting IDs of both sides.
                ' Destination fields are filled only once a destination partner is found.
                Dim item As New FolderTrackingItem
                item.srcStartingID = sourceFolder.EntryID.AsSourceKey
                item.dstStartingID = targetFolder.EntryID.AsSourceKey
                item.srcFolderID = srcFolder.FolderID
                item.srcLastModified = srcFolder.Modified
                item.srcParentID = srcFolder.ParentID
                item.srcFolderDisposition = srcFolder.Disposition
                item.FolderPath = srcFolder.Path
                item.WKPath = srcFolder.WKPath
                item.WellKnownType = srcFolder.WellKnown
                item.State = FolderTrackingItem.WorkStates.Analyzing
                ' First throws on an empty dictionary, and that exception ends the run through the
                ' general Catch below. The root path is read from whichever entry the dictionary
                ' enumerates first.
                item.srcWKRootPath = _foldersSrc.First.Value.RootWKPath
                item.dstWKRootPath = _foldersDst.First.Value.RootWKPath

                ' A folder-specific rights entry whose path matches wins. The second check also
                ' falls back to the task-wide rights when the lookup returns Nothing.
                Dim effectiveRights As MapiSyncTask.AllowedFolderActions = Nothing
                If _task.FolderSpecificRights.ContainsMatchingPath(item.FolderPath, True) Then
                    effectiveRights = _task.FolderSpecificRights.FolderRightsFromPath(item.FolderPath, True)
                End If
                If effectiveRights Is Nothing Then
                    effectiveRights = _task.SyncRights.Folders
                End If
                ' TryGetValue leaves dstFolder as Nothing when the source has no link, which is
                ' the case the Else branches below treat as a missing target.
                Dim dstFolder As FolderInfo = Nothing
                _foldersDst.TryGetValue(srcFolder.LinkedID, dstFolder)
                ' Destination fields are copied only for a linked partner; otherwise dstFolderID
                ' stays empty, which keeps the item out of the ID mappings below.
                If dstFolder IsNot Nothing Then
                    item.dstFolderID = dstFolder.FolderID
                    item.dstParentID = dstFolder.ParentID
                    item.dstLastModified = dstFolder.Modified
                    item.dstFolderDisposition = dstFolder.Disposition
                End If

                ' Each branch that finds a linked destination adds it to targetFoldersToSkip and
                ' counts it as analyzed, so it is handled here and not again in the target pass.
                Select Case srcFolder.Disposition
                    ' The source was deleted. If the destination still exists and is not deleted,
                    ' the rights are tried in this order: restore the source, delete the target,
                    ' or only log the deletion.
                    Case FolderTrackingItem.FolderDisposition.Deleted
                        If dstFolder IsNot Nothing Then
                            targetFoldersToSkip.Add(dstFolder.FolderID)
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                            Select Case dstFolder.Disposition
                                Case FolderTrackingItem.FolderDisposition.Deleted
                                    'Do nothing, the folder remains deleted
                                Case Else
                                    'Resurrect the source folder
                                    If effectiveRights.RestoreSourceFromTargetIfDeleted Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                                    Else
                                        If effectiveRights.AllowTargetDelete Then
                                            item.Action = FolderTrackingItem.FolderActions.DeleteTargetFolder
                                        Else
                                            item.Action = FolderTrackingItem.FolderActions.LogSourceFolderDeleted
                                        End If
                                    End If
                            End Select
                        Else
                            'Folder is no longer there.  do nothing more
                            item.Action = FolderTrackingItem.FolderActions.NoChanges
                        End If

                    ' The source changed. The action depends on what happened to the linked
                    ' destination; with no destination at all, the branch treats it as a deleted
                    ' target.
                    Case FolderTrackingItem.FolderDisposition.Modified
                        If dstFolder IsNot Nothing Then
                            targetFoldersToSkip.Add(dstFolder.FolderID)
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                            Select Case dstFolder.Disposition
                                Case FolderTrackingItem.FolderDisposition.Modified
                                    ' Both sides changed, so the preference helper picks the
                                    ' winning side; for example, with Source preference and
                                    ' AllowSourceModify set, the result is UpdateSourceFolder.
                                    item.Action = UpdateActionByPreference(effectiveRights, srcFolder, dstFolder)

                                ' The target was deleted while the source changed: the rights
                                ' decide between recreating the target, deleting the source, or
                                ' logging.
                                Case FolderTrackingItem.FolderDisposition.Deleted
                                    'Resurrect the target folder
                                    If effectiveRights.RestoreTargetFromSourceIfDeleted Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                                    Else
                                        If effectiveRights.AllowSourceDelete Then
                                            item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder
                                        Else : item.Action = FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                                        End If
                                    End If

                                ' The target was moved while the source only changed, so the
                                ' source follows the target's new location, gated by the source
                                ' modify right.
                                Case FolderTrackingItem.FolderDisposition.Moved
                                    'Move the existing source folder to be a child of destinations folder
                                    If effectiveRights.AllowSourceModify Then
                                        item.Action = FolderTrackingItem.FolderActions.MoveSourceFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.SourceMoveDeniedBySettings
                                    End If

                                ' A destination marked New but already linked gets the source's
                                ' properties, gated by the target modify right.
                                Case FolderTrackingItem.FolderDisposition.New
                                    If effectiveRights.AllowTargetModify Then
                                        item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                                    End If
                                Case FolderTrackingItem.FolderDisposition.NoChange
                                    If effectiveRights.AllowTargetModify Then
                                        item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                                    End If
                            End Select
                        Else  'sf.LinkedID is null
                            ' The link points at no current destination folder, so this is handled
                            ' the same way as a deleted target.
                            If effectiveRights.RestoreTargetFromSourceIfDeleted Then
                                item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                            Else
                                If effectiveRights.AllowSourceDelete Then
                                    item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder
                                Else : item.Action = FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                                End If
                            End If
                        End If
                    ' The source was moved. The destination is moved to match unless it was
                    ' deleted, or unless it moved too and already sits at the same path.
                    Case FolderTrackingItem.FolderDisposition.Moved
                        If dstFolder IsNot Nothing Then
                            targetFoldersToSkip.Add(dstFolder.FolderID)
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                            Select Case dstFolder.Disposition
                                Case FolderTrackingItem.FolderDisposition.Deleted
                                    'Restore
                                    If effectiveRights.RestoreTargetFromSourceIfDeleted Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                                    Else
                                        If effectiveRights.AllowSourceDelete Then
                                            item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder
                                        Else : item.Action = FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                                        End If
                                    End If

                                ' These three target states share one outcome: the target is moved
                                ' to mirror the source's new location.
                                Case FolderTrackingItem.FolderDisposition.NoChange,
                                  FolderTrackingItem.FolderDisposition.New,
                                  FolderTrackingItem.FolderDisposition.Modified
                                    'Move target folder to mirror the source
                                    If effectiveRights.AllowTargetModify Then
                                        item.Action = FolderTrackingItem.FolderActions.MoveTargetFolder
                                    Else
                                        item.Action = FolderTrackingItem.FolderActions.TargetMoveDeniedBySettings
                                    End If

                                ' Both sides moved. Paths are compared case-insensitively, so
                                ' "Inbox\A" and "inbox\a" count as the same place and only
                                ' properties are updated; different paths move the target.
                                Case FolderTrackingItem.FolderDisposition.Moved
                                    'Does the target read the same path? 
                                    If srcFolder.Path.Equals(dstFolder.Path, StringComparison.OrdinalIgnoreCase) Then
                                        ' A preference other than Target or Source updates the
                                        ' target here without the modification-time check that
                                        ' UpdateActionByPreference makes.
                                        If effectiveRights.PropertyPreference = AllowedFolderActions.EnvironmentPreference.Target Then
                                            If effectiveRights.AllowTargetModify Then
                                                item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                            Else : item.Action = FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                                            End If
                                        ElseIf effectiveRights.PropertyPreference = AllowedFolderActions.EnvironmentPreference.Source Then
                                            If effectiveRights.AllowSourceModify Then
                                                item.Action = FolderTrackingItem.FolderActions.UpdateSourceFolder
                                            Else : item.Action = FolderTrackingItem.FolderActions.SourceUpdateDeniedBySettings
                                            End If
                                        Else
                                            If effectiveRights.AllowTargetModify Then
                                                item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                            Else : item.Action = FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                                            End If
                                        End If
                                    Else
                                        'Move target folder to mirror the source
                                        If effectiveRights.AllowTargetModify Then
                                            item.Action = FolderTrackingItem.FolderActions.MoveTargetFolder
                                        Else : item.Action = FolderTrackingItem.FolderActions.TargetMoveDeniedBySettings
                                        End If

                                    End If
                            End Select
                        Else  'sf.LinkedID is null

                            'Recreate a new folder in dst mirroring the source
                            If effectiveRights.RestoreTargetFromSourceIfDeleted Then
                                item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                            Else
                                If effectiveRights.AllowSourceDelete Then
                                    item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder
                                Else : item.Action = FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                                End If
                            End If
                        End If
                    ' The source folder was not tracked before. A same-path destination may have
                    ' been made independently on the other side, so one is looked for by path,
                    ' which replaces the LinkedID lookup above.
                    Case FolderTrackingItem.FolderDisposition.New
                        'Action is create folder if no ID; if the target has been created separately, flag as update
                        dstFolder = _foldersDst.Values.FirstOrDefault(Function(__ As FolderInfo) As Boolean
                                                                          ' The path match ignores case and skips destinations
                                                                          ' that moved or are unchanged, since those already
                                                                          ' belong to another tracked pair.
                                                                          Return __.Path.Equals(srcFolder.Path, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                          __.Disposition <> FolderTrackingItem.FolderDisposition.Moved AndAlso
                                                                          __.Disposition <> FolderTrackingItem.FolderDisposition.NoChange
                                                                      End Function)
                        ' A same-path candidate turns a plain create into a pairing decision that
                        ' depends on the candidate's own disposition.
                        If dstFolder IsNot Nothing Then
                            'Set both folders with approprate linked id and action
                            Select Case dstFolder.Disposition
                                ' Both folders are new at the same path, so they are linked here:
                                ' the destination fields are copied, the pair is recorded for
                                ' skipping, and the preference helper picks the update direction.
                                Case FolderTrackingItem.FolderDisposition.New
                                    targetFoldersToSkip.Add(dstFolder.FolderID)
                                    _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                                    item.dstFolderID = dstFolder.FolderID
                                    item.dstParentID = dstFolder.ParentID
                                    item.dstLastModified = dstFolder.Modified
                                    item.dstFolderDisposition = dstFolder.Disposition
                                    item.Action = UpdateActionByPreference(effectiveRights, srcFolder, dstFolder)

                                ' The same-path destination is marked Deleted, so a new target is
                                ' created; this is gated by the create right, not by the
                                ' restore-if-deleted right.
                                Case FolderTrackingItem.FolderDisposition.Deleted
                                    'Restore the target folder
                                    If effectiveRights.AllowTargetCreate Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.TargetCreateDeniedBySettings
                                    End If

                                ' Other same-path candidates, such as a Modified one, are not
                                ' added to targetFoldersToSkip, so the target pass also builds an
                                ' item for them.
                                Case Else
                                    If effectiveRights.AllowTargetCreate Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.TargetCreateDeniedBySettings
                                    End If
                            End Select
                        Else  'sf.LinkedID is null

                            ' No same-path destination exists, so a target folder is created when
                            ' the create right allows it.
                            If effectiveRights.AllowTargetCreate Then
                                item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                            Else : item.Action = FolderTrackingItem.FolderActions.TargetCreateDeniedBySettings
                            End If
                        End If

                    ' The source is unchanged, so the destination's disposition alone decides
                    ' which way changes flow.
                    Case FolderTrackingItem.FolderDisposition.NoChange
                        If dstFolder IsNot Nothing Then
                            targetFoldersToSkip.Add(dstFolder.FolderID)
                            _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                            Select Case dstFolder.Disposition
                                Case FolderTrackingItem.FolderDisposition.NoChange
                                    item.Action = FolderTrackingItem.FolderActions.NoChanges
                                Case FolderTrackingItem.FolderDisposition.New
                                    If effectiveRights.AllowTargetModify Then
                                        item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                                    End If
                                ' Only the target changed, so its properties are copied back to
                                ' the source, gated by the source modify right.
                                Case FolderTrackingItem.FolderDisposition.Modified
                                    'Target modified.  Update source
                                    If effectiveRights.AllowSourceModify Then
                                        item.Action = FolderTrackingItem.FolderActions.UpdateSourceFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.SourceUpdateDeniedBySettings
                                    End If
                                Case FolderTrackingItem.FolderDisposition.Deleted
                                    'target deleted.  re-create it.
                                    If effectiveRights.RestoreTargetFromSourceIfDeleted Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                                    Else
                                        If effectiveRights.AllowSourceDelete Then
                                            item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder
                                        Else : item.Action = FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                                        End If
                                    End If
                                ' The target moved while the source stayed put, so the source is
                                ' moved to match the target's location.
                                Case FolderTrackingItem.FolderDisposition.Moved
                                    'target moved.  We should update the source
                                    If effectiveRights.AllowSourceModify Then
                                        item.Action = FolderTrackingItem.FolderActions.MoveSourceFolder
                                        ' FolderPath is replaced with the destination path, so the
                                        ' item carries the new location, and the exclusion check
                                        ' below tests that path when tokenized paths are off.
                                        item.FolderPath = dstFolder.Path
                                    Else : item.Action = FolderTrackingItem.FolderActions.SourceMoveDeniedBySettings
                                    End If
                            End Select
                        Else  'sf.LinkedID is null
                            'target deleted.  re-create it.
                            If effectiveRights.RestoreTargetFromSourceIfDeleted Then
                                item.Action = FolderTrackingItem.FolderActions.CreateTargetFolder
                            Else
                                If effectiveRights.AllowSourceDelete Then
                                    item.Action = FolderTrackingItem.FolderActions.DeleteSourceFolder
                                Else : item.Action = FolderTrackingItem.FolderActions.LogTargetFolderDeleted
                                End If
                            End If
                        End If
                End Select
                ' Only items with both IDs enter the two-way mapping, and a later pair for the
                ' same ID overwrites the earlier one. The mapping is written before the exclusion
                ' test, so excluded pairs are still mapped.
                If Not item.srcFolderID.IsEmpty AndAlso Not item.dstFolderID.IsEmpty Then
                    _folderMappingSrcToDst(item.srcFolderID) = item.dstFolderID
                    _folderMappingDstToSrc(item.dstFolderID) = item.srcFolderID
                End If
                'Check to see if the path matches our exclusion list
                Dim CurrentPath As String = item.FolderPath
                ' The exclusion list is matched against either the display path or the well-known
                ' tokenized path, as the exclusion settings choose.
                If _task.FolderExclusions.UseTokenizedPaths Then
                    CurrentPath = item.WKPath.ToString
                End If
                ' An excluded folder is counted and logged but never queued, so no work is done
                ' for it in the processing stage.
                If _task.FolderExclusions.PathMatchSelfOrChildren(CurrentPath, True) Then
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersSkipped)
                    Logger.Log(TraceEventType.Information, EventSources.Main,
                               <gray>Folder Excluded From Processing:  <yellow><%= item.WKPath.ToString("\", False) %></yellow></gray>, -1, False)
                Else    'not excluded from processing.  

                    If Settings.SyncTaskLoggingLevel > 2 Then
                        Logger.Log(TraceEventType.Information, EventSources.Main,
                           <gray>Folder Added To Processing Queue: <cyan><%= item.WKPath.ToString("\", False) %></cyan></gray>, -1, False)
                    End If

                    ' Only items that pass the exclusion test are added to the processing table,
                    ' whose count becomes the queue size at the end.
                    _ostProcessingTableFolders.AddOrUpdate(item)
                End If
                If item.dstFolderID.IsEmpty _
                    AndAlso item.Action <> FolderTrackingItem.FolderActions.LogSourceFolderDeleted _
                    AndAlso item.Action <> FolderTrackingItem.FolderActions.LogTargetFolderDeleted _
                    AndAlso item.Action <> FolderTrackingItem.FolderActions.NoChanges _
                    AndAlso item.Action <> FolderTrackingItem.FolderActions.CreateTargetFolder Then
                    Debugger.Break()
                End If
                ' Counted for every source folder that reaches this point, whether it was queued
                ' or excluded.
                _numCounters.IncrementCounter(MapiSyncInt32Counters.SourceFoldersAnalyzed)
            Next srcFolder

            If Settings.SyncTaskLoggingLevel > 2 Then Logger.Log(TraceEventType.Information, EventSources.Main, <gray>Comparing target to source to determine synchronization actions to be performed...</gray>, -1, False)

            ' Target pass: only destination folders that no source item paired with are visited,
            ' so each of these starts with no source ID.
            For Each dstFolder As FolderInfo In _foldersDst.Values.Where(Function(__ As FolderInfo) Not targetFoldersToSkip.Contains(__.FolderID))
                ' Unsupported destination folders are counted on the target counters and skipped,
                ' the same way as in the source pass.
                If dstFolder.Disposition = FolderTrackingItem.FolderDisposition.SkippedNotSupported Then
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersSkippedNotSupported)
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetContentsEnumerated)
                    Continue For    'Don't want to process this one
                End If
                ' The item is built from the destination side; source fields are filled only when
                ' a matching source folder turns up below.
                Dim item As New FolderTrackingItem
                item.dstFolderID = dstFolder.FolderID
                item.dstLastModified = dstFolder.Modified
                item.dstParentID = dstFolder.ParentID
                item.dstFolderDisposition = dstFolder.Disposition
                item.FolderPath = dstFolder.Path
                item.WKPath = dstFolder.WKPath
                item.WellKnownType = dstFolder.WellKnown
                item.State = FolderTrackingItem.WorkStates.Analyzing
                item.srcWKRootPath = _foldersSrc.First.Value.RootWKPath
                item.dstWKRootPath = _foldersDst.First.Value.RootWKPath
                ' Starts from the task-wide rights, which a matching folder-specific entry
                ' replaces; the Nothing check covers a lookup that returns no entry.
                Dim effectiveRights As MapiSyncTask.AllowedFolderActions = _task.SyncRights.Folders
                If _task.FolderSpecificRights.ContainsMatchingPath(item.FolderPath, True) Then
                    effectiveRights = _task.FolderSpecificRights.FolderRightsFromPath(item.FolderPath, True)
                End If
                If effectiveRights Is Nothing Then
                    effectiveRights = _task.SyncRights.Folders
                End If
                Select Case dstFolder.Disposition
                    ' An unpaired destination that is already deleted needs no work.
                    Case FolderTrackingItem.FolderDisposition.Deleted
                        item.Action = FolderTrackingItem.FolderActions.NoChanges
                    ' A changed destination with no paired source means its source counterpart is
                    ' gone, so the rights decide between restoring the source, deleting the
                    ' target, or logging.
                    Case FolderTrackingItem.FolderDisposition.Modified
                        'Resurrect the source folder
                        If effectiveRights.RestoreSourceFromTargetIfDeleted Then
                            item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                        Else
                            If effectiveRights.AllowTargetDelete Then
                                item.Action = FolderTrackingItem.FolderActions.DeleteTargetFolder
                            Else : item.Action = FolderTrackingItem.FolderActions.LogSourceFolderDeleted
                            End If
                        End If
                    ' A moved destination with no paired source is created on the source side,
                    ' gated by the source create right.
                    Case FolderTrackingItem.FolderDisposition.Moved
                        If effectiveRights.AllowSourceCreate Then
                            item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                        Else : item.Action = FolderTrackingItem.FolderActions.SourceCreateDeniedBySettings
                        End If
                    Case FolderTrackingItem.FolderDisposition.New
                        ' Same-path source lookup, ignoring case. Unlike the source pass, it only
                        ' leaves out Moved candidates, so an unchanged source at the same path can
                        ' match here.
                        Dim matchingSrcFolder As FolderInfo = _foldersSrc.Values.FirstOrDefault(Function(__ As FolderInfo) __.Path.Equals(dstFolder.Path, StringComparison.OrdinalIgnoreCase) AndAlso __.Disposition <> FolderTrackingItem.FolderDisposition.Moved)
                        'Set both folders with approprate linked id and action
                        If matchingSrcFolder IsNot Nothing Then
                            Select Case matchingSrcFolder.Disposition
                                ' Both folders are new at the same path. The update direction is
                                ' set straight from the preference and modification times; the
                                ' modify rights are not consulted in this branch.
                                Case FolderTrackingItem.FolderDisposition.New
                                    item.srcFolderID = matchingSrcFolder.FolderID
                                    item.srcParentID = matchingSrcFolder.ParentID
                                    item.srcLastModified = matchingSrcFolder.Modified
                                    item.srcFolderDisposition = matchingSrcFolder.Disposition
                                    If effectiveRights.PropertyPreference = AllowedFolderActions.EnvironmentPreference.Target Then
                                        item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                    ElseIf effectiveRights.PropertyPreference = AllowedFolderActions.EnvironmentPreference.Source Then
                                        item.Action = FolderTrackingItem.FolderActions.UpdateSourceFolder
                                    Else
                                        'consider time drift and just go with mod dates 
                                        If matchingSrcFolder.Modified.Add(_timeDriftSrc) > dstFolder.Modified Then
                                            item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                        ElseIf dstFolder.Modified.Add(_timeDriftDst) > matchingSrcFolder.Modified Then
                                            item.Action = FolderTrackingItem.FolderActions.UpdateSourceFolder
                                        Else
                                            ' Neither drift-adjusted time is later, for example
                                            ' equal times with zero drift, so the target is
                                            ' updated by default.
                                            item.Action = FolderTrackingItem.FolderActions.UpdateTargetFolder
                                        End If
                                    End If

                                ' A same-path source in any other state cannot pair with this
                                ' folder, so a source copy is created when allowed.
                                Case Else
                                    If effectiveRights.AllowSourceCreate Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                                    Else : item.Action = FolderTrackingItem.FolderActions.SourceCreateDeniedBySettings
                                    End If
                            End Select
                        Else  'sf.LinkedID is null
                            ' No source folder shares the path, so this new destination folder is
                            ' copied to the source side when the create right allows it.
                            If effectiveRights.AllowSourceCreate Then
                                item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                            Else : item.Action = FolderTrackingItem.FolderActions.SourceCreateDeniedBySettings
                            End If
                        End If
                    Case FolderTrackingItem.FolderDisposition.NoChange
                        ' Looks for a source whose LinkedID points at this destination. When none
                        ' exists, FirstOrDefault on pairs returns a default pair whose Value is
                        ' Nothing, which the next line tests.
                        Dim srcEntry As KeyValuePair(Of Long, FolderInfo) = _foldersSrc.FirstOrDefault(Function(__ As KeyValuePair(Of Long, FolderInfo)) __.Value.LinkedID = item.dstFolderID)
                        If srcEntry.Value IsNot Nothing Then
                            item.srcFolderID = srcEntry.Value.FolderID
                            item.srcParentID = srcEntry.Value.ParentID
                            item.srcLastModified = srcEntry.Value.Modified
                            Select Case srcEntry.Value.Disposition

                                ' The linked source is deleted while the target is unchanged: the
                                ' rights decide between restoring the source, deleting the target,
                                ' or logging.
                                Case FolderTrackingItem.FolderDisposition.Deleted
                                    If effectiveRights.RestoreSourceFromTargetIfDeleted Then
                                        item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                                    Else
                                        If effectiveRights.AllowTargetDelete Then
                                            item.Action = FolderTrackingItem.FolderActions.DeleteTargetFolder
                                        Else : item.Action = FolderTrackingItem.FolderActions.LogSourceFolderDeleted
                                        End If
                                    End If
                                Case Else
                                    Debugger.Break()
                            End Select
                        Else  'sf.LinkedID is null
                            'Resurrect the source folder
                            If effectiveRights.AllowSourceCreate Then
                                ' An unchanged destination with no linked source is treated as a
                                ' source deletion and is recreated on the source side when the
                                ' create right allows it.
                                item.Action = FolderTrackingItem.FolderActions.CreateSourceFolder
                            Else : item.Action = FolderTrackingItem.FolderActions.SourceCreateDeniedBySettings
                            End If
                        End If
                End Select

                ' Same two-way mapping rule as in the source pass: recorded only when the target
                ' pass found a source ID.
                If Not item.srcFolderID.IsEmpty AndAlso Not item.dstFolderID.IsEmpty Then
                    _folderMappingSrcToDst(item.srcFolderID) = item.dstFolderID
                    _folderMappingDstToSrc(item.dstFolderID) = item.srcFolderID
                End If

                ' Target exclusion always tests the tokenized well-known path, whatever the
                ' UseTokenizedPaths setting, while the source pass follows that setting.
                If _task.FolderExclusions.PathMatchSelfOrChildren(item.WKPath.ToString(ChrW(&HFFFE), True), True) Then
                    _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersSkipped)
                    Logger.Log(TraceEventType.Information, EventSources.Main,
                               <gray>Folder Excluded From Processing:  <yellow><%= item.WKPath.ToString("\", False) %></yellow></gray>, -1, False)

                Else

                    If Settings.SyncTaskLoggingLevel > 2 Then
                        Logger.Log(TraceEventType.Information, EventSources.Main,
                           <gray>Folder Added To Processing Queue: <cyan><%= item.WKPath.ToString("\", False) %></cyan></gray>, -1, False)
                    End If
                    ' Queued into the same processing table as the source items, so the final
                    ' count covers both passes.
                    _ostProcessingTableFolders.AddOrUpdate(item)
                End If
                ' Counted for every unpaired destination folder that gets an item, whether it was
                ' queued or excluded.
                _numCounters.IncrementCounter(MapiSyncInt32Counters.TargetFoldersAnalyzed)
            Next dstFolder

            'Signal that the folder processing queue is ready
            _folderProcessQueueCount = CInt(_ostProcessingTableFolders.Count)
            ' The queue count is stored before the event is set, so whoever wakes on
            ' _folderProcessingEvent reads the final count. If an exception escapes above, this
            ' event is not set here: the handlers below end the run instead.
            _folderProcessingEvent.Set()

        Catch MAPIEx As MapiException
            ' Errors raised while stopping or exiting are dropped without logging. Otherwise, a
            ' MAPI error is logged, sets _mapiReconnect and ends the run as a temporary error.
            If _stopRequested OrElse _exiting Then Return
            ' The full exception text, stack included, is written to the MAPI event source.
            Logger.Log(TraceEventType.Error, EventSources.Mapi, MAPIEx.ToString, -1, True)
            ' The flag stays set after this method returns, and the general handler below reads it
            ' to choose a temporary error over Failed.
            _mapiReconnect = True
            ' Ends the run as incomplete with a temporary error; the processing event is not set
            ' on this path.
            EndSync(ServiceTaskItem.WorkStatus.CompletedIncompleteTemporaryError)
        Catch ex As Exception
            ' Other errors are logged and end the run as Failed, or as a temporary error where
            ' _mapiReconnect is already set.
            If _stopRequested OrElse _exiting Then Return
            ' Non-MAPI exceptions, including an enumeration error rethrown after the barrier wait,
            ' are logged here with their full text.
            Logger.Log(TraceEventType.Error, EventSources.Mapi, ex.ToString, -1, True)
            ' A run where _mapiReconnect was already set ends as a temporary error; otherwise it
            ' ends as Failed.
            EndSync(If(_mapiReconnect, ServiceTaskItem.WorkStatus.CompletedIncompleteTemporaryError, ServiceTaskItem.WorkStatus.Failed))
        End Try

    End Sub

    ''' <summary>
    ''' The update action for a source and target folder that both changed, or are both new at one
    ''' path: by property preference, else by drift-adjusted modification time, each gated by its
    ''' modify right.
    ''' </summary>
    Private Function UpdateActionByPreference(effectiveRights As MapiSyncTask.AllowedFolderActions, srcFolder As FolderInfo, dstFolder As FolderInfo) As FolderTrackingItem.FolderActions
        'Which folder is more recent and trust that.
        If effectiveRights.PropertyPreference = AllowedFolderActions.EnvironmentPreference.Target Then
            ' A fixed Target preference always updates the target, with no time comparison, and
            ' reports denial when the target may not be modified.
            If effectiveRights.AllowTargetModify Then
                Return FolderTrackingItem.FolderActions.UpdateTargetFolder
            Else : Return FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
            End If
        ElseIf effectiveRights.PropertyPreference = AllowedFolderActions.EnvironmentPreference.Source Then
            ' A fixed Source preference mirrors the Target case in the other direction.
            If effectiveRights.AllowSourceModify Then
                Return FolderTrackingItem.FolderActions.UpdateSourceFolder
            Else : Return FolderTrackingItem.FolderActions.SourceUpdateDeniedBySettings
            End If
        Else
            'consider time drift
            If srcFolder.Modified.Add(_timeDriftSrc) > dstFolder.Modified Then
                ' The source is newer after adding its drift. For example, 09:58 plus two minutes
                ' is 10:00, which is later than a target time of 09:59, so the target is updated.
                If effectiveRights.AllowTargetModify Then
                    Return FolderTrackingItem.FolderActions.UpdateTargetFolder
                Else : Return FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                End If
            ElseIf dstFolder.Modified.Add(_timeDriftDst) > srcFolder.Modified Then
                ' Reached only when the source test failed. The destination time plus its drift
                ' must be later than the source time, so with zero drift a target time of 10:01
                ' beats a source time of 10:00.
                If effectiveRights.AllowSourceModify Then
                    Return FolderTrackingItem.FolderActions.UpdateSourceFolder
                Else : Return FolderTrackingItem.FolderActions.SourceUpdateDeniedBySettings
                End If
            Else
                ' Neither adjusted time is later, as with equal times and zero drift on both
                ' sides, so a tie falls back to updating the target.
                If effectiveRights.AllowTargetModify Then
                    Return FolderTrackingItem.FolderActions.UpdateTargetFolder
                Else : Return FolderTrackingItem.FolderActions.TargetUpdateDeniedBySettings
                End If
            End If
        End If
    End Function

End Class

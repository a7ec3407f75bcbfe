' Holds small state objects that the sync engine passes to enumeration and table-walk callbacks.
' Each one carries its inputs as public fields and has one method that fits a callback signature
' with a ByRef cancel flag. ContentsEnumerationClosure and FolderSyncContext compare previously
' tracked message and folder records with freshly enumerated source and target maps. They set
' dispositions, links and engine-wide folder mappings, and add Deleted placeholders for tracked
' entries that are no longer found. The filter classes supply predicates over FolderInfo values,
' the two mailbox classes stop a table walk at the first matching row, and ItemEnumerationState
' builds item maps row by row.
Imports Mapi.NET

Partial Public Class MapiSyncEngine

	Partial Friend NotInheritable Class ContentsEnumerationClosure
		''' <summary>
		''' Items enumerated in the source folder, keyed by their key's GlobalCounter. ReconcileItem
		''' updates these entries in place and adds Deleted entries for tracked items that are
		''' missing here.
		''' </summary>
		Public SourceItems As Dictionary(Of Long, ItemInfo)
		Public FolderPair As ContentsProcessingItem
		Public TargetItems As Dictionary(Of Long, ItemInfo)
		''' <summary>
		''' The comparison below is strictly greater-than, so a gap exactly equal to this value
		''' still counts as NoChanges.
		''' </summary>
		Public ModifiedToleranceMs As Integer
		''' <summary>
		''' Both the source key and the destination key of a deleted tracked item map to its
		''' tracking record ID, so either side's key can recover the record.
		''' </summary>
		Public ObjectIdByKey As Dictionary(Of Mapi.NET.PR_SOURCE_KEY, Guid)

		''' <summary>
		''' Called once per previous tracking record; records in the Completing state are ignored
		''' entirely. The source half runs only when the record's source parent is this pair's
		''' source folder, and the destination half only when its destination parent is the pair's
		''' destination folder, so a record can update either side, both or neither. The tag and
		''' cancel arguments are not used.
		''' </summary>
		Friend Sub ReconcileItem(objID As Guid, prevItem As MessageTrackingItem, tag As Object, ByRef cancel As Boolean)
			If (prevItem.State <> MessageTrackingItem.WorkStates.Completing) Then

				If (prevItem.srcParent = FolderPair.srcFolder) Then
					' Finding the counter means the item still exists, so its disposition comes
					' from comparing the current and tracked modification times.
					If (SourceItems.ContainsKey(prevItem.srcItem.GlobalCounter)) Then
						Dim info = SourceItems(prevItem.srcItem.GlobalCounter)
						' Taking the absolute value makes a difference in either direction count
						' the same; for example, current 10:00:01.500 against tracked 10:00:00.000
						' gives 1500.
						Dim timeDiff = Math.Abs(CDbl(info.Modified.Subtract(prevItem.srcModified).TotalMilliseconds))
						' The tolerance is ModifiedToleranceMs milliseconds. With 1000, a 1500 ms
						' gap marks the item Modified and an 800 ms gap leaves it NoChanges.
						Dim isModified As Boolean = (timeDiff > ModifiedToleranceMs)
						If (isModified) Then
							info.Disposition = Dispositions.Modified
						Else
							info.Disposition = Dispositions.NoChanges

							'need to check whether we should indicate the item specially if it errored last time as that may effect whether we set the item as in error
							If (prevItem.State = MessageTrackingItem.WorkStates.CopyErrorNoRetry) Then
								' A modified item whose last state was CopyErrorNoRetry still
								' becomes Modified, so only unchanged items are skipped because of
								' the earlier error.
								info.Disposition = Dispositions.SkipDueToPreviousError
							End If
						End If

						' Links the live entry to the destination key recorded last time, even
						' when that key is empty.
						info.LinkedID = prevItem.dstItem

					ElseIf Not prevItem.srcItem.IsEmpty Then
						'recent change, if both empty, skip deleted tracking
						Dim deletedInfo As New ItemInfo()
						'(with modifications for direction)
						deletedInfo.Disposition = Dispositions.Deleted

						' Every field of the placeholder comes from the tracking record, because
						' no live item is left to read them from.
						deletedInfo.ItemID = prevItem.srcItem
						deletedInfo.LinkedID = prevItem.dstItem
						deletedInfo.Modified = prevItem.srcModified
						deletedInfo.ParentID = prevItem.srcParent
						deletedInfo.Subject = prevItem.Subject

						' Storing the placeholder under the tracked counter means later passes
						' over SourceItems see the deletion next to the live items.
						SourceItems(deletedInfo.ItemID.GlobalCounter) = deletedInfo
						'store information about this deleted item when purging folder that did not have an item back reference
						ObjectIdByKey(prevItem.srcItem) = objID
						ObjectIdByKey(prevItem.dstItem) = objID
					End If

				End If

				' Mirrors the source half with src and dst swapped; the tolerance check and the
				' previous-error handling are the same.
				If prevItem.dstParent = FolderPair.dstFolder Then
					If TargetItems.ContainsKey(prevItem.dstItem.GlobalCounter) Then
						Dim info = TargetItems(prevItem.dstItem.GlobalCounter)

						Dim timeDiff = Math.Abs(CDbl(info.Modified.Subtract(prevItem.dstModified).TotalMilliseconds))
						Dim isModified As Boolean = (timeDiff > ModifiedToleranceMs)
						If isModified Then
							info.Disposition = Dispositions.Modified
						Else
							info.Disposition = Dispositions.NoChanges
							'need to check whether we should indicate the item specially if it errored last time as that may effect whether we set the item as in error
							If (prevItem.State = MessageTrackingItem.WorkStates.CopyErrorNoRetry) Then
								info.Disposition = Dispositions.SkipDueToPreviousError
							End If
						End If

						info.LinkedID = prevItem.srcItem

					ElseIf Not prevItem.dstItem.IsEmpty Then
						'recent change, if both empty, skip deleted tracking
						Dim deletedInfo As New ItemInfo()
						'(with modifications for direction)
						deletedInfo.Disposition = Dispositions.Deleted
						'Start out assuming we deleted the record on the destination---this will be updated later if this was a mistaken deletion 
						deletedInfo.ItemID = prevItem.dstItem 'The OLD version of the record on the destination
						deletedInfo.LinkedID = prevItem.srcItem
						deletedInfo.Modified = prevItem.dstModified
						deletedInfo.ParentID = prevItem.dstParent
						deletedInfo.Subject = prevItem.Subject

						' Like the source placeholder, this entry makes the destination deletion
						' visible to later passes over TargetItems.
						TargetItems(deletedInfo.ItemID.GlobalCounter) = deletedInfo
						'store information about this deleted item when purging folder that did not have an item back reference
						ObjectIdByKey(prevItem.srcItem) = objID
						ObjectIdByKey(prevItem.dstItem) = objID
					End If

				End If
			End If
		End Sub
	End Class

	''' <summary>
	''' Carries the source and target folder roots plus the engine for the folder enumeration and
	''' folder reconciliation callbacks.
	''' </summary>
	Friend NotInheritable Class FolderSyncContext
		Public SourceFolder As Mapi.NET.Folder
		Public TargetFolder As Mapi.NET.Folder
		Public Engine As MapiSyncEngine

		''' <summary>
		''' The copy constructor takes only the two folders from other and leaves Engine unset, so
		''' Engine must be assigned before any method here runs.
		''' </summary>
		Public Sub New(other As FolderSyncContext)
			If other IsNot Nothing Then
				SourceFolder = other.SourceFolder
				TargetFolder = other.TargetFolder
			End If
		End Sub

		''' <summary>
		''' Enumerates the source tree into the engine and only then signals the shared barrier.
		''' With EnumerateTargetFolder doing the same for the target, anything waiting on the
		''' barrier resumes after both enumerations have finished.
		''' </summary>
		Friend Sub EnumerateSourceFolder()
			Engine.FolderEnumerator(SourceFolder, Environment.Source, False)
			Engine._folderEnumerationBarrier.Signal()
		End Sub

		Friend Sub EnumerateTargetFolder()
			Engine.FolderEnumerator(TargetFolder, Environment.Target, False)
			Engine._folderEnumerationBarrier.Signal()
		End Sub

		''' <summary>
		''' Handles one previous folder tracking record. The source half runs only when the record
		''' was taken under this source root, and the destination half only when it was taken under
		''' this target root. A folder that still exists becomes NoChange, Modified or Moved and its
		''' link goes into both engine mapping dictionaries; a missing one becomes a Deleted
		''' FolderInfo in the engine's folder map.
		''' </summary>
		Friend Sub ReconcileFolder(objID As Guid, prev As FolderTrackingItem, tag As Object, ByRef cancel As Boolean)
			'this is a previous folder
			If prev.srcStartingID = SourceFolder.EntryID.AsSourceKey Then
				' Folder maps are keyed by CLng of the folder ID, so lookup and insertion must use
				' the same conversion.
				If Engine._foldersSrc.ContainsKey(CLng(prev.srcFolderID)) Then
					Dim folderSrc = Engine._foldersSrc(CLng(prev.srcFolderID))
					'check if moved (same parent and counter)
					If prev.srcParentID = folderSrc.ParentID Then
						'check for modified
						'milliseconds can be exactly the same in the db tracking file vs actual but by time its retrieved from mapi the time will be slightly off
						If Math.Abs(prev.srcLastModified.Subtract(folderSrc.Modified).TotalSeconds) < 1 Then
							' Unlike the item check, the folder tolerance is a fixed one second,
							' strictly less-than: 0.6 s apart is NoChange, while exactly 1.0 s is
							' Modified.
							folderSrc.Disposition = FolderTrackingItem.FolderDisposition.NoChange
						Else
							folderSrc.Disposition = FolderTrackingItem.FolderDisposition.Modified
						End If

					Else
						'IsMoved
						folderSrc.Disposition = FolderTrackingItem.FolderDisposition.Moved
					End If
					folderSrc.LinkedID = prev.dstFolderID
					' Both directions are written so that a later lookup from either side resolves
					' to the same pair.
					Engine._folderMappingSrcToDst(folderSrc.FolderID) = folderSrc.LinkedID
					Engine._folderMappingDstToSrc(folderSrc.LinkedID) = folderSrc.FolderID

				Else
					' An empty tracked ID, or a previous source sync marked Incomplete, leaves the
					' missing folder unrecorded, so it is neither mapped nor added as Deleted.
					If (Not prev.srcFolderID.IsEmpty) AndAlso Engine._sourceMapiConnection.PreviousSyncStatus <> MapiConnection.SyncStates.Incomplete Then 'Do not generate excess message in event of a source crash
						Dim folder = New FolderInfo()

						folder.Disposition = FolderTrackingItem.FolderDisposition.Deleted
						folder.FolderID = prev.srcFolderID
						folder.ParentID = prev.srcParentID
						folder.Modified = prev.srcLastModified
						folder.LinkedID = prev.dstFolderID
						Engine._folderMappingSrcToDst(folder.FolderID) = folder.LinkedID
						Engine._folderMappingDstToSrc(folder.LinkedID) = folder.FolderID

						folder.Path = prev.FolderPath
						folder.WKPath = prev.WKPath
						folder.WellKnown = prev.WellKnownType
						' Adding the placeholder to _foldersSrc puts the deletion next to the live
						' folders for whatever reads that map next.
						Engine._foldersSrc(CLng(folder.FolderID)) = folder
					End If
				End If
			End If

			' Mirrors the source half using the dst fields, _foldersDst and the target
			' connection's previous sync status.
			If prev.dstStartingID = TargetFolder.EntryID.AsSourceKey Then
				If Engine._foldersDst.ContainsKey(CLng(prev.dstFolderID)) Then
					Dim folderDst = Engine._foldersDst(CLng(prev.dstFolderID))
					'check if moved (same parent and counter)
					If prev.dstParentID = folderDst.ParentID Then
						'check for modified
						If Math.Abs(prev.dstLastModified.Subtract(folderDst.Modified).TotalSeconds) < 1 Then
							folderDst.Disposition = FolderTrackingItem.FolderDisposition.NoChange
						Else
							folderDst.Disposition = FolderTrackingItem.FolderDisposition.Modified
						End If
					Else
						'IsMoved
						folderDst.Disposition = FolderTrackingItem.FolderDisposition.Moved
					End If
					folderDst.LinkedID = prev.srcFolderID
					Engine._folderMappingDstToSrc(folderDst.FolderID) = folderDst.LinkedID
					Engine._folderMappingSrcToDst(folderDst.LinkedID) = folderDst.FolderID

				Else
					If (Not prev.dstFolderID.IsEmpty) AndAlso Engine._targetMapiConnection.PreviousSyncStatus <> MapiConnection.SyncStates.Incomplete Then 'Do not generate excess messages

						Dim folder = New FolderInfo()

						folder.Disposition = FolderTrackingItem.FolderDisposition.Deleted
						folder.FolderID = prev.dstFolderID
						folder.ParentID = prev.dstParentID
						folder.Modified = prev.dstLastModified
						folder.LinkedID = prev.srcFolderID
						Engine._folderMappingDstToSrc(folder.FolderID) = folder.LinkedID
						Engine._folderMappingSrcToDst(folder.LinkedID) = folder.FolderID

						folder.Path = prev.FolderPath
						folder.WKPath = prev.WKPath
						folder.WellKnown = prev.WellKnownType
						Engine._foldersDst(CLng(folder.FolderID)) = folder
					End If
				End If
			End If
		End Sub
	End Class

	Friend NotInheritable Class SourceFolderScope
		Public WellKnownFolder As FolderInfo

		Public Sub New(other As SourceFolderScope)
			If other IsNot Nothing Then
				WellKnownFolder = other.WellKnownFolder
			End If
		End Sub

		''' <summary>
		''' WellKnownFolder must be set before this is called; the comparison calls Equals on the
		''' argument's WKPath.
		''' </summary>
		Friend Function MatchesWellKnownPath(folder As FolderInfo) As Boolean
			Return folder.WKPath.Equals(WellKnownFolder.WKPath)
		End Function
	End Class

	Friend NotInheritable Class ExcludedFolderFilter
		Public ExcludedFolderKeys As HashSet(Of Mapi.NET.PR_SOURCE_KEY)
		Public ExclusionPredicate As Func(Of FolderInfo, Boolean)

		Public Sub New(other As ExcludedFolderFilter)
			If other IsNot Nothing Then
				' Copies the reference, so both filters share one HashSet and a change to the set
				' affects both.
				ExcludedFolderKeys = other.ExcludedFolderKeys
			End If
		End Sub

		''' <summary>
		''' Returns True when the folder's ID is absent from ExcludedFolderKeys, which must be
		''' assigned first.
		''' </summary>
		Friend Function IsNotExcluded(folder As FolderInfo) As Boolean
			Return Not ExcludedFolderKeys.Contains(folder.FolderID)
		End Function
	End Class

	Friend NotInheritable Class ReferenceFolderFilter
		Public ReferenceFolder As FolderInfo

		Public Sub New(other As ReferenceFolderFilter)
			If other IsNot Nothing Then
				ReferenceFolder = other.ReferenceFolder
			End If
		End Sub

		Friend Function MatchesReferencePath(folder As FolderInfo) As Boolean
			Return folder.WKPath.Equals(ReferenceFolder.WKPath)
		End Function
	End Class

	Friend NotInheritable Class LinkedFolderFilter
		Public TrackedFolder As FolderTrackingItem

		Public Sub New(other As LinkedFolderFilter)
			If other IsNot Nothing Then
				TrackedFolder = other.TrackedFolder
			End If
		End Sub

		''' <summary>
		''' Takes a dictionary entry so it can serve directly as a predicate over a Long-keyed
		''' FolderInfo map. It matches entries whose LinkedID equals the tracked folder's
		''' destination ID.
		''' </summary>
		Friend Function IsLinkedToTarget(entry As KeyValuePair(Of Long, FolderInfo)) As Boolean
			Return entry.Value.LinkedID = TrackedFolder.dstFolderID
		End Function
	End Class

	Friend NotInheritable Class MailboxSyncInfoReader
		Public MailboxStore As Mapi.NET.Store
		Public MailboxId As Guid
		Public SyncInfo As MailboxSyncInfo

		Public Sub New(other As MailboxSyncInfoReader)
			If other IsNot Nothing Then
				MailboxStore = other.MailboxStore
				MailboxId = other.MailboxId
				SyncInfo = other.SyncInfo
			End If
		End Sub

		''' <summary>
		''' A row matches when its message class equals the fixed class string and its subject
		''' equals the store's record-key GUID and MailboxId joined by "::", both compared without
		''' case via ToUpper. The first match is parsed into SyncInfo and cancel stops the walk, so
		''' any later matching rows are never seen.
		''' </summary>
		Friend Sub LoadMailboxSyncInfo(row As Mapi.NET.Wrappers.TableRow, tag As Object, ByRef cancel As Boolean)
			If row.TextProp(Mapi.NET.TagTypes.Strings.PR_MESSAGE_CLASS).ToUpper() = "Ellerix.MailboxSyncInfo.v1".ToUpper() Then
				If row.TextProp(Mapi.NET.TagTypes.Strings.PR_SUBJECT).ToUpper() = String.Format("{0}::{1}", MailboxStore.Prop(Mapi.NET.Tags.PR_RECORD_KEY).AsGuid.ToString(), MailboxId.ToString()).ToUpper() Then
					SyncInfo = MailboxSyncInfo.FromMapiRow(row)
					cancel = True
				End If
			End If
		End Sub
	End Class

	Friend NotInheritable Class MailboxSyncInfoEntryFinder
		Public MailboxStore As Mapi.NET.Store
		Public MailboxId As Guid
		Public SyncInfoEntryId As Mapi.NET.EntryID

		Public Sub New(other As MailboxSyncInfoEntryFinder)
			If other IsNot Nothing Then
				MailboxStore = other.MailboxStore
				MailboxId = other.MailboxId
				SyncInfoEntryId = other.SyncInfoEntryId
			End If
		End Sub

		''' <summary>
		''' Uses the same matching rule as LoadMailboxSyncInfo, but keeps the matching row's
		''' long-term entry ID instead of parsing the row.
		''' </summary>
		Friend Sub FindSyncInfoEntryId(row As Mapi.NET.Wrappers.TableRow, tag As Object, ByRef cancel As Boolean)
			If row.TextProp(Mapi.NET.TagTypes.Strings.PR_MESSAGE_CLASS).ToUpper() = "Ellerix.MailboxSyncInfo.v1".ToUpper() Then
				If row.TextProp(Mapi.NET.TagTypes.Strings.PR_SUBJECT).ToUpper() = String.Format("{0}::{1}", MailboxStore.Prop(Mapi.NET.Tags.PR_RECORD_KEY).AsGuid.ToString(), MailboxId.ToString()).ToUpper() Then
					SyncInfoEntryId = row.EntryIDProp(Mapi.NET.TagTypes.EntryIDs.PR_LONGTERM_ENTRYID_FROM_TABLE)
					cancel = True
				End If
			End If
		End Sub
	End Class

	Friend NotInheritable Class ItemEnumerationState
		Public EnumeratedBatchCount As Integer
		Public ItemTags As Mapi.NET.Tags
		Public ItemsById As Dictionary(Of Long, ItemInfo)
		Public ItemsBySearchKey As Dictionary(Of Byte(), ItemInfo)
		Public CalendarMarker As String
		Public Context As ItemEnumerationContext

		''' <summary>
		''' Called once per item row. It builds an ItemInfo stored under its GlobalCounter, tracks
		''' search keys for duplicates, flags appointments whose sender matches CalendarMarker, and
		''' adds to the enumeration counters in batches.
		''' </summary>
		Friend Sub OnItemRow(row As Mapi.NET.Wrappers.TableRow, tag As Object, ByRef cancel As Boolean)
			EnumeratedBatchCount += 1
			Dim item = ItemInfo.FromRow(row, Context.FolderKey, ItemTags, Context.Store)
			ItemsById(item.ItemID.GlobalCounter) = item
			' A missing search key, or one the dictionary already holds, marks the item as needing
			' a new search key. On a duplicate the first holder is flagged too, so three items
			' sharing a key all end up flagged while the map keeps the first.
			If item.SearchKey Is Nothing OrElse ItemsBySearchKey.ContainsKey(item.SearchKey) Then
				If item.SearchKey IsNot Nothing Then
					ItemsBySearchKey(item.SearchKey).CreateSearchKey = True
				End If
				item.CreateSearchKey = True
			Else
				ItemsBySearchKey(item.SearchKey) = item
			End If
			' Any exception while checking the message class or the address fields is swallowed,
			' so such a row is simply not flagged for the calendar fix.
			Try
				If item.MsgClass.Equals("IPM.APPOINTMENT", StringComparison.OrdinalIgnoreCase) Then
					' A match on either the sender address or the sent-representing address is
					' enough, ignoring case.
					If CalendarMarker.Equals(row.TextProp(Mapi.NET.TagTypes.Strings.PR_SENDER_EMAIL_ADDRESS), StringComparison.OrdinalIgnoreCase) OrElse CalendarMarker.Equals(row.TextProp(Mapi.NET.TagTypes.Strings.PR_SENT_REPRESENTING_EMAIL_ADDRESS), StringComparison.OrdinalIgnoreCase) Then
						item.DoCalendarFix = True
						Context.Engine._doCalendarFixes.Add(item.ItemID)
					End If
				End If
			Catch ex As Exception
			End Try
			' Counters advance only in whole batches of ten: after 25 rows the counter has gained
			' 20, and the other 5 remain in EnumeratedBatchCount.
			If EnumeratedBatchCount = 10 Then
				EnumeratedBatchCount = 0
				If Context.Side = Environment.Source Then
					Context.Engine._numCounters.IncrementCounter(MapiSyncInt32Counters.SourceItemsEnumerated, 10)
				Else
					Context.Engine._numCounters.IncrementCounter(MapiSyncInt32Counters.TargetItemsEnumerated, 10)
				End If
			End If
		End Sub
	End Class

	''' <summary>
	''' Shared inputs for ItemEnumerationState: the folder and store the rows belong to, which
	''' side's counter to increase, and the engine that holds the counters and the calendar-fix
	''' list.
	''' </summary>
	Friend NotInheritable Class ItemEnumerationContext
		Public FolderKey As Mapi.NET.PR_SOURCE_KEY
		Public Store As Mapi.NET.Store
		Public Side As Environment
		Public Engine As MapiSyncEngine
	End Class

End Class

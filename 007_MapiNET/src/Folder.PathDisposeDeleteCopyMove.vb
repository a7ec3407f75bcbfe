Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Restrictions
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Tags
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils.Utils
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Wrappers.From.SingleValueProps
Imports Mapi.NET.Wrappers.Restrictions

Partial Public Class Folder : Inherits MapiProps : Implements IDisposable
#Region "Properties"

    Dim _folder As IMAPIFolder
    Dim _store As Store

#Region "Properties that need RefreshProps()"
    Public Overloads ReadOnly Property FullPath(Optional ByVal PathDelimiter As String = "\", Optional ByVal TokenStyle As FolderPathToken.TokenStyle = FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, Optional ByVal HideEmptyRoots As Boolean = False) As String
        Get
            Return Me.FullPath(True, PathDelimiter, TokenStyle, HideEmptyRoots)
        End Get
    End Property
    Friend Overloads ReadOnly Property FullPath(ByVal UseHierarchyCache As Boolean, Optional ByVal PathDelimiter As String = "\", Optional ByVal TokenStyle As FolderPathToken.TokenStyle = FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, Optional ByVal HideEmptyRoots As Boolean = False) As String
        Get
            Return Me.TokenizedFullPath(UseHierarchyCache, True).ToString(TokenStyle, PathDelimiter, HideEmptyRoots)
        End Get
    End Property

    <Obsolete("This method has been superseded by Folder.TokenizedFullPath")>
    Public ReadOnly Property FullPathStack As Stack(Of String)
        Get
            UpdateLastUseOfInterface()
            Dim r As New Stack(Of String)
            r.Push(Me.DisplayName)
            Dim _parentFolder As Folder = GetParentFolder()
            ' Walks up the tree until the root is reached. Using disposes each ancestor after its
            ' name has been pushed, while the newly fetched parent stays open for the next pass.
            Do Until _parentFolder.IsRoot
                Using _parentFolder
                    r.Push(_parentFolder.DisplayName)
                    _parentFolder = _parentFolder.GetParentFolder
                End Using
            Loop
            ' The loop exits without disposing the root, so it is released here. Its name is never
            ' pushed.
            _parentFolder.Dispose()

            ' The top of the stack is the highest folder below the root, and the bottom is this
            ' folder.
            Return r
        End Get
    End Property

    Public Function GetParentFolder() As Folder
        UpdateLastUseOfInterface()
        RefreshProps({PR_PARENT_ENTRYID})
        Try
            ' The caller owns the returned Folder and must dispose it.
            Return _store.FolderFromID(Me.EntryIDProp(PR_PARENT_ENTRYID), StoreOpenEntryFlags.BestAccess Or StoreOpenEntryFlags.Modify)
        Catch ex As MapiException When ex.Error = MapiError.NotFound
            If Me.Store.IsPublicFolderStore Then
                If WellKnownType = Store.WellKnownFolderTypes.IPMSubtree OrElse WellKnownType = Store.WellKnownFolderTypes.NON_IPMSubtree Then
                    ' The store root is opened without Modify, unlike the other parents returned
                    ' here.
                    Return Me.Store.GetStoreRootFolder(StoreOpenEntryFlags.BestAccess)
                ElseIf WellKnownType = Store.WellKnownFolderTypes.PublicFolders Then
                    Return Me.Store.GetIPMSubtreeFolder(StoreOpenEntryFlags.BestAccess Or StoreOpenEntryFlags.Modify)
                End If
            ElseIf Me.Store.IsExchangeMailboxStore Then
                If WellKnownType = Store.WellKnownFolderTypes.IPMSubtree Then
                    Return Me.Store.GetStoreRootFolder(StoreOpenEntryFlags.BestAccess)
                End If
            End If

            Throw
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Overrides Sub RefreshProps()
        UpdateLastUseOfInterface()
        MyBase.RefreshProps(Nothing)
    End Sub
    Public Overrides Sub RefreshProps(ByVal PropsToGet As IEnumerable(Of Tags))
        UpdateLastUseOfInterface()
        ' Zero tags are dropped. Nothing is passed through unchanged, which is the same value the
        ' parameterless overload sends.
        RefreshPropsInternal(If(PropsToGet Is Nothing, Nothing, PropsToGet.Where(Function(__) __ <> 0)))
    End Sub
    Public Overrides Sub SaveChanges(Optional ByVal RefreshCache As Boolean = False)
        UpdateLastUseOfInterface()
        ' KeepOpenReadWrite leaves the folder usable for further writes after the save.
        SaveChangesInternal(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
        If RefreshCache Then RefreshProps()
    End Sub

#End Region
#End Region

    Public ReadOnly Property IsDisposed As Boolean
        Get
            UpdateLastUseOfInterface()
            Return disposedValue
        End Get
    End Property
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not IsDisposed Then
            If disposing Then
            End If

            EndContentsNotify()
            ' Removes this folder from the store's shared list under its lock, since other threads
            ' may use that list.
            SyncLock _store._connectedFolders
                Dim ThisIndex As Integer = _store._connectedFolders.IndexOf(Me)
                If ThisIndex >= 0 Then _store._connectedFolders.RemoveAt(ThisIndex)
            End SyncLock
            _folder.Dispose()
            __.HrDispatchNotifications(0)
        End If
        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub DisposeAll()
        ' Releases extra references on the interface until one remains, so that Dispose releases
        ' the last one.
        Do Until _folder.RefCount <= 1
            _folder.Release()
        Loop
        Dispose()
    End Sub
#End Region

#Region "Folder Functions"

    Public Sub DeleteFolder(ByVal ChildFolderName As String, ByVal Flags As DeleteFolderFlags)
        UpdateLastUseOfInterface()
        Dim _children As Dictionary(Of String, EntryID) = Me(False)
        ' An unknown child name is silently ignored.
        If _children.ContainsKey(ChildFolderName) Then DeleteFolder(_children(ChildFolderName), Flags, Nothing)
    End Sub

    Public Sub DeleteFolder(ByVal ChildFolderID As PR_SOURCE_KEY, ByVal Flags As DeleteFolderFlags, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        DeleteFolder(Me.Store.GetFolderEntryIDFromSourceKey(ChildFolderID), Flags, Progress)
    End Sub

    Public Sub DeleteFolder(ByVal ChildFolderID As EntryID, ByVal Flags As DeleteFolderFlags, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        Dim res As HResult = _folder.DeleteFolder(ChildFolderID, Nothing, Progress, Flags)
        If Not res.Success Then
            ' Only partial completion of a soft delete is retried, once, as a hard delete. Any
            ' other failure, or a failure of the hard delete, throws.
            If res.MapiError = MapiError.PartialCompletion AndAlso Not (Flags And DeleteFolderFlags.DELETE_HARD_DELETE) = DeleteFolderFlags.DELETE_HARD_DELETE Then
                Flags = Flags Or DeleteFolderFlags.DELETE_HARD_DELETE
                res = _folder.DeleteFolder(ChildFolderID, Nothing, Progress, Flags)
                If Not res.Success Then Throw res(AddressOf _folder.GETLASTERROR, "")
            Else
                Throw res(AddressOf _folder.GETLASTERROR, "")
            End If
        End If
    End Sub

#End Region

#Region "Item Actions - Delete, Copy, Move"
    ''' <summary>
    ''' Deletes a list of items from the folder
    ''' </summary>
    ''' <param name="ItemID">The source keys of the items to be deleted</param>
    ''' <param name="ParentWindowHandle">The parent window handle, if any</param>
    Public Sub DeleteItems(ByVal ItemID As IEnumerable(Of PR_SOURCE_KEY), ByVal flags As DeleteMsgFlags, Optional ByVal ParentWindowHandle As IntPtr = Nothing)
        UpdateLastUseOfInterface()
        If ItemID Is Nothing OrElse Not ItemID.Any Then Return
        ' Source keys are turned into message entry IDs, and archive stores need a different form.
        ' Empty or Nothing input does nothing.
        DeleteItems(ItemID.Select(Function(__) EntryID.CreateMessageID(__.DatabaseGuid.ToByteArray, __.GlobalCounter, Me.Store.StoreType = Enums.StoreType.Archive)), flags, ParentWindowHandle, Nothing)
    End Sub

    Public Sub DeleteItem(ByVal ItemID As PR_SOURCE_KEY, ByVal flags As DeleteMsgFlags, Optional ByVal ParentWindowHandle As IntPtr = Nothing)
        UpdateLastUseOfInterface()
        ' A source key with an empty GUID or a zero counter is skipped, not sent to the store.
        If ItemID.DatabaseGuid = Guid.Empty OrElse ItemID.GlobalCounter = 0 Then Return
        DeleteItem(EntryID.CreateMessageID(ItemID.DatabaseGuid.ToByteArray, ItemID.GlobalCounter, Me.Store.StoreType = Enums.StoreType.Archive), flags, ParentWindowHandle)
    End Sub
    ''' <summary>
    ''' Deletes the specified item
    ''' </summary>
    ''' <param name="ItemID">The ID of the item to be deleted</param>
    ''' <param name="flags">Flags affecting the delete operation</param>
    ''' <param name="ParentWindowHandle">Handle to a window that will be the parent for any UI which is displayed by the provider during this operation.  If <see langword="IntPtr.Zero"/>, no UI will be displayed</param>
    Public Sub DeleteItem(ByVal ItemID As EntryID, ByVal flags As DeleteMsgFlags, Optional ByVal ParentWindowHandle As IntPtr = Nothing)
        UpdateLastUseOfInterface()
        If ItemID Is Nothing OrElse ItemID.Length = 0 Then Return
        DeleteItems(New EntryID() {ItemID}, flags, ParentWindowHandle, Nothing)
    End Sub

    ''' <summary>
    ''' Deletes the list of items from this folder.
    ''' </summary>
    ''' <param name="ItemIDs">The list of Entry IDs to be deleted</param>
    ''' <param name="flags">Flags affecting the delete operation</param>
    ''' <param name="ParentWindowHandle">Handle to a window that will be the parent for any UI that is displayed by the provider during this operation. If NULL, no UI will be displayed.</param>
    ''' <param name="Progress">An optional MapiNotificationSink object for receiving shutdown notifications during the delete operation. This sink provides notifications of copy operations that are nested inside the delete operation, if any. Set to NULL if no sink is provided.</param>
    Public Sub DeleteItems(ByVal ItemIDs As IEnumerable(Of EntryID), ByVal flags As DeleteMsgFlags, Optional ByVal ParentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        If ItemIDs Is Nothing OrElse Not ItemIDs.Any Then Return
        ' The window handle is passed only for an asynchronous delete. Otherwise zero is sent, so
        ' no UI is shown.
        If (flags And DeleteMsgFlags.ASYNC_DELETE) = DeleteMsgFlags.ASYNC_DELETE Then
            ' Nothing entries are dropped before the call.
            Dim hr As HResult = _folder.DeleteMessages(ItemIDs.Where(Function(__) __ IsNot Nothing).ToArray, ParentWindowHandle, Progress, flags)
            If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, "")
        Else
            Dim hr As HResult = _folder.DeleteMessages(ItemIDs.Where(Function(__) __ IsNot Nothing).ToArray, Nothing, Progress, flags)
            If Not hr.Success Then Throw hr(AddressOf _folder.GETLASTERROR, "")
        End If
    End Sub

    ''' <summary>
    ''' Move a list of items from this folder to the destination folder
    ''' </summary>
    ''' <param name="ItemIDs">The Items to be moved</param>
    ''' <param name="Destination">The Folder to move the item to</param>
    Public Sub MoveItems(ByVal ItemIDs As IEnumerable(Of EntryID), ByVal Destination As Folder, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal TrackAndReturnNewEntryIDs As Boolean = False, Optional ByRef NewEntryIDs() As EntryID = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        Const Flags As CopyMessagesFlags = CopyMessagesFlags.MOVE
        Dim ResultantEntryIDs As New List(Of EntryID)
        Dim SourceIDs As New List(Of EntryID)
        SourceIDs.AddRange(ItemIDs)


        Dim objNotificationSink As AdviseSink
        If TrackAndReturnNewEntryIDs Then
            ' The sink is registered before the move starts so that no moved event is missed. It
            ' is ended on both the failure path and the success path.
            objNotificationSink = Me.Store.BeginNotification(Destination, True, AdviseFlags.fnevObjectMoved)
        End If

        Dim hr As HResult
        For cnt As Integer = 0 To 4
            ' Without a window handle or progress sink, the move runs synchronously. ItemIDs is
            ' enumerated again on each attempt, so it must yield the same sequence every time.
            hr = _folder.CopyMessages(ItemIDs.ToArray, Nothing, Destination.IMapiFolder, parentWindowHandle, Progress, CType(Flags Or If(parentWindowHandle <> 0 OrElse Progress IsNot Nothing, CopyMessagesFlags.ASYNC_COPY, 0), CopyMessagesFlags))
            If hr.Success Then
                Exit For
            Else
                ' Only partial completion is retried: at most five attempts, with a 500 ms pause
                ' between them. Any other error ends the loop at once.
                If hr.MapiError = MapiError.PartialCompletion AndAlso cnt < 4 Then
                    Thread.CurrentThread.Join(500)
                Else
                    Exit For
                End If
            End If
        Next
        If Not hr.Success Then
            If TrackAndReturnNewEntryIDs Then Me.Store.EndNotification(objNotificationSink)
            Throw hr(Nothing, "")
        End If

        If TrackAndReturnNewEntryIDs Then
            ' The loop waits until the sink has reported at least as many moves as there were
            ' sources.
            While (objNotificationSink.Notifications.Count < SourceIDs.Count) : Thread.Sleep(100) : End While

            Dim LastComparedIndex As Integer = 0
            ' Sources are matched in order, each against the notification's old ID, so NewEntryIDs
            ' has the same order as ItemIDs.
            Do Until SourceIDs.Count = 0
                Dim Matched As Boolean = False
                For NotificationIndex As Integer = LastComparedIndex To objNotificationSink.Notifications.Count - 1
                    Dim objNotificationID As NOTIFICATION_OBJECT = CType(objNotificationSink.Notifications(NotificationIndex), NOTIFICATION_OBJECT)
                    Dim ob As Boolean

                    hr = Me.Store.Session.IMapiSession.CompareEntryIDs(objNotificationID.OldID, SourceIDs(0), 0, ob)
                    If ob Then
                        ResultantEntryIDs.Add(objNotificationID.EntryID)
                        SourceIDs.RemoveAt(0)
                        Matched = True

                        Exit For
                    End If
                Next
                If Not Matched Then
                    ResultantEntryIDs.Add(Nothing)
                    SourceIDs.RemoveAt(0)
                End If
            Loop


            NewEntryIDs = ResultantEntryIDs.ToArray

            Me.Store.EndNotification(objNotificationSink)
        End If

        ' When tracking is on, hr now holds the last CompareEntryIDs result, so a failed
        ' comparison is raised here.
        If Not hr.Success Then Throw hr(Nothing, "")

    End Sub


    Public Sub CopyItems(ByVal ItemID As PR_SOURCE_KEY, ByVal Destination As Folder, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        CopyItems({ItemID}, Destination, parentWindowHandle, Progress)
    End Sub

    Public Sub CopyItems(ByVal ItemIDs As IEnumerable(Of PR_SOURCE_KEY), ByVal Destination As Folder, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        ' Unlike DeleteItem, empty source keys are not filtered out here.
        CopyItems(ItemIDs.Select(Function(__) EntryID.CreateMessageID(__.DatabaseGuid.ToByteArray, __.GlobalCounter, Me.Store.StoreType = Enums.StoreType.Archive)), Destination, parentWindowHandle, Progress)
    End Sub

    Public Sub CopyItems(ByVal ItemIDs As IEnumerable(Of EntryID), ByVal Destination As Folder, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        CopyItems(ItemIDs.ToArray, Destination, parentWindowHandle, Progress)
    End Sub


    Public Sub CopyItems(ByVal ItemID As EntryID, ByVal Destination As Folder, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        CopyItems({ItemID}, Destination, parentWindowHandle, Progress)
    End Sub

    ''' <summary>
    ''' Copy the list of items from this folder to the destination folder
    ''' </summary>
    ''' <param name="ItemIDs">The Items to be copied</param>
    ''' <param name="Destination">The Folder to copy the items to</param>
    <SecurityCritical, HandleProcessCorruptedStateExceptions>
    Public Sub CopyItems(ByVal ItemIDs() As EntryID, ByVal Destination As Folder, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing)
        UpdateLastUseOfInterface()
        Destination.UpdateLastUseOfInterface()
        Dim Flags As CopyMessagesFlags = CType(If(parentWindowHandle <> 0 OrElse Progress IsNot Nothing, CopyMessagesFlags.ASYNC_COPY, 0), CopyMessagesFlags)

        'This function (IMAPIFolder::CopyMessages) can throw an access violation that cannot be caught directly.
        'http://support.microsoft.com/kb/976832
        'HandleProcessCorruptedStateExceptions is the only way around this without the global override in the app.config file which is still not a guarantee that we can catch it.
        'To avoid the error, the destination folder must be opened with exclusive rights.
        'I attempted to open both my Release and Backup folders with StoreOpenEntryFlags.Modify, however the error still kept being thrown because the backup folder was likely opened by the backup session and not with exclusive flags. 
        Dim CopyItemsRetryDelay As Integer = Settings.CopyItemsRetryDelayMS
        Dim TotalWaitTime As Integer = 0
        Dim dtCopyStart As Date = Now
        Do
            Try


                ' Without a window handle or progress sink, the copy runs synchronously.
                Dim hr As HResult = _folder.CopyMessages(ItemIDs, Nothing, Destination.IMapiFolder, parentWindowHandle, Progress, Flags)
                If Not hr.Success Then
                    If hr.MapiError = MapiError.PartialCompletion And TotalWaitTime < Settings.CopyItemsTotalDelayMsBeforeFail Then
                        System.Threading.Thread.Sleep(CopyItemsRetryDelay)
                        Me.UpdateLastUseOfInterface()
                        Destination.UpdateLastUseOfInterface()
                        ' The delay grows before it is added to the total, so the total counts the
                        ' delay for the next wait and not the one just slept. With a delay of 100
                        ' and a factor of 2, it sleeps 100 and adds 200, then sleeps 200 and adds
                        ' 400, giving a total of 600 after 300 ms of sleep.
                        CopyItemsRetryDelay = CopyItemsRetryDelay * Settings.CopyItemsRetryDelayIncreaseFactor
                        TotalWaitTime += CopyItemsRetryDelay
                        If Now.Subtract(dtCopyStart).TotalMilliseconds >= Settings.CopyItemsTotalDelayMsBeforeFail Then TotalWaitTime = Settings.CopyItemsTotalDelayMsBeforeFail
                        Continue Do
                    Else
                        Throw hr(AddressOf _folder.GETLASTERROR, "")
                    End If
                Else
                    Exit Do
                End If
            Catch ex As AccessViolationException
                Throw
            End Try
        Loop

    End Sub


    ''' <summary>
    ''' Removes the copy marker from one of this folder's messages.
    ''' </summary>
    Friend Sub DeleteCopyMarker(itemID As EntryID)
        Using _item As Message = Me.ItemFromID(itemID, ContainerOpenEntryFlags.BestAccess Or ContainerOpenEntryFlags.Modify)
            _item.DeleteProps({PidTagMessageTrackingIdentifier})
            _item.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Copy the list of items from this folder to the destination folder
    ''' </summary>
    ''' <param name="ItemIDs">The Items to be copied</param>
    ''' <param name="Destination">The Folder to copy the items to</param>
    <SecurityCritical, HandleProcessCorruptedStateExceptions>
    Public Function CopyItemsWithVerification(ByVal ItemIDs() As EntryID, ByVal Destination As Folder, Optional ByVal CompleteUnverifiedCopies As Boolean = False, Optional ByVal parentWindowHandle As IntPtr = Nothing, Optional ByVal Progress As MapiNotificationSink = Nothing) As Dictionary(Of EntryID, EntryID)
        UpdateLastUseOfInterface()
        ' Result maps each source entry ID to the entry ID of its copy. It starts with Nothing for
        ' every source, and an entry is filled in only once the copy is confirmed.
        Dim r As New Dictionary(Of EntryID, EntryID)
        ' Empty or Nothing input returns an empty map without touching either folder.
        If ItemIDs Is Nothing OrElse ItemIDs.Length = 0 Then Return New Dictionary(Of EntryID, EntryID)
        ' Being a HashSet, this holds each entry ID once, even if ItemIDs lists it more than once.
        Dim StillToCopy As New HashSet(Of EntryID)
        For Each entId As EntryID In ItemIDs
            StillToCopy.Add(entId)
            r(entId) = Nothing
        Next
        Destination.UpdateLastUseOfInterface()
        Dim Flags As CopyMessagesFlags = CType(If(parentWindowHandle <> 0 OrElse Progress IsNot Nothing, CopyMessagesFlags.ASYNC_COPY, 0), CopyMessagesFlags)

        'This function (IMAPIFolder::CopyMessages) can throw an access violation that cannot be caught directly.
        'http://support.microsoft.com/kb/976832
        'HandleProcessCorruptedStateExceptions is the only way around this without the global override in the app.config file which is still not a guarantee that we can catch it.
        'To avoid the error, the destination folder must be opened with exclusive rights.
        'I attempted to open both my Release and Backup folders with StoreOpenEntryFlags.Modify, however the error still kept being thrown because the backup folder was likely opened by the backup session and not with exclusive flags. 
        Dim CopyItemsRetryDelay As Integer = Settings.CopyItemsRetryDelayMS
        Dim TotalWaitTime As Integer = 0
        ' Maps each pending tracking ID to its source entry ID, so that after a partial failure
        ' the copies already in the destination can be matched back to their sources.
        Dim PriorCopyAttempts As New Dictionary(Of ItemTrackingID, EntryID)
        Try

            For Each MessageEntryID In ItemIDs
                Using msg As Message = Me.ItemFromID(MessageEntryID, ContainerOpenEntryFlags.BestAccess Or ContainerOpenEntryFlags.Modify)
                    Dim msgTrackingIdentifier As ItemTrackingID = msg.BinaryProp(Binaries.PidTagMessageTrackingIdentifier)
                    ' A marker tied to this destination's global counter means an earlier call may
                    ' already have copied the message. If finalizing returns an ID, that copy is
                    ' accepted and the message is not copied again. Otherwise its existing marker
                    ' is searched for in the destination.
                    If msg.IsUnverifiedCopy(Destination.EntryID.AsSourceKey.GlobalCounter) Then
                        Dim FinalEntryID As EntryID = msg.FinalizeUnverifiedCopyAction(Destination)
                        If FinalEntryID IsNot Nothing Then
                            r(MessageEntryID) = FinalEntryID
                            StillToCopy.Remove(MessageEntryID)
                        Else
                            PriorCopyAttempts(msgTrackingIdentifier) = MessageEntryID
                        End If
                    Else
                        ' The new marker pairs the destination's global counter with the source
                        ' message's global counter. It must be saved before CopyMessages runs so
                        ' that every copy carries it and can be found again after a partial
                        ' completion.
                        msgTrackingIdentifier = New ItemTrackingID(Destination.EntryID.AsSourceKey.GlobalCounter, msg.EntryID.AsSourceKey.GlobalCounter)
                        msg.BinaryProp(Binaries.PidTagMessageTrackingIdentifier) = msgTrackingIdentifier
                        msg.SaveChanges()
                        PriorCopyAttempts(msgTrackingIdentifier) = MessageEntryID
                    End If
                End Using
            Next

            Dim dtCopyStart As Date = Now
            Do
                Dim hr As HResult = _folder.CopyMessages(StillToCopy.ToArray(), Nothing, Destination.IMapiFolder, parentWindowHandle, Progress, Flags)
                If Not hr.Success Then
                    If hr.MapiError = MapiError.PartialCompletion And TotalWaitTime < Settings.CopyItemsTotalDelayMsBeforeFail Then
                        ' On partial completion, some copies may already exist in the destination.
                        ' Finding them by marker and taking them out of StillToCopy keeps the
                        ' retry from copying them a second time.
                        Using tbl As FolderTable(Of MessageRow) = Destination.GetTable(Of MessageRow)(FolderTableTypes.Contents, {PR_LONGTERM_ENTRYID_FROM_TABLE, PidTagMessageTrackingIdentifier})
                            For Each pair In PriorCopyAttempts.ToArray
                                Dim objRestriction As New RestrictionBuilder
                                objRestriction.AddValueCompare(PidTagMessageTrackingIdentifier, pair.Key.GetBytes(), Operators.EQ)
                                ' Rewinds the table so that each search starts from the first row
                                ' and not from the previous match.
                                tbl.SetPositionStart()
                                Dim Result As MessageRow = tbl.Find(objRestriction, {PidTagMessageTrackingIdentifier}).FirstOrDefault()
                                If Result IsNot Nothing Then
                                    Dim trackingId As ItemTrackingID = Result.BinaryProp(Binaries.PidTagMessageTrackingIdentifier)
                                    r(pair.Value) = Result.EntryID
                                    ' The marker is removed from the source message, so a later
                                    ' call does not treat it as an unverified copy, and from the
                                    ' copy, so a later copy to this folder is not matched to it.
                                    If Not trackingId.IsEmtpy Then
                                        DeleteCopyMarker(pair.Value)
                                        Destination.DeleteCopyMarker(Result.EntryID)
                                    End If
                                    StillToCopy.Remove(pair.Value)
                                    PriorCopyAttempts.Remove(pair.Key)
                                End If
                            Next
                        End Using
                        ' Every pending item was found among the partial results, so no retry is
                        ' needed.
                        If StillToCopy.Count = 0 Then Return r

                        System.Threading.Thread.Sleep(CopyItemsRetryDelay)
                        Me.UpdateLastUseOfInterface()
                        Destination.UpdateLastUseOfInterface()
                        CopyItemsRetryDelay = CopyItemsRetryDelay * Settings.CopyItemsRetryDelayIncreaseFactor
                        TotalWaitTime += CopyItemsRetryDelay
                        ' Unlike the delay total, this elapsed check is measured from before the
                        ' first attempt and in milliseconds. Once the limit is reached, the next
                        ' partial completion throws.
                        If Now.Subtract(dtCopyStart).TotalMilliseconds >= Settings.CopyItemsTotalDelayMsBeforeFail Then TotalWaitTime = Settings.CopyItemsTotalDelayMsBeforeFail
                    Else
                        Throw hr(AddressOf _folder.GETLASTERROR, "")
                    End If
                Else
                    ' Even after a full success, new entry IDs are known only for messages whose
                    ' marker is found here. Sources without a match keep Nothing in the result.
                    Using tbl As FolderTable(Of MessageRow) = Destination.GetTable(Of MessageRow)(FolderTableTypes.Contents, {PR_LONGTERM_ENTRYID_FROM_TABLE, PidTagMessageTrackingIdentifier})
                        For Each pair In PriorCopyAttempts.ToArray
                            Dim objRestriction As New RestrictionBuilder
                            objRestriction.AddValueCompare(PidTagMessageTrackingIdentifier, pair.Key.GetBytes(), Operators.EQ)
                            tbl.SetPositionStart()
                            Dim Result As MessageRow = tbl.Find(objRestriction, {PidTagMessageTrackingIdentifier}).FirstOrDefault()
                            If Result IsNot Nothing Then
                                Dim trackingId As ItemTrackingID = Result.BinaryProp(Binaries.PidTagMessageTrackingIdentifier)
                                r(pair.Value) = Result.EntryID
                                If Not trackingId.IsEmtpy Then
                                    DeleteCopyMarker(pair.Value)
                                    Destination.DeleteCopyMarker(Result.EntryID)
                                End If
                                StillToCopy.Remove(pair.Value)
                                PriorCopyAttempts.Remove(pair.Key)
                            End If
                        Next
                    End Using
                    Return r
                End If
            Loop
        Catch ex As AccessViolationException
            Throw
        End Try

    End Function

#End Region

#Region "Property Accessors"
    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
        UpdateLastUseOfInterface()
        DeletePropsInternal(PropsToRemove)
    End Sub

    ''' <summary>Copies properties from the folder to another property object.</summary>
    ''' <param name="toObject">The destination object for the copied properties.</param>
    Public Overrides Sub CopyProps(toObject As Mapi.NET.COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
        UpdateLastUseOfInterface()
        ' When OverwriteExisting is False, NoReplace keeps properties that already exist on the
        ' target.
        CopyPropsInternal(toObject, MapiGuids.Guids.IID_IMAPIFolder, If(OverwriteExisting, Nothing, CopyToFlags.NoReplace), propsToCopy, Nothing)
    End Sub


#End Region

End Class

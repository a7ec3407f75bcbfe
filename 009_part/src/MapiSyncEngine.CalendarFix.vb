' Repairs calendar items that were just copied between the source and target stores, for tracking
' items queued for a calendar fix in either direction. Each call opens the copied message writable
' in the store it was written to and edits its recipients and sender properties. Most paths then
' save, store the message's last-modification time on the tracking item, and mark it
' CalendarFixCompleted. The engine's folder caches, the source connection and both stores' mailbox
' owner data are read. None of this state is written.
Imports Mapi.NET
Imports Mapi.NET.ConversionUtils

Partial Public Class MapiSyncEngine

#Region " Calendar fix functions "
    ''' <summary>
    ''' Acts only when qItem's action and state agree: a source-to-target copy in
    ''' CalendarFixTargetQueued or a target-to-source copy in CalendarFixSourceQueued. Any other
    ''' combination returns without touching a store.
    ''' </summary>
    Private Sub FixCalendarItem(ByVal qItem As MessageTrackingItem)
        Dim f As Folder
        If qItem.Action = MessageTrackingItem.ItemActions.CopySourceToTarget AndAlso qItem.State = MessageTrackingItem.WorkStates.CalendarFixTargetQueued Then
            f = _folderCacheTarget.Folder(qItem.dstParent)
            ' MapiModify with BestAccess opens the copy writable, so the property writes and
            ' SaveChanges below can succeed. Using disposes the message on every exit path.
            Using m As Message = f.ItemFromID(qItem.dstItem, Flags.ContainerOpenEntryFlags.MapiModify Or Flags.ContainerOpenEntryFlags.BestAccess)
                Try
                    If f.Store.StoreType = Enums.StoreType.Zarafa Then
                        Dim recips As Recipients = m.GetRecipients
                        For Each rec As Recipient In recips
                            ' Only recipients whose flags equal exactly 3 are reset to
                            ' recipSendable. Each matching recipient is written back through
                            ' ModifyRecipients one at a time.
                            If rec.HasProp(Tags.PR_RECIPIENT_FLAGS, False) AndAlso rec.Int32Prop(Tags.PR_RECIPIENT_FLAGS) = 3 Then
                                rec.Int32Prop(Tags.PR_RECIPIENT_FLAGS) = Constants.recipSendable
                                recips.ModifyRecipients({rec})
                            End If
                        Next
                        ' This branch saves but sets neither dstModified nor the state, so the
                        ' item stays CalendarFixTargetQueued.
                        m.DeleteProps(Tags.PR_SENT_REPRESENTING_ENTRYID)
                        m.SaveChanges(False)
                    ElseIf _sourceMapiConnection.ConnectionType = MapiConnection.ConnectionTypes.ExchangeMailbox Then
                        ' The sender rewrite runs only if the source mailbox owner is the
                        ' message's sent-representing or sender entry. The comparison goes through
                        ' the session's CompareIDs rather than a byte comparison. If neither
                        ' matches, nothing is saved and the state is unchanged.
                        If f.Store.Session.CompareIDs(_sourceStore.MailboxOwnerEntryID, m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID)) _
                            OrElse f.Store.Session.CompareIDs(_sourceStore.MailboxOwnerEntryID, m.EntryIDProp(Tags.PR_SENDER_ENTRYID)) Then
                            Dim recips As Recipients = m.GetRecipients
                            ' The owner recipient is found by plain equality of entry IDs. Without
                            ' a match, the recipient list is left as it is.
                            Dim reciOW As Recipient = recips.FirstOrDefault(Function(r) r.EntryID = _sourceStore.MailboxOwnerEntryID)
                            If reciOW IsNot Nothing Then
                                recips.Remove(reciOW)
                            End If

                            ' A public-folder target has no mailbox owner to put in, so both
                            ' sender entry IDs are set to Nothing. Otherwise, both entry IDs and
                            ' both display names take the target owner's values.
                            If _targetStore.StoreType = Enums.StoreType.PublicFolders Then
                                m.EntryIDProp(Tags.PR_SENDER_ENTRYID) = Nothing
                                m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID) = Nothing
                            Else
                                m.EntryIDProp(Tags.PR_SENDER_ENTRYID) = _targetStore.MailboxOwnerEntryID
                                m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID) = _targetStore.MailboxOwnerEntryID
                                m.StringProp(Tags.PR_SENDER_NAME_W) = _targetStore.MailboxOwnerName
                                m.StringProp(Tags.PR_SENT_REPRESENTING_NAME_W) = _targetStore.MailboxOwnerName
                            End If
                            m.SaveChanges(False)
                            ' The tracking item is updated only after SaveChanges. The recorded
                            ' time therefore comes from the saved message.
                            qItem.dstModified = m.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                            qItem.State = MessageTrackingItem.WorkStates.CalendarFixCompleted
                        End If
                    ElseIf _sourceMapiConnection.ConnectionType = MapiConnection.ConnectionTypes.ExchangePublicFolders _
                        OrElse _sourceMapiConnection.ConnectionType = MapiConnection.ConnectionTypes.PST Then
                        Dim recips As Recipients = m.GetRecipients
                        For Each rec As Recipient In recips
                            ' This test checks a bit, not an exact value, unlike the first branch.
                            ' For example, flags 3 gives 3 And 2 = 2 and is reset, while flags 1
                            ' gives 0 and is skipped. This branch rewrites the sender for every
                            ' message, with no owner check.
                            If rec.HasProp(Tags.PR_RECIPIENT_FLAGS, False) AndAlso (rec.Int32Prop(Tags.PR_RECIPIENT_FLAGS) And 2) = 2 Then
                                rec.Int32Prop(Tags.PR_RECIPIENT_FLAGS) = Constants.recipSendable
                                recips.ModifyRecipients({rec})
                            End If
                        Next

                        If _targetStore.StoreType = Enums.StoreType.PublicFolders Then
                            m.EntryIDProp(Tags.PR_SENDER_ENTRYID) = Nothing
                            m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID) = Nothing
                        Else
                            m.EntryIDProp(Tags.PR_SENDER_ENTRYID) = _targetStore.MailboxOwnerEntryID
                            m.StringProp(Tags.PR_SENDER_NAME_W) = _targetStore.MailboxOwnerName
                            m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID) = _targetStore.MailboxOwnerEntryID
                            m.StringProp(Tags.PR_SENT_REPRESENTING_NAME_W) = _targetStore.MailboxOwnerName
                        End If
                        m.SaveChanges(False)
                        qItem.dstModified = m.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                        qItem.State = MessageTrackingItem.WorkStates.CalendarFixCompleted
                    End If
                Catch ex As Exception
                    ' Any failure is logged and swallowed. Because the state is set only after a
                    ' successful save, the tracking item keeps its queued state.
                    Logger.Log(TraceEventType.Error, EventSources.Mapi, ex.ToString)
                End Try
            End Using

        ElseIf qItem.Action = MessageTrackingItem.ItemActions.CopyTargetToSource AndAlso qItem.State = MessageTrackingItem.WorkStates.CalendarFixSourceQueued Then
            ' This mirrors the target branch with the roles swapped: it opens the source-side copy
            ' and puts in the source store's owner.
            f = _folderCacheSource.Folder(qItem.srcParent)
            Using m As Message = f.ItemFromID(qItem.srcItem, Flags.ContainerOpenEntryFlags.MapiModify Or Flags.ContainerOpenEntryFlags.BestAccess)
                Try
                    If f.Store.StoreType = Enums.StoreType.Zarafa Then
                        Dim recips As Recipients = m.GetRecipients
                        For Each rec As Recipient In recips
                            If rec.HasProp(Tags.PR_RECIPIENT_FLAGS, False) AndAlso rec.Int32Prop(Tags.PR_RECIPIENT_FLAGS) = 3 Then
                                rec.Int32Prop(Tags.PR_RECIPIENT_FLAGS) = Constants.recipSendable
                                recips.ModifyRecipients({rec})
                            End If
                        Next
                        m.SaveChanges(False)
                    ElseIf f.Store.Session.CompareIDs(_targetStore.MailboxOwnerEntryID, m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID)) _
                        OrElse f.Store.Session.CompareIDs(_targetStore.MailboxOwnerEntryID, m.EntryIDProp(Tags.PR_SENDER_ENTRYID)) Then
                        Dim recips As Recipients = m.GetRecipients
                        Dim reciOW As Recipient = recips.FirstOrDefault(Function(r) r.EntryID = _targetStore.MailboxOwnerEntryID)
                        If reciOW IsNot Nothing Then
                            recips.Remove(reciOW)
                        End If

                        If _sourceStore.StoreType = Enums.StoreType.PublicFolders Then
                            m.EntryIDProp(Tags.PR_SENDER_ENTRYID) = Nothing
                            m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID) = Nothing
                        Else
                            m.EntryIDProp(Tags.PR_SENDER_ENTRYID) = _sourceStore.MailboxOwnerEntryID
                            m.EntryIDProp(Tags.PR_SENT_REPRESENTING_ENTRYID) = _sourceStore.MailboxOwnerEntryID
                            m.StringProp(Tags.PR_SENDER_NAME_W) = _sourceStore.MailboxOwnerName
                            m.StringProp(Tags.PR_SENT_REPRESENTING_NAME_W) = _sourceStore.MailboxOwnerName
                        End If
                        m.SaveChanges(False)
                        ' srcModified is set here, and dstModified is left alone, because the
                        ' fixed copy lives in the source store.
                        qItem.srcModified = m.PropExplicit(Tags.PR_LAST_MODIFICATION_TIME).Date
                        qItem.State = MessageTrackingItem.WorkStates.CalendarFixCompleted
                    End If
                Catch ex As Exception
                    Logger.Log(TraceEventType.Error, EventSources.Mapi, ex.ToString)
                End Try
            End Using
        End If
    End Sub
#End Region

End Class

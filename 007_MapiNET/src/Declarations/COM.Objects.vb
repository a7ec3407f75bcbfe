Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils

Namespace COM
Partial Public Class IMessage
    Public Function GetAttachmentTable(Flags As GetAttachmentTableFlags, ByRef Table As IMAPITable) As HResult
        lastUse = Date.Now
        Return __GetAttachmentTable(Me, Flags, Table)
    End Function

    ''' <summary>
    ''' Only the attachment number is required; an omitted InterfaceID goes as null and an omitted
    ''' Flags as 0. Attach is optional, so a caller receives the attachment only by passing a
    ''' variable for it.
    ''' </summary>
    Public Function OpenAttach(AttachmentNumber As Integer, Optional InterfaceID As Guid? = Nothing, Optional Flags As OpenAttachFlags = 0, Optional ByRef Attach As IAttach = Nothing) As HResult
        lastUse = Date.Now
        Return __OpenAttach(Me, AttachmentNumber, MG(InterfaceID), Flags, Attach)
    End Function

    ''' <summary>
    ''' AttachmentNumber receives the new attachment's number, but only when the caller passes a
    ''' variable for it.
    ''' </summary>
    Public Function CreateAttach(Optional InterfaceID As Guid? = Nothing, Optional Flags As CreateAttachFlags = 0, Optional ByRef AttachmentNumber As Integer = 0, Optional ByRef Attach As IAttach = Nothing) As HResult
        lastUse = Date.Now
        Return __CreateAttach(Me, MG(InterfaceID), Flags, AttachmentNumber, Attach)
    End Function

    Public Function DeleteAttach(AttachmentNumber As Integer, ParentWindowHandle As IntPtr, Progress As IMAPIProgress, Flags As DeleteAttachFlags) As HResult
        lastUse = Date.Now
        Return __DeleteAttach(Me, AttachmentNumber, ParentWindowHandle, Progress, Flags)
    End Function

    Public Function GetRecipientTable(Flags As GetRecipientTableFlags, ByRef Table As IMAPITable) As HResult
        lastUse = Date.Now
        Return __GetRecipientTable(Me, Flags, Table)
    End Function

    ''' <summary>The address list stays the caller's to free.</summary>
    Public Function ModifyRecipients(Flags As ModifyRecipientsFlags, Addresses As LPADRList) As HResult
        lastUse = Date.Now
        ' Only the list's pointer is passed, so the list must stay allocated for the whole call.
        Return __ModifyRecipients(Me, Flags, CType(Addresses, IntPtr))
    End Function
End Class

Partial Public Class IMsgStore
    ''' <summary>Opens a folder, a message or another object of the store and wraps it as T.</summary>
    Public Function OpenEntry(Of T As IUnknown)(EntryID As EntryID, InterfaceID As Guid?, Flags As StoreOpenEntryFlags, ByRef ObjType As Integer, ByRef obj As T) As HResult
        lastUse = Date.Now
        Dim unk As IUnknown = Nothing
        Dim type_ As Integer = 0
        Dim hr As HResult
        ' Only the native call and its entry-ID buffer are held under _openEntryLocker; the
        ' wrapping into T happens after the lock is released.
        SyncLock _openEntryLocker
            ' Flags are converted to Integer bits with IFlags, as in the container's OpenEntry.
            hr = WithEntryID(EntryID, Function(cb, ptr) __OpenEntry(Me, cb, ptr, MG(InterfaceID), IFlags(Flags), type_, unk))
        End SyncLock
        ObjType = type_
        If hr.Success Then obj = CastTo(Of T)(unk)
        Return hr
    End Function
End Class

Partial Public Class IMAPISession
    Public Function GetMsgStoresTable(Flags As GetMsgStoresTable_FLAGS, ByRef Table As IMAPITable) As HResult
        ' Unlike the store and container wrappers, the session methods do not update lastUse.
        Return __GetMsgStoresTable(Me, Flags, Table)
    End Function

    Public Function OpenMsgStore(ParentWindowHandle As IntPtr, EntryID As EntryID, InterfaceID As Guid?, Flags As OpenMsgStoreFlags, ByRef MsgStore As IMsgStore) As HResult
        Dim store As IMsgStore = Nothing
        ' A local receives the store because the lambda cannot use the ByRef parameter; MsgStore
        ' is assigned only on success.
        Dim hr = WithEntryID(EntryID, Function(cb, ptr) __OpenMsgStore(Me, ParentWindowHandle, cb, ptr, MG(InterfaceID), Flags, store))
        If hr.Success Then MsgStore = store
        Return hr
    End Function

    Public Function OpenAddressBook(ParentWindowHandle As IntPtr, InterfaceID As Guid?, Flags As OpenAddressBookFlags, ByRef AddrBook As IAddrBook) As HResult
        Return __OpenAddressBook(Me, ParentWindowHandle, MG(InterfaceID), Flags, AddrBook)
    End Function

    Public Function OpenEntry(Of T As IUnknown)(EntryID As EntryID, InterfaceID As Guid?, Flags As SessionOpenEntryFlags, ByRef ObjType As Integer, ByRef obj As T) As HResult
        Dim unk As IUnknown = Nothing
        Dim type_ As Integer = 0
        ' Flags are passed as they are here, without the IFlags conversion used for stores and
        ' containers.
        Dim hr = WithEntryID(EntryID, Function(cb, ptr) __OpenEntry(Me, cb, ptr, MG(InterfaceID), Flags, type_, unk))
        ObjType = type_
        If hr.Success Then obj = CastTo(Of T)(unk)
        Return hr
    End Function

    ''' <summary>Same contract as IMsgStore.CompareEntryIDs: a missing or empty ID compares unequal.</summary>
    Public Function CompareEntryIDs(EntryID1 As EntryID, EntryID2 As EntryID, Flags As CompareEntryIDFlags, ByRef result As Boolean) As HResult
        ' Example: a Nothing or zero-length first ID returns success with result False, and no
        ' native call is made.
        If EntryID1 Is Nothing OrElse EntryID1.Length = 0 OrElse EntryID2 Is Nothing OrElse EntryID2.Length = 0 Then
            result = False
            Return CType(0, HResult)
        End If
        ' Both IDs are copied into MAPI buffers, and both buffers are freed in the Finally
        ' whatever the native result.
        Dim ptr1 = EntryID1.ToMapiBuffer(Nothing)
        Dim ptr2 = EntryID2.ToMapiBuffer(Nothing)
        Try
            Return __CompareEntryIDs(Me, EntryID1.Length, ptr1, EntryID2.Length, ptr2, Flags, result)
        Finally
            MapiFreeBuffer(ptr1)
            MapiFreeBuffer(ptr2)
        End Try
    End Function
End Class

Partial Public Class IAddrBook
    Public Function OpenEntry(Of T As IUnknown)(EntryID As EntryID, InterfaceID As Guid?, Flags As AddrBookOpenEntryFlags, ByRef ObjType As PR_OBJECT_TYPE, ByRef obj As T) As HResult
        lastUse = Date.Now
        Dim ptr_ As IntPtr = IntPtr.Zero
        Dim type_ As PR_OBJECT_TYPE = 0
        ' The native call returns a raw pointer here rather than a wrapper. It is wrapped in
        ' IUnknown only when it is non-null, and then cast to T.
        Dim hr = WithEntryID(EntryID, Function(cb, ptr) __OpenEntry(Me, cb, ptr, MG(InterfaceID), Flags, type_, ptr_))
        ObjType = type_
        If hr.Success AndAlso ptr_ <> IntPtr.Zero Then obj = CastTo(Of T)(New IUnknown(ptr_, False))
        Return hr
    End Function

    ''' <summary>Shows the address dialog; Recipients holds what the user chose (in: the preset list).</summary>
    Public Function Address(ParentWindowHandle As IntPtr, ByRef AddrParams As ADRParam, ByRef Recipients As List(Of Recipient)) As HResult
        lastUse = Date.Now
        ' A non-empty list is converted into a native address list as the dialog's preset; a
        ' Nothing or empty list goes as a null list.
        Dim list As LPADRList = If(Recipients IsNot Nothing AndAlso Recipients.Count > 0, CType(Recipients.ToArray, LPADRList), CType(IntPtr.Zero, LPADRList))
        Dim hr = __Address(Me, ParentWindowHandle, AddrParams, list)
        ' The list is read back after the call, and whatever pointer it then holds is the one
        ' freed.
        Dim p = CType(list, IntPtr)
        If p <> IntPtr.Zero Then
            Try
                ' Recipients is replaced only on success. On failure the caller's list stays, but
                ' the native list is still freed.
                If hr.Success Then Recipients = list.AddrList.Addresses.Select(Function(a) CType(a.Props, Recipient)).ToList
            Finally
                __.FreeAddrListPTR(p)
            End Try
        End If
        ' Callers always get a list back, which is empty when none was given and none came back.
        If Recipients Is Nothing Then Recipients = New List(Of Recipient)
        Return hr
    End Function
End Class

Partial Public Class IExchangeFavorites
    Public Function AddFavorites(EntryIDs As IEnumerable(Of EntryID)) As Structs.HResult
        ' ToArray runs before the native call, so EntryIDs must not be Nothing.
        Return __AddFavorites(Me, CType(EntryIDs.ToArray, LPEntryIDList))
    End Function
    Public Function RemoveFavorites(EntryIDs As IEnumerable(Of EntryID)) As Structs.HResult
        Return __RemoveFavorites(Me, CType(EntryIDs.ToArray, LPEntryIDList))
    End Function
End Class

Partial Public Class IExchangeModifyTable
    Public Function GetTable(Flags As GetTableFlags, ByRef Table As IMAPITable) As HResult
        Return __GetTable(Me, Flags, Table)
    End Function
End Class
End Namespace

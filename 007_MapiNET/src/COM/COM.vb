' Wraps the native MAPI message store and property-data interfaces so managed callers can call
' them through delegates. Each class first lets its IMAPIProp base bind the inherited methods,
' then binds its own interface's function pointers in SetDelegates, strictly in the native method
' order. Public methods turn managed arguments into native shapes: an EntryID is copied into a
' MAPI buffer, passed as a length and pointer pair, and freed in a Finally block. Native
' out-buffers are read back into managed arrays, and every method returns the native HResult
' unchanged.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Namespace COM
''' <summary>
''' The message store interface, built on IMAPIProp, whose extra methods are reached through the
''' delegate fields bound in SetDelegates.
''' </summary>
Public Class IMsgStore
    Inherits IMAPIProp
    Private Shared ReadOnly _openEntryLocker As New Object
    ''' <summary>
    ''' The IID overloads let a derived interface pass its own IID down to IMAPIProp; the
    ''' single-argument forms fix it to the message store IID.
    ''' </summary>
    Protected Sub New(ByVal prop As IntPtr, ByVal IID As Guid)
        MyBase.New(prop, IID)
    End Sub
    Public Sub New(ByVal prop As IntPtr)
        MyBase.New(prop, Guids.IID_IMsgStore)
    End Sub
    Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
        MyBase.New(Unk, iid)
    End Sub
    Public Sub New(ByVal Unk As IUnknown)
        MyBase.New(Unk, Guids.IID_IMsgStore)
    End Sub

    ''' <summary>
    ''' Converts only a runtime-callable COM wrapper (type name __ComObject); any other object, or
    ''' Nothing, gives Nothing rather than an exception.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal var As MarshalByRefObject) As IMsgStore
        If var IsNot Nothing AndAlso var.GetType().Name.Equals("__ComObject", StringComparison.OrdinalIgnoreCase) Then
            ' Marshal.GetIUnknownForObject returns an IUnknown pointer that already holds a
            ' reference, and the new wrapper is built around it.
            Dim f = New IMsgStore(Marshal.GetIUnknownForObject(var))
            f.IncrementManagedRef()
            Return f
        End If
        Return Nothing
    End Operator
    ''' <summary>
    ''' Base slots are bound first, then each NextMethodPtr call takes the next function pointer in
    ''' sequence, so these lines follow the native order Advise through NotifyNewMail; reordering
    ''' them would bind delegates to the wrong native methods.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        Me.__Advise = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_Advise)), D_Advise)
        Me.__Unadvise = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_Unadvise)), D_Unadvise)
        Me.__CompareEntryIDs = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_CompareEntryIDs)), D_CompareEntryIDs)
        Me.__OpenEntry = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_OpenEntry)), D_OpenEntry)
        Me.__SetReceiveFolder = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_SetReceiveFolder)), D_SetReceiveFolder)
        Me.__GetReceiveFolder = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_GetReceiveFolder)), D_GetReceiveFolder)
        Me.__GetReceiveFolderTable = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_GetReceiveFolderTable)), D_GetReceiveFolderTable)
        Me.__StoreLogoff = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_StoreLogoff)), D_StoreLogoff)
        Me.__AbortSubmit = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_AbortSubmit)), D_AbortSubmit)
        Me.__GetOutgoingQueue = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_GetOutgoingQueue)), D_GetOutgoingQueue)
        Me.__SetLockState = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_SetLockState)), D_SetLockState)
        Me.__FinishedMsg = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_FinishedMsg)), D_FinishedMsg)
        Me.__NotifyNewMail = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_NotifyNewMail)), D_NotifyNewMail)
    End Sub
    ''' <summary>
    ''' A Nothing EntryID is sent as length 0 and a null pointer, which MAPI reads as a request for
    ''' events from the whole store.
    ''' </summary>
    Public Function Advise(ByVal EntryID As EntryID, ByVal ulEventMask As AdviseFlags, ByVal lpAdviseSink As AdviseSink, ByRef ulConnection As Integer) As HResult
        If EntryID Is Nothing Then
            Return Me.__Advise(Me, 0, IntPtr.Zero, ulEventMask, lpAdviseSink, ulConnection)
        Else
            ' The EntryID bytes are copied into a MAPI buffer for the call only; it is freed in
            ' Finally even if the native call fails, so the store must not keep the pointer.
            Dim ptr = EntryID.ToMapiBuffer(Nothing)
            Try
                Return Me.__Advise(Me, EntryID.Length(), ptr, ulEventMask, lpAdviseSink, ulConnection)
            Finally
                __.MapiFreeBuffer(ptr)
            End Try
        End If
    End Function
    ''' <summary>
    ''' ulConnection is the value Advise returned through its ByRef argument.
    ''' </summary>
    Public Function Unadvise(ByVal ulConnection As Integer) As HResult
        Return Me.__Unadvise(Me, ulConnection)
    End Function
    ''' <summary>
    ''' Sets result through the ByRef argument; the HResult only reports whether the comparison
    ''' could be made.
    ''' </summary>
    Public Function CompareEntryIDs(ByVal EntryID1 As EntryID, ByVal EntryID2 As EntryID, ByVal Flags As CompareEntryIDFlags, ByRef result As Boolean) As HResult
        ' If either ID is Nothing or has length 0, the store is not called: result becomes False
        ' and the HResult is 0 (success). For example, comparing a 20-byte ID with an empty one
        ' gives False without any native call.
        If EntryID1 Is Nothing OrElse EntryID1.Length = 0 Then
            result = False
            Return CType(0, HResult)
        ElseIf EntryID2 Is Nothing OrElse EntryID2.Length = 0 Then
            result = False
            Return CType(0, HResult)
        Else
            ' Both IDs are copied before the Try block, and both buffers are freed afterwards
            ' whatever the native call returns.
            Dim ptr1 = EntryID1.ToMapiBuffer(Nothing)
            Dim ptr2 = EntryID2.ToMapiBuffer(Nothing)
            Try
                Return Me.__CompareEntryIDs(Me, EntryID1.Length(), ptr1, EntryID2.Length, ptr2, Flags, result)
            Finally
                __.MapiFreeBuffer(ptr1)
                __.MapiFreeBuffer(ptr2)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Entryid is read for its buffer and length, so it has to be a real EntryID object here.
    ''' </summary>
    Public Function SetReceiveFolder(ByVal MessageClass As String, ByVal Flags As SetReceiveFolderFlags, ByVal Entryid As EntryID) As HResult
        Dim ptr = Entryid.ToMapiBuffer(Nothing)
        Try
            Return Me.__SetReceiveFolder(Me, MessageClass, Flags, Entryid.Length, ptr)
        Finally
            __.MapiFreeBuffer(ptr)
        End Try
    End Function
    ''' <summary>
    ''' EntryID is assigned only when the call succeeds; on failure the caller's variable is left as
    ''' it was. ExplicitClass receives, through its custom marshaller, the message class the store
    ''' actually matched.
    ''' </summary>
    Public Function GetReceiveFolder(ByVal MessageClass As String, ByVal Flags As SetReceiveFolderFlags, ByRef EntryID As EntryID, ByRef ExplicitClass As MarshalledString) As HResult
        Dim EntryPtr As IntPtr
        Dim EntryIDCount As Integer = 0
        ' The store fills EntryIDCount with the byte length and EntryPtr with a pointer to the
        ' bytes, and both are passed together to EntryID.FromPointer.
        Dim res = Me.__GetReceiveFolder(Me, MessageClass, Flags, EntryIDCount, EntryPtr, ExplicitClass)
        If res.Success Then
            EntryID = Global.Mapi.NET.EntryID.FromPointer(EntryPtr, EntryIDCount, True)
        End If
        Return res
    End Function
    Public Function GetReceiveFolderTable(ByVal Flags As GetReceiveFolderTableFlags, ByRef Table As IMAPITable) As HResult
        Return Me.__GetReceiveFolderTable(Me, Flags, Table)
    End Function
    ''' <summary>
    ''' Flags are ByRef because the native call both reads the requested logoff options and writes
    ''' back the flags that apply.
    ''' </summary>
    Public Function StoreLogoff(ByRef Flags As StoreLogoffFlags) As HResult
        Return Me.__StoreLogoff(Me, Flags)
    End Function
    Public Function AbortSubmit(ByVal EntryID As EntryID) As HResult
        Dim ptr As IntPtr = EntryID.ToMapiBuffer(Nothing)
        Try
            ' The trailing 0 is the flags argument; no options are exposed.
            Return Me.__AbortSubmit(Me, EntryID.Length, ptr, 0)
        Finally
            __.MapiFreeBuffer(ptr)
        End Try
    End Function
    Public Function GetOutgoingQueue(ByRef Table As IMAPITable) As HResult
        ' The 0 is the flags argument; the returned table is filled through the ByRef parameter by
        ' its custom marshaller.
        Return Me.__GetOutgoingQueue(Me, 0, Table)
    End Function
    Public Function SetLockState(ByRef Message As IMessage, ByVal LockState As Enums.SetLockState) As HResult
        ' The message goes across as a raw interface pointer obtained from ToPointer, not through
        ' the custom marshaller used for this.
        Return Me.__SetLockState(Me, Message.ToPointer(False), LockState)
    End Function
    Public Function FinishedMsg(ByVal EntryID As EntryID) As HResult
        Dim ptr As IntPtr = EntryID.ToMapiBuffer(Nothing)
        Try
            ' The argument order is flags, then length, then pointer, which differs from
            ' AbortSubmit; it matches D_FinishedMsg.
            Return Me.__FinishedMsg(Me, 0, EntryID.Length, ptr)
        Finally
            __.MapiFreeBuffer(ptr)
        End Try
    End Function
    ''' <summary>
    ''' The notification structure is passed by reference so the store reads it in place.
    ''' </summary>
    Public Function NotifyNewMail(ByRef Notification As NOTIFICATION) As HResult
        Return Me.__NotifyNewMail(Me, Notification)
    End Function

    ''' <summary>
    ''' Each delegate mirrors one native method's argument list. The first argument is this,
    ''' marshalled by MapiMarshaller so that passing Me supplies the interface pointer. Entry IDs
    ''' cross as a length followed by a pointer.
    ''' </summary>
    Private Delegate Function D_AbortSubmit(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal EntryIDLen As Integer, ByVal EntryID As IntPtr, ByVal ZeroFlags As Integer) As HResult
    Private Delegate Function D_Advise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal EntryIDLength As Integer, ByVal EntryID As IntPtr, ByVal ulEventMask As AdviseFlags, <[In]> <MarshalAs(UnmanagedType.Interface)> ByVal lpAdviseSink As IMAPIAdviseSink, <Out> ByRef ulConnection As Integer) As HResult
    Private Delegate Function D_CompareEntryIDs(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal EntryID1Len As Integer, ByVal EntryID1 As IntPtr, ByVal EntryID2Len As Integer, ByVal EntryID2 As IntPtr, ByVal Flags As CompareEntryIDFlags, ByRef result As Boolean) As HResult
    Private Delegate Function D_FinishedMsg(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal ZeroFlags As Integer, ByVal EntryIDLen As Integer, ByVal EntryID As IntPtr) As HResult
    Private Delegate Function D_GetOutgoingQueue(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal ZeroFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult
    ''' <summary>
    ''' Both the message class and ExplicitClass go through MapiMarshaller with a String type
    ''' argument, which handles the string conversion in each direction.
    ''' </summary>
    Private Delegate Function D_GetReceiveFolder(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal MessageClass As String, ByVal Flags As SetReceiveFolderFlags, ByRef EntryIDLen As Integer, ByRef EntryID As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByRef ExplicitClass As MarshalledString) As HResult
    Private Delegate Function D_GetReceiveFolderTable(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal Flags As GetReceiveFolderTableFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult
    Private Delegate Function D_NotifyNewMail(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByRef Notification As Structs.NOTIFICATION) As HResult
    ''' <summary>
    ''' The interface IID is passed as a MarshalledGuid; the opened object comes back through Unk,
    ''' and its kind comes back through ObjType.
    ''' </summary>
    Private Delegate Function D_OpenEntry(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal EntryIDLength As Integer, ByVal EntryID As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal lpInterface As MarshalledGuid, ByVal OpenFlags As Integer, ByRef ObjType As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByRef Unk As IUnknown) As HResult
    Private Delegate Function D_SetLockState(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal Message As IntPtr, ByVal LockState As Enums.SetLockState) As HResult
    Private Delegate Function D_SetReceiveFolder(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal MessageClass As String, ByVal Flags As SetReceiveFolderFlags, ByVal EntryidLen As Integer, ByVal Entryid As IntPtr) As HResult
    Private Delegate Function D_StoreLogoff(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByRef Flags As StoreLogoffFlags) As HResult
    Private Delegate Function D_Unadvise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal ulConnection As Integer) As HResult

    ''' <summary>
    ''' Each field holds one bound native method and is Nothing until SetDelegates has run.
    ''' </summary>
    Private __Advise As D_Advise
    Private __Unadvise As D_Unadvise
    Private __CompareEntryIDs As D_CompareEntryIDs
    Private __OpenEntry As D_OpenEntry
    Private __SetReceiveFolder As D_SetReceiveFolder
    Private __GetReceiveFolder As D_GetReceiveFolder
    Private __GetReceiveFolderTable As D_GetReceiveFolderTable
    Private __StoreLogoff As D_StoreLogoff
    Private __AbortSubmit As D_AbortSubmit
    Private __GetOutgoingQueue As D_GetOutgoingQueue
    Private __SetLockState As D_SetLockState
    Private __FinishedMsg As D_FinishedMsg
    Private __NotifyNewMail As D_NotifyNewMail
End Class
''' <summary>
''' This is a special IMAPIProp interface for an object to provide its internal properties and changes.
''' </summary>
Public Class IPropData
    Inherits IMAPIProp

    ''' <summary>
    ''' AddObjectProps passes problems with the InOut cookie, so the marshaller converts the problem
    ''' array in both directions.
    ''' </summary>
    Private Delegate Function D_AddObjectProps(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[Mapi.NET.Tags[], Mapi.NET.IDsAndFlags, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null]]")> ByVal tagsToAdd As Tags(), <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.Problem[]]", MarshalCookie:="InOut")> ByRef problems As Problem()) As HResult
    ''' <summary>
    ''' The tag array is marshalled In and Out with the InOut cookie, while access comes back as a
    ''' raw pointer that GetPropAccess decodes and frees.
    ''' </summary>
    Private Delegate Function D_GetPropAccess(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[Mapi.NET.Tags[], Mapi.NET.IDsAndFlags, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null]]", MarshalCookie:="InOut")> <[In], Out> ByVal tagsToGet As Tags(), ByRef access As IntPtr) As HResult
    Private Delegate Function D_SetObjectAccess(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal Access As ObjectAccess) As HResult
    ''' <summary>
    ''' The access array is passed with default marshalling, paired by position with tagsToSet.
    ''' </summary>
    Private Delegate Function D_SetPropAccess(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[Mapi.NET.Tags[], Mapi.NET.IDsAndFlags, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null]]")> ByVal tagsToSet As Tags(), ByVal access As ObjectAccess()) As HResult

    ''' <summary>
    ''' These four fields are bound in the order the native property-data methods appear, after the
    ''' inherited IMAPIProp slots.
    ''' </summary>
    Private __SetObjectAccess As D_SetObjectAccess
    Private __SetPropAccess As D_SetPropAccess
    Private __GetPropAccess As D_GetPropAccess
    Private __AddObjectProps As D_AddObjectProps
    Protected Sub New(ByVal prop As IntPtr, ByVal iid As Guid)
        MyBase.New(prop, iid)
    End Sub

    ''' <summary>
    ''' The single-argument forms select the property-data IID; the protected forms let subclasses
    ''' supply another.
    ''' </summary>
    Public Sub New(ByVal prop As IntPtr)
        MyBase.New(prop, Guids.IID_IMAPIPropData)
    End Sub
    Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(ByVal Unk As IUnknown)
        MyBase.New(Unk, Guids.IID_IMAPIPropData)
    End Sub

    ''' <summary>
    ''' Same scheme as IMsgStore: the base binds first, then four pointers are taken in order
    ''' SetObjectAccess, SetPropAccess, GetPropAccess, AddObjectProps.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        Me.__SetObjectAccess = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_SetObjectAccess)), D_SetObjectAccess)
        Me.__SetPropAccess = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_SetPropAccess)), D_SetPropAccess)
        Me.__GetPropAccess = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_GetPropAccess)), D_GetPropAccess)
        Me.__AddObjectProps = CType(Marshal.GetDelegateForFunctionPointer(Me.NextMethodPtr(), GetType(D_AddObjectProps)), D_AddObjectProps)
    End Sub
    ''' <summary>
    ''' Sets the access level of the object as a whole, while SetPropAccess does it per property.
    ''' </summary>
    Public Function SetObjectAccess(ByVal access As ObjectAccess) As HResult
        Return Me.__SetObjectAccess(Me, access)
    End Function
    ''' <summary>
    ''' tagsToSet and access are parallel arrays: access(i) applies to tagsToSet(i).
    ''' </summary>
    Public Function SetPropAccess(ByVal tagsToSet As Tags(), ByVal access As ObjectAccess()) As HResult
        Return Me.__SetPropAccess(Me, tagsToSet, access)
    End Function
    ''' <summary>
    ''' A Nothing tag list becomes an empty array before the call, so tagsToGet.Length is always
    ''' valid below.
    ''' </summary>
    Public Function GetPropAccess(ByRef tagsToGet As Tags(), ByRef access As ObjectAndPropertyState()) As HResult
        If tagsToGet Is Nothing Then
            tagsToGet = {}
        End If
        Dim res As HResult
        Dim ptr As IntPtr
        ' ptr receives a store-allocated block of 32-bit access values, one for each requested
        ' tag.
        res = Me.__GetPropAccess(Me, tagsToGet, ptr)
        If res.Success Then
            ' The result array is sized to the tag count, and an empty tag list gives an empty
            ' array through ReDim with bound -1.
            ReDim access(tagsToGet.Length - 1)
            For i = 0 To tagsToGet.Length - 1
                ' Each value is read at offset i*4 and reinterpreted as unsigned before the enum
                ' cast. For three tags the reads are at offsets 0, 4 and 8 from ptr.
                access(i) = CType(CType(Marshal.ReadInt32(ptr + (i * 4)), UInteger), ObjectAndPropertyState)
            Next
            ' The store allocated it, so it is recorded first: MapiFreeBuffer throws on unknown pointers.
            Utils.Utils.MapiBuffers.Add(ptr)
            __.MapiFreeBuffer(ptr)
        End If
        Return res
    End Function
    ''' <summary>
    ''' problems is ByRef so the marshaller can replace it with the list the store reports for tags
    ''' it could not add.
    ''' </summary>
    Public Function AddObjectProps(ByVal tagsToAdd As Tags(), ByRef problems As Problem()) As HResult
        Return Me.__AddObjectProps(Me, tagsToAdd, problems)
    End Function
End Class
End Namespace

' Wraps a native MAPI session interface pointer so that managed code can call its methods through
' delegates. The base class is built from a raw pointer or from another wrapper, together with an
' interface ID. SetDelegates then reads the method pointers in table order and binds each one to a
' private delegate type. Custom marshallers on those delegates convert wrappers, GUIDs, strings,
' errors and property arrays on the way in and out. The public methods turn managed arguments such
' as entry identifiers and nullable GUIDs into the raw forms the delegates expect, free any MAPI
' buffer they allocated, and return the native HResult unchanged.
Imports System.Runtime.InteropServices
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Namespace COM
''' <summary>
''' Subclasses can reuse this wrapper through the protected constructors, which take their own
''' interface ID. SetDelegates calls the base class first and then continues reading slots after it.
''' </summary>
Public Class IMAPISession
    Inherits IUnknown

    ''' <summary>
    ''' Every delegate here takes the wrapper as its first argument, marshalled as IUnknown, because
    ''' a native interface method receives its interface pointer explicitly; the remaining
    ''' parameters mirror the native ones in order. This delegate and the ANSI one below are bound
    ''' to one native slot and differ only in the cookie that tells the MapiError marshaller which
    ''' string width to read.
    ''' </summary>
    Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal hResult As HResult,
                                                ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="UNI")> ByRef er As MapiError) As HResult


    ''' <summary>
    ''' GETLASTERROR uses this delegate when the top bit of ulFlags is clear, so the returned error
    ''' text is read as ANSI.
    ''' </summary>
    Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal hResult As HResult,
                                                ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="ANSI")> ByRef er As MapiError) As HResult


    ''' <summary>
    ''' Table receives a wrapper that the marshaller builds around the native table pointer.
    ''' </summary>
    Private Delegate Function D_GetMsgStoresTable(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal Flags As GetMsgStoresTable_FLAGS,
                                                <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary>
    ''' The entry identifier travels as a byte count plus an unmanaged pointer, and the interface
    ''' GUID goes through the GUID marshaller as a MarshalledGuid.
    ''' </summary>
    Private Delegate Function D_OpenMsgStore(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                             ByVal ParentWindowHandle As IntPtr, ByVal EntryIDLength As Integer, ByVal EntryID As IntPtr,
                                             <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal InterfaceGuid As MarshalledGuid,
                                             ByVal Flags As OpenMsgStoreFlags,
                                             <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMsgStore]")> ByRef MDB As IMsgStore) As HResult


    Private Delegate Function D_OpenAddressBook(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal ParentWindowHandle As IntPtr,
                                                <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal InterfaceID As MarshalledGuid,
                                                ByVal Flags As OpenAddressBookFlags,
                                                <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IAddrBook]")> ByRef AdrBook As IAddrBook) As HResult


    Private Delegate Function D_OpenProfileSection(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                    <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal UID As MarshalledGuid,
                                                    <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal InterfaceID As MarshalledGuid,
                                                    ByVal Flags As OpenProfileSectionFlags,
                                                    <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IProfSect]")> ByVal section As IProfSect) As HResult

    Private Delegate Function D_GetStatusTable(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal Flags As GetStatusTableFlags,
                                                <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary>
    ''' ObjType receives the native object type, and unk receives the opened object as a plain
    ''' IUnknown wrapper.
    ''' </summary>
    Private Delegate Function D_OpenEntry(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                          ByVal EntryIDLength As Integer, ByVal EntryID As IntPtr,
                                          <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal InterfaceID As MarshalledGuid,
                                          ByVal OpenFlags As SessionOpenEntryFlags, ByRef ObjType As Integer,
                                          <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByRef unk As IUnknown) As HResult


    ''' <summary>
    ''' Each entry identifier is passed as its own length and pointer pair, and AreEqual is written
    ''' by the native side.
    ''' </summary>
    Private Delegate Function D_CompareEntryIDs(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal E1Len As Integer, ByVal E1 As IntPtr,
                                                ByVal E2Len As Integer, ByVal E2 As IntPtr,
                                                ByVal Flags As CompareEntryIDFlags, ByRef AreEqual As Boolean) As HResult


    ''' <summary>
    ''' The sink parameter carries no custom marshaller attribute, unlike the wrapper parameters
    ''' elsewhere. Connection receives the value that Unadvise later takes to cancel the
    ''' registration.
    ''' </summary>
    Private Delegate Function D_Advise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                        ByVal EntryIDLen As Integer, ByVal EntryID As IntPtr, ByVal EventMask As AdviseFlags,
                                        ByRef AdviseSink As IMAPIAdviseSink, ByRef Connection As UInt32) As HResult

    Private Delegate Function D_Unadvise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                        ByVal Connection As UInt32) As HResult


    ''' <summary>
    ''' MessageOptions fills the second native argument with a pointer-sized zero, and the address
    ''' type string goes through the string marshaller.
    ''' </summary>
    Private Delegate Function D_MessageOptions(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                               ByVal ParentWindowHandle As IntPtr, ByVal FlagsAsZero As IntPtr,
                                               <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal AdrType As String,
                                               <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMessage]")> ByRef Msg As IMessage) As HResult


    ''' <summary>
    ''' Options receives the default options as a PropValue array that the marshaller builds.
    ''' </summary>
    Private Delegate Function D_QueryDefaultMessageOpt(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal AdrType As String,
                                                       ByVal FlagsAsZero As Integer,
                                                       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.PropValue[]]")> ByRef Options As PropValue()) As HResult

    Private Delegate Function D_EnumAdrTypes(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                             ByRef addrTypes As AddrTypes) As HResult


    ''' <summary>
    ''' The identity entry identifier comes back as a raw length and pointer pair, which
    ''' QueryIdentity wraps.
    ''' </summary>
    Private Delegate Function D_QueryIdentity(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                              ByRef IDLen As Integer, ByRef EntryID As IntPtr) As HResult

    ''' <summary>
    ''' Logoff always passes zero as the trailing argument.
    ''' </summary>
    Private Delegate Function D_Logoff(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                       ByVal ParentWindowHandle As IntPtr, ByVal Flags As LogoffFlags, ByVal MustBeZero As Integer) As HResult


    Private Delegate Function D_SetDefaultStore(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                ByVal Flags As SetDefaultStoreFlags, ByVal EntryIDLen As Integer, ByVal EntryID As IntPtr) As HResult


    ''' <summary>
    ''' This delegate and the next are bound to one native slot. They differ only in which wrapper
    ''' type the marshaller builds for the returned administration object.
    ''' </summary>
    Private Delegate Function D_AdminServices(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                              ByVal Flags As AdminServicesFlags,
                                              <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMsgServiceAdmin]")> ByRef SvcAdmin As IMsgServiceAdmin) As HResult


    Private Delegate Function D_AdminServices2(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                              ByVal Flags As AdminServicesFlags,
                                              <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMsgServiceAdmin2]")> ByRef SvcAdmin As IMsgServiceAdmin2) As HResult


    ''' <summary>
    ''' The store and folder are passed as raw pointers rather than through a marshaller, so
    ''' ShowForm converts its wrappers itself before the call.
    ''' </summary>
    Private Delegate Function D_ShowForm(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                                                           ByVal ParentWindowHandle As IntPtr,
                                                                           ByVal MsgStore As IntPtr,
                                                                           ByVal ParentFolder As IntPtr,
                                                                           <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal InterfaceID As MarshalledGuid,
                                                                           ByVal MessageToken As Integer,
                                                                           ByVal Flags As ShowFormFlags,
                                                                           ByVal MessageStatus As PR_MSG_STATUS,
                                                                           ByVal MessageFlags As PR_MSG_FLAGS,
                                                                           ByVal AccessLevel As PR_ACCESS_LEVEL,
                                                                           <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal MsgClass As String) As HResult

    ''' <summary>
    ''' The message goes in as a raw pointer, and MsgToken receives a pointer-sized token.
    ''' </summary>
    Private Delegate Function D_PrepareForm(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown,
                                            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal InterfaceID As MarshalledGuid,
                                            ByVal Msg As IntPtr,
                                            ByRef MsgToken As IntPtr) As HResult

    ''' <summary>
    ''' There is one field per delegate type. All of them stay Nothing until SetDelegates binds
    ''' them, and the public methods invoke them directly, so SetDelegates must have run before any
    ''' of those methods is called.
    ''' </summary>
    Dim __GETLASTERROR_UNI As D_GETLASTERROR_UNI
    Dim __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
    Dim __GetMsgStoresTable As D_GetMsgStoresTable
    Dim __OpenMsgStore As D_OpenMsgStore
    Dim __OpenAddressBook As D_OpenAddressBook
    Dim __OpenProfileSection As D_OpenProfileSection
    Dim __GetStatusTable As D_GetStatusTable
    Dim __OpenEntry As D_OpenEntry
    Dim __CompareEntryIDs As D_CompareEntryIDs
    Dim __Advise As D_Advise
    Dim __Unadvise As D_Unadvise
    Dim __MessageOptions As D_MessageOptions
    Dim __QueryDefaultMessageOpt As D_QueryDefaultMessageOpt
    Dim __EnumAdrTypes As D_EnumAdrTypes
    Dim __QueryIdentity As D_QueryIdentity
    Dim __Logoff As D_Logoff
    Dim __SetDefaultStore As D_SetDefaultStore
    Dim __AdminServices As D_AdminServices
    Dim __AdminServices2 As D_AdminServices2
    Dim __ShowForm As D_ShowForm
    Dim __PrepareForm As D_PrepareForm


    ''' <summary>
    ''' Lets a subclass that wraps a derived interface pass its own interface ID to the base class.
    ''' </summary>
    Protected Sub New(prop As IntPtr, iid As Guid)
        MyBase.New(prop, iid)

    End Sub

    ''' <summary>
    ''' Wraps a raw interface pointer as a session, using the session interface ID.
    ''' </summary>
    Public Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IMAPISession)
    End Sub


    ''' <summary>
    ''' Works like the protected pointer constructor, but starts from an existing wrapper instead of
    ''' a raw pointer.
    ''' </summary>
    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IMAPISession)
    End Sub

    ''' <summary>
    ''' Converts a runtime-callable COM object into a session wrapper. var must not be Nothing,
    ''' because its GetType is called before any check.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal var As MarshalByRefObject) As IMAPISession
        ' Only runtime COM wrappers carry this type name, so any other MarshalByRefObject falls
        ' through and yields Nothing.
        If var.GetType.Name.Equals("__ComObject", StringComparison.OrdinalIgnoreCase) Then
            ' Marshal.GetIUnknownForObject returns an IUnknown pointer whose native reference
            ' count has already been incremented.
            Dim unk = New IMAPISession(Marshal.GetIUnknownForObject(var))
            unk.IncrementManagedRef()
            Return unk
        End If
        Return Nothing
    End Operator

    ''' <summary>
    ''' Binds each native method slot of the session interface, in table order, to its delegate
    ''' field. Moving, adding or dropping a NextMethodPtr read here shifts every later binding onto
    ''' the wrong native method.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        ' The base class binds its own slots first, so the slots read below start after them.
        MyBase.SetDelegates()
        ' The pointer is held in a variable so that two delegates with different marshalling can
        ' be bound to the same slot.
        Dim nptr = NextMethodPtr()
        __GETLASTERROR_UNI = Marshal.GetDelegateForFunctionPointer(nptr, GetType(D_GETLASTERROR_UNI))
        ' Uses the same slot as the line above; only the string width of the returned error
        ' differs.
        __GETLASTERROR_ANSI = Marshal.GetDelegateForFunctionPointer(nptr, GetType(D_GETLASTERROR_ANSI))
        ' From here on, each inline NextMethodPtr call takes a fresh slot.
        __GetMsgStoresTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_GetMsgStoresTable))
        __OpenMsgStore = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_OpenMsgStore))
        __OpenAddressBook = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_OpenAddressBook))
        __OpenProfileSection = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_OpenProfileSection))
        __GetStatusTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_GetStatusTable))
        __OpenEntry = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_OpenEntry))
        __CompareEntryIDs = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_CompareEntryIDs))
        __Advise = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Advise))
        __Unadvise = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Unadvise))
        __MessageOptions = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_MessageOptions))
        __QueryDefaultMessageOpt = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_QueryDefaultMessageOpt))
        __EnumAdrTypes = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_EnumAdrTypes))
        __QueryIdentity = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_QueryIdentity))
        __Logoff = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Logoff))
        __SetDefaultStore = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_SetDefaultStore))
        ' Held once again so that both AdminServices delegates share one slot.
        nptr = NextMethodPtr()
        __AdminServices = Marshal.GetDelegateForFunctionPointer(nptr, GetType(D_AdminServices))
        __AdminServices2 = Marshal.GetDelegateForFunctionPointer(nptr, GetType(D_AdminServices2))
        __ShowForm = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_ShowForm))
        __PrepareForm = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_PrepareForm))
    End Sub

    Public Function GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As MapiError) As HResult
        ' The top bit is the MAPI_UNICODE flag. For ulFlags = &H80000000, the Integer is
        ' -2147483648, which widens to a Long with all high bits set; masking it with 2147483648
        ' leaves 2147483648, so the Unicode delegate runs. For ulFlags = 0 the mask gives 0, and
        ' the ANSI delegate runs.
        If (ulFlags And 2147483648L) = 2147483648L Then
            Return __GETLASTERROR_UNI(Me, hResult, ulFlags, er)
        Else
            Return __GETLASTERROR_ANSI(Me, hResult, ulFlags, er)
        End If
    End Function

    ''' <summary> Start event notifications for a folder or message store, or for the session. </summary>
    Public Function Advise(EntryID As EntryID, EventMask As AdviseFlags, ByRef AdviseSink As AdviseSink, ByRef Connection As UInt32) As HResult
        ' With no entry identifier, a zero length and a null pointer are passed, which covers the
        ' session rather than a single folder or store.
        If EntryID Is Nothing Then
            Return __Advise(Me, 0, IntPtr.Zero, EventMask, AdviseSink, Connection)
        End If
        ' The identifier is copied into a MAPI-allocated buffer for the native call. The Finally
        ' block frees that buffer even if the call throws, so the native side cannot rely on the
        ' pointer after returning.
        Dim ptr = EntryID.ToMapiBuffer
        Try
            Return __Advise(Me, EntryID.Length, ptr, EventMask, AdviseSink, Connection)
        Finally
            MapiFreeBuffer(ptr)
        End Try
    End Function

    ''' <summary> Cancel event notifications previously registered using Advise. </summary>
    Public Function Unadvise(Connection As UInt32) As HResult
        Return __Unadvise(Me, Connection)
    End Function

    ''' <summary> Display a dialog box in which the user can set the message options for an address type. </summary>
    Public Function MessageOptions(ParentWindowHandle As IntPtr, AdrType As String, ByRef Msg As IMessage) As HResult
        ' A pointer-sized zero fills the second native argument, so callers never supply it.
        Return __MessageOptions(Me, ParentWindowHandle, IntPtr.Zero, AdrType, Msg)
    End Function

    ''' <summary> Retrieve the default message options for a specified address type. </summary>
    Public Function QueryDefaultMessageOpt(AdrType As String, FlagsAsZero As Integer, ByRef Options() As PropValue) As HResult
        ' The native call receives zero for its flags argument whatever the caller passes.
        Return __QueryDefaultMessageOpt(Me, AdrType, 0, Options)
    End Function

    ''' <summary> Enumerate the address types of the session. </summary>
    Public Function EnumAdrTypes(ByRef addrTypes As AddrTypes) As HResult
        Return __EnumAdrTypes(Me, addrTypes)
    End Function

    ''' <summary> Retrieve the entry identifier of the object that provides the primary identity for the session. </summary>
    Public Function QueryIdentity(ByRef EntryID As EntryID) As HResult
        ' These start as zero and null; the native call fills them with the identifier's byte
        ' count and address.
        Dim cb As Integer = 0
        Dim buffer As IntPtr = IntPtr.Zero
        Dim result = __QueryIdentity(Me, cb, buffer)

        ' EntryID is replaced only on success. On failure the caller's value is left as it was and
        ' the returned buffer is not read.
        If result.Success Then
            EntryID = EntryID.FromPointer(buffer, cb, True)
        End If

        Return result
    End Function


    ''' <summary> Terminate access to the session. </summary>
    Public Function Logoff(ParentWindowHandle As IntPtr, Flags As LogoffFlags) As HResult
        ' The reserved last argument is fixed at zero.
        Return __Logoff(Me, ParentWindowHandle, Flags, 0)
    End Function

    ''' <summary> Establish a message store as the default store for the session. </summary>
    Public Function SetDefaultStore(Flags As SetDefaultStoreFlags, EntryID As EntryID) As HResult
        ' Unlike Advise, there is no branch for a missing identifier, so a store entry identifier
        ' must be supplied. It is copied into a MAPI buffer, and the Finally block frees that
        ' buffer after the call.
        Dim ptr = EntryID.ToMapiBuffer
        Try
            Return __SetDefaultStore(Me, Flags, EntryID.Length, ptr)
        Finally
            MapiFreeBuffer(ptr)
        End Try
    End Function

    ''' <summary> Provide access to profile and message service administration options
    '''  
    '''  https://learn.microsoft.com/en-us/office/client-developer/outlook/mapi/imapisession-adminservices </summary>
    Public Function AdminServices(Flags As AdminServicesFlags, ByRef SvcAdmin As IMsgServiceAdmin) As HResult
        ' Binds to the same native slot as the overload below; the type of the ByRef argument
        ' alone decides which wrapper comes back.
        Return __AdminServices(Me, Flags, SvcAdmin)
    End Function


    ''' <summary> Provide access to profile and message service administration options </summary>
    Public Function AdminServices(Flags As AdminServicesFlags, ByRef SvcAdmin As IMsgServiceAdmin2) As HResult
        ' Returns the object from the same native slot, wrapped as the second administration
        ' interface.
        Return __AdminServices2(Me, Flags, SvcAdmin)
    End Function

    ''' <summary>  Display an open form on a message. </summary>
    Public Function ShowForm(ParentWindowHandle As IntPtr, ByRef MsgStore As IMsgStore, ByRef ParentFolder As IMAPIFolder, InterfaceID As Nullable(Of Guid), MessageToken As Integer, Flags As ShowFormFlags, MessageStatus As PR_MSG_STATUS, MessageFlags As PR_MSG_FLAGS, AccessLevel As PR_ACCESS_LEVEL, MsgClass As String) As HResult
        ' A missing interface ID is sent as MarshalledGuid.Null; otherwise the GUID value is
        ' handed on to the GUID marshaller. The store and folder wrappers are turned into raw
        ' pointers with ToPointer(False) before either call.
        If InterfaceID Is Nothing Then
            Return __ShowForm(Me, ParentWindowHandle, MsgStore.ToPointer(False), ParentFolder.ToPointer(False), MarshalledGuid.Null, MessageToken, Flags, MessageStatus, MessageFlags, AccessLevel, MsgClass)
        End If
        Return __ShowForm(Me, ParentWindowHandle, MsgStore.ToPointer(False), ParentFolder.ToPointer(False), InterfaceID.Value, MessageToken, Flags, MessageStatus, MessageFlags, AccessLevel, MsgClass)
    End Function

    ''' <summary> Create and register a form on a message. </summary>
    Public Function PrepareForm(InterfaceID As Nullable(Of Guid), ByRef Msg As IMessage, ByRef MsgToken As IntPtr) As HResult
        ' Handles the nullable GUID the same way as ShowForm. The message wrapper is passed as a
        ' raw pointer, and MsgToken receives the token the native side returns.
        If InterfaceID Is Nothing Then
            Return __PrepareForm(Me, MarshalledGuid.Null, Msg.ToPointer(False), MsgToken)
        End If
        Return __PrepareForm(Me, InterfaceID.Value, Msg.ToPointer(False), MsgToken)
    End Function
End Class
End Namespace

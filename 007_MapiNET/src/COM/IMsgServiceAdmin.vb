' Wraps a native MAPI message-service administration object so managed code can call its methods
' through delegates built from raw function pointers. SetDelegates runs the base setup, then reads
' successive method pointers and turns each into a private delegate whose parameters use
' MapiMarshaller custom marshallers. Each public method passes Me as the native this argument and
' converts Guid values to MarshalledGuid. It sends 0 for every ZeroFlags slot and returns the
' native HResult unchanged. Output objects such as tables, profile sections and provider admin
' objects come back through ByRef parameters filled by the marshallers.
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Namespace COM
''' <summary>
''' Every public method calls its delegate field directly, so the fields must have been filled by
''' SetDelegates before any call.
''' </summary>
Public Class IMsgServiceAdmin
    Inherits IUnknown

    ''' <summary>
    ''' Order matters here: MyBase.SetDelegates runs first, so the base slots are consumed before
    ''' these. Each later NextMethodPtr call feeds the next delegate in turn, so reordering or
    ''' inserting lines would bind delegates to the wrong native methods.
    ''' </summary>
    Protected Overloads Overrides Sub SetDelegates()
        MyBase.SetDelegates()

        ' One native slot backs both GETLASTERROR delegates. They differ only in the MarshalCookie
        ' that tells the MapiError marshaller whether to read Unicode or ANSI text, so the pointer
        ' is fetched once and reused for both.
        Dim mgetlasterror = NextMethodPtr()
        __GETLASTERROR_UNI = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(mgetlasterror, GetType(D_GETLASTERROR_UNI)), D_GETLASTERROR_UNI)
        __GETLASTERROR_ANSI = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(mgetlasterror, GetType(D_GETLASTERROR_ANSI)), D_GETLASTERROR_ANSI)

        __GetMsgServiceTable = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetMsgServiceTable)), D_GetMsgServiceTable)
        __CreateMsgService = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateMsgService)), D_CreateMsgService)
        __DeleteMsgService = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteMsgService)), D_DeleteMsgService)
        __CopyMsgService = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyMsgService)), D_CopyMsgService)
        __RenameMsgService = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_RenameMsgService)), D_RenameMsgService)
        __ConfigureMsgService = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ConfigureMsgService)), D_ConfigureMsgService)
        __OpenProfileSection = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenProfileSection)), D_OpenProfileSection)
        __MsgServiceTransportOrder = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_MsgServiceTransportOrder)), D_MsgServiceTransportOrder)
        __AdminProviders = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_AdminProviders)), D_AdminProviders)
        __SetPrimaryIdentity = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetPrimaryIdentity)), D_SetPrimaryIdentity)
        __GetProviderTable = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetProviderTable)), D_GetProviderTable)
    End Sub

    ''' <summary>
    ''' Public constructor for a raw pointer, tagging the wrapper with IID_IMsgServiceAdmin.
    ''' </summary>
    Sub New(prop As IntPtr)
        MyBase.new(prop, MapiGuids.Guids.IID_IMsgServiceAdmin)
    End Sub

    ''' <summary>
    ''' Lets derived wrappers pass their own interface id while reusing this class's delegate setup.
    ''' </summary>
    Protected Sub New(prop As IntPtr, IID As Guid)
        MyBase.New(prop, IID)
    End Sub

    ''' <summary>
    ''' Wraps an existing IUnknown wrapper under the IMsgServiceAdmin interface id.
    ''' </summary>
    Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IMsgServiceAdmin)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    ''' <summary>
    ''' Same as New(unk); a new wrapper object is returned on each call.
    ''' </summary>
    Public Shared Function ConvertFrom(unk As IUnknown) As IMsgServiceAdmin
        Return New IMsgServiceAdmin(unk)
    End Function



    Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI
    Private Delegate Function D_GETLASTERROR_UNI(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, hResult As HResult, ulFlags As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of MapiError)), MarshalCookie:="UNI")> ByRef er As MapiError) As HResult
    Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
    Private Delegate Function D_GETLASTERROR_ANSI(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, hResult As HResult, ulFlags As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of MapiError)), MarshalCookie:="ANSI")> ByRef er As MapiError) As HResult
    ''' <summary>
    ''' Chooses the delegate by the top bit of ulFlags, and ulFlags itself is forwarded unchanged.
    ''' Integer ulFlags widens to Long with sign extension, so &amp;H80000000 as Integer
    ''' (-2147483648) becomes &amp;HFFFFFFFF80000000. Masking that with &amp;H80000000L still yields
    ''' &amp;H80000000L, which picks the Unicode path, while 0 picks ANSI.
    ''' </summary>
    Public Overloads Function GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As MapiError) As HResult
        If (ulFlags And &H80000000L) = &H80000000L Then
            Return __GETLASTERROR_UNI.Invoke(Me, hResult, ulFlags, er)
        Else
            Return __GETLASTERROR_ANSI.Invoke(Me, hResult, ulFlags, er)
        End If
    End Function

    Private __GetMsgServiceTable As D_GetMsgServiceTable
    Private Delegate Function D_GetMsgServiceTable(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, ZeroFlags As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMAPITable)))> ByRef Table As IMAPITable) As HResult
    ''' <summary>
    ''' The reserved flags argument is fixed at 0; on return Table holds whatever the IMAPITable
    ''' marshaller produced from the native output pointer.
    ''' </summary>
    Public Function GetMsgServiceTable(ByRef Table As IMAPITable) As HResult
        Return __GetMsgServiceTable.Invoke(Me, 0, Table)
    End Function

    Private __CreateMsgService As D_CreateMsgService
    Private Delegate Function D_CreateMsgService(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ServiceName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> DisplayName As String, ParentWindowHandle As IntPtr, Flags As CreateMsgServiceFlags) As HResult
    ''' <summary>
    ''' Both names go through the String marshaller and the flags enum is passed as its underlying
    ''' value; only the HResult is returned.
    ''' </summary>
    Public Function CreateMsgService(ServiceName As String, DisplayName As String, ParentWindowHandle As IntPtr, Flags As CreateMsgServiceFlags) As HResult
        Return __CreateMsgService.Invoke(Me, ServiceName, DisplayName, ParentWindowHandle, Flags)
    End Function


    Private __DeleteMsgService As D_DeleteMsgService
    Private Delegate Function D_DeleteMsgService(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid) As HResult
    ''' <summary>
    ''' UID is converted to MarshalledGuid because the delegate's Guid marshaller takes that type
    ''' rather than System.Guid.
    ''' </summary>
    Public Function DeleteMsgService(UID As Guid) As HResult
        Return __DeleteMsgService.Invoke(Me, CType(UID, MarshalledGuid))
    End Function


    Private __CopyMsgService As D_CopyMsgService
    Private Delegate Function D_CopyMsgService(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ByVal DisplayName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> InterfaceToCopy As MarshalledGuid, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStruct)> ByRef DestinationInterface As Guid, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.IUnknown)> ByRef AdministrationObject As Object, ParentWindowHandle As IntPtr, Flags As CopyMsgServiceFlags) As HResult
    ''' <summary>
    ''' UID, DisplayName, AdministrationObject, the window handle and Flags pass straight through;
    ''' only the two optional interface ids are adjusted before the call.
    ''' </summary>
    Public Function CopyMsgService(UID As Guid, ByVal DisplayName As String, InterfaceToCopy As Guid?, ByRef DestinationInterface As Guid?, ByRef AdministrationObject As Object, ParentWindowHandle As IntPtr, Flags As CopyMsgServiceFlags) As HResult
        ' Both locals start as MarshalledGuid.Null, so a nullable without a value needs no further
        ' branch and is sent as Null. A nullable with a value overwrites its local with the
        ' converted Guid.
        Dim strongInterfaceToCopy = MarshalledGuid.Null
        Dim strongDestinationInterface = MarshalledGuid.Null
        If InterfaceToCopy.HasValue Then strongInterfaceToCopy = InterfaceToCopy
        If DestinationInterface.HasValue Then strongDestinationInterface = DestinationInterface
        Return __CopyMsgService.Invoke(Me, CType(UID, MarshalledGuid), DisplayName, CType(strongInterfaceToCopy, MarshalledGuid), strongDestinationInterface, AdministrationObject, ParentWindowHandle, Flags)
    End Function


    Private __RenameMsgService As D_RenameMsgService
    Private Delegate Function D_RenameMsgService(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid, ZeroFlags As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ByVal DisplayName As String) As HResult
    ''' <summary>
    ''' The reserved flags argument sits between UID and DisplayName in the native order and is
    ''' always 0.
    ''' </summary>
    Public Function RenameMsgService(UID As Guid, ByVal DisplayName As String) As HResult
        Return __RenameMsgService.Invoke(Me, CType(UID, MarshalledGuid), 0, DisplayName)
    End Function


    Private __ConfigureMsgService As D_ConfigureMsgService
    Private Delegate Function D_ConfigureMsgService(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid, ParentWindowHandle As IntPtr, Flags As ConfigureMsgServiceFlags, PropCount As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of PropValue())))> ByVal values() As PropValue) As HResult
    ''' <summary>
    ''' PropCount comes from the array itself. Three values send 3, and a Nothing array sends 0
    ''' together with Nothing, so the count never disagrees with the array passed.
    ''' </summary>
    Public Function ConfigureMsgService(UID As Guid, ParentWindowHandle As IntPtr, Flags As ConfigureMsgServiceFlags, values() As PropValue) As HResult
        Dim valueCount As Integer
        If values IsNot Nothing Then valueCount = values.Length
        Return __ConfigureMsgService.Invoke(Me, CType(UID, MarshalledGuid), ParentWindowHandle, Flags, valueCount, values)
    End Function


    Private __OpenProfileSection As D_OpenProfileSection
    Private Delegate Function D_OpenProfileSection(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> [Interface] As MarshalledGuid, Flags As OpenProfileSectionFlags, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IProfSect)))> ByRef ProfSect As IProfSect) As HResult
    ''' <summary>
    ''' Without an interface id the native call gets MarshalledGuid.Null; otherwise Interface.Value
    ''' is converted. UID and Flags are passed as given, and ProfSect receives the opened section
    ''' from the IProfSect marshaller.
    ''' </summary>
    Public Function OpenProfileSection(UID As Guid, [Interface] As Guid?, Flags As OpenProfileSectionFlags, ByRef ProfSect As IProfSect) As HResult
        If [Interface].HasValue = False Then
            Return __OpenProfileSection.Invoke(Me, CType(UID, MarshalledGuid), CType([MarshalledGuid].Null, MarshalledGuid), Flags, ProfSect)
        Else
            Return __OpenProfileSection.Invoke(Me, CType(UID, MarshalledGuid), CType([Interface].Value, MarshalledGuid), Flags, ProfSect)
        End If
    End Function


    Private __MsgServiceTransportOrder As D_MsgServiceTransportOrder
    Private Delegate Function D_MsgServiceTransportOrder(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, Count As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid())))> ByVal UIDList() As MarshalledGuid, ZeroFlags As Integer) As HResult
    ''' <summary>
    ''' UIDList must not be Nothing, since its Length is read first. Order is preserved: two Guids
    ''' {a, b} send Count 2 and a two-element MarshalledGuid array [a, b], followed by the reserved
    ''' flags value 0.
    ''' </summary>
    Public Function MsgServiceTransportOrder(UIDList() As Guid) As HResult
        Return __MsgServiceTransportOrder.Invoke(Me, UIDList.Length, UIDList.Select(Function(g) CType(g, MarshalledGuid)).ToArray(), 0)
    End Function


    Private __AdminProviders As D_AdminProviders
    Private Delegate Function D_AdminProviders(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid, ZeroFlags As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IProviderAdmin)))> ByRef ProviderAdmin As IProviderAdmin) As HResult
    ''' <summary>
    ''' UID is converted to MarshalledGuid and ProviderAdmin is filled by the IProviderAdmin
    ''' marshaller from the native output.
    ''' </summary>
    Public Function AdminProviders(UID As Guid, ZeroFlags As Integer, ByRef ProviderAdmin As IProviderAdmin) As HResult
        Return __AdminProviders.Invoke(Me, CType(UID, MarshalledGuid), 0, ProviderAdmin)
    End Function


    Private __SetPrimaryIdentity As D_SetPrimaryIdentity
    Private Delegate Function D_SetPrimaryIdentity(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> UID As MarshalledGuid, ZeroFlags As Integer) As HResult
    ''' <summary>
    ''' Sends the service UID with a reserved flags value of 0; only the HResult comes back.
    ''' </summary>
    Public Function SetPrimaryIdentity(UID As Guid) As HResult
        Return __SetPrimaryIdentity.Invoke(Me, CType(UID, MarshalledGuid), 0)
    End Function


    Private __GetProviderTable As D_GetProviderTable
    Private Delegate Function D_GetProviderTable(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> [this] As IUnknown, ZeroFlags As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMAPITable)))> ByRef Table As IMAPITable) As HResult
    ''' <summary>
    ''' Mirrors GetMsgServiceTable through its own native slot: flags fixed at 0, with the table
    ''' returned through Table.
    ''' </summary>
    Public Function GetProviderTable(ByRef Table As IMAPITable) As HResult
        Return __GetProviderTable.Invoke(Me, 0, Table)
    End Function
End Class
End Namespace

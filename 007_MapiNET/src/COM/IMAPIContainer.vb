' Wraps the MAPI container interface on top of the property wrapper. SetDelegates first lets the
' base classes bind their vtable slots, then binds the next five slots in native order to typed
' delegates. The public search-criteria methods stamp lastUse with the current time and then call
' the native method, passing the wrapper itself as the first argument; the custom marshaller turns
' it into the interface pointer. Derived wrappers such as the folder keep reading slots after
' these five, so the order here fixes where their slots start.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.EIDs
Imports Mapi.NET.Utils
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs

Namespace COM
Public Class IMAPIContainer
    Inherits IMAPIProp

#Region "Delegates"
    ''' <summary>
    ''' Each field holds a delegate bound to one native slot; all of them are filled once in
    ''' SetDelegates.
    ''' </summary>
    Private __GetContentsTable As D_GetContentsTable
    Private __GetHierarchyTable As D_GetHierarchyTable
    Private __OpenEntry As D_OpenEntry
    Private __SetSearchCriteria As D_SetSearchCriteria
    Private __GetSearchCriteria As D_GetSearchCriteria
#End Region


#Region "Constructors"
    ''' <summary>
    ''' The overloads that take an IID are protected so that derived wrappers can pass their own
    ''' interface ID. The public overloads always use the container ID.
    ''' </summary>
    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, Guids.IID_IMAPIContainer)
    End Sub

    Protected Sub New(prop As IntPtr, IID As Guid)
        MyBase.New(prop, IID)
    End Sub

    Public Sub New(prop As IntPtr)
        MyBase.New(prop, Guids.IID_IMAPIContainer)
    End Sub
#End Region


#Region "functions"

    Protected Overrides Sub SetDelegates()
        ' The base call must come first, because the slot cursor has to pass over the inherited
        ' slots before this class reads its own.
        MyBase.SetDelegates()

        ' The order is contents table, hierarchy table, OpenEntry, set criteria, get criteria.
        ' Swapping any two would attach a delegate to a native method with a different signature.
        __GetContentsTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetContentsTable))
        __GetHierarchyTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetHierarchyTable))
        __OpenEntry = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenEntry))
        __SetSearchCriteria = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetSearchCriteria))
        __GetSearchCriteria = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetSearchCriteria))
    End Sub

    Public Function SetSearchCriteria(Restriction As LPSRestriction, lpContainerList As IntPtr, ulSearchFlags As SetSearchCriteriaFlags) As HResult
        ' lastUse is updated before the native call, so it changes even when the call fails.
        lastUse = Date.Now
        Return __SetSearchCriteria(Me, Restriction, lpContainerList, ulSearchFlags)
    End Function

    ''' <summary>
    ''' lpContainerList is passed by value, so the native method cannot hand a new pointer back
    ''' through it. The caller supplies the address the native side writes to and must read it from
    ''' there.
    ''' </summary>
    Public Function GetSearchCriteria(ulFlags As GetSearchCriteriaFlags, <Out> ByRef lpRestriction As SRestriction, lpContainerList As IntPtr, <Out> ByRef ulSearchState As SearchState) As HResult
        lastUse = Date.Now
        Return __GetSearchCriteria(Me, ulFlags, lpRestriction, lpContainerList, ulSearchState)
    End Function

#End Region

#Region "Delegate definitions"


    ''' <summary> Defines the signature of type-safe delegate for IMAPIContainer::GetContentsTable, function variable is __GetContentsTable </summary>
    Private Delegate Function D_GetContentsTable(
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            ulFlags As GetContentsTableFlags,
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary> Defines the signature of type-safe delegate for IMAPIContainer::GetHierarchyTable, function variable is __GetHierarchyTable </summary>
    Private Delegate Function D_GetHierarchyTable(
       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
           ulFlags As GetHierarchyTableFlags,
       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary>
    ''' The restriction and search state come back through default structure and enum marshalling,
    ''' not the custom marshaller the other parameters use.
    ''' </summary>
    Private Delegate Function D_GetSearchCriteria(
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            ulFlags As GetSearchCriteriaFlags,
        <Out> ByRef lpRestriction As SRestriction,
            lpContainerList As IntPtr,
        <Out> ByRef ulSearchState As SearchState) As HResult

    ''' <summary> Defines the signature of type-safe delegate for IMAPIContainer::OpenEntry, function variable is __OpenEntry </summary>
    Private Delegate Function D_OpenEntry(
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            EntryIDLength As Integer,
            EntryID As IntPtr,
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> lpInterface As MarshalledGuid,
            OpenFlags As Integer,
        ByRef ObjType As Integer,
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByRef Unk As IUnknown) As HResult

    ''' <summary>
    ''' The restriction goes in as an LPSRestriction, and the container list is a raw pointer the
    ''' caller prepares.
    ''' </summary>
    Private Delegate Function D_SetSearchCriteria(
       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
           Restriction As LPSRestriction,
           lpContainerList As IntPtr,
           ulSearchFlags As SetSearchCriteriaFlags) As HResult
#End Region

End Class
End Namespace

' Wraps the Exchange modify-table COM interface by turning successive vtable slots into managed
' delegates and calling them with the wrapper itself as the native "this". The instance methods go
' through these delegates. The shared ModifyRulesTable and ModifyAclTable helpers instead call
' functions exported by iemt.dll on a folder pointer: they convert the managed row list to a
' native row list, make the call, then free that list. SetDelegates must read the slots in native
' order after the base interface's slots, because each NextMethodPtr call moves on to the next
' slot.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Imports Mapi.NET.Enums
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Wrappers

Namespace COM
Public Class IExchangeModifyTable
    Inherits IUnknown

#Region "Delegates"
    ''' <summary>
    ''' Both fields are bound to the same vtable slot and differ only in how the MapiError result is
    ''' marshalled (ANSI or Unicode cookie).
    ''' </summary>
    Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI
    Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
    Private __GetTable As D_GetTable
    Private __ModifyTable As D_ModifyTable
#End Region

#Region "Imports"
    ''' <summary>
    ''' The private imports share names with the public shared helpers below. Overload resolution
    ''' tells them apart by the first parameter: IntPtr here, IMAPIFolder there.
    ''' </summary>
    <DllImport("iemt.dll", EntryPoint:="ModifyRulesTable", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function ModifyRulesTable(folderPtr As IntPtr, flags As ModifyTableFlags, rows As IntPtr) As HResult

    End Function
    <DllImport("iemt.dll", EntryPoint:="ModifyAclTable", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function ModifyAclTable(folderPtr As IntPtr, flags As ModifyTableFlags, rows As IntPtr) As HResult
    End Function
#End Region

#Region "IExchangeModifyTable functions"
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        ' The error slot is read once and wrapped twice. Calling NextMethodPtr a second time would
        ' shift GetTable and ModifyTable onto the wrong slots.
        Dim PtrGETLASTERROR As IntPtr = NextMethodPtr()
        [__GETLASTERROR_UNI] = Marshal.GetDelegateForFunctionPointer(PtrGETLASTERROR, GetType(D_GETLASTERROR_UNI))
        [__GETLASTERROR_ANSI] = Marshal.GetDelegateForFunctionPointer(PtrGETLASTERROR, GetType(D_GETLASTERROR_ANSI))
        ' GetTable must be bound before ModifyTable to match the native slot order, even though
        ' only ModifyTable has a public method here.
        __GetTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetTable))
        __ModifyTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ModifyTable))
    End Sub
#End Region

#Region "Constructors"
    Protected Sub New(prop As IntPtr, IID As Guid)
        MyBase.New(prop, IID)
    End Sub

    Public Sub New(prop As IntPtr)
        MyBase.New(prop, Guids.IID_IExchangeModifyTable)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, Guids.IID_IExchangeModifyTable)
    End Sub
    ''' <summary>
    ''' Simply builds a new wrapper through the public IUnknown constructor, which asks the base for
    ''' the modify-table interface ID.
    ''' </summary>
    Public Shared Function ConvertFrom(unk As IUnknown) As IExchangeModifyTable
        Return New IExchangeModifyTable(unk)
    End Function

#End Region

#Region "overridden functions"
    Public Function GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As MapiError) As HResult
        ' Bit 31 selects the Unicode delegate. For example, ulFlags = &H80000000 is a negative
        ' Integer that sign-extends to Long with bit 31 still set, so the test passes; ulFlags = 0
        ' takes the ANSI path.
        If (ulFlags And &H80000000L) = &H80000000L Then

            Return __GETLASTERROR_UNI(Me, hResult, ulFlags, er)
        Else
            Return __GETLASTERROR_ANSI(Me, hResult, ulFlags, er)
        End If
    End Function

    Public Function ModifyTable(flags As ModifyTableFlags, rows As RowListForModifyTable) As HResult
        ' The row list is converted to native form by its custom marshaller, so callers pass the
        ' managed RowListForModifyTable directly.
        Return __ModifyTable(Me, flags, rows)
    End Function
#End Region

    Public Shared Function ModifyRulesTable(parentFolder As IMAPIFolder, flags As ModifyTableFlags, rows As RowListForModifyTable) As HResult
        ' The native row list is built before the call, and it must outlive the call because the
        ' export reads it synchronously.
        Dim prows As IntPtr = rows.ToLPRowList()
        Dim hr = ModifyRulesTable(parentFolder.ToPointer(True), flags, prows)
        ' The list is freed whatever HResult came back, and hr is returned unchanged, so callers
        ' check failure themselves.
        Utils.Utils.MapiBuffers.Release(prows, BufferManager.ReleaseType.FreeRowList, True)
        Return hr
    End Function

    Public Shared Function ModifyAclTable(parentFolder As IMAPIFolder, flags As ModifyTableFlags, rows As RowListForModifyTable) As HResult
        Dim prows As IntPtr = rows.ToLPRowList()
        ' Same pattern as ModifyRulesTable: build the native rows, call the ACL export with the
        ' folder pointer, free the rows, return the HResult.
        Dim hr = ModifyAclTable(parentFolder.ToPointer(True), flags, prows)

        Utils.Utils.MapiBuffers.Release(prows, BufferManager.ReleaseType.FreeRowList, True)
        Return hr
    End Function

#Region "Delegate definitions"
    ''' <summary> Defines the signature of type-safe delegate for IExchangeModifyTable::GETLASTERROR for ANSI</summary>
    Private Delegate Function D_GETLASTERROR_ANSI(
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            hResult As HResult,
            ulFlags As Integer,
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="ANSI")> ByRef er As MapiError) As HResult
    ''' <summary> Defines the signature of type-safe delegate for IExchangeModifyTable::GETLASTERROR for UNICODE</summary>
    Private Delegate Function D_GETLASTERROR_UNI(
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            hResult As HResult,
            ulFlags As Integer,
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="UNI")> ByRef er As MapiError) As HResult


    ''' <summary>
    ''' The table comes back through the IMAPITable custom marshaller, so the caller receives a
    ''' managed wrapper rather than a raw pointer.
    ''' </summary>
    Private Delegate Function D_GetTable(
    <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
        flags As GetTableFlags,
    <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary>
    ''' The this pointer and the row list both go through custom marshallers, and the flags pass as
    ''' a plain integer enum.
    ''' </summary>
    Private Delegate Function D_ModifyTable(
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            flags As ModifyTableFlags,
        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.RowListForModifyTable]")> rows As RowListForModifyTable) As HResult


#End Region

End Class
End Namespace

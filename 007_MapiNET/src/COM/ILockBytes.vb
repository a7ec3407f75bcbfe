' Exposes a native ILockBytes byte array to managed code through one private delegate per
' interface method. SetDelegates binds those delegates in slot order. Each public method then
' forwards its arguments unchanged, with Me marshalled as the this pointer, and returns the native
' HResult without inspecting it. Data crosses as raw IntPtr buffers, so the caller allocates,
' sizes and frees that memory. Only Stat's structure and the this pointer go through
' MapiMarshaller.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Utils
Imports Mapi.NET.COM
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Structs

Namespace COM
Public Class ILockBytes
	Inherits IUnknown

	''' <summary>
	''' Offsets and sizes are 64-bit ULong values, so positions past 4 GB can be addressed; the
	''' per-call byte counts in ReadAt and WriteAt are 32-bit.
	''' </summary>
	Private Delegate Function D_Flush(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes) As HResult
	Private Delegate Function D_LockRegion(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes, ByVal libOffset As ULong, ByVal cb As ULong, ByVal dwLockType As StatStg.LockTypes) As HResult
	Private Delegate Function D_ReadAt(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes, ByVal ulOffset As ULong, ByVal buffer As IntPtr, ByVal countRequested As UInteger, ByRef countRead As UInteger) As HResult
	Private Delegate Function D_SetSize(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes, ByVal size As ULong) As HResult
	Private Delegate Function D_Stat(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.StatStg]")> ByRef pstatstg As StatStg, ByVal grfStatFlag As StatStg.Flags) As HResult
	Private Delegate Function D_UnlockRegion(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes, ByVal libOffset As ULong, ByVal cb As ULong, ByVal dwLockType As StatStg.LockTypes) As HResult
	Private Delegate Function D_WriteAt(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As ILockBytes, ByVal ulOffset As ULong, ByVal buffer As IntPtr, ByVal countToWrite As Integer, ByRef countWritten As Integer) As HResult

	Private __ReadAt As D_ReadAt

	Private __WriteAt As D_WriteAt

	Private __Flush As D_Flush

	Private __SetSize As D_SetSize

	Private __LockRegion As D_LockRegion

	Private __UnlockRegion As D_UnlockRegion

	Private __Stat As D_Stat

	''' <summary>
	''' Wraps a raw interface pointer, tagged with IID_ILockbytes.
	''' </summary>
	Public Sub New(ByVal prop As IntPtr)
		MyBase.New(prop, MapiGuids.Guids.IID_ILockbytes)
	End Sub

	''' <summary>
	''' Lets a derived wrapper supply its own interface id instead of IID_ILockbytes.
	''' </summary>
	Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
		MyBase.New(Unk, iid)
	End Sub

	Public Sub New(ByVal Unk As IUnknown)
		MyBase.New(Unk, MapiGuids.Guids.IID_ILockbytes)
	End Sub

	''' <summary>
	''' buffer must hold at least countRequested bytes. countRead reports how many were actually
	''' filled, which can be fewer than requested near the end of the data, so read only that many
	''' bytes from buffer.
	''' </summary>
	Public Function ReadAt(ByVal ulOffset As ULong, ByVal buffer As IntPtr, ByVal countRequested As UInteger, ByRef countRead As UInteger) As HResult
		Return __ReadAt(Me, ulOffset, buffer, countRequested, countRead)
	End Function

	''' <summary>
	''' Sends countToWrite bytes from buffer to position ulOffset. countWritten reports how many the
	''' native side accepted, and it can be fewer than requested.
	''' </summary>
	Public Function WriteAt(ByVal ulOffset As ULong, ByVal buffer As IntPtr, ByVal countToWrite As Integer, ByRef countWritten As Integer) As HResult
		Return __WriteAt(Me, ulOffset, buffer, countToWrite, countWritten)
	End Function

	Public Function Flush() As HResult
		Return __Flush(Me)
	End Function

	''' <summary>
	''' size is the new total length in bytes, so a smaller value truncates the data and a larger
	''' one extends it.
	''' </summary>
	Public Function SetSize(ByVal size As ULong) As HResult
		Return __SetSize(Me, size)
	End Function

	''' <summary>
	''' A region locked here is released by calling UnlockRegion with the same libOffset, cb and
	''' dwLockType.
	''' </summary>
	Public Function LockRegion(ByVal libOffset As ULong, ByVal cb As ULong, ByVal dwLockType As StatStg.LockTypes) As HResult
		Return __LockRegion(Me, libOffset, cb, dwLockType)
	End Function

	Public Function UnlockRegion(ByVal libOffset As ULong, ByVal cb As ULong, ByVal dwLockType As StatStg.LockTypes) As HResult
		Return __UnlockRegion(Me, libOffset, cb, dwLockType)
	End Function

	''' <summary>
	''' pstatstg is filled through MapiMarshaller for StatStg. grfStatFlag tells the native side
	''' which optional fields to fill, such as the element name.
	''' </summary>
	Public Function Stat(ByRef pstatstg As StatStg, ByVal grfStatFlag As StatStg.Flags) As HResult
		Return __Stat(Me, pstatstg, grfStatFlag)
	End Function

	''' <summary>
	''' Delegates are bound in the ILockBytes slot order, from ReadAt through Stat, after the base
	''' slots, so this sequence must not be rearranged.
	''' </summary>
	Protected Overrides Sub SetDelegates()
		MyBase.SetDelegates()
		__ReadAt = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ReadAt)), D_ReadAt)
		__WriteAt = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_WriteAt)), D_WriteAt)
		__Flush = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Flush)), D_Flush)
		__SetSize = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetSize)), D_SetSize)
		__LockRegion = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_LockRegion)), D_LockRegion)
		__UnlockRegion = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_UnlockRegion)), D_UnlockRegion)
		__Stat = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Stat)), D_Stat)
	End Sub
End Class
End Namespace

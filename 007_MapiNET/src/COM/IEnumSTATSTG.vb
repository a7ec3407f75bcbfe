' Wraps a native IEnumSTATSTG enumerator so managed code can walk storage element records.
' SetDelegates binds four private delegates to the native method slots, and each public method
' calls one of them with Me passed through MapiMarshaller as the this argument. Next does extra
' work: it lends the native side a temporary buffer, then copies the returned records into a
' managed StatStg array.
Imports System.Runtime.InteropServices
Imports Mapi.NET.COM
Imports Mapi.NET.Utils
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Structs

Namespace COM
Public Class IEnumSTATSTG
	Inherits IUnknown

	''' <summary>
	''' Each delegate matches one native method, with the wrapper itself as the leading this
	''' parameter so MapiMarshaller can hand the native side the interface pointer.
	''' </summary>
	Private Delegate Function D_Clone(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IEnumSTATSTG, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByRef retEnum As IEnumSTATSTG) As HResult
	Private Delegate Function D_Next(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IEnumSTATSTG, ByVal countRequested As UInteger, ByVal Stats As IntPtr, ByRef countReceived As UInteger) As HResult
	Private Delegate Function D_Reset(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IEnumSTATSTG) As HResult
	Private Delegate Function D_Skip(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IEnumSTATSTG, ByVal skipCount As UInteger) As HResult

	Private __Next As D_Next

	Private __Skip As D_Skip

	Private __Reset As D_Reset

	Private __Clone As D_Clone

	Public Sub New(ByVal prop As IntPtr)
		MyBase.New(prop, MapiGuids.Guids.IID_IEnumSTATSTG)
	End Sub

	Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
		MyBase.New(Unk, iid)
	End Sub

	Public Sub New(ByVal Unk As IUnknown)
		MyBase.New(Unk, MapiGuids.Guids.IID_IEnumSTATSTG)
	End Sub

	''' <summary>
	''' The base binds its own slots first, then the four delegates are bound in the interface's
	''' slot order (Next, Skip, Reset, Clone), one NextMethodPtr call each; reordering these lines
	''' would attach delegates to the wrong native methods.
	''' </summary>
	Protected Overrides Sub SetDelegates()
		MyBase.SetDelegates()
		__Next = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Next)), D_Next)
		__Skip = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Skip)), D_Skip)
		__Reset = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Reset)), D_Reset)
		__Clone = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Clone)), D_Clone)
	End Sub

	Public Function [Next](ByVal countRequested As UInteger, ByRef stats As StatStg()) As HResult
		' Room for countRequested records laid end to end, StatStg.SizeOf bytes each; the buffer
		' is freed below whether or not the call succeeds.
		Dim ptr As IntPtr = Marshal.AllocCoTaskMem(CInt(countRequested) * StatStg.SizeOf)
		Dim num As UInteger
		Dim result As HResult = __Next(Me, countRequested, ptr, num)
		' stats is left untouched when the call fails, so callers must check
		' the result before reading it.
		If result.Success AndAlso ptr <> IntPtr.Zero Then
			Dim list As New List(Of StatStg)()
			' num, not countRequested, bounds the loop because the enumerator may return fewer
			' records than asked: asking for 10 when 3 remain gives num = 3, read from offsets 0,
			' SizeOf and 2 * SizeOf.
			For i As Long = 0 To CLng(num) - 1L
				list.Add(New StatStg(ptr + CInt(i * StatStg.SizeOf)))
			Next
			stats = list.ToArray()
		End If
		Marshal.FreeCoTaskMem(ptr)
		Return result
	End Function

	Public Function Skip(ByVal skipCount As UInteger) As HResult
		Return __Skip(Me, skipCount)
	End Function

	Public Function Reset() As HResult
		Return __Reset(Me)
	End Function

	''' <summary>
	''' retEnum receives the new enumerator through MapiMarshaller.
	''' </summary>
	Public Function Clone(ByRef retEnum As IEnumSTATSTG) As HResult
		Return __Clone(Me, retEnum)
	End Function
End Class
End Namespace

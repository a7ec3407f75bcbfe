' Wraps a native favorites COM interface: SetDelegates turns the v-table slots that follow the
' inherited IUnknown ones into typed delegates, and GETLASTERROR calls through them, passing this
' object first, where MapiMarshaller converts it. The interface's single last-error slot is bound
' twice, once for each string form of the MapiError result. The high bit of ulFlags picks which
' binding a call uses.
Imports System.Runtime.InteropServices
Imports Mapi.NET.COM
Imports Mapi.NET.EIDs
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Namespace COM
Public Class IExchangeFavorites
	Inherits IUnknown

#Region "v-table"
	''' <summary>
	''' Each signature takes the wrapper first, in the place of the native this argument, so calls
	''' pass Me.
	''' </summary>
	Private Delegate Function D_AddFavorites(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.EIDs.LPEntryIDList]")> ByVal EntryIDs As LPEntryIDList) As Structs.HResult
	''' <summary>
	''' The ANSI and Unicode signatures differ only in the MarshalCookie given to the custom
	''' marshaller for the MapiError result.
	''' </summary>
	Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, ByVal hResult As Structs.HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="ANSI")> ByRef er As MapiError) As Structs.HResult
	Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, ByVal hResult As Structs.HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="UNI")> ByRef er As MapiError) As Structs.HResult
	Private Delegate Function D_RemoveFavorites(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.EIDs.LPEntryIDList]")> ByVal EntryIDs As LPEntryIDList) As Structs.HResult

	Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI
	Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
	' Metody IExchangeFavorites
	Private __AddFavorites As D_AddFavorites
	Private __RemoveFavorites As D_RemoveFavorites

	Protected Overrides Sub SetDelegates()
		' This runs before any NextMethodPtr call here, so this class's slots are read after the
		' inherited ones; reordering the calls below would attach delegates to the wrong native
		' methods.
		MyBase.SetDelegates()
		Dim ptr As IntPtr
		ptr = NextMethodPtr()
		__GETLASTERROR_UNI = DirectCast(Marshal.GetDelegateForFunctionPointer(ptr, GetType(D_GETLASTERROR_UNI)), D_GETLASTERROR_UNI)
		__GETLASTERROR_ANSI = DirectCast(Marshal.GetDelegateForFunctionPointer(ptr, GetType(D_GETLASTERROR_ANSI)), D_GETLASTERROR_ANSI)
		__AddFavorites = DirectCast(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_AddFavorites)), D_AddFavorites)
		__RemoveFavorites = DirectCast(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_RemoveFavorites)), D_RemoveFavorites)
	End Sub
#End Region

	''' <summary>
	''' The protected constructors take a caller-chosen IID for derived wrappers; the public ones
	''' fix it to IID_IExchangeFavorites.
	''' </summary>
	Protected Sub New(ByVal prop As IntPtr, ByVal IID As Guid)
		MyBase.New(prop, IID)
	End Sub

	Public Sub New(ByVal prop As IntPtr)
		MyBase.New(prop, Mapi.NET.MapiGuids.Guids.IID_IExchangeFavorites)
	End Sub

	Protected Sub New(Unk As IUnknown, iid As Guid)
		MyBase.New(Unk, iid)
	End Sub

	Public Sub New(Unk As IUnknown)
		MyBase.New(Unk, MapiGuids.Guids.IID_IExchangeFavorites)
	End Sub

	Public Function GETLASTERROR(hResult As Structs.HResult, ulFlags As Integer, ByRef er As MapiError) As Structs.HResult
		' With the high bit set the Unicode binding runs; any other value, including 0, uses the
		' ANSI one. ulFlags is passed on unchanged in both cases.
		If (ulFlags And &H80000000&) = &H80000000& Then
			Return __GETLASTERROR_UNI(Me, hResult, ulFlags, er)
		Else
			Return __GETLASTERROR_ANSI(Me, hResult, ulFlags, er)
		End If
	End Function

End Class
End Namespace

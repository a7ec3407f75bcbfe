' Wraps a native IProviderAdmin interface, which lists, adds, removes and opens the configuration
' sections of service providers through its method slots. SetDelegates binds one delegate per
' slot, except that the GetLastError slot gets two delegates that differ only in how the returned
' MapiError is marshalled. GETLASTERROR picks between them from the caller's flags. The methods
' that take an id convert the Nullable Guid argument to MarshalledGuid before the native call, and
' CreateProvider converts the returned id back into the caller's variable.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Flags
Imports Mapi.NET.Utils
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers

Namespace COM
Public Class IProviderAdmin
	Inherits IUnknown

	''' <summary>
	''' The ANSI and UNI GetLastError delegates share one signature. They differ only in the
	''' MarshalCookie given to MapiMarshaller for er, which selects how the error text is read.
	''' </summary>
	Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, ByVal hResult As HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="ANSI")> ByRef er As MapiError) As HResult
	Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, ByVal hResult As HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="UNI")> ByRef er As MapiError) As HResult
	Private Delegate Function D_GetProviderTable(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, ByVal Flags As GetProviderTableFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult
	''' <summary>
	''' The property count is passed separately from the array, and the new provider's id comes back
	''' through UID.
	''' </summary>
	Private Delegate Function D_CreateProvider(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal ProviderName As String, ByVal PropCount As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.PropValue[]]")> ByVal Props As PropValue(), ByVal ParentWindowHandle As IntPtr, ByVal Flags As CreateProviderFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByRef UID As MarshalledGuid) As HResult
	Private Delegate Function D_DeleteProvider(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal UID As MarshalledGuid) As HResult
	Private Delegate Function D_OpenProfileSection(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal UID As MarshalledGuid, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal [Interface] As MarshalledGuid, ByVal Flags As OpenProfileSectionFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IProfSect]")> ByRef section As IProfSect) As HResult

	Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI

	Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI

	Private __GetProviderTable As D_GetProviderTable

	Private __CreateProvider As D_CreateProvider

	Private __DeleteProvider As D_DeleteProvider

	Private __OpenProfileSection As D_OpenProfileSection

	Protected Overrides Sub SetDelegates()
		MyBase.SetDelegates()
		' One slot pointer serves both GetLastError delegates, so NextMethodPtr is called once for
		' them. A second call here would shift GetProviderTable and every later delegate one slot
		' along.
		Dim functionPointer As IntPtr = NextMethodPtr()
		__GETLASTERROR_UNI = CType(Marshal.GetDelegateForFunctionPointer(functionPointer, GetType(D_GETLASTERROR_UNI)), D_GETLASTERROR_UNI)
		__GETLASTERROR_ANSI = CType(Marshal.GetDelegateForFunctionPointer(functionPointer, GetType(D_GETLASTERROR_ANSI)), D_GETLASTERROR_ANSI)
		__GetProviderTable = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetProviderTable)), D_GetProviderTable)
		__CreateProvider = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateProvider)), D_CreateProvider)
		__DeleteProvider = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteProvider)), D_DeleteProvider)
		__OpenProfileSection = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenProfileSection)), D_OpenProfileSection)
	End Sub

	''' <summary>
	''' The Protected overloads let a derived interface pass its own id, while the Public ones use
	''' IID_IProviderAdmin.
	''' </summary>
	Protected Sub New(ByVal prop As IntPtr, ByVal iid As Guid)
		MyBase.New(prop, iid)
	End Sub

	Public Sub New(ByVal prop As IntPtr)
		MyBase.New(prop, MapiGuids.Guids.IID_IProviderAdmin)
	End Sub

	Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
		MyBase.New(Unk, iid)
	End Sub

	Public Sub New(ByVal Unk As IUnknown)
		MyBase.New(Unk, MapiGuids.Guids.IID_IProviderAdmin)
	End Sub

	''' <summary>
	''' Same as the public IUnknown constructor: it wraps unk under IID_IProviderAdmin.
	''' </summary>
	Public Shared Function ConvertFrom(ByVal unk As IUnknown) As IProviderAdmin
		Return New IProviderAdmin(unk)
	End Function

	Public Function GETLASTERROR(ByVal hResult As HResult, ByVal ulFlags As Integer, ByRef er As MapiError) As HResult
		' Only the top bit decides the delegate. ulFlags = &H80000000 is the Integer -2147483648,
		' which is sign-extended to &HFFFFFFFF80000000; And with 2147483648 then gives 2147483648,
		' so the Unicode delegate is used. ulFlags = 0 gives 0 and takes the ANSI delegate.
		If (ulFlags And 2147483648L) = 2147483648L Then
			Return __GETLASTERROR_UNI(Me, hResult, ulFlags, er)
		End If
		Return __GETLASTERROR_ANSI(Me, hResult, ulFlags, er)
	End Function

	Public Function GetProviderTable(ByVal Flags As GetProviderTableFlags, ByRef Table As IMAPITable) As HResult
		Return __GetProviderTable(Me, Flags, Table)
	End Function

	Public Function CreateProvider(ByVal ProviderName As String, ByVal Props As PropValue(), ByVal ParentWindowHandle As IntPtr, ByVal Flags As CreateProviderFlags, ByRef UID As Guid?) As HResult
		' UID must hold a value, because UID.Value throws InvalidOperationException when it is
		' empty, before any native call. Props must not be Nothing either, since Props.Count()
		' supplies the count.
		Dim uidValue As MarshalledGuid = CType(UID.Value, MarshalledGuid)
		Dim result As HResult = __CreateProvider(Me, ProviderName, Props.Count(), Props, ParentWindowHandle, Flags, uidValue)
		' UID is overwritten from uidValue whatever result is, so check result before relying on
		' the returned id.
		UID = New Guid?(CType(uidValue, Guid))
		Return result
	End Function

	Public Function DeleteProvider(ByVal UID As Guid?) As HResult
		' UID must hold a value; an empty UID throws before the native call.
		Return __DeleteProvider(Me, CType(UID.Value, MarshalledGuid))
	End Function

	Public Function OpenProfileSection(ByVal UID As Guid?, ByVal [Interface] As Guid?, ByVal Flags As OpenProfileSectionFlags, ByRef ProfSect As IProfSect) As HResult
		' A missing interface id is sent as MarshalledGuid.Null rather than rejected, but UID must
		' still hold a value.
		If Not [Interface].HasValue Then
			Return __OpenProfileSection(Me, CType(UID.Value, MarshalledGuid), CType(MarshalledGuid.Null, MarshalledGuid), Flags, ProfSect)
		End If
		Return __OpenProfileSection(Me, CType(UID.Value, MarshalledGuid), CType([Interface].Value, MarshalledGuid), Flags, ProfSect)
	End Function
End Class
End Namespace

' Wraps a native MAPI profile-administration interface: each native method is bound to a private
' delegate, and each public method forwards its arguments with the wrapper itself as the this
' pointer. SetDelegates binds the pointers in the order of the native methods listed above, after
' the base class binds its own. GetLastError's pointer is bound twice, once per string encoding,
' and GETLASTERROR picks between the two from its flags. Native flag parameters named ZeroFlags
' are not exposed and are passed as 0. AdminServices returns a message-service admin wrapper, and
' an overload rewraps it as IMsgServiceAdmin2.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM
    Public Class IProfAdmin
        Inherits IUnknown

        'STDMETHOD(GetProfileTable) PURE;
        'STDMETHOD(CreateProfile) PURE;
        'STDMETHOD(DeleteProfile) PURE;
        'STDMETHOD(ChangeProfilePassword) PURE;
        'STDMETHOD(CopyProfile) PURE;
        'STDMETHOD(RenameProfile) PURE;
        'STDMETHOD(SetDefaultProfile) PURE;
        'STDMETHOD(AdminServices) PURE;

#Region "Delegates"
        ''' <summary>
        ''' The two GetLastError delegates share one signature and differ only in the marshal cookie
        ''' passed to MapiMarshaller. The cookie selects whether the returned error is read as
        ''' Unicode or ANSI.
        ''' </summary>
        Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, hResult As HResult, ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Wrappers.MapiError)), MarshalCookie:="UNI")> ByRef er As Wrappers.MapiError) As HResult
        Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, hResult As HResult, ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Wrappers.MapiError)), MarshalCookie:="ANSI")> ByRef er As Wrappers.MapiError) As HResult
        ''' <summary>
        ''' Every delegate takes the wrapper as its first argument, which MapiMarshaller turns into
        ''' the native interface pointer. ByRef interface outputs come back as managed wrappers from
        ''' the same marshaller.
        ''' </summary>
        Private Delegate Function D_GetProfileTable(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ZeroFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMAPITable)))> ByRef Table As IMAPITable) As HResult
        Private Delegate Function D_CreateProfile(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> Password As String, ParentWindowHandle As IntPtr, Flags As Flags.CreateProfileFlags) As HResult
        Private Delegate Function D_DeleteProfile(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ProfileName As String, ZeroFlags As Integer) As HResult
        Private Delegate Function D_ChangeProfilePassword(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> OldPassword As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> NewPassword As String, Flags As Flags.ChangeProfilePasswordFlags) As HResult
        Private Delegate Function D_CopyProfile(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> OldProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> OldPassword As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> NewProfileName As String, ParentWindowHandle As IntPtr, Flags As Flags.CopyProfileFlags) As HResult
        Private Delegate Function D_RenameProfile(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> OldProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> OldPassword As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> NewProfileName As String, ParentWindowHandle As IntPtr, ZeroFlags As Integer) As HResult
        Private Delegate Function D_SetDefaultProfile(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ProfileName As String, Flags As Flags.SetDefaultProfileFlags) As HResult
        Private Delegate Function D_AdminServices(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> Password As String, ParentWindowHandle As IntPtr, Flags As Flags.AdminServicesFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMsgServiceAdmin)))> ByRef admin As IMsgServiceAdmin) As HResult

        ''' <summary>
        ''' These are filled by SetDelegates, with one field per native method except GetLastError,
        ''' which has two fields that point at the same function.
        ''' </summary>
        Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI
        Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
        Private __GetProfileTable As D_GetProfileTable
        Private __CreateProfile As D_CreateProfile
        Private __DeleteProfile As D_DeleteProfile
        Private __ChangeProfilePassword As D_ChangeProfilePassword
        Private __CopyProfile As D_CopyProfile
        Private __RenameProfile As D_RenameProfile
        Private __SetDefaultProfile As D_SetDefaultProfile
        Private __AdminServices As D_AdminServices

        Protected Overrides Sub SetDelegates()
            MyBase.SetDelegates()
            ' A single pointer is read and bound to both GetLastError delegates, so that method
            ' consumes only one NextMethodPtr call. Reading it twice would shift every later
            ' delegate onto the wrong native method.
            Dim del As IntPtr = NextMethodPtr()
            __GETLASTERROR_UNI = Marshal.GetDelegateForFunctionPointer(del, GetType(D_GETLASTERROR_UNI))
            __GETLASTERROR_ANSI = Marshal.GetDelegateForFunctionPointer(del, GetType(D_GETLASTERROR_ANSI))
            ' From here on, each NextMethodPtr call supplies the pointer for the next method in
            ' the native order, from GetProfileTable through AdminServices. Reordering these lines
            ' would mismatch delegates and functions.
            __GetProfileTable = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_GetProfileTable))
            __CreateProfile = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_CreateProfile))
            __DeleteProfile = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_DeleteProfile))
            __ChangeProfilePassword = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_ChangeProfilePassword))
            __CopyProfile = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_CopyProfile))
            __RenameProfile = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_RenameProfile))
            __SetDefaultProfile = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_SetDefaultProfile))
            __AdminServices = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_AdminServices))
        End Sub

#End Region

#Region " Constructors "

        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Protected Sub New(prop As IntPtr, IID As Guid)
            MyBase.New(prop, IID)
        End Sub

        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Public Sub New(prop As IntPtr)
            MyBase.New(prop, MapiGuids.Guids.IID_IProfAdmin)
        End Sub

        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Protected Sub New(Unk As IUnknown, iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Public Sub New(Unk As IUnknown)
            MyBase.New(Unk, MapiGuids.Guids.IID_IProfAdmin)
        End Sub

        ''' <summary>
        ''' Builds a new wrapper around unk with IID_IProfAdmin through the public constructor.
        ''' </summary>
        Public Shared Function ConvertFrom(unk As IUnknown) As IProfAdmin
            Return New IProfAdmin(unk)
        End Function

#End Region

#Region "Implementation"

        Public Function GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As Wrappers.MapiError) As HResult
            ' The Unicode flag is the high bit 0x80000000. In VB, &H80000000 is the negative
            ' Integer with only that bit set, so the mask ignores all other flag bits. For
            ' example, ulFlags = &H80000001 selects the Unicode delegate, and ulFlags = 1 selects
            ' the ANSI one.
            If (ulFlags And &H80000000) = &H80000000 Then
                Return __GETLASTERROR_UNI(Me, hResult, ulFlags, er)
            Else
                Return __GETLASTERROR_ANSI(Me, hResult, ulFlags, er)
            End If
        End Function

        Public Function GetProfileTable(ByRef Table As IMAPITable) As HResult
            ' The native flags argument is fixed at 0, so callers cannot supply any. DeleteProfile
            ' and RenameProfile do the same.
            Return __GetProfileTable(Me, 0, Table)
        End Function

        Public Function CreateProfile(ProfileName As String, Password As String, ParentWindowHandle As IntPtr, Flags As Flags.CreateProfileFlags) As HResult
            Return __CreateProfile(Me, ProfileName, Password, ParentWindowHandle, Flags)
        End Function

        Public Function DeleteProfile(ProfileName As String) As HResult
            Return __DeleteProfile(Me, ProfileName, 0)
        End Function

        Public Function ChangeProfilePassword(ProfileName As String, OldPassword As String, NewPassword As String, Flags As Flags.ChangeProfilePasswordFlags) As HResult
            Return __ChangeProfilePassword(Me, ProfileName, OldPassword, NewPassword, Flags)
        End Function

        Public Function CopyProfile(OldProfileName As String, OldPassword As String, NewProfileName As String, ParentWindowHandle As IntPtr, Flags As Flags.CopyProfileFlags) As HResult
            Return __CopyProfile(Me, OldProfileName, OldPassword, NewProfileName, ParentWindowHandle, Flags)
        End Function

        Public Function RenameProfile(OldProfileName As String, OldPassword As String, NewProfileName As String, ParentWindowHandle As IntPtr) As HResult
            Return __RenameProfile(Me, OldProfileName, OldPassword, NewProfileName, ParentWindowHandle, 0)
        End Function

        Public Function SetDefaultProfile(ProfileName As String, Flags As Flags.SetDefaultProfileFlags) As HResult
            Return __SetDefaultProfile(Me, ProfileName, Flags)
        End Function

        ''' <summary>
        ''' Admin receives whatever wrapper MapiMarshaller builds from the native output pointer.
        ''' </summary>
        Public Function AdminServices(ProfileName As String, Password As String, ParentWindowHandle As IntPtr, Flags As Flags.AdminServicesFlags, ByRef Admin As IMsgServiceAdmin) As HResult
            Return __AdminServices(Me, ProfileName, Password, ParentWindowHandle, Flags, Admin)
        End Function

        ''' <summary>
        ''' This overload serves callers that want the extended interface. The native call still
        ''' fills a plain IMsgServiceAdmin, which is then handed to IMsgServiceAdmin2.ConvertFrom.
        ''' </summary>
        Public Function AdminServices(ProfileName As String, Password As String, ParentWindowHandle As IntPtr, Flags As Flags.AdminServicesFlags, ByRef Admin As IMsgServiceAdmin2) As HResult
            Dim ad1 As IMsgServiceAdmin = Nothing
            Dim r As HResult = __AdminServices(Me, ProfileName, Password, ParentWindowHandle, Flags, ad1)
            ' The conversion runs whatever r holds, and r is returned unchanged for the caller to
            ' check.
            Admin = IMsgServiceAdmin2.ConvertFrom(ad1)
            Return r
        End Function

#End Region

    End Class
End Namespace

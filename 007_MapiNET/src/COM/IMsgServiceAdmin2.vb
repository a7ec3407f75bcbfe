' Wraps a native message-service admin interface that extends IMsgServiceAdmin with one extra
' method, CreateMsgServiceEx. SetDelegates first lets the base class bind its own methods, then
' binds the next function pointer to the extended delegate, so the extra method's pointer is read
' after all inherited ones. CreateMsgServiceEx calls through that delegate and receives the new
' service's identifier as a 16-byte inline buffer. It turns that buffer into a Guid only when the
' call succeeds.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM
    Public Class IMsgServiceAdmin2
        Inherits IMsgServiceAdmin


        'STDMETHOD(GetLastError) PURE;
        'STDMETHOD(CreateMsgService) PURE;
        Private Delegate Function D_CreateMsgServiceEx(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> ServiceName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> DisplayName As String, ParentWindowHandle As IntPtr, Flags As CreateMsgServiceFlags, ByRef uid As ByvalGuid) As HResult

        Private __CreateMsgServiceEx As D_CreateMsgServiceEx

        Protected Overrides Sub SetDelegates()
            MyBase.SetDelegates()
            ' The base call has to come first because it reads the inherited method pointers. Only
            ' after that does NextMethodPtr yield the pointer bound here.
            __CreateMsgServiceEx = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_CreateMsgServiceEx))

        End Sub

#Region " Constructors "


        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Public Sub New(prop As IntPtr)
            MyBase.New(prop, MapiGuids.Guids.IID_IMsgServiceAdmin2)
        End Sub

        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Protected Sub New(Unk As IUnknown, iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        '''<summary>WRAP ONLY - DO NOT USE TO CREATE NEW</summary>
        Public Sub New(Unk As IUnknown)
            MyBase.New(Unk, MapiGuids.Guids.IID_IMsgServiceAdmin2)
        End Sub

        ''' <summary>
        ''' Shadows hides the base ConvertFrom, so callers of this type get the extended wrapper,
        ''' built with IID_IMsgServiceAdmin2.
        ''' </summary>
        Public Shared Shadows Function ConvertFrom(unk As IUnknown) As IMsgServiceAdmin2
            Return New IMsgServiceAdmin2(unk)
        End Function

#End Region

#Region "Implementation"

        ''' <summary>
        ''' A sequential structure holding a fixed 16-byte array lets native code write the
        ''' identifier straight into the argument. The 16 bytes match what New Guid(byte())
        ''' requires.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure ByvalGuid
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
            Public bytes() As Byte
        End Structure

        Public Function CreateMsgServiceEx(ServiceName As String, DisplayName As String, ParentWindowHandle As IntPtr, Flags As CreateMsgServiceFlags, ByRef UID As Guid) As HResult
            Dim g2 As New ByvalGuid
            Dim r As HResult = __CreateMsgServiceEx(Me, ServiceName, DisplayName, ParentWindowHandle, Flags, g2)
            ' On failure UID keeps whatever value the caller passed in. On success the 16 filled
            ' bytes become the Guid.
            If r.Success Then UID = New Guid(g2.bytes)
            Return r
        End Function

#End Region

    End Class
End Namespace

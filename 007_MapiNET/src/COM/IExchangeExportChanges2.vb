' Binds managed delegates to the native methods of an Exchange export-changes interface and its
' two extended forms, with one class per interface level. Each class's SetDelegates first runs its
' base version and then reads the following function pointers in order. As a result,
' IExchangeExportChanges3 holds every delegate of the two classes above it plus its own. Public
' constructors pass the class's own interface GUID to the base, and the protected ones let a
' derived class supply its GUID instead. Each delegate takes the wrapper itself as its first
' argument, which the custom marshaller hands to the native side.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Utils

Namespace COM
    Public Class IExchangeExportChanges
        Inherits IUnknown
        ''' <summary>
        ''' Both error delegates are bound to the same native slot. Their signatures differ, and the
        ''' marshal cookie decides whether the returned error is read as ANSI or Unicode.
        ''' </summary>
        Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI
        Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
        ''' <summary>
        ''' These are public so callers can invoke Config, Synchronize and UpdateState directly.
        ''' Each stays null until SetDelegates has assigned it.
        ''' </summary>
        Public __config As D_Config
        Public __synchronize As D_Synchronize
        Public __updateState As D_UpdateState

        ''' <summary>
        ''' Forwards a caller-chosen IID so a derived interface class can reuse this setup under its
        ''' own GUID.
        ''' </summary>
        Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        ''' <summary>
        ''' Wraps an existing wrapper object under IID_IExchangeExportChanges.
        ''' </summary>
        Public Sub New(ByVal Unk As IUnknown)
            MyBase.New(Unk, Mapi.NET.MapiGuids.Guids.IID_IExchangeExportChanges)
        End Sub

        Protected Sub New(ByVal prop As IntPtr, ByVal iid As Guid)
            MyBase.New(prop, iid)
        End Sub

        ''' <summary>
        ''' Wraps a raw native interface pointer under IID_IExchangeExportChanges.
        ''' </summary>
        Public Sub New(ByVal prop As IntPtr)
            MyBase.New(prop, Mapi.NET.MapiGuids.Guids.IID_IExchangeExportChanges)
        End Sub

        Protected Overrides Sub SetDelegates()
            ' The base class binds its own slots first. Skipping this call would shift every
            ' pointer read below onto the wrong native method.
            MyBase.SetDelegates()
            ' The pointer is read once into p because both error delegates must share it. A second
            ' NextMethodPtr call would move on to the following slot.
            Dim p = Me.NextMethodPtr
            __GETLASTERROR_UNI = Marshal.GetDelegateForFunctionPointer(p, GetType(D_GETLASTERROR_UNI))
            __GETLASTERROR_ANSI = Marshal.GetDelegateForFunctionPointer(p, GetType(D_GETLASTERROR_ANSI))
            ' Config, Synchronize and UpdateState take the next three slots in this order, which
            ' must match the native method order.
            __config = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Config))
            __synchronize = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Synchronize))
            __updateState = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_UpdateState))
        End Sub


        ''' <summary>
        ''' Passes the stream, flags, an import-changes wrapper, a restriction, the include and
        ''' exclude tag arrays and a buffer size straight to the native method.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Public Delegate Function D_Config(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal stream As IStream, ByVal flags As UInt32, ByVal unk As Mapi.NET.Wrappers.ImportContentsChanges, ByVal restriction As LPSRestriction, ByVal includeProps As LPSPropTagArray, ByVal excludeProps As LPSPropTagArray, ByVal bufferSize As UInt32) As HResult

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal hr As HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="ANSI")> ByRef er As Mapi.NET.Wrappers.MapiError) As HResult

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal stream As IStream, ByVal hr As HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiError]", MarshalCookie:="UNI")> ByRef er As Mapi.NET.Wrappers.MapiError) As HResult

        ''' <summary>
        ''' steps and progress are ByRef, so the native call writes its counters back into the
        ''' caller's variables.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Public Delegate Function D_Synchronize(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByRef steps As UInt32, ByRef progress As UInt32) As HResult

        ''' <summary>
        ''' The stream goes through the IStream form of the custom marshaller, unlike the stream in
        ''' Config, which uses the IUnknown form.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Public Delegate Function D_UpdateState(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStream]")> ByVal stream As IStream) As HResult

    End Class

    Public Class IExchangeExportChanges2
        Inherits IExchangeExportChanges

        ''' <summary>
        ''' Bound to the slot directly after UpdateState.
        ''' </summary>
        Private __configForConversionStream As D_ConfigForConversionStream

        Sub New(ByVal prop As IntPtr)
            MyBase.New(prop, Mapi.NET.MapiGuids.Guids.IID_IExchangeExportChanges2)
        End Sub

        Public Sub New(ByVal Unk As IUnknown)
            MyBase.New(Unk, Mapi.NET.MapiGuids.Guids.IID_IExchangeExportChanges2)
        End Sub

        Protected Sub New(ByVal prop As IntPtr, ByVal iid As Guid)
            MyBase.New(prop, iid)
        End Sub

        Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        Protected Overrides Sub SetDelegates()
            ' Every IExchangeExportChanges slot is bound first, so the single NextMethodPtr call
            ' here reads the slot that follows UpdateState.
            MyBase.SetDelegates()
            __configForConversionStream = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ConfigForConversionStream))
        End Sub


        ''' <summary>
        ''' Takes a count and a pointer to that many property values, alongside the stream, flags,
        ''' import object, restriction and buffer size.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_ConfigForConversionStream(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal stream As IStream, ByVal flags As UInt32, ByVal import As IUnknown, ByVal restriction As LPSRestriction, ByVal conversionCount As UInt32, ByVal conversionProps As LPSpropValue, ByVal bufSize As UInt32) As HResult
    End Class

    Public Class IExchangeExportChanges3
        Inherits IExchangeExportChanges2

        Public __configForSelectiveSync As D_ConfigForSelectiveSync

        Sub New(ByVal prop As IntPtr)
            MyBase.New(prop, Mapi.NET.MapiGuids.Guids.IID_IExchangeExportChanges3)
        End Sub

        Public Sub New(ByVal Unk As IUnknown)
            MyBase.New(Unk, Mapi.NET.MapiGuids.Guids.IID_IExchangeExportChanges3)
        End Sub

        Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        Protected Overrides Sub SetDelegates()
            MyBase.SetDelegates()
            ' Runs after both base levels, so this delegate takes the slot after
            ' ConfigForConversionStream.
            __configForSelectiveSync = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ConfigForSelectiveSync))
        End Sub

        ''' <summary>
        ''' messages is a raw IntPtr with no marshalling, so the caller must build whatever it
        ''' points to and keep it alive for the duration of the call.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Delegate Function D_ConfigForSelectiveSync(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal stream As IStream, ByVal flags As UInt32, ByVal import As Mapi.NET.Wrappers.ImportContentsChanges, ByVal messages As IntPtr, ByVal restriction As LPSRestriction, ByVal includeProps As LPSPropTagArray, ByVal excludeProps As LPSPropTagArray, ByVal bufSize As UInt32) As HResult

    End Class

End Namespace

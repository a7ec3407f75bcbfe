Imports System.Runtime.InteropServices

Namespace COM
''' <summary>Marker for the wrapper of a native interface pointer.</summary>
Public Interface _IUnknown
End Interface

''' <summary>Progress callback handed to native code for long folder operations.</summary>
<ComImport, Guid("0002031F-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IMAPIProgress
    <PreserveSig> Function Progress(value As Integer, count As Integer, total As Integer) As Integer
    <PreserveSig> Function GetFlags(ByRef flags As Integer) As Integer
    <PreserveSig> Function GetMax(ByRef max As Integer) As Integer
    <PreserveSig> Function GetMin(ByRef min As Integer) As Integer
    <PreserveSig> Function SetLimits(ByRef min As Integer, ByRef max As Integer, ByRef flags As Integer) As Integer
End Interface

''' <summary>Notification callback handed to native Advise calls.</summary>
<ComImport, Guid("00020302-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IMAPIAdviseSink
    <PreserveSig> Function OnNotify(NotificationCount As Integer, Notifications As IntPtr) As Structs.HResult
End Interface
End Namespace

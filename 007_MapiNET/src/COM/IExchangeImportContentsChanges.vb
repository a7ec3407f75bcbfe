' Declares a COM interop view of an unmanaged interface that takes message-level changes for a
' folder: property changes, deletions, per-user read-state changes and moves. It also has a
' configuration call and a state update, both given an IStream. Every method carries PreserveSig,
' so failures come back as HResult values and are not thrown as exceptions, and callers must check
' each result. Some parameters go through MapiMarshaller in place of default COM marshaling, while
' others are raw pointers or the library's own list types.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.Sub_Structures
Imports Mapi.NET.Utils

Namespace COM
''' <summary>
''' The Guid must equal the unmanaged interface ID, and the method order below must match the
''' unmanaged vtable order, because ComImport calls by slot, so reordering or inserting members
''' calls the wrong function.
''' </summary>
<ComImportAttribute()>
<ComVisibleAttribute(False)>
<Guid("F75ABFA0-D0E0-11CD-80FC-00AA004BBA0B")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IExchangeImportContentsChanges
    ''' <summary>
    ''' The error details come back through MapiMarshaller with the "ANSI" cookie, not through
    ''' default marshaling.
    ''' </summary>
    <PreserveSig()>
    Function GetLastError(hResult As HResult, ulFlags As Int32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Wrappers.MapiError)), MarshalCookie:="ANSI")> ByRef er As Wrappers.MapiError) As HResult
    ''' <summary>
    ''' Here the stream uses default COM interface marshaling, unlike UpdateState below, which
    ''' routes its stream through MapiMarshaller.
    ''' </summary>
    <PreserveSig()>
    Function Config(stream As IStream, flagZeroUnused As UInteger) As HResult
    <PreserveSig()>
    Function UpdateState(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IStream)))> stream As IStream) As HResult
    ''' <summary>
    ''' The changes pointer is passed through untouched, so the caller must supply propCount entries
    ''' in the layout the unmanaged side expects; the resulting message comes back by reference via
    ''' MapiMarshaller.
    ''' </summary>
    <PreserveSig()>
    Function ImportMessageChange(propCount As UInteger, changes As IntPtr, flags As Flags.ICS_Flags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMessage)))> ByRef message As IMessage) As HResult
    <PreserveSig()>
    Function ImportMessageDeletion(flags As Enums.ICS_DeletionFlags, srcEntries As LPEidList) As HResult
    <PreserveSig()>
    Function ImportPerUserReadStateChange(count As UInt32, readState As LPReadStates) As HResult
    ''' <summary>
    ''' Each SizeParamIndex is the zero-based position of the count just before its array; for
    ''' example, srcMsgSk at position 3 is tied to srcMsgSkLen at position 2.
    ''' </summary>
    <PreserveSig()>
    Function ImportMessageMove(
    ByVal srcFolderSkLen As UInt32, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0)> ByVal srcFolderSK() As Byte,
    ByVal srcMsgSkLen As UInt32, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal srcMsgSk() As Byte,
    ByVal pclMessageLen As UInt32, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=4)> ByVal pclMessage() As Byte,
    ByVal dstMsgSkLen As UInt32, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=6)> ByVal dstMsgSk() As Byte,
    ByVal dstChangeNumLen As UInt32, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=8)> ByVal dstChangeNum() As Byte) As HResult
End Interface
End Namespace

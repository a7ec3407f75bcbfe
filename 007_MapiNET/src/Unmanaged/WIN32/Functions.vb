Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs

Namespace Unmanaged.WIN32
    ''' <summary>
    ''' The 32-bit twin of WIN64.Functions, bound by the exports' plain names. The profile code
    ''' calls MAPIAdminProfiles, lstrlenA/W and OpenIMsgOnIStg here whatever the bitness.
    ''' </summary>
    Friend Module Functions
        ''' <summary>
        ''' Returns the length of the null-terminated ANSI string at strPtr, in bytes and without
        ''' the terminator. ExactSpelling binds the export exactly as named, so no A or W suffix is
        ''' looked up.
        ''' </summary>
        <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function lstrlenA(strPtr As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' The UTF-16 counterpart of lstrlenA: it counts two-byte characters, so a caller that
        ''' copies bytes must double the result.
        ''' </summary>
        <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function lstrlenW(strPtr As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Reads one property from mapiProp. The custom marshaller turns the managed IMAPIProp
        ''' wrapper into its native interface and builds the returned PropValue from the native
        ''' property value.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Function HrGetOneProp(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPIProp]")> mapiProp As COM.IMAPIProp, propTag As Tags, <Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.PropValue]")> ByRef propValue As Wrappers.PropValue) As HResult
        End Function

        ''' <summary>
        ''' Writes one property. PropValue goes through the same marshaller, so the caller builds it
        ''' as a managed wrapper rather than as native memory.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Function HrSetOneProp(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPIProp]")> mapiProp As COM.IMAPIProp, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.PropValue]")> ByRef propValue As Wrappers.PropValue) As HResult
        End Function

        ''' <summary>
        ''' Binds the same MAPIInitialize export through EntryPoint but takes a raw pointer, so
        ''' IntPtr.Zero can be passed where no MAPIINIT_0 structure is wanted.
        ''' </summary>
        <DllImport("mapi32", EntryPoint:="MAPIInitialize", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIInitializeNull(Init As IntPtr) As HResult
        End Function

        ''' <summary>
        ''' The overload that passes a filled MAPIINIT_0 by reference. Each successful initialize is
        ''' paired with a MAPIUninitialize call.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIInitialize(ByRef Init As MAPIINIT_0) As HResult
        End Function

        ''' <summary>
        ''' The profile name and password strings go through the generic string marshaller rather
        ''' than CharSet conversion. The session comes back through the IMAPISession marshaller only
        ''' when the call succeeds.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPILogonEx(WindowPtrOrZero As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> Password As String, Flags As MapiLogonFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPISession]")> ByRef Session As COM.IMAPISession) As HResult
        End Function

        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIAdminProfiles(Flags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IProfAdmin]")> ByRef Admin As COM.IProfAdmin) As HResult
        End Function

        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Function WrapCompressedRTFStream(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiStream]")> compressed As Wrappers.MapiStream, flags As Enums.WrapCompressedRTFFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStream]")> ByRef uncompressed As COM.IStream) As HResult
        End Function

        ''' <summary>
        ''' Memory from this call is released with MAPIFreeBuffer. Blocks chained to it by
        ''' MAPIAllocateMore are released along with it.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIAllocateBuffer(size As Integer, ByRef buffer As IntPtr) As Enums.Mapi_Error
        End Function

        ''' <summary>
        ''' Links newBuffer to the parent buffer passed in, so only the parent is handed to
        ''' MAPIFreeBuffer.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIAllocateMore(size As Integer, buffer As IntPtr, ByRef newBuffer As IntPtr) As Enums.Mapi_Error
        End Function

        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIFreeBuffer(buffer As IntPtr) As Enums.Mapi_Error
        End Function

        ''' <summary>
        ''' Opens an IMessage over an IStorage. The allocator and free routines are passed as raw
        ''' function pointers, while malloc and stg go through the IUnknown marshaller.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function OpenIMsgOnIStg(msgSess As IntPtr, bufferAllocator As IntPtr, moreAllocator As IntPtr, freeBuffer As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> malloc As COM.IMalloc, mapiSupport As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> stg As COM.IStorage, callReleaser As IntPtr, callerData As Integer, flags As UInteger, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMessage]")> ByRef msg As COM.IMessage) As HResult
        End Function

        ''' <summary>
        ''' Returns the default IMalloc as a bare pointer, with no marshalling.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Function MAPIGetDefaultMalloc() As IntPtr
        End Function

        ''' <summary>
        ''' Bound to the FreeProws export under a different managed name. It frees the row set and
        ''' the property arrays of its rows in one call.
        ''' </summary>
        <DllImport("mapi32", EntryPoint:="FreeProws", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Sub FreeLPSRowSet(rows As IntPtr)
        End Sub

        ''' <summary>
        ''' Ends one MAPIInitialize.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Friend Sub MAPIUninitialize()
        End Sub

        ''' <summary>
        ''' In a VB Declare, a ByVal String is passed as an ANSI buffer whose contents the API can
        ''' overwrite, which lets GetShortName read the result back.
        ''' </summary>
        Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer

        ''' <summary>The 8.3 form of a path, or an empty string when the API fails.</summary>
        Friend Function GetShortName(sLongFileName As String) As String
            ' Pre-fills 255 spaces so the buffer has room, and Len passes that capacity as
            ' cchBuffer.
            Dim sShortPathName As String = Space(255)
            Dim lRetVal As Integer = GetShortPathName(sLongFileName, sShortPathName, Len(sShortPathName))
            ' The API returns the count of characters written, or 0 on failure. With 0, Left$
            ' gives an empty string; with 11, the first 11 characters are the short path.
            Return Left$(sShortPathName, lRetVal)
        End Function
    End Module
End Namespace

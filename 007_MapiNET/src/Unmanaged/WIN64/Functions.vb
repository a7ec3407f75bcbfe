' Declares the native entry points this library calls in kernel32, mapi32 and ole32, plus two
' managed helpers and three delegate types that mirror the MAPI memory routines. COM interface,
' string and PropValue parameters go through the generic custom marshaler MapiMarshaller, keyed by
' the target type, so callers pass managed wrappers while the native side sees pointers. MAPI
' memory is chained: MAPIAllocateBuffer makes a root block, MAPIAllocateMore links child blocks to
' it, and MAPIFreeBuffer on the root releases them all. MAPIInitialize, or its null variant, must
' come before logon, profile and message-session calls, and MAPIUninitialize comes last.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs

Namespace Unmanaged.WIN64
    Friend Module Functions
#Region "LIBC/Kernel functions"
        ''' <summary>
        ''' lstrlenA counts the bytes before the null terminator of an ANSI string at strPtr.
        ''' lstrlenW counts UTF-16 code units before the terminator, not bytes.
        ''' </summary>
        <DllImport("kernel32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function lstrlenA(strPtr As IntPtr) As Integer
        End Function

        <DllImport("kernel32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function lstrlenW(strPtr As IntPtr) As Integer
        End Function

#End Region

#Region "MAPI"

        '
        ' Creates a dataplay based property
        ' 
        <DllImport("mapi32", EntryPoint:="CreateIProp", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function CreateIProp(<MarshalAs(UnmanagedType.LPStruct)> IID As Guid, Alloc As IntPtr, More As IntPtr, Free As IntPtr, zero As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IPropData]")> ByRef PropData As COM.IPropData) As HResult
        End Function

        '
        ' The LoadLibrary function maps the specified executable module into the address space of the calling process.
        '
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, setLastError:=True)>
        Friend Function LoadLibrary(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef libFilename As String) As IntPtr
        End Function

        ''' <summary>
        ''' Reads the single property named by propTag. The result arrives through the custom
        ''' marshaler as a PropValue wrapper, not a raw SPropValue pointer.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Public Function HrGetOneProp(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPIProp]")> mapiProp As COM.IMAPIProp, propTag As Tags, <Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.PropValue]")> ByRef propValue As Wrappers.PropValue) As HResult
        End Function

        ''' <summary>
        ''' propValue is ByRef, so the native side receives the address of the marshaled value
        ''' rather than a copy of the structure.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Public Function HrSetOneProp(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPIProp]")> mapiProp As COM.IMAPIProp, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.PropValue]")> ByRef propValue As Wrappers.PropValue) As HResult
        End Function

        ''' <summary>
        ''' Binds the same MAPIInitialize export as the overload below, but takes an IntPtr so
        ''' IntPtr.Zero can be passed to ask for default initialization.
        ''' </summary>
        <DllImport("mapi32", EntryPoint:="MAPIInitialize", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIInitializeNull(Init As IntPtr) As HResult
        End Function

        ''' <summary>
        ''' Passes a MAPIINIT_0 structure by reference, letting the caller set initialization flags.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIInitialize(ByRef Init As MAPIINIT_0) As HResult
        End Function

        ''' <summary>
        ''' Zero for WindowPtrOrZero means no parent window for any logon UI. The strings go through
        ''' the custom marshaler rather than CharSet.Ansi, and Flags controls the logon behaviour.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPILogonEx(WindowPtrOrZero As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ProfileName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> Password As String, Flags As MapiLogonFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPISession]")> ByRef Session As COM.IMAPISession) As HResult
        End Function

        ''' <summary>
        ''' Returns an IProfAdmin used for profile management. Flags is a plain Integer here, not an
        ''' enum.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIAdminProfiles(Flags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IProfAdmin]")> ByRef Admin As COM.IProfAdmin) As HResult
        End Function

        ''' <summary>
        ''' Wraps a stream of compressed RTF and hands back an IStream that compresses or
        ''' decompresses, as chosen by flags.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Public Function WrapCompressedRTFStream(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.Wrappers.MapiStream]")> compressed As Wrappers.MapiStream, flags As Enums.WrapCompressedRTFFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStream]")> ByRef uncompressed As COM.IStream) As HResult
        End Function
#Region "MAPI Memory routines"

        ''' <summary>
        ''' size is in bytes, and buffer receives the root of a new allocation chain.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIAllocateBuffer(size As Integer, ByRef buffer As IntPtr) As Enums.Mapi_Error
        End Function

        ''' <summary>
        ''' buffer must already belong to a chain. The new block is released when that root is
        ''' freed, never on its own.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIAllocateMore(size As Integer, buffer As IntPtr, ByRef newBuffer As IntPtr) As Enums.Mapi_Error
        End Function

        ''' <summary>
        ''' Pass only a root block; freeing it also releases every block linked by MAPIAllocateMore.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIFreeBuffer(buffer As IntPtr) As Enums.Mapi_Error
        End Function

#End Region

        ''' <summary>
        ''' Builds an IMessage on top of an IStorage. It needs the session handle from
        ''' OpenIMsgSession, and the three allocator arguments are native function pointers. malloc
        ''' and stg are marshaled as IUnknown.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function OpenIMsgOnIStg(msgSess As IntPtr, bufferAllocator As IntPtr, moreAllocator As IntPtr, freeBuffer As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> malloc As COM.IMalloc, mapiSupport As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> stg As COM.IStorage, callReleaser As IntPtr, callerData As Integer, flags As UInteger, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMessage]")> ByRef msg As COM.IMessage) As HResult
        End Function

        ''' <summary>
        ''' msgSess receives a handle that OpenIMsgOnIStg needs and CloseIMsgSession later ends.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function OpenIMsgSession(<MarshalAs(UnmanagedType.CustomMarshaler,
            MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> malloc As COM.IMalloc, flags As Integer, ByRef msgSess As IntPtr) As HResult
        End Function

        ''' <summary>
        ''' Ends the session from OpenIMsgSession and releases the messages opened in it.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub CloseIMsgSession(msgSess As IntPtr)
        End Sub

        ''' <summary>
        ''' Returns the raw IMalloc pointer that MAPI uses; it is not wrapped.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function MAPIGetDefaultMalloc() As IntPtr
        End Function

        ''' <summary>
        ''' ByRef passes the address of a managed ADRList. FreeLPPadrlist below takes an existing
        ''' native pointer instead.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub FreePadrlist(ByRef adrList As ADRList)
        End Sub

        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub FreeLPPadrlist(adrList As IntPtr)
        End Sub

        ''' <summary>
        ''' Same pairing as the address-list frees. The IntPtr overload below binds the same
        ''' FreeProws export under another name.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub FreeProws(ByRef rows As SRowSet)
        End Sub

        <DllImport("mapi32", EntryPoint:="FreeProws", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub FreeLPSRowSet(rows As IntPtr)
        End Sub

        ''' <summary>
        ''' Pairs with MAPIInitialize or MAPIInitializeNull and should come after all other MAPI
        ''' use.
        ''' </summary>
        <DllImport("mapi32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub MAPIUninitialize()
        End Sub
#End Region
        ''' <summary>
        ''' RtlMoveMemory copes with overlapping regions. ByteLen is a 64-bit Long to match the
        ''' native size type on this platform.
        ''' </summary>
        <DllImport("kernel32", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Sub CopyMemory(pDst As IntPtr, pSrc As IntPtr, ByteLen As Long)
        End Sub

        ''' <summary>
        ''' mustBeOne must be 1 to ask for the task allocator.
        ''' </summary>
        <DllImport("ole32", CharSet:=CharSet.Ansi, setLastError:=True, exactSpelling:=True)>
        Friend Function CoGetMalloc(mustBeOne As Integer, ByRef malloc As IntPtr) As HResult
        End Function

        ''' <summary>
        ''' With ByVal String, VB marshals the buffer as ANSI and copies the written characters back
        ''' into sShortPathName.
        ''' </summary>
        Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Integer) As Integer
        ''' <summary>
        ''' On failure the API returns 0, so Left$ yields an empty string. For example, a short form
        ''' of 11 characters returns 11 and Left$ keeps those 11 characters.
        ''' </summary>
        Friend Function GetShortName(sLongFileName As String) As String
            'returned 8.3 FileName, if any error
            'return empty string
            Dim lRetVal As Long, sShortPathName As String, iLen As Integer

            '   Set up buffer area for API function call return
            sShortPathName = Space(255)
            ' iLen is 255, the buffer capacity passed to the API.
            iLen = Len(sShortPathName)

            '   Call the function
            lRetVal = GetShortPathName(sLongFileName, sShortPathName, iLen)

            '   Strip away unwanted characters.
            GetShortName = Left$(sShortPathName, lRetVal)
        End Function

        ''' <summary>
        ''' Does not resize buffer. It links a new, uninitialized block of newsize bytes to buffer's
        ''' chain, and that block is freed with the chain's root.
        ''' </summary>
        Friend Function GetMoreBuffer(buffer As IntPtr, newsize As Integer) As IntPtr
            'Returns a allocated buffer with the new size provided.
            'NOTE: Data in the buffer is lost.
            Dim newBuffer As IntPtr
            Dim res = MAPIAllocateMore(newsize, buffer, newBuffer)
            ' Any MAPI error is raised as a MapiException, so callers never get a zero or invalid
            ' pointer back.
            If res <> Mapi_Error.SUCCESS_SUCCESS Then
                ' The message gives the error name, its hex value, and the declaring type and
                ' method, found by reflection at run time.
                Throw New MapiException(res, String.Format("Error:  {0} [0x{1}] Failed to change the size of the buffer. @Member: {2}->{3}",
                                                           res.ToString, res.ToString("X"), System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
            End If
            Return newBuffer
        End Function
        ''' <summary>
        ''' These delegate signatures match MAPIAllocateBuffer, MAPIAllocateMore and MAPIFreeBuffer,
        ''' so those routines can be represented where a callable allocator is expected.
        ''' </summary>
        Friend Delegate Function D_MAPIAllocateBuffer(size As Integer, ByRef buffer As IntPtr) As Enums.Mapi_Error
        Friend Delegate Function D_MAPIAllocateMore(size As Integer, buffer As IntPtr, ByRef newBuffer As IntPtr) As Enums.Mapi_Error
        Friend Delegate Function D_MAPIFreeBuffer(buffer As IntPtr) As Enums.Mapi_Error
    End Module
End Namespace

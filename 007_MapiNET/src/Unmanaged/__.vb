' Gives managed callers one entry point for native MAPI and Win32 functions, choosing at run time
' between the declarations in Mapi.NET.Unmanaged.WIN64 and WIN32 by checking IntPtr.Size. The
' shared state is mapi32ModulePtr, a handle to the MAPI library located through AutoDiscoverUtils.
' HrDispatchNotifications, HrGetGALFromEmsmdbUID and the allocator pointer properties resolve
' exports from that handle, and the first two cache the delegates they build. Allocation and
' release go through Utils.Utils.MapiBuffers: MapiAllocateBuffer registers each pointer there, and
' MapiFreeBuffer, FreeSRowsPTR and FreeAddrListPTR release through it. MsMapiPathFromMSI reads
' Outlook's installer values from the registry and asks the library's FGetComponentPath for the
' DLL path.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.COM
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32

Namespace Unmanaged
Public Module __

    ''' <summary>
    ''' Loaded once, when the module's fields are first initialised; all later export lookups in
    ''' this module read this handle.
    ''' </summary>
    Private mapi32ModulePtr As IntPtr = LoadLibrary(AutoDiscoverUtils.OLMapi32DLL.File.FullName)

    ''' <summary>
    ''' Export address and the delegate built from it, used by HrDispatchNotifications.
    ''' </summary>
    Private _hrDispatchNotificationsFunctionPointer As IntPtr
    Private _hrDispatchNotificationsDelegate As D_HrDispatchNotifications
    Public Function HrDispatchNotifications(reservedZero As Integer) As HResult
        If _hrDispatchNotificationsFunctionPointer = IntPtr.Zero Then
            Dim func = GetProcAddressByName(mapi32ModulePtr, "HrDispatchNotifications")
            ' The undecorated name is tried first, then the stdcall-decorated form that 32-bit
            ' builds export, where @4 is the byte count of the single Integer argument.
            If func = IntPtr.Zero Then func = GetProcAddressByName(mapi32ModulePtr, "HrDispatchNotifications@4")
            If func <> IntPtr.Zero Then
                _hrDispatchNotificationsDelegate = Marshal.GetDelegateForFunctionPointer(Of D_HrDispatchNotifications)(func)
            End If
        End If

        If _hrDispatchNotificationsDelegate IsNot Nothing Then
            Try
                ' The argument is always passed as 0, whatever reservedZero holds.
                Return _hrDispatchNotificationsDelegate.Invoke(0)
            Catch ex As Exception
                ' An exception from the native call is swallowed after a 50 ms pause. The function
                ' then ends without a Return, as it also does when no delegate exists, so the
                ' result is the default HResult.
                Threading.Thread.Sleep(50)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Two declarations of the same kernel32 export: the name form marshals a VB string by
    ''' reference as an ANSI buffer, and the ordinal form passes an integer in place of the name
    ''' pointer.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True, EntryPoint:="GetProcAddress")>
    Public Function GetProcAddressByName(hModule As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ProcName As String) As IntPtr
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True, EntryPoint:="GetProcAddress")>
    Public Function GetProcAddressByOrdinal(hModule As IntPtr, ProcName As Integer) As IntPtr
    End Function


    ''' <summary>
    ''' LoadLibrary on a file that is already loaded returns the same handle and raises its
    ''' reference count, so the second load in MsMapiPathFromMSI yields the handle already held in
    ''' mapi32ModulePtr.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibrary", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function LoadLibrary(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef libFilename As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FreeLibrary", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function FreeLibrary(hMod As IntPtr) As HResult
    End Function

    ''' <summary>
    ''' Bound statically to mapi32.dll. MsMapiPathFromMSI does not use this declaration: its local
    ''' variable of the same name shadows it and calls the export through a delegate from the loaded
    ''' library.
    ''' </summary>
    <DllImport("mapi32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Private Function FGetComponentPath(MSIComponentID As IntPtr,
                               MSIApplicationLCID As IntPtr,
                               dllPath As IntPtr,
                               dllPathBufLen As Integer,
                               doInstall As Boolean) As Boolean

    End Function


    ''' <summary>
    ''' Called twice per value in MsMapiPathFromMSI. With a zero data pointer it only writes the
    ''' needed byte count into pcbDataSize, and with a buffer of that size it fills the buffer.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Private Function RegGetValueA(hkey As Microsoft.Win32.SafeHandles.SafeRegistryHandle,
                          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String,
                          <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpValue As String,
                          dwFlags As Integer,
                          ByRef pdwType As Integer,
                          pvData As IntPtr,
                          ByRef pcbDataSize As Integer) As Integer

    End Function

    ''' <summary>
    ''' Each read performs a fresh GetProcAddress lookup, and the address is zero if the export is
    ''' absent. These are the function pointers that allocator parameters such as those of
    ''' OpenIMsgOnIStg take.
    ''' </summary>
    Public ReadOnly Property MAPIAllocateBufferPtr As IntPtr
        Get
            Return GetProcAddressByName(mapi32ModulePtr, "MAPIAllocateBuffer")
        End Get
    End Property

    Public ReadOnly Property MAPIAllocateMorePtr As IntPtr
        Get
            Return GetProcAddressByName(mapi32ModulePtr, "MAPIAllocateMore")
        End Get
    End Property

    Public ReadOnly Property MAPIFreeBufferPtr As IntPtr
        Get
            Return GetProcAddressByName(mapi32ModulePtr, "MAPIFreeBuffer")
        End Get
    End Property

    ''' <summary>
    ''' Links a new block to the existing allocation chain of buffer rather than resizing it. The
    ''' block is freed together with buffer, and the return value is the new block's pointer.
    ''' </summary>
    Public Function GetMoreBuffer(buffer As IntPtr, newsize As Integer) As IntPtr
        Dim ptr As IntPtr
        Dim rtn = MapiAllocateMore(newsize, buffer, ptr)

        If rtn = Mapi_Error.Success Then
            Return ptr
        Else
            ' By this point MapiAllocateMore has already written a trace line for the same result.
            Throw New MapiException(rtn, $"Error:  {rtn.ToString} [0x{rtn.ToString("X")}] Failed to change the size of the buffer. @Member: {System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName}->{System.Reflection.MethodBase.GetCurrentMethod().Name}")
        End If

    End Function

    ''' <summary>
    ''' Delegate for HrGetGALFromEmsmdbUID, created on first use and reused afterwards.
    ''' </summary>
    Private __HrGetGALFromEmsmdbUID As D_HrGetGALFromEmsmdbUID

    ''' <summary>
    ''' The three allocator arguments are function pointers of the kind the Ptr properties above
    ''' return.
    ''' </summary>
    Public Function OpenIMsgOnIStg(msgSess As IntPtr, bufferAllocator As IntPtr, moreAllocator As IntPtr, freeBuffer As IntPtr, malloc As IMalloc, mapiSupport As IntPtr, stg As IStorage, callReleaser As IntPtr, callerData As Integer, flags As UInteger, ByRef msg As IMessage) As HResult
        Try
            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, which selects the
            ' matching native declarations. Any exception is passed on to the caller.
            If IntPtr.Size = 8 Then
                Return Mapi.NET.Unmanaged.WIN64.Functions.OpenIMsgOnIStg(msgSess, bufferAllocator, moreAllocator, freeBuffer, malloc, mapiSupport, stg, callReleaser, callerData, flags, msg)
            Else
                Return Mapi.NET.Unmanaged.WIN32.Functions.OpenIMsgOnIStg(msgSess, bufferAllocator, moreAllocator, freeBuffer, malloc, mapiSupport, stg, callReleaser, callerData, flags, msg)
            End If
        Catch ex As Exception
            Throw

        End Try


    End Function

    Public Function HrGetOneProp(mapiProp As IMAPIProp, propTag As Tags, ByRef propValue As Mapi.NET.Wrappers.PropValue) As HResult
        Try
            ' Same bitness dispatch as OpenIMsgOnIStg. An exception is passed on to the caller.
            If IntPtr.Size = 8 Then
                Return Mapi.NET.Unmanaged.WIN64.Functions.HrGetOneProp(mapiProp, propTag, propValue)
            Else
                Return Mapi.NET.Unmanaged.WIN32.Functions.HrGetOneProp(mapiProp, propTag, propValue)
            End If
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Signature for FGetComponentPath when it is called through a function pointer; it mirrors the
    ''' DllImport declaration above.
    ''' </summary>
    Private Delegate Function D_FGetComponentPath(MSIComponentID As IntPtr,
                               MSIApplicationLCID As IntPtr,
                               dllPath As IntPtr,
                               dllPathBufLen As Integer,
                               doInstall As Boolean) As Boolean

    Private Delegate Function D_HrDispatchNotifications(reservedZero As Integer) As HResult

    ''' <summary>
    ''' Wraps the raw allocator pointer returned by the native call in the managed IMalloc type.
    ''' </summary>
    Public Function MapiGetDefaultMalloc() As IMalloc
        Try
            ' An exception is passed on to the caller.
            If IntPtr.Size = 8 Then
                Return New IMalloc(Mapi.NET.Unmanaged.WIN64.Functions.MAPIGetDefaultMalloc())
            Else
                Return New IMalloc(Mapi.NET.Unmanaged.WIN32.Functions.MAPIGetDefaultMalloc())
            End If
        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' The conversion itself is done by the implementation chosen for the current bitness.
    ''' </summary>
    Public Function GetShortName(longName As String) As String
        Try
            If IntPtr.Size = 8 Then
                Return Mapi.NET.Unmanaged.WIN64.Functions.GetShortName(longName)
            Else
                Return Mapi.NET.Unmanaged.WIN32.Functions.GetShortName(longName)
            End If
        Catch ex As Exception
            Throw

        End Try
    End Function

    Public ReadOnly Property MsMapiPathFromMSI As String
        Get
            ' Outlook's installer component ID and application LCID are read as values under this
            ' key in HKLM.
            Dim regMapiKey As String = "SOFTWARE\Clients\Mail\Microsoft Outlook"

            Dim dataType As Integer
            Dim byteLen As Integer

            Dim value As String

            Dim regkey As RegistryKey = Registry.LocalMachine

            Dim LCIDbuff As IntPtr = IntPtr.Zero
            value = "MSIApplicationLCID"
            ' The first call, with a zero pointer, only sizes the value, and byteLen then gives
            ' the allocation for the second call. &HFFFF accepts any registry value type.
            Dim rtn = RegGetValueA(regkey.Handle, regMapiKey, value, &HFFFF, dataType, LCIDbuff, byteLen)
            LCIDbuff = Marshal.AllocHGlobal(byteLen)
            value = "MSIApplicationLCID"
            rtn = RegGetValueA(regkey.Handle, regMapiKey, value, &HFFFF, dataType, LCIDbuff, byteLen)

            Dim componentIdBuff As IntPtr = IntPtr.Zero
            value = "MSIComponentID"
            ' byteLen is reused, so it is overwritten with this value's size before
            ' componentIdBuff is allocated.
            rtn = RegGetValueA(regkey.Handle, regMapiKey, value, &HFFFF, dataType, componentIdBuff, byteLen)
            componentIdBuff = Marshal.AllocHGlobal(byteLen)
            value = "MSIComponentID"
            rtn = RegGetValueA(regkey.Handle, regMapiKey, value, &HFFFF, dataType, componentIdBuff, byteLen)

            ' 260 bytes matches the Windows MAX_PATH limit for the returned path.
            Dim pathBuff As IntPtr = Marshal.AllocHGlobal(260)
            Dim pathBuffLen As Integer = 260

            ' Loading the same file again returns the existing module handle, and the
            ' FGetComponentPath export is resolved from that handle.
            Dim mspst32PathPtr = LoadLibrary(AutoDiscoverUtils.OLMapi32DLL.File.FullName)
            Dim func As IntPtr = GetProcAddressByName(mspst32PathPtr, "FGetComponentPath")
            Dim fGetComponentPath As D_FGetComponentPath = Marshal.GetDelegateForFunctionPointer(Of D_FGetComponentPath)(func)
            ' Passing False requests the path of an installed component without installing it, and
            ' the call writes the path into pathBuff.
            Dim found As Boolean = fGetComponentPath(componentIdBuff, LCIDbuff, pathBuff, pathBuffLen, False)
            Marshal.FreeHGlobal(componentIdBuff)
            Marshal.FreeHGlobal(LCIDbuff)
            ' When the component is not found the result is an empty string. In both branches
            ' pathBuff is freed after the string has been copied out.
            If found Then
                Dim pstpath As String = Marshal.PtrToStringAnsi(pathBuff).TrimEnd(Chr(0))
                Marshal.FreeHGlobal(pathBuff)
                Return pstpath
            Else
                Marshal.FreeHGlobal(pathBuff)
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Calls MAPIInitialize with a null argument. This overload tests IntPtr.Size = 4 for the
    ''' 32-bit case, while most others test for 8, but both select the same implementation.
    ''' </summary>
    Public Function MapiInit() As HResult

        If IntPtr.Size = 4 Then
            Return Mapi.NET.Unmanaged.WIN32.Functions.MAPIInitializeNull(IntPtr.Zero)
        Else
            Return Mapi.NET.Unmanaged.WIN64.Functions.MAPIInitializeNull(IntPtr.Zero)
        End If
    End Function

    ''' <summary>
    ''' Takes explicit initialisation options in MAPIINIT_0 instead of a null pointer.
    ''' </summary>
    Public Function MapiInit(Init As MAPIINIT_0) As HResult

        If IntPtr.Size = 4 Then
            Return Mapi.NET.Unmanaged.WIN32.Functions.MAPIInitialize(Init)
        Else
            Return Mapi.NET.Unmanaged.WIN64.Functions.MAPIInitialize(Init)
        End If
    End Function

    ''' <summary>
    ''' Undoes a successful MapiInit; each successful MapiInit should be matched by one MapiUninit.
    ''' </summary>
    Public Sub MapiUninit()
        If IntPtr.Size = 4 Then
            Mapi.NET.Unmanaged.WIN32.Functions.MAPIUninitialize()
        Else
            Mapi.NET.Unmanaged.WIN64.Functions.MAPIUninitialize()
        End If
    End Sub

    ''' <summary>
    ''' The Finally block runs whether the native call succeeds, fails or throws, so ptr is added to
    ''' Utils.Utils.MapiBuffers in every case, including when it is still zero.
    ''' </summary>
    Public Function MapiAllocateBuffer(size As Integer, ByRef ptr As IntPtr) As Mapi_Error
        Try
            If IntPtr.Size = 8 Then
                Return Mapi.NET.Unmanaged.WIN64.Functions.MAPIAllocateBuffer(size, ptr)
            Else
                Return Mapi.NET.Unmanaged.WIN32.Functions.MAPIAllocateBuffer(size, ptr)
            End If
        Finally
            Utils.Utils.MapiBuffers.Add(ptr)
        End Try

    End Function

    ''' <summary>
    ''' Returns the native result rather than throwing; GetMoreBuffer is the form that throws.
    ''' </summary>
    Public Function MapiAllocateMore(size As Integer, buffer As IntPtr, ByRef ptr As IntPtr) As Mapi_Error
        Dim rtn As Mapi_Error
        Try
            If IntPtr.Size = 8 Then
                rtn = Mapi.NET.Unmanaged.WIN64.Functions.MAPIAllocateMore(size, buffer, ptr)
            Else
                rtn = Mapi.NET.Unmanaged.WIN32.Functions.MAPIAllocateMore(size, buffer, ptr)
            End If
        Finally
            ' A non-success result is written to the trace output.
            If rtn <> Mapi_Error.Success Then
                System.Diagnostics.Trace.WriteLine($"A call to MapiAllocatMore returned a non-success result: {rtn.ToString()}", "MapiAllocateMore:  Non-success")
            End If
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' A zero pointer is treated as already freed and reports Success. Any other pointer is handed
    ''' to MapiBuffers with the FreeBuffer release type, and the function has no further Return, so
    ''' its result is the default Mapi_Error value.
    ''' </summary>
    Public Function MapiFreeBuffer(buffer As IntPtr) As Mapi_Error
        Try
            If buffer = IntPtr.Zero Then Return Mapi_Error.Success
            Utils.Utils.MapiBuffers.Release(buffer, Utils.BufferManager.ReleaseType.FreeBuffer, True)
        Finally


        End Try
    End Function

    ''' <summary>
    ''' The row set is released through MapiBuffers with the FreeSRows release type; the empty
    ''' Finally adds no cleanup.
    ''' </summary>
    Public Sub FreeSRowsPTR(rows As IntPtr)
        Try
            Utils.Utils.MapiBuffers.Release(rows, Utils.BufferManager.ReleaseType.FreeSRows, True)
        Finally


        End Try

    End Sub


    ''' <summary>
    ''' Same as FreeSRowsPTR but with the FreeAddrList release type.
    ''' </summary>
    Public Sub FreeAddrListPTR(ptr As IntPtr)
        Try
            Utils.Utils.MapiBuffers.Release(ptr, Utils.BufferManager.ReleaseType.FreeAddrList, True)
        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Resolves the export lazily, like HrDispatchNotifications, but throws when neither name is
    ''' found.
    ''' </summary>
    Public Function HrGetGALFromEmsmdbUID(session As IMAPISession, addrbook As IAddrBook, emsmdbUID As Guid, ByRef EntryID As EntryID) As HResult
        Dim EntryIDLen As Integer
        Dim EntryIDPtr As IntPtr

        If __HrGetGALFromEmsmdbUID Is Nothing Then
            Dim func = GetProcAddressByName(mapi32ModulePtr, "HrGetGALFromEmsmdbUID")
            ' Comparing an IntPtr with Nothing tests for IntPtr.Zero. @20 is the decorated form
            ' for five 4-byte arguments in a 32-bit process.
            If func = Nothing Then func = GetProcAddressByName(mapi32ModulePtr, "HrGetGALFromEmsmdbUID@20")

            If func <> IntPtr.Zero Then
                __HrGetGALFromEmsmdbUID = Marshal.GetDelegateForFunctionPointer(func, GetType(D_HrGetGALFromEmsmdbUID))
            Else
                Throw New Exception("Unable to retrieve the function pointer for 'HrGetGALFromEmsmdbUID' in mapi32.dll")
            End If
        End If

        Dim result = __HrGetGALFromEmsmdbUID.Invoke(session, addrbook, emsmdbUID, EntryIDLen, EntryIDPtr)

        ' Only on success is the native entry ID copied into a managed EntryID and its MAPI buffer
        ' freed. On failure EntryID keeps its incoming value.
        If result.Success Then
            EntryID = Mapi.NET.EntryID.FromPointer(EntryIDPtr, EntryIDLen, True)
            MapiFreeBuffer(EntryIDPtr)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Both interfaces go through the MapiMarshaller custom marshaler as IUnknown, and LPStruct
    ''' passes the Guid by pointer.
    ''' </summary>
    Private Delegate Function D_HrGetGALFromEmsmdbUID(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> session As IMAPISession,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> addrbook As IAddrBook,
            <MarshalAs(UnmanagedType.LPStruct)> emsmdbUID As Guid,
            ByRef EntryIDLen As Integer,
            ByRef EntryIDPtr As IntPtr) As HResult


    ''' <summary>
    ''' Tests IntPtr.Size = 4 rather than 8, which selects the same implementations as the other
    ''' dispatchers.
    ''' </summary>
    Public Function HrSetOneProp(mapiProp As IMAPIProp, prop As Wrappers.PropValue) As HResult
        If IntPtr.Size = 4 Then
            Return Mapi.NET.Unmanaged.WIN32.Functions.HrSetOneProp(mapiProp, prop)
        Else
            Return Mapi.NET.Unmanaged.WIN64.Functions.HrSetOneProp(mapiProp, prop)
        End If


    End Function

    ''' <summary>
    ''' The stream returned through uncompressed reads from or writes to the compressed MapiStream
    ''' according to flags.
    ''' </summary>
    Public Function WrapCompressedRTFStream(compressed As Wrappers.MapiStream, flags As WrapCompressedRTFFlags, ByRef uncompressed As IStream) As HResult
        If IntPtr.Size = 8 Then
            Return Mapi.NET.Unmanaged.WIN64.Functions.WrapCompressedRTFStream(compressed, flags, uncompressed)
        Else
            Return Mapi.NET.Unmanaged.WIN32.Functions.WrapCompressedRTFStream(compressed, flags, uncompressed)
        End If


    End Function


End Module
End Namespace

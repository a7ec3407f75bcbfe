' Wraps four COM interfaces as managed classes that derive from an IUnknown wrapper: IStream,
' IMailUser, IMalloc and IExchangeFastTransfer. Each class's SetDelegates calls the base version
' first, then turns successive pointers from NextMethodPtr into typed delegates stored in private
' fields. Public methods forward to those delegates and pass Me as the first argument, which the
' MapiMarshaller custom marshaler converts to the native interface pointer. IStream also pins
' managed buffers for the native calls and can create a memory-backed stream through ole32.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Imports Mapi.NET.StructuredStorage

Namespace COM
''' <summary>
''' Managed view of a COM stream: each public method calls the delegate bound to the matching native
''' method and returns its HResult unchanged, apart from the buffer handling in Read, Write and
''' Stat.
''' </summary>
Public Class IStream 
    Inherits IUnknown

    ''' <summary>
    ''' Delegate fields are filled once by SetDelegates. Calling a method before they are bound
    ''' would dereference Nothing.
    ''' </summary>
    Private __Read As D_Read
    Private __Write As D_Write
    Private __Seek As D_Seek
    Private __SetSize As D_SetSize
    Private __CopyTo As D_CopyTo
    Private __Commit As D_Commit
    Private __Revert As D_Revert
    Private __LockRegion As D_LockRegion
    Private __UnlockRegion As D_UnlockRegion
    Private __Stat As D_Stat
    Private __Clone As D_Clone

    ''' <summary>
    ''' Passes the raw pointer and IID_IStream to the base constructor, which then works with the
    ''' pointer as that interface.
    ''' </summary>
    Public Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IStream)
    End Sub

    ''' <summary>
    ''' Lets derived wrappers supply their own interface id in place of IID_IStream.
    ''' </summary>
    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IStream)
    End Sub

    ''' <summary>
    ''' A zero memory handle makes ole32 allocate fresh global memory, and True has that memory
    ''' freed when the stream is released. A failed HResult becomes an exception, so callers get
    ''' either a usable stream or an exception.
    ''' </summary>
    Public Shared Function CreateMemoryStream() As IStream
        Dim stream As IStream
        Dim ret As HResult = CreateStreamOnHGlobal(IntPtr.Zero, True, stream)
        If ret.Failed Then
            Throw ret.GetException()
        End If
        Return stream
    End Function

    ''' <summary>
    ''' The base binds its own slots first, so NextMethodPtr starts at the first stream method. The
    ''' assignments follow the COM IStream order (Read, Write, Seek, SetSize, CopyTo, Commit,
    ''' Revert, LockRegion, UnlockRegion, Stat, Clone). Swapping two lines would bind a delegate to
    ''' the wrong native function.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        Me.__Read = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Read)), D_Read)
        Me.__Write = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Write)), D_Write)
        Me.__Seek = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Seek)), D_Seek)
        Me.__SetSize = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetSize)), D_SetSize)
        Me.__CopyTo = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyTo)), D_CopyTo)
        Me.__Commit = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Commit)), D_Commit)
        Me.__Revert = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Revert)), D_Revert)
        Me.__LockRegion = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_LockRegion)), D_LockRegion)
        Me.__UnlockRegion = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_UnlockRegion)), D_UnlockRegion)
        Me.__Stat = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Stat)), D_Stat)
        Me.__Clone = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Clone)), D_Clone)
    End Sub

    ''' <summary>
    ''' If buf is Nothing, a temporary array of CountToReadFromStream bytes is allocated and then
    ''' trimmed to the bytes actually read. For example, asking for 4096 and getting 100 returns a
    ''' 100-byte array. A caller-supplied buffer is never resized and must hold at least
    ''' CountToReadFromStream bytes, because native code writes that many into it.
    ''' </summary>
    Public Function Read(ByRef buf() As Byte, CountToReadFromStream As UInteger, ByRef TotalBytesRead As UInteger) As HResult
        Dim tempBuf As Boolean = buf Is Nothing
        If buf Is Nothing Then
            ReDim buf(CountToReadFromStream - 1)
        End If

        ' Pinning stops the garbage collector from moving the array while native code writes to
        ' its address. The handle is released straight after the call.
        Dim pinnedHandle As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
        Dim ret As HResult = Me.__Read(Me, pinnedHandle.AddrOfPinnedObject(), CountToReadFromStream, TotalBytesRead)
        pinnedHandle.Free()

        ' Only a buffer allocated here is trimmed. When nothing was read, buf keeps the full-size
        ' temporary array.
        If tempBuf AndAlso TotalBytesRead <> 0 Then
            Dim tmpBuf(TotalBytesRead - 1) As Byte
            Buffer.BlockCopy(buf, 0, tmpBuf, 0, CInt(TotalBytesRead))
            buf = tmpBuf
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The caller owns this memory, and it must hold at least CountToReadFromStream bytes.
    ''' </summary>
    Public Function Read(buf As IntPtr, CountToReadFromStream As UInteger, ByRef TotalBytesRead As UInteger) As HResult
        Return Me.__Read(Me,
                         buf,
                         CountToReadFromStream,
                         TotalBytesRead)
    End Function

    ''' <summary>
    ''' A Nothing or empty array returns a zero HResult without calling native code and leaves
    ''' TotalBytesWritten untouched. CountToWriteToStream must not exceed buf.Length, because native
    ''' code reads that many bytes from the pinned address.
    ''' </summary>
    Public Function Write(buf() As Byte, CountToWriteToStream As UInteger, ByRef TotalBytesWritten As UInteger) As HResult
        If buf Is Nothing OrElse buf.Length = 0 Then
            Return 0
        End If
        Dim pinnedHandle As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
        Dim ret As HResult = Me.__Write(Me, pinnedHandle.AddrOfPinnedObject(), CountToWriteToStream, TotalBytesWritten)
        pinnedHandle.Free()

        Return ret
    End Function

    ''' <summary>
    ''' Raw-pointer overload; the caller keeps the memory valid for the duration of the call.
    ''' </summary>
    Public Function Write(buf As IntPtr, CountToWriteToStream As UInteger, ByRef TotalBytesWritten As UInteger) As HResult
        Return Me.__Write(Me, buf, CountToWriteToStream, TotalBytesWritten)
    End Function


    ''' <summary>
    ''' Origin is converted to an Integer for the native dwOrigin argument. NewPosition receives the
    ''' absolute position after the move.
    ''' </summary>
    Public Function Seek(MoveCount As Long, Origin As Bookmarks, ByRef NewPosition As Long) As HResult
        Return Me.__Seek(Me, MoveCount, CInt(Origin), NewPosition)
    End Function


    ''' <summary>
    ''' Changes the stream's size to NewSize bytes; the result comes straight from the native call.
    ''' </summary>
    Public Function SetSize(NewSize As Long) As HResult
        Return Me.__SetSize(Me, NewSize)
    End Function

    ''' <summary>
    ''' Copies up to CountToReadFromStream bytes from the current position into target. The two
    ''' ByRef counts report what was read here and what was written there.
    ''' </summary>
    Public Function CopyTo(target As IStream,
                           CountToReadFromStream As Long,
                           ByRef BytesReadFromStream As Long,
                           ByRef BytesWrittenToTarget As Long) As HResult
        Return Me.__CopyTo(Me, target, CountToReadFromStream, BytesReadFromStream, BytesWrittenToTarget)
    End Function

    ''' <summary>
    ''' The commit flags enum is converted to the Integer the native method expects.
    ''' </summary>
    Public Function Commit(CommitFlags As StatStg.STGC) As HResult
        Return Me.__Commit(Me, CInt(CommitFlags))
    End Function

    ''' <summary>
    ''' Forwards to the native Revert and returns its HResult unchanged.
    ''' </summary>
    Public Function Revert() As HResult
        Return Me.__Revert(Me)
    End Function

    ''' <summary>
    ''' Offset and LengthToLock are 64-bit byte positions. UnlockRegion must be called with the same
    ''' three values to release the lock.
    ''' </summary>
    Public Function LockRegion(Offset As Long, LengthToLock As Long, LockType As StatStg.LockTypes) As HResult
        Return Me.__LockRegion(Me, Offset, LengthToLock, LockType)
    End Function

    ''' <summary>
    ''' Arguments must match an earlier LockRegion call.
    ''' </summary>
    Public Function UnlockRegion(Offset As Long, LengthToUnlock As Long, LockType As StatStg.LockTypes) As HResult
        Return Me.__UnlockRegion(Me, Offset, LengthToUnlock, LockType)
    End Function

    ''' <summary>
    ''' Native code fills a managed byte array of StatStg.SizeOf bytes through its pinned address. A
    ''' StatStg is built from that memory only on success, so on failure the caller's StatStg is
    ''' left as it was. The Finally block unpins the array even if the StatStg constructor throws.
    ''' </summary>
    Public Function Stat(ByRef StatStg As StatStg, StatFlag As StatStg.Flags) As HResult
        Dim pStat() As Byte = CType(Array.CreateInstance(GetType(Byte), StatStg.SizeOf), Byte())
        Dim pinnedHandle As GCHandle = GCHandle.Alloc(pStat, GCHandleType.Pinned)
        Dim pStatIntPtr As IntPtr
        Try
            pStatIntPtr = pinnedHandle.AddrOfPinnedObject()
            Dim ret As HResult = Me.__Stat(Me, pStatIntPtr, CInt(StatFlag))
            If ret.Success Then
                StatStg = New StatStg(pStatIntPtr)
            End If
            Return ret
        Finally
            pinnedHandle.Free()
        End Try

    End Function

    ''' <summary>
    ''' On success newStream receives a second stream wrapper from the native call.
    ''' </summary>
    Public Function Clone(ByRef newStream As IStream) As HResult
        Return Me.__Clone(Me, newStream)
    End Function

    ''' <summary>
    ''' In every delegate below, the first parameter goes through MapiMarshaller(Of IUnknown), which
    ''' turns the managed wrapper into the interface pointer native code expects as this.
    ''' </summary>
    Private Delegate Function D_Clone(
   <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
    this As IUnknown,
    <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.COM.IStream")>
    ByRef newStream As IStream) As HResult

    Private Delegate Function D_Commit(
                                        <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                        this As IUnknown,
                                        grfCommitFlags As Integer) As HResult


    ''' <summary>
    ''' All three counts are marshalled as 64-bit integers (I8), so transfers beyond 4 GB keep their
    ''' full values.
    ''' </summary>
    Private Delegate Function D_CopyTo(
                                       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                       this As IUnknown,
                                       <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.COM.IStream")>
                                       pstm As IStream,
                                       <MarshalAs(UnmanagedType.I8)>
                                       cb As Long,
                                       <MarshalAs(UnmanagedType.I8)>
                                       ByRef pcbRead As Long,
                                       <MarshalAs(UnmanagedType.I8)>
                                       ByRef written As Long) As HResult

    Private Delegate Function D_LockRegion(
                                           <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                           this As IUnknown,
                                           libOffset As Long,
                                           cb As Long,
                                           dwLockType As Integer) As HResult

    ''' <summary>
    ''' The returned native stream pointer comes back through MapiMarshaller(Of IStream), so callers
    ''' get an IStream wrapper rather than a raw pointer.
    ''' </summary>
    Private Declare Function CreateStreamOnHGlobal Lib "ole32" (
                                                            memPtrOrZero As IntPtr,
                                                            deleteOnRelease As Boolean, <MarshalAs(UnmanagedType.CustomMarshaler,
                                                                                  MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStream]")>
                                                            ByRef stream As IStream) As HResult




    ''' <summary>
    ''' bytesRead is output-only; native code sets it to the number of bytes placed at buf.
    ''' </summary>
    Private Delegate Function D_Read(
                                   <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                     ByVal buf As IntPtr,
                                    ByVal len As UInteger,
                                    <Out> ByRef bytesRead As UInteger) As HResult


    Private Delegate Function D_Revert(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                              MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                              this As IUnknown) As HResult


    ''' <summary>
    ''' dlibMove is signed, so negative values move backwards from the origin.
    ''' </summary>
    Private Delegate Function D_Seek(
                                   <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                   this As IUnknown, dlibMove As Long, dwOrigin As Integer, ByRef newPosition As Long) As HResult


    Private Delegate Function D_SetSize(<MarshalAs(UnmanagedType.CustomMarshaler,
                                             MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                        this As IUnknown,
                                        libNewSize As Long) As HResult


    ''' <summary>
    ''' pStatstg is a raw address, so the memory behind it must be at least StatStg.SizeOf bytes and
    ''' stay pinned during the call.
    ''' </summary>
    Private Delegate Function D_Stat(
                                   <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                   this As IUnknown,
                                   <[In], Out>pStatstg As IntPtr,
                                   grfStatFlag As Integer) As HResult

    Private Delegate Function D_UnlockRegion(
                                           <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                           this As IUnknown,
                                           libOffset As Long,
                                           cb As Long,
                                           dwLockType As Integer) As HResult


    ''' <summary>
    ''' written is output-only and reports how many bytes native code consumed from buf.
    ''' </summary>
    Private Delegate Function D_Write(
                                 <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                 this As IUnknown, buf As IntPtr, len As UInteger, <Out> ByRef written As UInteger) As HResult



End Class

''' <summary>
''' Adds no methods of its own; all behaviour comes from IMAPIProp under the IID_IMailUser interface
''' id.
''' </summary>
Public Class IMailUser

    Inherits IMAPIProp

    Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IMailUser)
    End Sub

    Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IMailUser)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    ''' <summary>
    ''' Only the base slots are bound, because this interface adds none here.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
    End Sub

    ''' <summary>
    ''' Implicit conversion that accepts only runtime COM wrappers, recognised by the type name
    ''' __ComObject. Any other object converts silently to Nothing, so callers must check the
    ''' result. Marshal.GetIUnknownForObject returns a pointer that already holds a reference, and
    ''' the wrapper then records a managed reference through IncrementManagedRef.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal var As MarshalByRefObject) As IMailUser

        If (var.GetType().Name.Equals("__ComObject", StringComparison.OrdinalIgnoreCase)) Then
            Dim obj As New IMailUser(Marshal.GetIUnknownForObject(var))
            obj.IncrementManagedRef()
            Return obj
        End If

        Return Nothing
    End Operator


End Class

''' <summary>
''' Wraps a COM memory allocator. Unlike IStream, its methods return raw pointers, sizes or flags
''' rather than HResults.
''' </summary>
Public Class IMalloc
    Inherits IUnknown


    Private __Alloc As D_Alloc
    Private __Realloc As D_Realloc
    Private __Free As D_Free
    Private __GetSize As D_GetSize
    Private __DidAlloc As D_DidAlloc
    Private __HeapMinimize As D_HeapMinimize


    Public Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IMalloc)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IMalloc)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    ''' <summary>
    ''' Bound in the COM IMalloc order (Alloc, Realloc, Free, GetSize, DidAlloc, HeapMinimize),
    ''' which NextMethodPtr must follow after the base slots.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        Me.__Alloc = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Alloc)), D_Alloc)
        Me.__Realloc = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Realloc)), D_Realloc)
        Me.__Free = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Free)), D_Free)
        Me.__GetSize = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetSize)), D_GetSize)
        Me.__DidAlloc = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DidAlloc)), D_DidAlloc)
        Me.__HeapMinimize = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_HeapMinimize)), D_HeapMinimize)
    End Sub


    ''' <summary>
    ''' Returns a zero pointer when the allocator cannot satisfy cb bytes. Memory from here is
    ''' released with Free on the same allocator.
    ''' </summary>
    Public Function Alloc(cb As UInteger) As IntPtr
        Return Me.__Alloc(Me, cb)
    End Function

    ''' <summary>
    ''' The returned pointer may differ from memPtr, and only the returned one should be used
    ''' afterwards.
    ''' </summary>
    Public Function Realloc(memPtr As IntPtr, newSize As UInteger) As IntPtr
        Return Me.__Realloc(Me, memPtr, newSize)
    End Function

    Public Sub Free(memPtr As IntPtr)
        Me.__Free(Me, memPtr)
    End Sub


    ''' <summary>
    ''' Reports the size of a block this allocator handed out.
    ''' </summary>
    Public Function GetSize(memPtr As IntPtr) As UInteger
        Return Me.__GetSize(Me, memPtr)
    End Function


    ''' <summary>
    ''' COM allocators return 1 when they allocated memPtr, 0 when they did not, and -1 when they
    ''' cannot tell.
    ''' </summary>
    Public Function DidAlloc(memPtr As IntPtr) As Integer
        Return Me.__DidAlloc(Me, memPtr)
    End Function


    ''' <summary>
    ''' Asks the allocator to release unused heap memory back to the system.
    ''' </summary>
    Public Sub HeapMinimize()
        Me.__HeapMinimize(Me)
    End Sub

    Private Delegate Function D_Alloc(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown, cb As UInteger) As IntPtr
    Private Delegate Function D_DidAlloc(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown, memPtr As IntPtr) As Integer
    Private Delegate Sub D_Free(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown, memPtr As IntPtr)
    Private Delegate Function D_GetSize(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown, memPtr As IntPtr) As UInteger
    Private Delegate Sub D_HeapMinimize(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown)
    Private Delegate Function D_Realloc(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown, memPtr As IntPtr, newSize As UInteger) As IntPtr

End Class

''' <summary>
''' Binds three native methods after the base slots, in the order Config, TransferBuffer,
''' IsInterfaceOk.
''' </summary>
Public Class IExchangeFastTransfer
    Inherits IUnknown

    Private __Config As D_Config
    Private __TransferBuffer As D_TransferBuffer
    Private __IsInterfaceOk As D_IsInterfaceOk

    Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IExchangeFastTransfer)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IExchangeFastTransfer)
    End Sub

    ''' <summary>
    ''' NextMethodPtr order must match the native method order, exactly as in IStream.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        Me.__Config = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Config)), D_Config)
        Me.__TransferBuffer = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_TransferBuffer)), D_TransferBuffer)
        Me.__IsInterfaceOk = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_IsInterfaceOk)), D_IsInterfaceOk)
    End Sub

    ''' <summary>
    ''' Takes two raw UInteger flag values with no enum conversion, so the caller supplies native
    ''' values directly.
    ''' </summary>
    Private Delegate Function D_Config(
                                         <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                         flags As UInteger,
                                         transferMethod As UInteger) As HResult

    ''' <summary>
    ''' Hands byteCount bytes at buffer to native code; bytesProcessed is output-only and reports
    ''' how many were consumed.
    ''' </summary>
    Private Delegate Function D_TransferBuffer(
                                               <MarshalAs(UnmanagedType.CustomMarshaler,
                                                MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                                this As IUnknown,
                                               byteCount As UInteger,
                                               buffer As IntPtr,
                                               <Out> ByRef bytesProcessed As UInteger) As HResult

    ''' <summary>
    ''' The interface Guid and the Tags array each go through their own MapiMarshaller
    ''' instantiation, which produces the native layout for the call.
    ''' </summary>
    Private Delegate Function D_IsInterfaceOk(
                                              <MarshalAs(UnmanagedType.CustomMarshaler,
                                                          MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")>
                                              this As IUnknown,
                                              transferMethod As UInteger,
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                               MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")>
                                                lpInterface As MarshalledGuid,
                                              <MarshalAs(UnmanagedType.CustomMarshaler,
                                               MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[Mapi.NET.Tags[], Mapi.NET.IDsAndFlags, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null]]")>
                                                Props() As Tags,
                                              flags As UInteger) As HResult


End Class


End Namespace

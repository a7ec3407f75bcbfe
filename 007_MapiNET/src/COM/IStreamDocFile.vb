Imports System.Runtime.InteropServices
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Namespace COM
	''' <summary>
	''' Managed wrapper over a native doc-file stream. Each public method calls one delegate bound
	''' to a slot of the object's native function table, passing Me as the first argument.
	''' </summary>
	Public Class IStreamDocFile
		Inherits IUnknown
#Region "Delegates"

		Private Delegate Function D_Clone(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.COM.IStream")> ByRef newStream As IStream) As HResult

		Private Delegate Function D_Commit(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal grfCommitFlags As Int32) As HResult

		Private Delegate Function D_CopyTo(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.COM.IStream")> ByVal pstm As IStream, <MarshalAs(UnmanagedType.I8)> ByVal cb As Int64, <MarshalAs(UnmanagedType.I8)> ByRef pcbRead As Int64, <MarshalAs(UnmanagedType.I8)> ByRef written As Int64) As HResult

		Private Delegate Function D_LockRegion(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal libOffset As Int64, ByVal cb As Int64, ByVal dwLockType As Int32) As HResult

		Private Delegate Function D_Read(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal buf As IntPtr, ByVal len As UInt32, <Out> ByRef bytesRead As UInt32) As HResult

		Private Delegate Function D_Revert(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown) As HResult

		Private Delegate Function D_Seek(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal dlibMove As Int64, ByVal dwOrigin As Int32, ByRef newPosition As Int64) As HResult

		Private Delegate Function D_SetSize(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal libNewSize As Int64) As HResult

		Private Delegate Function D_Stat(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <[In](), Out()> ByVal pStatstg As IntPtr, ByVal grfStatFlag As Int32) As HResult

		Private Delegate Function D_UnlockRegion(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal libOffset As Int64, ByVal cb As Int64, ByVal dwLockType As Int32) As HResult

		Private Delegate Function D_Write(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal buf As IntPtr, ByVal len As UInt32, <Out> ByRef written As UInt32) As HResult
#End Region

#Region "Constructors"

		Public Sub New(ByVal prop As IntPtr)
			MyBase.New(prop, Mapi.NET.MapiGuids.Guids.IID_IStreamDocfile)
		End Sub

		''' <summary>
		''' Lets a derived wrapper supply its own interface id.
		''' </summary>
		Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
			MyBase.New(Unk, iid)
		End Sub

		Public Sub New(ByVal Unk As IUnknown)
			MyBase.New(Unk, Mapi.NET.MapiGuids.Guids.IID_IStreamDocfile)
		End Sub
#End Region

#Region "Methods"

		Protected Overrides Sub SetDelegates()
			' The base slots come first, so the base class binds its delegates before the stream
			' methods read theirs.
			MyBase.SetDelegates()
			' These assignments follow the stream's table order after the base slots, with each
			' NextMethodPtr call taking the next one. Moving or removing a line would bind a
			' delegate to another method's slot.
			__Read = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Read))
			__Write = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Write))
			__Seek = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Seek))
			__SetSize = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_SetSize))
			__CopyTo = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_CopyTo))
			__Commit = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Commit))
			__Revert = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Revert))
			__LockRegion = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_LockRegion))
			__UnlockRegion = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_UnlockRegion))
			__Stat = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Stat))
			__Clone = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_Clone))
		End Sub

		Public Function Read(ByRef buf As Byte(), ByVal CountToReadFromStream As UInt32, ByRef TotalBytesRead As UInt32) As HResult
			' A Nothing buffer means this method owns the allocation and may trim it. A buffer
			' supplied by the caller is never resized.
			Dim isFirstIt As Boolean = buf Is Nothing
			' With a count of 0, the bound is -1, so this makes an empty array.
			If buf Is Nothing Then buf = New Byte(CountToReadFromStream - 1) {}
			' Pinning keeps the array at a fixed address while native code writes into it. A
			' caller-supplied buffer must hold at least CountToReadFromStream bytes.
			Dim hbuf As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
			Dim hr As HResult = __Read(Me, hbuf.AddrOfPinnedObject(), CountToReadFromStream, TotalBytesRead)
			hbuf.Free()
			' Trims the array to what was actually read. For example, a count of 4096 with 100
			' bytes read leaves buf at 100 bytes. If nothing is read, buf keeps its full
			' zero-filled length.
			If isFirstIt AndAlso TotalBytesRead <> 0 Then
				Dim __buf As Byte() = New Byte(TotalBytesRead - 1) {}
				Buffer.BlockCopy(buf, 0, __buf, 0, CInt(TotalBytesRead))
				buf = __buf
			End If
			Return hr
		End Function

		''' <summary>
		''' The caller owns this memory, and it must hold CountToReadFromStream bytes for the whole
		''' call.
		''' </summary>
		Public Function Read(ByVal buf As IntPtr, ByVal CountToReadFromStream As UInt32, ByRef TotalBytesRead As UInt32) As HResult
			Return __Read(Me, buf, CountToReadFromStream, TotalBytesRead)
		End Function

		''' <summary>The Write method writes a specified number of bytes beginning at the current seek pointer in the stream to the open pointer in the stream. If the write operation is successful, the seek pointer is adjusted by the number of bytes written.</summary>
		'''<param name="buf"><p>Type: <c>const void*</c> A pointer to the buffer that contains the data to write to the stream.</p></param>
		'''<param name="CountToWriteToStream"><p>Type: <c>ULONG</c> The number of bytes of data to write to the stream.</p></param>
		'''<param name="TotalBytesWritten"><p>Type: <c>ULONG*</c> A pointer to the location where the actual number of bytes written to the stream is returned. You can set this parameter to be <c>NULL</c>. In this case, the number of bytes written is not returned.</p></param>
		Public Function Write(ByVal buf As Byte(), ByVal CountToWriteToStream As UInt32, ByRef TotalBytesWritten As UInt32) As HResult
			' A Nothing or empty array returns 0 without calling the stream, and TotalBytesWritten
			' is left as it was.
			If buf Is Nothing OrElse buf.Length = 0 Then Return 0
			' The count is passed as given, so it must not exceed buf.Length.
			Dim hbuf As GCHandle = GCHandle.Alloc(buf, GCHandleType.Pinned)
			Dim hr As HResult = __Write(Me, hbuf.AddrOfPinnedObject(), CountToWriteToStream, TotalBytesWritten)
			hbuf.Free()
			Return hr
		End Function

		''' <summary>The Write method writes a specified number of bytes beginning at the current seek pointer in the stream to the open pointer in the stream. If the write operation is successful, the seek pointer is adjusted by the number of bytes written.</summary>
		'''<param name="buf"><p>Type: <c>const void*</c> A pointer to the buffer that contains the data to write to the stream.</p></param>
		'''<param name="CountToWriteToStream"><p>Type: <c>ULONG</c> The number of bytes of data to write to the stream.</p></param>
		'''<param name="TotalBytesWritten"><p>Type: <c>ULONG*</c> A pointer to the location where the actual number of bytes written to the stream is returned. You can set this parameter to be <c>NULL</c>. In this case, the number of bytes written is not returned.</p></param>
		Public Function Write(ByVal buf As IntPtr, ByVal CountToWriteToStream As UInt32, ByRef TotalBytesWritten As UInt32) As HResult
			' The caller owns this memory, and it must stay valid for the whole call.
			Return __Write(Me, buf, CountToWriteToStream, TotalBytesWritten)
		End Function

		''' <summary>The Seek method changes the seek pointer to a new location. The new location is relative to either the beginning of the stream, the end of the stream, or the current seek pointer location.</summary>
		'''<param name="MoveCount">
		'''   <p>Type: <c>LARGE_INTEGER</c> Displacement to be added to the location indicated by the dwOrigin parameter. If dwOrigin is
		'''      <c>STREAM_SEEK_SET</c>, this is interpreted as an unsigned value rather than a signed value.</p>
		''' </param>
		'''<param name="Origin">
		'''   <p>Type: <c>DWORD</c> The origin for the displacement specified in dlibMove. The origin can be the beginning of the file, the current seek pointer, or the end of the file. The values for the starting point are defined in the following table.</p>
		''' </param>
		'''<param name="NewPosition">
		'''   <p>Type: <c>ULARGE_INTEGER*</c> A pointer to the location where this method writes the value of the new seek pointer from the beginning of the stream. You can set the plibNewPosition parameter to be NULL if you are not interested in the current seek pointer location. In this case, this method does not provide the new seek pointer location.</p>
		''' </param>
		Public Function Seek(ByVal MoveCount As Int64, ByVal Origin As Mapi.NET.Enums.Bookmarks, ByRef NewPosition As Int64) As HResult
			' The Bookmarks value is passed through as the native origin code.
			Return __Seek(Me, MoveCount, Origin, NewPosition)
		End Function

		''' <summary>The SetSize method changes the size of the stream object.</summary>
		Public Function SetSize(ByVal NewSize As Int64) As HResult
			Return __SetSize(Me, NewSize)
		End Function

		''' <summary>The CopyTo method copies a specified number of bytes from the current seek pointer in the stream to the current seek pointer in another stream. Both seek pointers are adjusted by the number of bytes actually read from the source stream and written to the destination stream, respectively.</summary>
		Public Function CopyTo(ByVal target As IStream, ByVal CountToReadFromStream As Int64, ByRef BytesReadFromStream As Int64, ByRef BytesWrittenToTarget As Int64) As HResult
			Return __CopyTo(Me, target, CountToReadFromStream, BytesReadFromStream, BytesWrittenToTarget)
		End Function

		''' <summary>The Commit method ensures that any changes made to a stream object that is open in transacted mode are reflected in the parent storage. If the stream is open in direct mode, Commit has no effect other than flushing all memory buffers to the next-level storage object.</summary>
		Public Function Commit(ByVal CommitFlags As StatStg.STGC) As HResult
			Return __Commit(Me, CommitFlags)
		End Function

		''' <summary>The Revert method discards all changes that have been made since the last commit operation. It is valid only when the stream object is open in transacted mode.</summary>
		Public Function Revert() As HResult
			Return __Revert(Me)
		End Function

		''' <summary>The LockRegion method restricts access to a specified range of bytes in the stream. Supporting this functionality is optional because some file systems do not provide this capability. This method always returns STG_E_INVALIDFUNCTION in such cases.</summary>
		Public Function LockRegion(ByVal Offset As Int64, ByVal LengthToLock As Int64, ByVal LockType As StatStg.LockTypes) As HResult
			Return __LockRegion(Me, Offset, LengthToLock, LockType)
		End Function

		''' <summary>The UnlockRegion method removes the access restriction on a range of bytes previously restricted with the LockRegion method.</summary>
		Public Function UnlockRegion(ByVal Offset As Int64, ByVal LengthToUnlock As Int64, ByVal LockType As StatStg.LockTypes) As HResult
			Return __UnlockRegion(Me, Offset, LengthToUnlock, LockType)
		End Function

		''' <summary>
		'''   <p>The Stat method retrieves the STATSTG structure for this stream. You then need to call FreeMem to free the pwcsName member
		'''      of the STATSTG structure.</p>
		'''   <p>You must set the grfStatFlag value to indicate if you want the pwcsName (Name member of STATSTG) member to be returned. If you do
		'''      not set the STATFLAG_NONAME bit, you must call FreeMem on the pwcsName member of the STATSTG structure when you are done with it.</p>
		''' </summary>
		''' <param name="StatStg">
		'''   <p>Type: <c cls="STATSTG">STATSTG</c>* Pointer to an STATSTG structure where this method puts information about this stream.</p>
		'''   <p> The pwcsName (Name member) is the name of this stream.</p>
		'''   <p> The type member is STGTY_STREAM.</p>
		'''   <p> The cbSize member is the size, in bytes, of this stream.</p>
		'''   <p> The clsid member is CLSID_NULL.</p>
		'''   <p> The grfMode member is the access mode specified for stream access.</p>
		''' </param>
		Public Function Stat(ByRef StatStg As StatStg, ByVal StatFlag As StatStg.Flags) As HResult
			Dim ret As HResult
			' Scratch block of StatStg.SizeOf bytes that the native method fills.
			Dim arr As Byte() = CType(Array.CreateInstance(GetType(Byte), StatStg.SizeOf), Byte())
			Dim h As GCHandle = GCHandle.Alloc(arr, GCHandleType.Pinned)
			Dim ptr As IntPtr
			Try
				ptr = h.AddrOfPinnedObject()
				ret = __Stat(Me, ptr, StatFlag)

				' On failure, StatStg keeps the value the caller passed in.
				If ret.Success Then
					' The structure is read from the pinned block before the Finally frees the
					' handle. Reading it after the unpin could see memory the GC has moved.
					StatStg = New StatStg(ptr)
				End If

				' Returning inside Try still runs the Finally, so the handle is freed on every
				' path, including when the native call throws.
				Return ret
			Finally
				h.Free()
			End Try
		End Function

		''' <summary>The Clone method creates a new stream object that references the same bytes as the original stream but provides a separate seek pointer to those bytes.</summary>
		Public Function Clone(ByRef newStream As IStream) As HResult
			Return __Clone(Me, newStream)
		End Function
#End Region

#Region "Members"

		''' <summary>
		''' These are Nothing until SetDelegates runs. Calling a method before binding fails with a
		''' null reference.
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
#End Region

	End Class
End Namespace

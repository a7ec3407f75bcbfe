' Wraps the COM structured-storage IStorage interface. SetDelegates binds one delegate per native
' method in slot order, and each public method forwards to its delegate with the wrapper itself as
' the first argument. Reserved and must-be-null arguments are filled with zero inside the
' wrappers, and any value a caller passes for one is not forwarded. CopyTo and SetElementTimes
' build native memory for their calls, namely a null-terminated array of wide-string pointers and
' 8-byte file times. They free it in a Finally block once the native method returns. Streams,
' child storages, enumerators and status records come back through ByRef arguments that the custom
' marshaller fills in after the native call.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Structs
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Utils

Namespace COM
    Public Class IStorage : Inherits IUnknown
        ''' <summary>
        ''' Wraps a raw native interface pointer under IID_IStorage.
        ''' </summary>
        Public Sub New(ByVal prop As IntPtr)
            MyBase.New(prop, Mapi.NET.MapiGuids.Guids.IID_IStorage)
        End Sub

        ''' <summary>
        ''' Lets a derived class pass its own interface GUID instead of IID_IStorage.
        ''' </summary>
        Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        ''' <summary>
        ''' Wraps an existing wrapper object under IID_IStorage.
        ''' </summary>
        Public Sub New(ByVal Unk As IUnknown)
            MyBase.New(Unk, Mapi.NET.MapiGuids.Guids.IID_IStorage)
        End Sub


        ''' <summary>
        ''' There is one delegate per native method, each assigned only in SetDelegates. A public
        ''' method called before that assignment would invoke a null delegate.
        ''' </summary>
        Private __CreateStream As D_CreateStream
        Private __OpenStream As D_OpenStream
        Private __CreateStorage As D_CreateStorage
        Private __OpenStorage As D_OpenStorage
        Private __CopyTo As D_CopyTo
        Private __MoveElementTo As D_MoveElementTo
        Private __Commit As D_Commit
        Private __Revert As D_Revert
        Private __EnumElements As D_EnumElements
        Private __DestroyElement As D_DestroyElement
        Private __RenameElement As D_RenameElement
        Private __SetElementTimes As D_SetElementTimes
        Private __SetClass As D_SetClass
        Private __SetStateBits As D_SetStateBits
        Private __Stat As D_Stat

        Protected Overrides Sub SetDelegates()
            ' Base slots come first. The fifteen assignments below must keep this exact order,
            ' because each NextMethodPtr call consumes the next function pointer, so swapping two
            ' lines would bind a delegate to the wrong native method.
            MyBase.SetDelegates()

            __CreateStream = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateStream))
            __OpenStream = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenStream))
            __CreateStorage = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateStorage))
            __OpenStorage = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenStorage))
            __CopyTo = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyTo))
            __MoveElementTo = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_MoveElementTo))
            __Commit = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Commit))
            __Revert = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Revert))
            __EnumElements = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_EnumElements))
            __DestroyElement = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DestroyElement))
            __RenameElement = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_RenameElement))
            __SetElementTimes = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetElementTimes))
            __SetClass = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetClass))
            __SetStateBits = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetStateBits))
            __Stat = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Stat))
        End Sub

        ''' <summary>
        ''' Names go through the custom marshaller's String form, and the created stream comes back
        ''' through ppstm.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_CreateStream(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String, ByVal grfMode As STGM, ByVal reserved1 As UInt32, ByVal reserved2 As UInt32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStream]")> ByRef ppstm As IStream) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Both reserved arguments are always sent as 0. ppstm is filled by the marshaller after
        ''' the native call, so its prior value is not used as input.
        ''' </summary>
        Public Function CreateStream(ByVal Name As String, ByVal grfMode As STGM, ByRef ppstm As IStream) As Mapi.NET.Structs.HResult
            Return __CreateStream(Me, Name, grfMode, 0, 0, ppstm)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_OpenStream(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String, ByVal reserved1 As IntPtr, ByVal grfMode As STGM, ByVal reserved2 As UInt32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStream]")> ByRef ppstm As IStream) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' The caller's reserved1 is not forwarded. IntPtr.Zero and 0 are always sent for the two
        ''' reserved arguments, so only Name and grfMode reach the native method.
        ''' </summary>
        Public Function OpenStream(ByVal Name As String, ByVal reserved1 As IntPtr, ByVal grfMode As STGM, ByRef ppstm As IStream) As Mapi.NET.Structs.HResult
            Return __OpenStream(Me, Name, IntPtr.Zero, grfMode, 0, ppstm)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_CreateStorage(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String, ByVal grfMode As STGM, ByVal reserved1 As UInt32, ByVal reserved2 As UInt32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStorage]")> ByRef stg As IStorage) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Both reserved arguments are sent as 0, and the new child storage is returned in stg
        ''' through the IStorage marshaller.
        ''' </summary>
        Public Function CreateStorage(ByVal Name As String, ByVal grfMode As STGM, ByRef stg As IStorage) As Mapi.NET.Structs.HResult
            Return __CreateStorage(Me, Name, grfMode, 0, 0, stg)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_OpenStorage(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String, ByVal pstgPriority_MustBeNull As IntPtr, ByVal grfMode As STGM, ByVal snbExclude_MustBeNull As IntPtr, ByVal reserved As UInt32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStorage]")> ByRef stg As IStorage) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' The priority storage and exclusion list are both passed as null pointers and the
        ''' reserved value as 0, so only the name and mode reach the native method.
        ''' </summary>
        Public Function OpenStorage(ByVal Name As String, ByVal grfMode As STGM, ByRef stg As IStorage) As Mapi.NET.Structs.HResult
            Return __OpenStorage(Me, Name, IntPtr.Zero, grfMode, IntPtr.Zero, 0, stg)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_CopyTo(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal ciidExclude As UInt32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid[], mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByRef rgiidExclude As Guid(), ByVal snbExclude As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IStorage]")> ByVal pstgDest As IStorage) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Converts the managed name list into an SNB, a block of pointer slots with one per name
        ''' plus a trailing null, each pointing at a CoTaskMem wide string. For two names in a
        ''' 64-bit process the block is 3 * 8 = 24 bytes, with string pointers at offsets 0 and 8
        ''' and zero at 16. An empty array gives an 8-byte block holding only the terminator. A null
        ''' StorageNamesExcluded fails at .Length before anything is allocated.
        ''' </summary>
        Public Function CopyTo(ByVal ciidExclude As UInt32, ByRef rgiidExclude As Guid(), ByVal StorageNamesExcluded As String(), ByVal Destination As IStorage) As Mapi.NET.Structs.HResult
            Dim snbExclude_packed As IntPtr = Marshal.AllocCoTaskMem(StorageNamesExcluded.Length * IntPtr.Size + IntPtr.Size)

            For i As Integer = 0 To StorageNamesExcluded.Length - 1
                ' Each name is copied as a wide string. Its pointer is stored at slot i of the
                ' block.
                Marshal.WriteIntPtr(snbExclude_packed, i * IntPtr.Size, Marshal.StringToCoTaskMemUni(StorageNamesExcluded(i)))
            Next
            ' The native side receives no count of excluded names, so this null slot is the only
            ' marker of where the list ends.
            Marshal.WriteIntPtr(snbExclude_packed, StorageNamesExcluded.Length * IntPtr.Size, IntPtr.Zero)

            Try
                ' ciidExclude is passed exactly as given and is not derived from the length of
                ' rgiidExclude, which is ByRef and marshalled as a Guid array.
                Return __CopyTo(Me, ciidExclude, rgiidExclude, snbExclude_packed, Destination)
            Finally
                ' Runs whether the native call returns or throws. Each string is freed by reading
                ' its pointer back from its slot, and only then is the block holding those
                ' pointers released.
                For i As Integer = 0 To StorageNamesExcluded.Length - 1
                    Marshal.FreeCoTaskMem(Marshal.ReadIntPtr(snbExclude_packed, i * IntPtr.Size))
                Next
                Marshal.FreeCoTaskMem(snbExclude_packed)
            End Try
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_MoveElementTo(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal DestStorage As IStorage, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal NewName As String, ByVal grfFlags As STGM) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Destination is typed IStorage but goes through the IUnknown marshaller. Name and NewName
        ''' go through the String form, and grfFlags is passed as given.
        ''' </summary>
        Public Function MoveElementTo(ByVal Name As String, ByVal Destination As IStorage, ByVal NewName As String, ByVal grfFlags As STGM) As Mapi.NET.Structs.HResult
            Return __MoveElementTo(Me, Name, Destination, NewName, grfFlags)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_Commit(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal grfCommitFlags As StatStg.STGC) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' CommitFlags is passed straight through as an STGC value. For a transacted storage this
        ''' is the call that publishes pending changes.
        ''' </summary>
        Public Function Commit(ByVal CommitFlags As StatStg.STGC) As Mapi.NET.Structs.HResult
            Return __Commit(Me, CommitFlags)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_Revert(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Sends only the wrapper itself. For a transacted storage, Revert discards changes made
        ''' since the last commit.
        ''' </summary>
        Public Function Revert() As Mapi.NET.Structs.HResult
            Return __Revert(Me)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_EnumElements(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal reserved1 As UInt32, ByVal reserved2 As IntPtr, ByVal reserved3 As UInt32, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IEnumSTATSTG]")> ByRef ppEnum As IEnumSTATSTG) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' The three reserved arguments are sent as 0, null and 0. Enumerator receives the element
        ''' enumerator through the IEnumSTATSTG marshaller.
        ''' </summary>
        Public Function EnumElements(ByRef Enumerator As IEnumSTATSTG) As Mapi.NET.Structs.HResult
            Return __EnumElements(Me, 0, IntPtr.Zero, 0, Enumerator)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_DestroyElement(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Removes the named stream or storage element from this storage. The name is marshalled
        ''' like the other string arguments.
        ''' </summary>
        Public Function DestroyElement(ByVal Name As String) As Mapi.NET.Structs.HResult
            Return __DestroyElement(Me, Name)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_RenameElement(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal OldName As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal NewName As String) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' Both names are marshalled as strings and sent in old-then-new order, matching the native
        ''' parameter order.
        ''' </summary>
        Public Function RenameElement(ByVal OldName As String, ByVal NewName As String) As Mapi.NET.Structs.HResult
            Return __RenameElement(Me, OldName, NewName)
        End Function

        ''' <summary>
        ''' The three times travel as raw pointers so each one can be null independently of the
        ''' others.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_SetElementTimes(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal Name As String, ByVal pctime As IntPtr, ByVal patime As IntPtr, ByVal pmtime As IntPtr) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' A DateTime equal to Nothing, its default value, leaves its pointer at IntPtr.Zero, so
        ''' the native method receives null for that time. Any other value is written into its own
        ''' 8-byte block as a FILETIME from ToFileTime, which converts local time to UTC. For
        ''' example, with only ModifyTime set, one block is allocated and the create and access
        ''' pointers stay null.
        ''' </summary>
        Public Function SetElementTimes(ByVal Name As String, ByVal CreateTime As DateTime, ByVal AccessTime As DateTime, ByVal ModifyTime As DateTime) As Mapi.NET.Structs.HResult
            Dim ctime_packed As IntPtr
            If CreateTime <> Nothing Then
                ctime_packed = Marshal.AllocCoTaskMem(8)
                Marshal.WriteInt64(ctime_packed, CreateTime.ToFileTime)
            End If

            Dim atime_packed As IntPtr
            If AccessTime <> Nothing Then
                atime_packed = Marshal.AllocCoTaskMem(8)
                Marshal.WriteInt64(atime_packed, AccessTime.ToFileTime)
            End If

            Dim mtime_packed As IntPtr
            If ModifyTime <> Nothing Then
                mtime_packed = Marshal.AllocCoTaskMem(8)
                Marshal.WriteInt64(mtime_packed, ModifyTime.ToFileTime)
            End If

            Try
                Return __SetElementTimes(Me, Name, ctime_packed, atime_packed, mtime_packed)
            Finally
                ' For IntPtr, comparing with Nothing tests against IntPtr.Zero, so only the blocks
                ' allocated above are freed and null pointers are skipped.
                If ctime_packed <> Nothing Then
                    Marshal.FreeCoTaskMem(ctime_packed)
                End If

                If atime_packed <> Nothing Then
                    Marshal.FreeCoTaskMem(atime_packed)
                End If

                If mtime_packed <> Nothing Then
                    Marshal.FreeCoTaskMem(mtime_packed)
                End If
            End Try
        End Function

        ''' <summary>
        ''' SetClass takes a Guid, and at the call it is converted to this delegate's MarshalledGuid
        ''' parameter, which the custom marshaller's Guid form passes to the native side.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_SetClass(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> ByVal clsid As MarshalledGuid) As Mapi.NET.Structs.HResult
        Public Function SetClass(ByVal clsid As Guid) As Mapi.NET.Structs.HResult
            Return __SetClass(Me, clsid)
        End Function

        ''' <summary>
        ''' grfMask selects which bits of grfStateBits are applied, and bits outside the mask are
        ''' left unchanged.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_SetStateBits(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, ByVal grfStateBits As UInt32, ByVal grfMask As UInt32) As Mapi.NET.Structs.HResult
        ''' <summary>
        ''' pstatstg is ByRef, so the StatStg marshaller fills the caller's structure after the
        ''' native call returns.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)>
        Private Delegate Function D_Stat(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> ByVal this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.StatStg]")> ByRef pstatstg As StatStg, ByVal grfStatFlag As StatStg.Flags) As Mapi.NET.Structs.HResult

        ''' <summary>
        ''' flags is passed through unchanged and controls what the native Stat fills into status.
        ''' </summary>
        Public Function Stat(ByRef status As StatStg, ByVal flags As StatStg.Flags) As Mapi.NET.Structs.HResult
            Return __Stat(Me, status, flags)
        End Function
    End Class
End Namespace

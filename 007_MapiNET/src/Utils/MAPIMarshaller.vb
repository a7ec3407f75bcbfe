' Converts between the library's wrapper types and the raw pointers passed to and from MAPI, as
' the runtime custom marshaller for any parameter declared with it. The type argument T picks the
' conversion, and the cookie string picks a variant such as Unicode text or an in/out
' pointer-to-array layout. MarshalManagedToNative builds native blocks with the MAPI allocators,
' CleanUpNativeData releases them through MapiBuffers with the release type that fits their
' layout, and MarshalNativeToManaged reads native results into wrappers, registering most received
' buffers with MapiBuffers. Two per-instance dictionaries carry state from an outbound conversion
' to the later cleanup or read-back.
Imports System.Runtime.InteropServices
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.EIDs
Imports Mapi.NET.StructuredStorage
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Wrappers

Namespace Utils
#Region "Custom Marshaller"

''' <summary>
''' A Custom Marshaller to take care of marshalling of some unusual COM objects and structs
'''
'''This is useful, for example, when dealing with types not natively supported by the CLR (like VBScript Dictionary) that will be marshalled via IntPtrs
'''
'''Usage is simple, simply decorate the relevant property or parameter, etc:
'''<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Whatever)))> _
'''Public Data As Whatever
'''
'''A Cookie approach allows the Marshaller to be used a bit more dynamically.
''' </summary>
''' <typeparam name="T"></typeparam>
Friend Class MapiMarshaller(Of T)
    Implements ICustomMarshaler

    ''' <summary>
    ''' Holds the MarshalCookie text; branches compare it with "Unicode", "InOut" and "UNI", and
    ''' Nothing or empty selects each type's default layout.
    ''' </summary>
    Private _cookie As String
    ''' <summary>
    ''' Maps an address list pointer made by MarshalManagedToNative to the extra buffers
    ''' ToMapiBuffer reported for it, so CleanUpNativeData can release them along with the list.
    ''' </summary>
    Private _additionalBuffersToFree As New Dictionary(Of IntPtr, List(Of IntPtr))
    ''' <summary>
    ''' Maps the pointer of an outbound problem array to the count it was created with, for the
    ''' check in MarshalNativeToManaged.
    ''' </summary>
    Private _problemArrayCountTracker As New Dictionary(Of IntPtr, Integer)
    'Cache the values for reuse...
    Private Shared _cachedValues As New Hashtable()

    Public Sub New()
        'This default constructor is shared by all usage of the Marshaller
    End Sub

    Public Sub New(cookie As String)
        'This constructor is called specific to the cookie value 
        _cookie = cookie
    End Sub

    Public ReadOnly Property Cookie As String
        Get
            Return _cookie
        End Get
    End Property

    Public Sub CleanUpManagedData(ManagedObj As Object) Implements ICustomMarshaler.CleanUpManagedData
        'We should not need to do anything with managed object, regardless of type...
        Return
    End Sub

    ''' <summary>
    ''' Releases a native block made for the call, using the release type that matches T's layout;
    ''' types not listed here are left alone.
    ''' </summary>
    Public Sub CleanUpNativeData(pNativeData As IntPtr) Implements ICustomMarshaler.CleanUpNativeData
        ' A null pointer means nothing was allocated, for example for a Nothing argument.
        If pNativeData = IntPtr.Zero Then Return
        Dim type = GetType(T)

        If type = GetType(Wrappers.PropValue) Then
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeBuffer, True)
        ElseIf type = GetType(Tags()) OrElse type = GetType(Structs.PropTag()) OrElse type = GetType(Structs.SMAPIERROR) OrElse
               type = GetType(StatStg) Then
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeBuffer, True)
        ElseIf type = GetType(Wrappers.NamedProp()) Then
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeBuffer, True)
        ElseIf type = GetType(String) OrElse type = GetType(Guid) OrElse type = GetType(Guid()) OrElse type = GetType(Wrappers.PropValue()) OrElse
               type = GetType(LPEntryIDList) OrElse type = GetType(LPPropNames) OrElse type = GetType(Wrappers.Problem()) Then
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeBuffer, True)
        ElseIf type = GetType(LPADRList) Then
            ' The address list is released as a list first, then each separately reported buffer
            ' from ToMapiBuffer is freed on its own.
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeAddrList, True)
            If _additionalBuffersToFree.ContainsKey(pNativeData) Then
                For Each additionalBuffer In _additionalBuffersToFree(pNativeData)
                    MapiBuffers.Release(additionalBuffer, BufferManager.ReleaseType.FreeBuffer, True)
                Next
            End If
        ElseIf type = GetType(Wrappers.RowListForModifyTable) Then
            ' Row lists built by ToLPRowList use their own release type.
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeRowList, True)
        ElseIf type = GetType(Wrappers.TableRow()) Then
            ' Row sets read back as TableRow() use the row-set release type.
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeSRows, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0, the default Integer value, because the body has no Return.
    ''' </summary>
    Public Function GetNativeDataSize() As Integer Implements ICustomMarshaler.GetNativeDataSize
    End Function

    ''' <summary>
    ''' Builds the native form of ManagedObj for T. ret starts as IntPtr.Zero, so a Nothing argument
    ''' or an unmatched type passes a null pointer unless a branch returns early.
    ''' </summary>
    Public Function MarshalManagedToNative(ManagedObj As Object) As IntPtr Implements ICustomMarshaler.MarshalManagedToNative
        Dim ret As IntPtr

        Dim type = GetType(T)

        If type Is GetType(LPADRList) Then
            If ManagedObj IsNot Nothing Then
                Dim additionalBuffers As List(Of IntPtr) = Nothing
                ' ToMapiBuffer reports buffers outside the main block; they are stored under the
                ' returned pointer so CleanUpNativeData can find them.
                ret = CType(ManagedObj, AddressList).ToMapiBuffer(additionalBuffers)
                _additionalBuffersToFree(ret) = additionalBuffers
            End If
        ElseIf type Is GetType(SSortOrderSet) Then
            If ManagedObj IsNot Nothing Then
                ' Relies on the conversion from SSortOrderSet to IntPtr.
                ret = CType(ManagedObj, SSortOrderSet)
            End If
        ElseIf type Is GetType(RowListForModifyTable) Then
            If ManagedObj IsNot Nothing Then
                ret = CType(ManagedObj, RowListForModifyTable).ToLPRowList
            End If
        ElseIf type Is GetType(IMAPIProp) Then
            If ManagedObj IsNot Nothing Then
                Dim ComWrapper = CType(ManagedObj, IMAPIProp)
                ' Marks the wrapper as used before its raw pointer is handed out; the other
                ' interface branches also use ToPointer(False).
                ComWrapper.UpdateLastUseOfInterface()
                ret = ComWrapper.ToPointer(False)
            End If
        ElseIf type Is GetType(IUnknown) Then
            If ManagedObj IsNot Nothing Then
                Dim ComWrapper = CType(ManagedObj, IUnknown)
                ComWrapper.UpdateLastUseOfInterface()
                ret = ComWrapper.ToPointer(False)
            End If
        ElseIf type Is GetType(MapiStream) Then
            If ManagedObj IsNot Nothing Then
                Dim strm = CType(ManagedObj, MapiStream)
                ' Returned directly through MapiStream's conversion to IntPtr, skipping the shared
                ' Return at the end.
                Return strm
            End If
        ElseIf type Is GetType(IStream) Then
            If ManagedObj IsNot Nothing Then
                Dim strm = CType(ManagedObj, IStream)
                ret = strm.ToPointer(False)
            End If
        ElseIf type Is GetType(IStorage) Then
            If ManagedObj IsNot Nothing Then
                Dim stor = CType(ManagedObj, IStorage)
                ret = stor.ToPointer(False)
            End If
        ElseIf type Is GetType(String) Then
            Dim s = CType(ManagedObj, String)
            ' Nothing and the empty string both become a null pointer.
            If String.IsNullOrEmpty(s) Then Return IntPtr.Zero
            ' Text that starts with the two-character marker is written as UTF-16 without the
            ' marker. For a length of 4 (marker plus "ab"), 6 bytes are allocated, 4 bytes of text
            ' are copied and the 2-byte terminator is written at offset 4.
            If s.StartsWith(ChrW(255) & ChrW(254)) Then
                'MarshalAs(UnmanagedType.BStr)
                If __.MapiAllocateBuffer((s.Length * 2) - 2, ret) = Enums.Mapi_Error.Success Then
                    Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(s.ToCharArray(), 2, s.Length - 2), 0, ret, (s.Length * 2) - 4)
                    Marshal.WriteInt16(ret, (s.Length * 2) - 4, 0)
                End If
            ElseIf Cookie = "Unicode" Then
                ' Unicode cookie: UTF-16 text plus a two-byte terminator, so "abc" takes 8 bytes
                ' with the terminator at offset 6.
                If __.MapiAllocateBuffer((s.Length * 2) + 2, ret) = Enums.Mapi_Error.Success Then
                    Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(s), 0, ret, s.Length * 2)
                    Marshal.WriteInt16(ret, s.Length * 2, 0)
                End If
            Else
                ' Default: the text is encoded with the system default code page and ended with
                ' one zero byte. The size comes from the encoded bytes, not from s.Length, because
                ' one character can take several bytes.
                Dim ansiBytes = System.Text.Encoding.Default.GetBytes(s)
                If __.MapiAllocateBuffer(ansiBytes.Length + 1, ret) = Enums.Mapi_Error.Success Then
                    Marshal.Copy(ansiBytes, 0, ret, ansiBytes.Length)
                    Marshal.WriteByte(ret, ansiBytes.Length, 0)
                End If
            End If
        ElseIf type Is GetType(Guid) Then
            If ManagedObj Is Nothing Then Return IntPtr.Zero
            ' The argument is converted through MarshalledGuid; a null value gives a zero pointer,
            ' and otherwise its 16 bytes are copied into a new MAPI buffer.
            Dim g = CType(ManagedObj, MarshalledGuid)
            If g.IsNull Then
                ret = 0
            Else
                __.MapiAllocateBuffer(16, ret)
                Marshal.Copy(g.ToByteArray, 0, ret, 16)
            End If
        ElseIf type Is GetType(Tags()) Then
            Dim tagArray = CType(ManagedObj, Tags())
            ' Nothing and empty arrays both give a null pointer.
            If tagArray Is Nothing Then Return IntPtr.Zero
            If tagArray.Count = 0 Then Return IntPtr.Zero
            If String.IsNullOrEmpty(Cookie) Then
                ' Default layout: a 4-byte count followed by each tag as a 4-byte unsigned value.
                ' Three tags take 16 bytes, with the count at offset 0 and the tags at 4, 8 and
                ' 12, because the loop starts i at 1.
                __.MapiAllocateBuffer(tagArray.Length * 4 + 4, ret)
                Marshal.WriteInt32(ret, tagArray.Length)
                For i = 1 To tagArray.Length
                    Marshal.Copy(BitConverter.GetBytes(CType(tagArray(i - 1), UInteger)), 0, CType(ret, IntPtr) + (i * 4), 4)
                Next
            ElseIf Cookie = "InOut" Then
                ' InOut layout: ret is a pointer-sized cell holding the address of a
                ' count-and-tags array, allocated with MapiAllocateMore against ret so it belongs
                ' to ret's block.
                __.MapiAllocateBuffer(IntPtr.Size, ret)
                Dim ptPropArray As IntPtr
                __.MapiAllocateMore(tagArray.Length * 4 + 4, ret, ptPropArray)
                Marshal.WriteInt32(ptPropArray, tagArray.Length)
                For i = 1 To tagArray.Length
                    Marshal.Copy(BitConverter.GetBytes(CType(tagArray(i - 1), UInteger)), 0, CType(ptPropArray, IntPtr) + (i * 4), 4)
                Next
                Marshal.WriteIntPtr(ret, ptPropArray)
            End If
        ElseIf type Is GetType(Guid()) Then
            Dim gs = CType(ManagedObj, MarshalledGuid())
            ' Nothing gives a null pointer, but an empty array still gets a zero-length buffer, so
            ' the native side sees a non-null pointer.
            If gs Is Nothing Then Return Nothing
            If gs.Length = 0 Then
                __.MapiAllocateBuffer(0, ret)
                Return ret
            End If
            ' The guids are packed back to back at 16 bytes each, so the third starts at offset
            ' 32.
            __.MapiAllocateBuffer(16 * gs.Length, ret)
            For i = 0 To gs.Length - 1
                Marshal.Copy(gs(i).ToByteArray, 0, CType(ret, IntPtr) + (i * 16), 16)
            Next
        ElseIf type Is GetType(NamedProp()) Then
            Dim namedProps = CType(ManagedObj, NamedProp())
            ' A single null entry stands for no names and gives a null pointer.
            If (namedProps.Length = 1) AndAlso (namedProps(0).IsNull) Then Return IntPtr.Zero
            ' ret holds one pointer per name, and pPropNames is one block for the name structures.
            ' Both of these, and each guid and string allocated below, hang off ret through
            ' MapiAllocateMore.
            Dim hr = __.MapiAllocateBuffer(IntPtr.Size * namedProps.Length, ret)
            Dim pPropNames As IntPtr
            hr = __.MapiAllocateMore(namedProps.Length * PropName.Size, ret, pPropNames)
            ' GetIDsFromNames takes an array of pointers, one cell per entry.
            Dim cell = ret
            ' ctr moves through the structure block in three pointer-sized slots per entry: guid
            ' pointer, kind, then string pointer or numeric id. With two names in a 64-bit
            ' process, the cells at ret and ret+8 point to pPropNames and pPropNames+24.
            Dim ctr = pPropNames
            For Each prop In namedProps
                Marshal.WriteIntPtr(cell, ctr) : cell += IntPtr.Size
                Dim pGuid As IntPtr
                __.MapiAllocateMore(16, ret, pGuid)
                Marshal.Copy(prop.Guid.ToByteArray, 0, pGuid, 16)
                Marshal.WriteIntPtr(ctr, pGuid)
                ctr += IntPtr.Size
                ' The kind is written as a 4-byte value but still takes up a whole pointer slot.
                Marshal.WriteInt32(ctr, CType(prop.Kind, Integer))
                ctr += IntPtr.Size
                If prop.Kind = NamedPropKind.kindName Then
                    Dim pName As IntPtr
                    ' String names are written as UTF-16 with a two-byte terminator.
                    __.MapiAllocateMore((prop.StringName.Length * 2) + 2, ret, pName)
                    Marshal.Copy(System.Text.Encoding.Unicode.GetBytes(prop.StringName), 0, pName, prop.StringName.Length * 2)
                    Marshal.WriteInt16(pName, prop.StringName.Length * 2, 0)
                    Marshal.WriteIntPtr(ctr, pName)
                Else
                    Marshal.WriteInt32(ctr, prop.NumericName)
                End If
                ctr += IntPtr.Size
            Next
        ElseIf type Is GetType(Wrappers.PropValue) Then
            Dim pv = CType(ManagedObj, PropValue)
            ' The value is written into a new block of SPropValue.SizeOf bytes, which is recorded
            ' as its root buffer before ToMapiBuffer runs.
            __.MapiAllocateBuffer(SPropValue.SizeOf, ret)
            pv._rootBuffer = ret
            CType(pv, SPropValue).ToMapiBuffer(pv._rootBuffer)
            pv.NoFinalizer()
        ElseIf type Is GetType(PropValue()) Then
            Dim pvs = CType(ManagedObj, PropValue())
            ' Nothing or an empty array gives a null pointer.
            If pvs Is Nothing Then Return 0
            If pvs.Length = 0 Then Return 0
            Dim mapiPVs As SPropValues
            ' Builds one contiguous array in which every value shares ret as its root buffer and
            ' is written at offset ctr. Three values land at offsets 0, SizeOf and twice SizeOf.
            Dim hr = __.MapiAllocateBuffer(pvs.Length * SPropValue.SizeOf, ret)
            If hr = Enums.Mapi_Error.Success Then
                mapiPVs.ValueCount = pvs.Length
                Dim ctr = 0
                For Each pv As PropValue In pvs
                    pv._rootBuffer = ret
                    CType(pv, SPropValue).ToMapiBuffer(pv._rootBuffer + ctr)
                    ctr += SPropValue.SizeOf
                    pv.NoFinalizer()
                Next
            Else
                ' An allocation failure is raised as a MapiException carrying the MAPI code.
                Throw New MapiException(hr)
            End If
        ElseIf type Is GetType(Wrappers.Problem()) Then
            Dim PropProblems = CType(ManagedObj, Wrappers.Problem())
            ' Only the InOut cookie is handled: ret becomes a pointer-sized cell holding the
            ' address of an LPSPropProblems created with the array's length. Any other cookie
            ' leaves ret zero.
            If Cookie = "InOut" Then
                Dim hr = __.MapiAllocateBuffer(IntPtr.Size, ret)
                Dim PropProblemsStruct = LPSPropProblems.CreateInstance(PropProblems.Length)
                ' The count handed to the native side is recorded under the new array's pointer.
                ' MarshalNativeToManaged of the same instance skips this array's entries if it
                ' reads back a smaller count.
                _problemArrayCountTracker(PropProblemsStruct._ptr) = PropProblems.Length
                Marshal.WriteIntPtr(ret, PropProblemsStruct)
            End If
        ElseIf type Is GetType(LPSPropValues) Then
            ' These pointer wrappers pass their own pointer through their IntPtr conversion.
            Return CType(ManagedObj, LPSPropValues)
        ElseIf type Is GetType(LPEntryIDList) Then
            Return CType(ManagedObj, LPEntryIDList)
        ElseIf type Is GetType(LPPropNames) Then
            Return CType(ManagedObj, LPPropNames)
        ElseIf type Is GetType(IMessage) Then
            CType(ManagedObj, IMessage).UpdateLastUseOfInterface()
            ret = CType(ManagedObj, IMessage).ToPointer(False)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Turns a pointer from MAPI into the managed form for T. Buffer results go to MapiBuffers.Add
    ''' after they are read, interface results are wrapped without it, and unmatched types give
    ''' Nothing.
    ''' </summary>
    Public Function MarshalNativeToManaged(pNativeData As IntPtr) As Object Implements ICustomMarshaler.MarshalNativeToManaged
        Dim type = GetType(T)

        If type Is GetType(LPADRList) Then
            Dim ret = AddressList.FromMapiBuffer(pNativeData)
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(ADREntry) Then
            ' The entry is converted to a Recipient first; only then is its buffer added and
            ' released with the row-set release type.
            Dim row = CType(Marshal.PtrToStructure(pNativeData, GetType(ADREntry)), ADREntry)
            Dim ret = CType(row.Props, Recipient)
            MapiBuffers.Add(pNativeData)
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeSRows, True)
            Return ret
        ElseIf type Is GetType(TableRow()) Then
            Dim ret = CType(pNativeData, SRowSet).Rows.Cast(Of TableRow).ToArray
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(Wrappers.PropValue) Then
            MapiBuffers.Add(pNativeData)
            Dim propValueSize = SPropValue.SizeOf
            Dim ret = CType(CType(pNativeData, SPropValue), Wrappers.PropValue)
            Return ret
        ElseIf type Is GetType(StatStg) Then
            Dim ret = New StatStg(pNativeData)
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(IUnknown) Then
            ' Interface pointers are wrapped directly. IUnknown is created with False, and the
            ' other wrappers use their one-argument constructor.
            Return New IUnknown(pNativeData, False)
#Region "Interfaces"
        ElseIf type Is GetType(IStream) Then
            Return New IStream(pNativeData)
        ElseIf type Is GetType(IPropData) Then
            Return New IPropData(pNativeData)
        ElseIf type Is GetType(IProviderAdmin) Then
            Return New IProviderAdmin(pNativeData)
        ElseIf type Is GetType(IMsgServiceAdmin) Then
            Return New IMsgServiceAdmin(pNativeData)
        ElseIf type Is GetType(IMsgServiceAdmin2) Then
            Return New IMsgServiceAdmin2(pNativeData)
        ElseIf type Is GetType(IMAPISession) Then
            Return New IMAPISession(pNativeData)
        ElseIf type Is GetType(IMAPIFolder) Then
            Return New IMAPIFolder(pNativeData)
        ElseIf type Is GetType(IAddrBook) Then
            Return New IAddrBook(pNativeData)
        ElseIf type Is GetType(IMessage) Then
            Return New IMessage(pNativeData)
        ElseIf type Is GetType(IAttach) Then
            Return New IAttach(pNativeData)
        ElseIf type Is GetType(IMAPITable) Then
            Return New IMAPITable(pNativeData)
        ElseIf type Is GetType(IProfAdmin) Then
            Return New IProfAdmin(pNativeData)
        ElseIf type Is GetType(IProfSect) Then
            Return New IProfSect(pNativeData)
        ElseIf type Is GetType(IMsgStore) Then
            Return New IMsgStore(pNativeData)
        ElseIf type Is GetType(IMAPIProp) Then
            Return New IMAPIProp(pNativeData)
        ElseIf type Is GetType(IStorage) Then
            Return New IStorage(pNativeData)
#End Region
        ElseIf type Is GetType(Guid) Then
            Dim bGuid As Byte()
            Dim ret = Guid.Empty
            ' Guid.Empty.ToByteArray only supplies a new 16-byte array to copy the native bytes
            ' into.
            bGuid = ret.ToByteArray
            Marshal.Copy(pNativeData, bGuid, 0, 16)
            Return CType(New Guid(bGuid), MarshalledGuid)
        ElseIf type Is GetType(String) Then
            ' The text is read through MarshalledString's conversion before the pointer is
            ' registered.
            Dim ret = CType(pNativeData, MarshalledString)
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(Tags()) Then
            If String.IsNullOrEmpty(Cookie) Then
                ' The default layout reads the count-and-tags array at the pointer itself.
                Dim ret = CType(pNativeData, LPSPropTagArray).TagIDs
                MapiBuffers.Add(pNativeData)
                Return ret
            ElseIf Cookie = "InOut" Then
                ' The InOut layout dereferences the cell first. A null tag list becomes an empty
                ' array, and the cell is not registered with MapiBuffers.
                Dim arrayPtr = CType(Marshal.ReadIntPtr(pNativeData), LPSPropTagArray)
                Dim ret = arrayPtr.TagIDs
                If ret Is Nothing Then Return New Tags() {}
                Return ret
            End If
        ElseIf type Is GetType(PropTag()) Then
            Dim ret = CType(pNativeData, LPSPropTagArray).Tags
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(Structs.SMAPIERROR) Then
            Debug.WriteLine("Marshalled buffer of MAPIERROR received...", "=Mapi Buffer: " & pNativeData.ToString("X"))
            Dim ret = CType(pNativeData, MAPIERROR_PTR).Error
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(MapiError) Then
            Debug.WriteLine("Marshalled buffer of MAPIERROR received...", "=Mapi Buffer: " & pNativeData.ToString("X"))
            Dim wrapper = CType(pNativeData, MAPIERROR_PTR)
            Dim errorStruct = wrapper.Error
            Dim ret As MapiError
            ' The UNI cookie reads the wide-character text fields and any other cookie reads the
            ' ANSI ones. The error block is released right after MapiError is built.
            If Cookie = "UNI" Then
                ret = New MapiError(errorStruct.ErrorTextUni, errorStruct.ComponentNameUni, errorStruct.ulLowLevelError, errorStruct.ulContext)
            Else
                ret = New MapiError(errorStruct.ErrorTextAnsi, errorStruct.ComponentNameAnsi, errorStruct.ulLowLevelError, errorStruct.ulContext)
            End If
            MapiBuffers.Add(pNativeData)
            MapiBuffers.Release(pNativeData, BufferManager.ReleaseType.FreeBuffer, True)
            Return ret
        ElseIf type Is GetType(LPSPropValues) Then
            Dim ret = CType(pNativeData, LPSPropValues)
            MapiBuffers.Add(pNativeData)
            Return ret
        ElseIf type Is GetType(Problem()) Then
            ' A null pointer gives an empty array, not Nothing.
            If pNativeData = 0 Then Return New Wrappers.Problem() {}
            Debug.WriteLine("Marshalled buffer of Problem() received...", "=Mapi Buffer: " & pNativeData.ToString("X"))
            Dim PropProblemsArray As LPSPropProblems
            If Cookie = "InOut" Then
                ' InOut reads the array address from the cell, matching the cell written by
                ' MarshalManagedToNative.
                PropProblemsArray = CType(Marshal.ReadIntPtr(pNativeData), LPSPropProblems)
            Else
                PropProblemsArray = CType(pNativeData, LPSPropProblems)
            End If
            Dim toReturn As New List(Of Wrappers.Problem)
            ' A null array or a zero count gives an empty result. If this instance recorded a
            ' larger count for the array than the count read back, the entries are not read.
            If PropProblemsArray.Problems.Count Then
                If _problemArrayCountTracker.ContainsKey(PropProblemsArray._ptr) AndAlso _problemArrayCountTracker(PropProblemsArray._ptr) > PropProblemsArray.Problems.Count Then
                    Debug.WriteLine("Error in calling method...LPSPropProblems will be skipped")
                Else
                    ' A failure while converting entries is logged, and the entries already added
                    ' are still returned.
                    Try
                        For Each ProblemDetected In PropProblemsArray.Problems.Problems
                            toReturn.Add(CType(ProblemDetected, Wrappers.Problem))
                        Next
                    Catch ex As Exception
                        Debug.WriteLine("Error in calling method...LPSPropProblems will be skipped")
                    End Try

                End If
            End If
            ' The received pointer is registered with MapiBuffers whatever the number of entries
            ' read.
            MapiBuffers.Add(pNativeData)
            Return toReturn.ToArray
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The runtime calls this with the declaration's MarshalCookie. A null or empty cookie gives an
    ''' instance without one, which every branch treats as its default layout.
    ''' </summary>
    Public Shared Function GetInstance(cookie As String) As ICustomMarshaler
        If Not String.IsNullOrEmpty(cookie) Then
            Return New MapiMarshaller(Of T)(cookie)
        Else
            Return New MapiMarshaller(Of T)()
        End If
    End Function

End Class
#End Region
End Namespace

Imports System.Runtime.InteropServices
Imports Mapi.NET.Unmanaged

Namespace Structs

''' <summary>Reads native fields in order, aligning each to its natural size (pointers to IntPtr.Size).</summary>
Friend Class NativeReader
    ''' <summary>
    ''' _base stays fixed, and only Offset moves. Offset is public so callers can compute p + Offset
    ''' for a nested block, as RuleAction does, or start partway into a structure.
    ''' </summary>
    Private ReadOnly _base As IntPtr
    Public Offset As Integer
    Public Sub New(p As IntPtr, Optional offset As Integer = 0)
        _base = p : Me.Offset = offset
    End Sub
    ''' <summary>
    ''' Rounds Offset up to the next multiple of n; an offset that is already aligned is left
    ''' unchanged. For example, Offset 4 with n=8 becomes 8, and Offset 12 with n=8 becomes 16.
    ''' </summary>
    Private Sub Align(n As Integer)
        If Offset Mod n <> 0 Then Offset += n - (Offset Mod n)
    End Sub
    Public Function Int32() As Integer
        Align(4) : Dim v = Marshal.ReadInt32(_base, Offset) : Offset += 4 : Return v
    End Function
    ''' <summary>
    ''' Aligns to 8 on both bitnesses before reading. Every layout read through this reader that
    ''' contains an 8-byte field depends on this.
    ''' </summary>
    Public Function Int64() As Long
        Align(8) : Dim v = Marshal.ReadInt64(_base, Offset) : Offset += 8 : Return v
    End Function
    ''' <summary>
    ''' Pointer alignment and width follow the process: 8 bytes on 64-bit, 4 on 32-bit. This is what
    ''' puts the padding after a 4-byte count on 64-bit only.
    ''' </summary>
    Public Function Ptr() As IntPtr
        Align(IntPtr.Size) : Dim v = Marshal.ReadIntPtr(_base, Offset) : Offset += IntPtr.Size : Return v
    End Function
    ''' <summary>
    ''' Bytes does no alignment and copies from the current offset. With n=0 it returns an empty
    ''' array and leaves Offset unchanged.
    ''' </summary>
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        If n > 0 Then Marshal.Copy(_base + Offset, b, 0, n)
        Offset += n : Return b
    End Function
    ''' <summary>A {ULONG cb; LPBYTE} pair read as an entry ID, Nothing when empty.</summary>
    Public Function EntryID() As EntryID
        ' Reads the count, then the pointer. On 64-bit, Ptr's alignment skips the 4 pad bytes
        ' after cb. An empty count or a null pointer gives Nothing rather than an empty EntryID.
        Dim cb = Int32() : Dim p = Ptr()
        If cb = 0 OrElse p = IntPtr.Zero Then Return Nothing
        Return Mapi.NET.EntryID.FromPointer(p, cb, False)
    End Function
    ''' <summary>
    ''' A count of zero or less gives an empty array. A zero pointer with a positive count gives n
    ''' zero bytes and reads no memory.
    ''' </summary>
    Public Shared Function CopyBytes(p As IntPtr, n As Integer) As Byte()
        Dim b(Math.Max(n, 0) - 1) As Byte
        If n > 0 AndAlso p <> IntPtr.Zero Then Marshal.Copy(p, b, 0, n)
        Return b
    End Function
End Class

''' <summary>
''' The value union of an SPropValue (16 bytes on 64-bit, 8 on 32-bit). The getters read it as the
''' member the caller names; pointer members point into the native buffer the value came from.
''' </summary>
<StructLayout(LayoutKind.Sequential)> Public Structure PropValueUnion
    ''' <summary>
    ''' Always sized 16 for marshalling. On 32-bit only the first SizeOf bytes (8) are meaningful.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public _structData As Byte()

    ''' <summary>
    ''' On 64-bit the largest union member is a 4-byte count, 4 bytes of padding and an 8-byte
    ''' pointer. On 32-bit both a count-plus-pointer and an 8-byte scalar fit in 8.
    ''' </summary>
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            Return If(IntPtr.Size = 8, 16, 8)
        End Get
    End Property

    ''' <summary>
    ''' A missing or short buffer is copied into a new zero-filled 16-byte array, so a getter never
    ''' indexes past the end and reads unset bytes as zero. The copy is not stored back.
    ''' </summary>
    Private ReadOnly Property Data As Byte()
        Get
            If _structData Is Nothing OrElse _structData.Length < 16 Then
                Dim b(15) As Byte
                If _structData IsNot Nothing Then Buffer.BlockCopy(_structData, 0, b, 0, _structData.Length)
                Return b
            End If
            Return _structData
        End Get
    End Property
    ''' <summary>
    ''' The element count of a binary or multi-valued member is held in the first 4 bytes.
    ''' </summary>
    Private ReadOnly Property Count As Integer
        Get
            Return BitConverter.ToInt32(Data, 0)
        End Get
    End Property
    ''' <summary>
    ''' With no argument the offset is IntPtr.Size, where the pointer follows the count in a
    ''' count-plus-pointer member. Single-pointer members such as strings, GUIDs and restrictions
    ''' pass 0.
    ''' </summary>
    Private ReadOnly Property Pointer(Optional offset As Integer = -1) As IntPtr
        Get
            If offset < 0 Then offset = IntPtr.Size
            Return If(IntPtr.Size = 8, New IntPtr(BitConverter.ToInt64(Data, offset)), New IntPtr(BitConverter.ToInt32(Data, offset)))
        End Get
    End Property

    Public ReadOnly Property [Short] As Short
        Get
            Return BitConverter.ToInt16(Data, 0)
        End Get
    End Property
    Public ReadOnly Property [Integer] As Integer
        Get
            Return BitConverter.ToInt32(Data, 0)
        End Get
    End Property
    Public ReadOnly Property [Long] As Long
        Get
            Return BitConverter.ToInt64(Data, 0)
        End Get
    End Property
    Public ReadOnly Property [Single] As Single
        Get
            Return BitConverter.ToSingle(Data, 0)
        End Get
    End Property
    Public ReadOnly Property [Double] As Double
        Get
            Return BitConverter.ToDouble(Data, 0)
        End Get
    End Property
    ''' <summary>
    ''' PT_BOOLEAN is a 16-bit value. Any nonzero value in the low two bytes reads as True.
    ''' </summary>
    Public ReadOnly Property [Boolean] As Boolean
        Get
            Return BitConverter.ToInt16(Data, 0) <> 0
        End Get
    End Property
    Public ReadOnly Property SysTime As Date
        Get
            Return FileTimeToDate(BitConverter.ToInt64(Data, 0))
        End Get
    End Property
    ''' <summary>
    ''' The union holds a pointer to 16 bytes. A zero pointer yields Guid.Empty, because CopyBytes
    ''' returns zeros for it.
    ''' </summary>
    Public ReadOnly Property [GUID] As Guid
        Get
            Return New Guid(NativeReader.CopyBytes(Pointer(0), 16))
        End Get
    End Property
    ''' <summary>
    ''' A null pointer gives Nothing, not an empty string. The same applies to UniString.
    ''' </summary>
    Public ReadOnly Property AnsiString As String
        Get
            Dim p = Pointer(0)
            Return If(p = IntPtr.Zero, Nothing, Marshal.PtrToStringAnsi(p))
        End Get
    End Property
    Public ReadOnly Property UniString As String
        Get
            Dim p = Pointer(0)
            Return If(p = IntPtr.Zero, Nothing, Marshal.PtrToStringUni(p))
        End Get
    End Property
    ''' <summary>
    ''' Reads a count at offset 0 and a pointer at IntPtr.Size. A count of 0 gives an empty array
    ''' whatever the pointer is.
    ''' </summary>
    Public ReadOnly Property Bytes As Byte()
        Get
            Return NativeReader.CopyBytes(Pointer(), Count)
        End Get
    End Property
    Public ReadOnly Property RuleConditions As Wrappers.Restrictions.RestrictionBuilder
        Get
            Dim p = Pointer(0)
            If p = IntPtr.Zero Then Return Nothing
            ' Goes through the SRestriction conversion operators to reach a RestrictionBuilder. A
            ' null pointer returns Nothing without converting.
            Return CType(CType(p, SRestriction), Wrappers.Restrictions.RestrictionBuilder)
        End Get
    End Property
    Public ReadOnly Property RuleActions As RuleActions
        Get
            ' A zero pointer is handled by the RuleActions constructor, which yields no actions.
            Return New RuleActions(Pointer(0))
        End Get
    End Property

    ''' <summary>
    ''' Element i is read at p + i*size. For example, IntegerArray with count 3 reads p, p+4 and
    ''' p+8. A count of zero or less gives an empty array and reads nothing.
    ''' </summary>
    Private Function ReadArray(Of T)(size As Integer, read As Func(Of IntPtr, T)) As T()
        Dim n = Count, p = Pointer()
        Dim r(Math.Max(n, 0) - 1) As T
        For i = 0 To n - 1
            r(i) = read(p + i * size)
        Next
        Return r
    End Function
    Public ReadOnly Property ShortArray As Short()
        Get
            Return ReadArray(2, Function(x) Marshal.ReadInt16(x))
        End Get
    End Property
    Public ReadOnly Property IntegerArray As Integer()
        Get
            Return ReadArray(4, Function(x) Marshal.ReadInt32(x))
        End Get
    End Property
    Public ReadOnly Property LongArray As Long()
        Get
            Return ReadArray(8, Function(x) Marshal.ReadInt64(x))
        End Get
    End Property
    Public ReadOnly Property SingleArray As Single()
        Get
            ' Marshal has no float read, so the 4 or 8 bytes are copied out and converted with
            ' BitConverter.
            Return ReadArray(4, Function(x) BitConverter.ToSingle(NativeReader.CopyBytes(x, 4), 0))
        End Get
    End Property
    Public ReadOnly Property DoubleArray As Double()
        Get
            Return ReadArray(8, Function(x) BitConverter.ToDouble(NativeReader.CopyBytes(x, 8), 0))
        End Get
    End Property
    Public ReadOnly Property DateArray As Date()
        Get
            Return ReadArray(8, Function(x) FileTimeToDate(Marshal.ReadInt64(x)))
        End Get
    End Property
    Public ReadOnly Property GuidArray As Guid()
        Get
            Return ReadArray(16, Function(x) New Guid(NativeReader.CopyBytes(x, 16)))
        End Get
    End Property
    Public ReadOnly Property AnsiStringArray As String()
        Get
            ' The array holds string pointers, so the stride is IntPtr.Size and each element is
            ' dereferenced separately.
            Return ReadArray(IntPtr.Size, Function(x) Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(x)))
        End Get
    End Property
    Public ReadOnly Property UniStringArray As String()
        Get
            Return ReadArray(IntPtr.Size, Function(x) Marshal.PtrToStringUni(Marshal.ReadIntPtr(x)))
        End Get
    End Property
    Public ReadOnly Property BinaryArray As Byte()()
        Get
            ' Each element is an SBinary of 2*IntPtr.Size bytes, with the count at 0 and the
            ' pointer at IntPtr.Size. On 64-bit, element 2 starts at p+32.
            Return ReadArray(IntPtr.Size * 2, Function(x) NativeReader.CopyBytes(Marshal.ReadIntPtr(x, IntPtr.Size), Marshal.ReadInt32(x)))
        End Get
    End Property

    Friend Shared Function FileTimeToDate(ft As Long) As Date
        ' Zero, negative and too-large values all map to Date.MinValue, so invalid native times
        ' never throw here.
        If ft <= 0 OrElse ft > 2650467743999999999L Then Return Date.MinValue
        Return Date.FromFileTimeUtc(ft)
    End Function
    Friend Shared Function DateToFileTime(d As Date) As Long
        ' Any date on or before the cutoff writes 0. This lets Date.MinValue round-trip: it
        ' becomes 0, and FileTimeToDate(0) returns Date.MinValue.
        If d <= New Date(1601, 1, 2) Then Return 0
        Return d.ToFileTimeUtc()
    End Function
End Structure

''' <summary>
''' Native SPropValue: ULONG ulPropTag; ULONG dwAlignPad; union Value (24 bytes on 64-bit, 16 on
''' 32-bit).
''' </summary>
<StructLayout(LayoutKind.Sequential)> Public Structure SPropValue
    ''' <summary>
    ''' The tag is at 0, the pad at 4 and the union at 8 on both bitnesses. Only the union's size
    ''' varies.
    ''' </summary>
    Public PropTag As PropTag
    Private _alignPad As Integer
    Public Value As PropValueUnion

    ''' <summary>
    ''' 24 bytes on 64-bit and 16 on 32-bit. It is the stride for every SPropValue array walk below.
    ''' </summary>
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            Return 8 + PropValueUnion.SizeOf
        End Get
    End Property

    ''' <summary>Writes this structure at dest (tag, pad, union).</summary>
    Public Sub ToMapiBuffer(dest As IntPtr)
        ' The tag's bits are moved through a byte round trip rather than CInt. A tag such as
        ' &H80000000 therefore writes unchanged instead of overflowing.
        Marshal.WriteInt32(dest, BitConverter.ToInt32(BitConverter.GetBytes(CUInt(PropTag.Prop)), 0))
        Marshal.WriteInt32(dest, 4, 0)
        ' A union with no data writes zeros. Only SizeOf bytes are copied, so 32-bit writes 8
        ' bytes and does not overrun the 16-byte slot.
        Dim data = If(Value._structData, New Byte(15) {})
        Marshal.Copy(data, 0, dest + 8, Math.Min(data.Length, PropValueUnion.SizeOf))
    End Sub

    ''' <summary>
    ''' Copies the tag and union bytes but not what pointer members point to. Strings, binaries and
    ''' arrays stay valid only while the source buffer is alive.
    ''' </summary>
    Public Shared Widening Operator CType(p As IntPtr) As SPropValue
        Dim r As New SPropValue
        r.PropTag = CType(CUInt(Marshal.ReadInt32(p)), PropTag)
        r.Value._structData = New Byte(15) {}
        Marshal.Copy(p + 8, r.Value._structData, 0, PropValueUnion.SizeOf)
        Return r
    End Operator

    Public Shared Widening Operator CType(v As SPropValue) As Wrappers.PropValue
        Return New Wrappers.PropValue(v)
    End Operator

    ''' <summary>
    ''' Builds the native form of a managed value. Strings, binaries and arrays are allocated with
    ''' MAPIAllocateMore on the value's root buffer when it has one, so they are freed with it.
    ''' </summary>
    Public Shared Widening Operator CType(pv As Wrappers.PropValue) As SPropValue
        ' Scalars go in the first bytes of a 16-byte union. Single pointers go at 0.
        ' Count-plus-pointer members put the count at 0 and the pointer at IntPtr.Size.
        Dim r As New SPropValue With {.PropTag = pv.PropTag}
        Dim d(15) As Byte
        r.Value._structData = d
        Dim t = CType(CInt(pv.PropTag.Type), Enums.PROP_TYPE)
        Dim ps = IntPtr.Size
        Select Case t
            Case Enums.PROP_TYPE.PT_I2 : Put(d, 0, BitConverter.GetBytes(pv.Short))
            Case Enums.PROP_TYPE.PT_LONG, Enums.PROP_TYPE.PT_ERROR : Put(d, 0, BitConverter.GetBytes(pv.Integer))
            Case Enums.PROP_TYPE.PT_FLOAT : Put(d, 0, BitConverter.GetBytes(pv.Single))
            Case Enums.PROP_TYPE.PT_DOUBLE, Enums.PROP_TYPE.PT_APPTIME : Put(d, 0, BitConverter.GetBytes(pv.Double))
            ' True is written as the 16-bit value 1 and False as 0, matching the two-byte read in
            ' PropValueUnion.Boolean.
            Case Enums.PROP_TYPE.PT_BOOLEAN : Put(d, 0, BitConverter.GetBytes(CShort(If(pv.Boolean, 1, 0))))
            Case Enums.PROP_TYPE.PT_I8, Enums.PROP_TYPE.PT_CURRENCY : Put(d, 0, BitConverter.GetBytes(pv.Long))
            Case Enums.PROP_TYPE.PT_SYSTIME : Put(d, 0, BitConverter.GetBytes(PropValueUnion.DateToFileTime(pv.SysTime)))
            ' The ANSI form is encoded with Text.Encoding.Default and the Unicode form as UTF-16.
            ' Each is given a terminator and its own allocation, and the union holds only the
            ' pointer.
            Case Enums.PROP_TYPE.PT_STRING8 : PutPtr(d, 0, AllocString(pv, pv.String, False))
            Case Enums.PROP_TYPE.PT_UNICODE : PutPtr(d, 0, AllocString(pv, pv.String, True))
            Case Enums.PROP_TYPE.PT_CLSID : PutPtr(d, 0, AllocBytes(pv, pv.GUID.ToByteArray))
            Case Enums.PROP_TYPE.PT_BINARY
                Dim b = If(pv.Bytes, New Byte() {})
                ' A Nothing binary becomes count 0 with a 1-byte allocation, because Alloc raises
                ' the size to 1. The pointer is therefore never zero.
                Put(d, 0, BitConverter.GetBytes(b.Length)) : PutPtr(d, ps, AllocBytes(pv, b))
            Case Enums.PROP_TYPE.PT_SRESTRICTION
                ' The restriction is built in the value's root buffer unless DoNotAllocateMore is
                ' set. With no condition, the union pointer stays zero.
                If pv.RuleCondition IsNot Nothing Then PutPtr(d, 0, CType(pv.RuleCondition.ToMapiRestriction(If(pv.DoNotAllocateMore, IntPtr.Zero, pv._rootBuffer)), IntPtr))
            Case Else
                ' &H1000 is the multi-valued flag, and the low 12 bits choose the element type.
                ' For example, &H101F And &HFFF is &H1F, PT_UNICODE, so each string is allocated
                ' and its pointer stored.
                If (t And &H1000) = &H1000 Then
                    Dim items As Byte()() = Nothing
                    Select Case CType(t And &HFFF, Enums.PROP_TYPE)
                        Case Enums.PROP_TYPE.PT_I2 : items = If(pv.ShortArray, {}).Select(Function(x) BitConverter.GetBytes(x)).ToArray
                        Case Enums.PROP_TYPE.PT_LONG : items = If(pv.IntegerArray, {}).Select(Function(x) BitConverter.GetBytes(x)).ToArray
                        Case Enums.PROP_TYPE.PT_I8, Enums.PROP_TYPE.PT_CURRENCY : items = If(pv.LongArray, {}).Select(Function(x) BitConverter.GetBytes(x)).ToArray
                        Case Enums.PROP_TYPE.PT_FLOAT : items = If(pv.SingleArray, {}).Select(Function(x) BitConverter.GetBytes(x)).ToArray
                        Case Enums.PROP_TYPE.PT_DOUBLE, Enums.PROP_TYPE.PT_APPTIME : items = If(pv.DoubleArray, {}).Select(Function(x) BitConverter.GetBytes(x)).ToArray
                        Case Enums.PROP_TYPE.PT_SYSTIME : items = If(pv.DateArray, {}).Select(Function(x) BitConverter.GetBytes(PropValueUnion.DateToFileTime(x))).ToArray
                        Case Enums.PROP_TYPE.PT_CLSID : items = If(pv.GuidArray, {}).Select(Function(x) x.ToByteArray).ToArray
                        Case Enums.PROP_TYPE.PT_STRING8, Enums.PROP_TYPE.PT_UNICODE
                            Dim uni = (t And &HFFF) = Enums.PROP_TYPE.PT_UNICODE
                            ' Each string is allocated separately. Items holds only the pointer
                            ' bytes, so the final block is an array of string pointers.
                            items = If(pv.StringArray, {}).Select(Function(x) PtrBytes(AllocString(pv, x, uni))).ToArray
                        Case Enums.PROP_TYPE.PT_BINARY
                            ' Each element becomes an SBinary of 2*ps bytes: a count at 0 and a
                            ' pointer to its own data allocation at ps.
                            items = If(pv.BinaryArray, {}).Select(Function(x)
                                                                       Dim e(ps * 2 - 1) As Byte
                                                                       Put(e, 0, BitConverter.GetBytes(If(x, {}).Length))
                                                                       Put(e, ps, PtrBytes(AllocBytes(pv, If(x, {}))))
                                                                       Return e
                                                                   End Function).ToArray
                    End Select
                    ' An element type not listed leaves items as Nothing, so the union stays all
                    ' zero. Otherwise the count goes at 0, and all element bytes are joined into
                    ' one allocation whose pointer goes at ps.
                    If items IsNot Nothing Then
                        Put(d, 0, BitConverter.GetBytes(items.Length))
                        PutPtr(d, ps, AllocBytes(pv, items.SelectMany(Function(x) x).ToArray))
                    End If
                End If
        End Select
        Return r
    End Operator

    Private Shared Sub Put(d As Byte(), offset As Integer, b As Byte())
        Buffer.BlockCopy(b, 0, d, offset, b.Length)
    End Sub
    Private Shared Function PtrBytes(p As IntPtr) As Byte()
        Return If(IntPtr.Size = 8, BitConverter.GetBytes(p.ToInt64), BitConverter.GetBytes(p.ToInt32))
    End Function
    Private Shared Sub PutPtr(d As Byte(), offset As Integer, p As IntPtr)
        Put(d, offset, PtrBytes(p))
    End Sub
    ''' <summary>
    ''' When the value has a root buffer and DoNotAllocateMore is off, memory is chained to that
    ''' root with MAPIAllocateMore and freed with it. Otherwise it is a new independent MAPI buffer.
    ''' The size is raised to 1 so that a zero-byte request still returns a real pointer.
    ''' </summary>
    Friend Shared Function Alloc(pv As Wrappers.PropValue, size As Integer) As IntPtr
        Dim p As IntPtr
        If pv IsNot Nothing AndAlso pv._rootBuffer <> IntPtr.Zero AndAlso Not pv.DoNotAllocateMore Then
            __.MapiAllocateMore(Math.Max(size, 1), pv._rootBuffer, p)
        Else
            __.MapiAllocateBuffer(Math.Max(size, 1), p)
        End If
        Return p
    End Function
    Private Shared Function AllocBytes(pv As Wrappers.PropValue, b As Byte()) As IntPtr
        Dim p = Alloc(pv, b.Length)
        If b.Length > 0 Then Marshal.Copy(b, 0, p, b.Length)
        Return p
    End Function
    Private Shared Function AllocString(pv As Wrappers.PropValue, s As String, unicode As Boolean) As IntPtr
        If s Is Nothing Then s = ""
        ' The terminator is appended before encoding. For example, "ab" becomes 6 bytes as Unicode
        ' and 3 as ANSI. A Nothing string is written as an empty one.
        Dim b = If(unicode, Text.Encoding.Unicode.GetBytes(s & ChrW(0)), Text.Encoding.Default.GetBytes(s & ChrW(0)))
        Return AllocBytes(pv, b)
    End Function
End Structure

''' <summary>Pointer to one SPropValue.</summary>
Public Structure LPSPropValue
    Friend _ptr As IntPtr
    Public ReadOnly Property Value As SPropValue
        Get
            ' Each read copies the union bytes again, using the SPropValue conversion from IntPtr.
            Return CType(_ptr, SPropValue)
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As LPSPropValue
        Return New LPSPropValue With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As LPSPropValue) As IntPtr
        Return p._ptr
    End Operator
End Structure

''' <summary>A count and a pointer to that many contiguous SPropValues (cValues, lpProps).</summary>
Public Structure SPropValues
    Public ValueCount As Integer
    Friend _props As IntPtr
    ''' <summary>
    ''' Element i is read at _props + i*SPropValue.SizeOf. A count of zero or less gives an empty
    ''' array.
    ''' </summary>
    Public ReadOnly Property Props As SPropValue()
        Get
            Dim r(Math.Max(ValueCount, 0) - 1) As SPropValue
            For i = 0 To ValueCount - 1
                r(i) = _props + i * SPropValue.SizeOf
            Next
            Return r
        End Get
    End Property
    Public Function ToPropValues() As Wrappers.PropValue()
        Return Props.Select(Function(x) New Wrappers.PropValue(x)).ToArray
    End Function
    Public Shared Widening Operator CType(v As SPropValues) As Wrappers.PropValue()
        Return v.ToPropValues
    End Operator
    Public Shared Widening Operator CType(v As SPropValues) As Recipient
        ' First builds the PropValue array, then applies the Recipient conversion to it.
        Return CType(v.ToPropValues, Recipient)
    End Operator
End Structure

''' <summary>Pointer to a contiguous SPropValue array.</summary>
Public Structure LPSPropValues
    Friend _ptr As IntPtr
    ''' <summary>Writes the values into one new MAPI buffer and returns it (null for none).</summary>
    Public Shared Function FromPropArray(values As Wrappers.PropValue()) As IntPtr
        ' Nothing or an empty array gives a zero pointer and no allocation. Otherwise one buffer
        ' of n*SizeOf bytes is allocated, and each value is written at its slot i*SizeOf.
        If values Is Nothing OrElse values.Length = 0 Then Return IntPtr.Zero
        Dim p As IntPtr
        __.MapiAllocateBuffer(values.Length * SPropValue.SizeOf, p)
        For i = 0 To values.Length - 1
            values(i).WriteToBuffer(p, i * SPropValue.SizeOf, True)
        Next
        Return p
    End Function
    Public Shared Widening Operator CType(p As IntPtr) As LPSPropValues
        Return New LPSPropValues With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As LPSPropValues) As IntPtr
        Return p._ptr
    End Operator
    Public Shared Widening Operator CType(values As Wrappers.PropValue()) As LPSPropValues
        Return New LPSPropValues With {._ptr = FromPropArray(values)}
    End Operator
End Structure

''' <summary>SPropProblem: ULONG ulIndex; ULONG ulPropTag; SCODE scode.</summary>
<StructLayout(LayoutKind.Sequential)> Public Structure SPropProblem
    Public Index As Integer
    Public Tag As Tags
    Public ErrorCode As Enums.Mapi_Error
End Structure

Public Structure SPropProblemArray
    Public Count As Integer
    Public Problems As SPropProblem()
End Structure

''' <summary>Pointer to an SPropProblemArray (ULONG cProblem; SPropProblem aProblem[]).</summary>
Public Structure LPSPropProblems
    Friend _ptr As IntPtr
    Public Shared Function CreateInstance(count As Integer) As LPSPropProblems
        Dim p As IntPtr
        ' A 4-byte header is followed by 12-byte problems, with at least one slot allocated. Only
        ' the count is written, so the entries are left for the caller to fill.
        __.MapiAllocateBuffer(4 + 12 * Math.Max(count, 1), p)
        Marshal.WriteInt32(p, count)
        Return New LPSPropProblems With {._ptr = p}
    End Function
    Public ReadOnly Property Problems As SPropProblemArray
        Get
            If _ptr = IntPtr.Zero Then Return New SPropProblemArray With {.Problems = {}}
            ' Each SPropProblem is three 4-byte fields with no padding. Entries are read from
            ' offset 4 in 12-byte steps on both bitnesses.
            Dim n = Marshal.ReadInt32(_ptr)
            Dim r(Math.Max(n, 0) - 1) As SPropProblem
            For i = 0 To n - 1
                r(i) = Marshal.PtrToStructure(Of SPropProblem)(_ptr + 4 + i * 12)
            Next
            Return New SPropProblemArray With {.Count = n, .Problems = r}
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As LPSPropProblems
        Return New LPSPropProblems With {._ptr = p}
    End Operator
    Public Shared Widening Operator CType(p As LPSPropProblems) As IntPtr
        Return p._ptr
    End Operator
End Structure

''' <summary>SRow, ADRENTRY and ROWENTRY share this layout: ULONG; ULONG cValues; LPSPropValue.</summary>
<StructLayout(LayoutKind.Sequential)> Public Structure SRow
    Private _pad As Integer
    Private _count As Integer
    Private _props As IntPtr
    ''' <summary>
    ''' The count and the pointer are copied. The values themselves stay in native memory until
    ''' SPropValues.Props reads them.
    ''' </summary>
    Public ReadOnly Property Values As SPropValues
        Get
            Return New SPropValues With {.ValueCount = _count, ._props = _props}
        End Get
    End Property
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            ' 16 bytes on 64-bit, because the pointer lands at 8 with no padding, and 12 on
            ' 32-bit. It is also the ADRENTRY and ROWENTRY stride.
            Return 8 + IntPtr.Size
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As SRow
        Return Marshal.PtrToStructure(Of SRow)(p)
    End Operator
End Structure

''' <summary>Pointer to an SRowSet (ULONG cRows; SRow aRow[]).</summary>
Public Structure SRowSet
    Friend _ptr As IntPtr
    Public ReadOnly Property Count As Integer
        Get
            ' A null row set counts as 0 rows, so SRows and Rows give empty arrays without reading
            ' memory.
            Return If(_ptr = IntPtr.Zero, 0, Marshal.ReadInt32(_ptr))
        End Get
    End Property
    Public ReadOnly Property SRows As SRow()
        Get
            Dim r(Count - 1) As SRow
            For i = 0 To Count - 1
                ' Rows begin at IntPtr.Size, because on 64-bit the 4-byte count is padded to 8 for
                ' the pointer-aligned rows. For example, row 2 on 64-bit is at _ptr + 8 + 2*16.
                r(i) = _ptr + IntPtr.Size + i * SRow.SizeOf
            Next
            Return r
        End Get
    End Property
    Public ReadOnly Property Rows As Wrappers.TableRow()
        Get
            Return SRows.Select(Function(x) New Wrappers.TableRow(x)).ToArray
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As SRowSet
        Return New SRowSet With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As SRowSet) As IntPtr
        Return p._ptr
    End Operator
End Structure

Public Structure LPSRowSet
    Friend _ptr As IntPtr
    Public ReadOnly Property RowSet As SRowSet
        Get
            Return CType(_ptr, SRowSet)
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As LPSRowSet
        Return New LPSRowSet With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As LPSRowSet) As IntPtr
        Return p._ptr
    End Operator
End Structure

<StructLayout(LayoutKind.Sequential)> Public Structure ADREntry
    Private _reserved As Integer
    Private _count As Integer
    Private _props As IntPtr
    Public ReadOnly Property Props As SPropValues
        Get
            Return New SPropValues With {.ValueCount = _count, ._props = _props}
        End Get
    End Property
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            Return 8 + IntPtr.Size
        End Get
    End Property
    ''' <summary>An entry over a new MAPI buffer holding the values.</summary>
    Public Shared Function FromPropValArray(values As Wrappers.PropValue()) As ADREntry
        ' The count comes from the input array. Nothing gives count 0 and a zero pointer. A
        ' non-empty input gets its own MAPI buffer from FromPropArray.
        Return New ADREntry With {._count = If(values, {}).Length, ._props = LPSPropValues.FromPropArray(values)}
    End Function
    Public Shared Function FromPropValArray(values As (Tags, Object)()) As ADREntry
        Return FromPropValArray(values.Select(Function(x) CType(x, Wrappers.PropValue)).ToArray)
    End Function
    Public Shared Widening Operator CType(values As Wrappers.PropValue()) As ADREntry
        Return FromPropValArray(values)
    End Operator
End Structure

''' <summary>Pointer to an ADRLIST (ULONG cEntries; ADRENTRY aEntries[]).</summary>
Public Structure ADRList
    Friend _ptr As IntPtr
    Public ReadOnly Property Count As Integer
        Get
            Return If(_ptr = IntPtr.Zero, 0, Marshal.ReadInt32(_ptr))
        End Get
    End Property
    Public ReadOnly Property Addresses As ADREntry()
        Get
            Dim r(Count - 1) As ADREntry
            For i = 0 To Count - 1
                r(i) = Marshal.PtrToStructure(Of ADREntry)(_ptr + IntPtr.Size + i * ADREntry.SizeOf)
            Next
            Return r
        End Get
    End Property
End Structure

Public Structure LPADRList
    Friend _ptr As IntPtr
    Public ReadOnly Property AddrList As ADRList
        Get
            Return New ADRList With {._ptr = _ptr}
        End Get
    End Property
    ''' <summary>Builds a native list: each entry's values in their own buffer (as FreePadrlist expects).</summary>
    Public Shared Widening Operator CType(entries As ADREntry()) As LPADRList
        Dim p As IntPtr
        ' The header takes IntPtr.Size, and at least one entry slot is allocated. The entries'
        ' values stay in their separate buffers, not in this list.
        __.MapiAllocateBuffer(IntPtr.Size + Math.Max(entries.Length, 1) * ADREntry.SizeOf, p)
        Marshal.WriteInt32(p, entries.Length)
        For i = 0 To entries.Length - 1
            ' fDeleteOld is False, so nothing already at the target is freed. The buffer is new
            ' and holds no old pointers.
            Marshal.StructureToPtr(entries(i), p + IntPtr.Size + i * ADREntry.SizeOf, False)
        Next
        Return New LPADRList With {._ptr = p}
    End Operator
    Public Shared Widening Operator CType(recipients As Recipient()) As LPADRList
        ' Each recipient is enumerated as PropValues and given its own value buffer before the
        ' list is built.
        Return CType(recipients.Select(Function(r) ADREntry.FromPropValArray(CType(r, IEnumerable(Of Wrappers.PropValue)).ToArray)).ToArray, LPADRList)
    End Operator
    Public Shared Widening Operator CType(p As IntPtr) As LPADRList
        Return New LPADRList With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As LPADRList) As IntPtr
        Return p._ptr
    End Operator
End Structure

''' <summary>ADRPARM; only the caption and flags are set by the callers.</summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Public Structure ADRParam
    Public ABContEntryIDLength As Integer
    Public ABContEntryID As IntPtr
    Public Flags As Flags.ADRParamFlags
    Private _reserved As IntPtr
    Public HelpContext As Integer
    <MarshalAs(UnmanagedType.LPTStr)> Public HelpFileName As String
    Private _fnABSDI As IntPtr
    Private _fnDismiss As IntPtr
    Private _dismissContext As IntPtr
    <MarshalAs(UnmanagedType.LPTStr)> Private _caption As String
    <MarshalAs(UnmanagedType.LPTStr)> Public NewEntryTitle As String
    <MarshalAs(UnmanagedType.LPTStr)> Public DestWellsTitle As String
    Public DestFieldCount As Integer
    Public DestFieldFocus As Integer
    Private _destTitles As IntPtr
    Private _destComps As IntPtr
    Private _contRestriction As IntPtr
    Private _hierRestriction As IntPtr
    ''' <summary>
    ''' The caption converts through APIString. The field itself marshals as LPTStr, whose width
    ''' follows CharSet.Auto.
    ''' </summary>
    Public Property Caption As APIString
        Get
            Return _caption
        End Get
        Set(value As APIString)
            _caption = value
        End Set
    End Property
End Structure

<StructLayout(LayoutKind.Sequential)> Public Structure SSortOrder
    Public PropTag As Tags
    Public Order As Enums.SortOrders
    Public Sub New(tag As Tags, order As Enums.SortOrders)
        PropTag = tag : Me.Order = order
    End Sub
End Structure

''' <summary>Native SSortOrderSet (ULONG cSorts, cCategories, cExpanded; SSortOrder[]) in a MAPI buffer. A class: callers test it against Nothing.</summary>
<StructLayout(LayoutKind.Sequential)> Public Class SSortOrderSet
    Friend _ptr As IntPtr
    Public Shared Function Create(sorts As IEnumerable(Of SSortOrder), Optional categories As Integer = 0, Optional expanded As Integer = 0) As SSortOrderSet
        Dim l = If(sorts, {}).ToArray
        Dim p As IntPtr
        ' A 12-byte header (sorts, categories, expanded) is followed by 8-byte SSortOrder entries.
        ' At least one entry slot is allocated, so an empty list still gets a valid buffer.
        __.MapiAllocateBuffer(12 + 8 * Math.Max(l.Length, 1), p)
        Marshal.WriteInt32(p, l.Length) : Marshal.WriteInt32(p, 4, categories) : Marshal.WriteInt32(p, 8, expanded)
        For i = 0 To l.Length - 1
            ' The tag's bits go through a byte round trip, so tags with the high bit set write
            ' without overflow.
            Marshal.WriteInt32(p, 12 + i * 8, BitConverter.ToInt32(BitConverter.GetBytes(CUInt(l(i).PropTag)), 0))
            Marshal.WriteInt32(p, 16 + i * 8, CInt(l(i).Order))
        Next
        Return New SSortOrderSet With {._ptr = p}
    End Function
    Public ReadOnly Property Sorts As SSortOrder()
        Get
            ' A zero pointer gives no sorts. Otherwise the count is read from the buffer, not from
            ' the list that Create was given.
            If _ptr = IntPtr.Zero Then Return {}
            Dim n = Marshal.ReadInt32(_ptr)
            Dim r(n - 1) As SSortOrder
            For i = 0 To n - 1
                r(i) = New SSortOrder(CType(CUInt(Marshal.ReadInt32(_ptr, 12 + i * 8)), Tags), CType(Marshal.ReadInt32(_ptr, 16 + i * 8), Enums.SortOrders))
            Next
            Return r
        End Get
    End Property
    Public Shared Narrowing Operator CType(s As SSortOrderSet) As IntPtr
        Return s._ptr
    End Operator
    Public Shared Widening Operator CType(p As IntPtr) As SSortOrderSet
        Return New SSortOrderSet With {._ptr = p}
    End Operator
End Class

Public Structure LPSSortOrderSet
    Friend _ptr As IntPtr
    Public ReadOnly Property SortOrderSet As SSortOrderSet
        Get
            Return CType(_ptr, SSortOrderSet)
        End Get
    End Property
    Public Shared Narrowing Operator CType(s As LPSSortOrderSet) As IntPtr
        Return s._ptr
    End Operator
End Structure

''' <summary>Pointer to a native restriction.</summary>
Public Structure LPSRestriction
    Friend _ptr As IntPtr
    Public ReadOnly Property Restriction As SRestriction
        Get
            Return CType(_ptr, SRestriction)
        End Get
    End Property
    ''' <summary>Frees the restriction's root buffer (MAPIAllocateMore children go with it).</summary>
    Public Sub Release()
        ' Frees only the root, because children made with MAPIAllocateMore go with it. Because
        ' this is a structure, zeroing affects only this copy, so other copies still hold the old
        ' pointer.
        If _ptr <> IntPtr.Zero Then __.MapiFreeBuffer(_ptr)
        _ptr = IntPtr.Zero
    End Sub
    Public Shared Widening Operator CType(p As IntPtr) As LPSRestriction
        Return New LPSRestriction With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As LPSRestriction) As IntPtr
        Return p._ptr
    End Operator
End Structure

<StructLayout(LayoutKind.Sequential)> Public Structure SContentRestriction
    Public FuzzyLevel As Enums.FuzzyLevels
    Public Prop As Tags
    Public Value As LPSPropValue
End Structure
<StructLayout(LayoutKind.Sequential)> Public Structure SPropertyRestriction
    Public [Operator] As Enums.Operators
    Public PropTag As Tags
    Public PropValue As LPSPropValue
End Structure
<StructLayout(LayoutKind.Sequential)> Public Structure SComparePropsRestriction
    Public [Operator] As Enums.Operators
    Public PropTag1 As Tags
    Public PropTag2 As Tags
End Structure
<StructLayout(LayoutKind.Sequential)> Public Structure SBitmaskRestriction
    Public [Operator] As Enums.BitmaskOperators
    Public PropTag As Tags
    Public Mask As UInteger
End Structure
<StructLayout(LayoutKind.Sequential)> Public Structure SSizeRestriction
    Public [Operator] As Enums.Operators
    Public PropTag As Tags
    Public Size As Integer
End Structure
<StructLayout(LayoutKind.Sequential)> Public Structure SExistRestriction
    Private _reserved1 As Integer
    Public PropTag As Tags
    Private _reserved2 As Integer
End Structure

''' <summary>
''' MAPIERROR as read from a MAPI buffer; both string forms are kept. (Named apart from
''' Wrappers.MapiError: VB names ignore case.)
''' </summary>
Public Structure SMAPIERROR
    Public ulVersion As Integer
    Public ErrorTextAnsi As String
    Public ErrorTextUni As String
    Public ComponentNameAnsi As String
    Public ComponentNameUni As String
    Public ulLowLevelError As Integer
    Public ulContext As Integer
End Structure

Public Structure MAPIERROR_PTR
    Friend _ptr As IntPtr
    Public ReadOnly Property [Error] As SMAPIERROR
        Get
            ' Returning Nothing from a structure property gives an SMAPIERROR with zero numbers
            ' and Nothing strings.
            If _ptr = IntPtr.Zero Then Return Nothing
            Dim r As New NativeReader(_ptr)
            Dim e As New SMAPIERROR With {.ulVersion = r.Int32()}
            ' The layout is version, two pointers, then the low-level error and context. Ptr's
            ' alignment inserts the 4 pad bytes after the version on 64-bit.
            Dim pErr = r.Ptr(), pComp = r.Ptr()
            e.ulLowLevelError = r.Int32() : e.ulContext = r.Int32()
            ' Both the ANSI and the Unicode readings of the same pointer are kept, because this
            ' code does not know which form MAPI wrote. The caller uses the one that matches the
            ' flags of the call.
            If pErr <> IntPtr.Zero Then e.ErrorTextAnsi = Marshal.PtrToStringAnsi(pErr) : e.ErrorTextUni = Marshal.PtrToStringUni(pErr)
            If pComp <> IntPtr.Zero Then e.ComponentNameAnsi = Marshal.PtrToStringAnsi(pComp) : e.ComponentNameUni = Marshal.PtrToStringUni(pComp)
            Return e
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As MAPIERROR_PTR
        Return New MAPIERROR_PTR With {._ptr = p}
    End Operator
End Structure

<StructLayout(LayoutKind.Sequential)> Public Structure MAPIINIT_0
    Public ulVersion As Integer
    Public ulFlags As Integer
End Structure

''' <summary>ENTRYLIST (SBinaryArray): ULONG cValues; SBinary* lpbin.</summary>
<StructLayout(LayoutKind.Sequential)> Public Structure EntryIDList
    Public Count As Integer
    Friend _bins As IntPtr
    Public Shared Widening Operator CType(ids As EntryID()) As EntryIDList
        ' Build returns a MAPI buffer. Only its header is copied into this structure, so _bins
        ' keeps pointing into that buffer, which must not be freed while the list is in use.
        Dim l = EIDs.LPEntryIDList.Build(ids)
        Return Marshal.PtrToStructure(Of EntryIDList)(l)
    End Operator
End Structure

''' <summary>ROWENTRY: ULONG ulRowFlags; ULONG cValues; LPSPropValue rgPropVals.</summary>
<StructLayout(LayoutKind.Sequential)> Public Structure RowEntry
    Public RowFlags As Enums.RowEntryFlags
    Public ValueCount As Integer
    Public PropValues As IntPtr
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            Return 8 + IntPtr.Size
        End Get
    End Property
End Structure

Public Structure RowList
    Public EntryCount As Integer
    Public FirstEntryPtr As IntPtr
End Structure

''' <summary>Pointer to a ROWLIST (ULONG cEntries; ROWENTRY aEntries[]).</summary>
Public Structure LPRowList
    Friend _ptr As IntPtr
    Public ReadOnly Property RowList As RowList
        Get
            ' Entries start at IntPtr.Size, after the padded count. Unlike SRowSet, a zero pointer
            ' is not checked here.
            Return New RowList With {.EntryCount = Marshal.ReadInt32(_ptr), .FirstEntryPtr = _ptr + IntPtr.Size}
        End Get
    End Property
    Public Shared Widening Operator CType(p As IntPtr) As LPRowList
        Return New LPRowList With {._ptr = p}
    End Operator
End Structure

''' <summary>MAPINAMEID as the marshaller writes it: LPGUID; ULONG ulKind (pointer slot); union.</summary>
Public Structure PropName
    Public Shared ReadOnly Property Size As Integer
        Get
            ' Three pointer-sized slots: 24 bytes on 64-bit and 12 on 32-bit. The ULONG kind takes
            ' a full slot.
            Return IntPtr.Size * 3
        End Get
    End Property
End Structure

Public Structure LPPropNames
    Friend _ptr As IntPtr
    Public Shared Widening Operator CType(p As IntPtr) As LPPropNames
        Return New LPPropNames With {._ptr = p}
    End Operator
    Public Shared Narrowing Operator CType(p As LPPropNames) As IntPtr
        Return p._ptr
    End Operator
End Structure

''' <summary>The address types EnumAdrTypes returns (count, array of strings).</summary>
<StructLayout(LayoutKind.Sequential)> Public Structure AddrTypes
    Public Count As Integer
    Friend _types As IntPtr
End Structure

''' <summary>ACTIONS: ULONG ulVersion; UINT cActions; LPACTION lpAction.</summary>
Public Structure RuleActions
    Public Version As Integer
    Public Actions As RuleAction()
    Public Sub New(p As IntPtr)
        ' A zero pointer gives an empty Actions array and Version 0.
        If p = IntPtr.Zero Then Actions = {} : Return
        Dim r As New NativeReader(p)
        Version = r.Int32()
        Dim n = r.Int32()
        Dim a = r.Ptr()
        Dim l As New List(Of RuleAction)
        For i = 0 To n - 1
            ' Actions are contiguous and read at stride RuleAction.SizeOf from the array pointer.
            l.Add(New RuleAction(a + i * RuleAction.SizeOf))
        Next
        Actions = l.ToArray
    End Sub
End Structure

''' <summary>
''' One native ACTION: ACTTYPE; ULONG flavor; LPSRestriction; LPSPropTagArray; ULONG ulFlags; pad;
''' then the union of the per-type operations.
''' </summary>
Public Structure RuleAction
    Public ActionType As Enums.ActionType
    Public ActionSubType As Integer
    Public Restriction As LPSRestriction
    Public PropTags As LPSPropTagArray
    Public Flags As Integer
    Public RuleOperation As RuleOperationUnion

    Public Shared ReadOnly Property SizeOf As Integer
        Get
            ' The header and union together: 64 bytes on 64-bit (a 32-byte header and a 32-byte
            ' union) and 44 on 32-bit (a 24-byte header and a 20-byte union).
            Return If(IntPtr.Size = 8, 64, 44)
        End Get
    End Property

    Public Sub New(p As IntPtr)
        Dim r As New NativeReader(p)
        ActionType = CType(r.Int32(), Enums.ActionType)
        ActionSubType = r.Int32()
        Restriction = CType(r.Ptr(), LPSRestriction)
        PropTags = CType(r.Ptr(), LPSPropTagArray)
        Flags = r.Int32()
        ' Skips the pad after the flags, so the union starts at p + Offset: 32 on 64-bit and 24 on
        ' 32-bit.
        r.Int32()
        RuleOperation = New RuleOperationUnion(p + r.Offset)
    End Sub
End Structure

Public Structure MoveCopyActionData
    Public StoreIDLength As Integer
    Public StoreID As IntPtr
    Public FolderIDLength As Integer
    Public FolderID As IntPtr
End Structure
Public Structure ReplyActionData
    Public EntryIDLength As Integer
    Public EntryID As IntPtr
    Public ReplyTemplateGuid As Guid
End Structure
Public Structure DeferredActionData
    Public DataLen As Integer
    Public Data As IntPtr
End Structure

''' <summary>The union of ACTION, read in each form.</summary>
Public Structure RuleOperationUnion
    Public MoveCopyAction As MoveCopyActionData
    Public ReplyAction As ReplyActionData
    Public DeferredAction As DeferredActionData
    Public BounceAction As Integer
    Public ForwardAction As LPADRList
    Public PropTagAction As SPropValue
    Public Sub New(p As IntPtr)
        Dim r As New NativeReader(p)
        ' Each form is read with a fresh reader from the union's start, because they overlap. Only
        ' the form that matches ActionType is meaningful.
        MoveCopyAction = New MoveCopyActionData With {.StoreIDLength = r.Int32(), .StoreID = r.Ptr(), .FolderIDLength = r.Int32(), .FolderID = r.Ptr()}
        r = New NativeReader(p)
        ReplyAction = New ReplyActionData With {.EntryIDLength = r.Int32(), .EntryID = r.Ptr(), .ReplyTemplateGuid = New Guid(r.Bytes(16))}
        r = New NativeReader(p)
        DeferredAction = New DeferredActionData With {.DataLen = r.Int32(), .Data = r.Ptr()}
        BounceAction = Marshal.ReadInt32(p)
        ForwardAction = CType(Marshal.ReadIntPtr(p), LPADRList)
        ' The union's start is also read as an SPropValue, copying SizeOf bytes from there.
        PropTagAction = CType(p, SPropValue)
    End Sub
End Structure

End Namespace

Namespace EIDs
''' <summary>Pointer to an ENTRYLIST built from entry IDs in one MAPI buffer.</summary>
Public Structure LPEntryIDList
    Friend _ptr As IntPtr
    Friend Shared Function Build(ids As IEnumerable(Of EntryID)) As IntPtr
        Dim l = If(ids, {}).ToArray
        Dim p As IntPtr
        Dim ps = IntPtr.Size
        ' The header holds the count and the SBinary array pointer. The array and every data block
        ' are chained to p with MAPIAllocateMore, so a single MAPIFreeBuffer on p frees
        ' everything.
        __.MapiAllocateBuffer(ps * 2, p)
        Dim bins As IntPtr
        ' At least one SBinary slot is allocated, so an empty list still has a valid array
        ' pointer.
        __.MapiAllocateMore(Math.Max(l.Length, 1) * ps * 2, p, bins)
        Marshal.WriteInt32(p, l.Length)
        Marshal.WriteIntPtr(p, ps, bins)
        For i = 0 To l.Length - 1
            Dim b = l(i).ToArray
            Dim data As IntPtr
            __.MapiAllocateMore(Math.Max(b.Length, 1), p, data)
            If b.Length > 0 Then Marshal.Copy(b, 0, data, b.Length)
            ' SBinary i puts its count at i*2*ps and its data pointer at i*2*ps + ps. An empty ID
            ' still gets a 1-byte block with count 0.
            Marshal.WriteInt32(bins, i * ps * 2, b.Length)
            Marshal.WriteIntPtr(bins, i * ps * 2 + ps, data)
        Next
        Return p
    End Function
    Public Shared Widening Operator CType(ids As EntryID()) As LPEntryIDList
        Return New LPEntryIDList With {._ptr = Build(ids)}
    End Operator
    Public Shared Widening Operator CType(ids As List(Of EntryID)) As LPEntryIDList
        Return New LPEntryIDList With {._ptr = Build(ids)}
    End Operator
    Public Shared Widening Operator CType(id As EntryID) As LPEntryIDList
        Return New LPEntryIDList With {._ptr = Build({id})}
    End Operator
    Public Shared Narrowing Operator CType(l As LPEntryIDList) As IntPtr
        Return l._ptr
    End Operator
End Structure
End Namespace

Namespace Sub_Structures
''' <summary>ICS importer arguments: pointer to an ENTRYLIST of source keys.</summary>
Public Structure LPEidList
    ''' <summary>
    ''' A raw pointer with no count of its own. The ENTRYLIST it points to carries the count.
    ''' </summary>
    Public Pointer As IntPtr
End Structure
''' <summary>ICS importer arguments: pointer to READSTATE {ULONG cbSourceKey; BYTE*; ULONG ulFlags} entries.</summary>
Public Structure LPReadStates
    ''' <summary>
    ''' A raw pointer only. The number of READSTATE entries is passed separately to the importer.
    ''' </summary>
    Public Pointer As IntPtr
End Structure
End Namespace

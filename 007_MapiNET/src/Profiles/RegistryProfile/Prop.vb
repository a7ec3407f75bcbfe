' Reads and writes one named property stored as a value under a Windows registry key, converting
' between .NET values and the byte layouts the key holds. The PropID gives the value's name
' through ToRegistryName and decides how the value is decoded. The Value getter turns stored bytes
' or strings into numbers, dates, Guids, strings or arrays. The setter turns supplied objects back
' into a REG_SZ string or REG_BINARY bytes. Exists caches the key's value names, most members go
' through it, and the setter clears that cache after writing; String and Unicode properties may
' sit under either form, so the getter, setter and Delete probe for the other form and switch the
' PropID's type to match.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Namespace Profiles.RegistryProfile
Public Class Prop
    Dim _rk As RegistryKey
    ''' <summary>
    ''' Mutable state: Value, the setter and Delete change its Type while probing the String and
    ''' Unicode forms, and ID can replace it outright.
    ''' </summary>
    Dim _propID As PropID

    Sub New(ByRef rk As RegistryKey, id As PropID)
        _rk = rk
        _propID = id
    End Sub

    ''' <summary>
    ''' Assigning the String to _propID goes through a conversion that PropID supplies.
    ''' </summary>
    Sub New(ByRef rk As RegistryKey, id As String)
        _rk = rk
        _propID = id
    End Sub

    ''' <summary>
    ''' Cache of the key's value names read by Exists; the Value setter forces a refresh by
    ''' resetting lastCheckNames to DateTime.MinValue.
    ''' </summary>
    Dim propNames As New List(Of String)
    Dim lastCheckNames As DateTime
    Public ReadOnly Property Exists() As Boolean
        Get
            ' The list of value names is cached per instance for 500 ms from the last read. The
            ' first call always reads because the field starts at DateTime.MinValue.
            If (DateTime.Now.Subtract(lastCheckNames).TotalMilliseconds > 500) Then
                propNames.Clear()
                propNames.AddRange(_rk.GetValueNames)
                lastCheckNames = DateTime.Now
            End If
            For Each s As String In propNames
                ' The test is a case-insensitive substring match, so a value whose name merely
                ' contains the registry name also counts as present.
                If s.IndexOf(_propID.ToRegistryName, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the value is found under the current type and DeleteValue succeeds;
    ''' an exception there is swallowed and the function ends with the default False. When nothing
    ''' is found and the type is String or Unicode, it switches the PropID to the other form and
    ''' deletes that value if present. That path also returns False and leaves the PropID on the
    ''' switched type.
    ''' </summary>
    Public Function Delete() As Boolean
        If Exists Then
            Try
                _rk.DeleteValue(_propID.ToRegistryName)
                Return True
            Catch ex As Exception
            End Try
        Else
            If _propID.Type = PropID.PropType.String Then
                _propID.Type = PropID.PropType.Unicode
                If Exists Then
                    _rk.DeleteValue(_propID.ToRegistryName)
                End If
            ElseIf _propID.Type = PropID.PropType.Unicode Then
                _propID.Type = PropID.PropType.String
                If Exists Then
                    _rk.DeleteValue(_propID.ToRegistryName)
                End If
            End If
        End If
    End Function

    Public Property ID As PropID
        Get
            Return _propID
        End Get
        Set(value As PropID)
            _propID = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Each access to Value rereads and decodes the registry value. Byte arrays become
        ' uppercase hex with no separators, so {&H0A, &HFF} gives "0AFF".
        If TypeOf Value Is Byte() Then
            Return BitConverter.ToString(Value).Replace("-", "")
        ElseIf TypeOf Value Is Array Then
            Dim sb As New StringBuilder()
            For Each o In Value
                If TypeOf o Is Byte() Then
                    sb.Append(BitConverter.ToString(o).Replace("-", "") & "; ")
                Else
                    sb.Append(o.ToString & "; ")
                End If
            Next
            Return sb.ToString

        Else
            ' A missing or empty scalar gives an empty string rather than Nothing.
            If Not IsNullOrEmpty() Then
                Return Value.ToString
            Else
                Return ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Empty means a missing value, Nothing, a zero-length array, an empty string, a DateTime with
    ''' zero ticks or Guid.Empty; any other decoded value, including numeric zero, is not empty.
    ''' </summary>
    Public Function IsNullOrEmpty() As Boolean
        If Exists Then
            Dim obj = Value
            If obj Is Nothing Then
                Return True
            ElseIf TypeOf obj Is Array AndAlso CType(obj, Array).Length = 0 Then
                Return True
            ElseIf TypeOf obj Is String AndAlso String.IsNullOrEmpty(CStr(obj)) Then
                Return True
            ElseIf TypeOf obj Is DateTime AndAlso CDate(obj).Ticks = 0 Then
                Return True
            ElseIf TypeOf obj Is Guid AndAlso CType(obj, Guid) = Guid.Empty Then
                Return True
            Else
                Return False
            End If
        Else

            Return True
        End If
    End Function


    ''' <summary>
    ''' Masking with &amp;HFFF keeps the low 12 bits, so the test matches the Binary core type. Only
    ''' single-valued Binary properties are decoded. A missing or empty value gives an empty array,
    ''' while a length that is not a multiple of 16, or any other type, leaves the getter returning
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property AsRegistryGuidArray() As Guid()
        Get
            If (_propID.Type And CType(&HFFF, PropID.PropType)) = PropID.PropType.Binary Then
                If (_propID.Type And PropID.PropType.MultiValued) = PropID.PropType.MultiValued Then

                Else
                    If Not IsNullOrEmpty() Then
                        Dim obj = Value
                        Dim bytes = CType(obj, Byte())
                        If bytes.Length Mod 16 = 0 Then
                            Dim res As New List(Of Guid)

                            For i As Integer = 0 To (bytes.Length \ 16) - 1
                                Dim byteArr(15) As Byte
                                Buffer.BlockCopy(bytes, i * 16, byteArr, 0, 16)
                                ' Each 16-byte block is formatted as 32 hex digits and parsed, so
                                ' bytes map to the Guid text in stored order. Bytes 00 11 22 … FF
                                ' give 00112233-4455-6677-8899-AABBCCDDEEFF, unlike New
                                ' Guid(Byte()), which reverses the first three groups.
                                res.Add(New Guid(BitConverter.ToString(byteArr, 0).Replace("-", "")))
                            Next
                            Return res.ToArray
                        Else

                        End If
                    Else
                        Return New Guid() {}
                    End If
                End If
            Else

            End If
        End Get
    End Property

    ''' <summary>
    ''' Decodes single-valued Binary properties the same way as AsRegistryGuidArray, except that a
    ''' missing or empty value returns Nothing instead of an empty array. For Guid properties it
    ''' wraps a single Guid in a one-element array or passes a Guid() through.
    ''' </summary>
    Public ReadOnly Property AsGuidArray() As Guid()
        Get
            If (_propID.Type And CType(&HFFF, PropID.PropType)) = PropID.PropType.Binary Then
                If (_propID.Type And PropID.PropType.MultiValued) = PropID.PropType.MultiValued Then

                Else
                    If Not IsNullOrEmpty() Then
                        Dim obj = Value
                        Dim bytes = CType(obj, Byte())
                        If bytes.Length Mod 16 = 0 Then
                            Dim res As New List(Of Guid)

                            For i As Integer = 0 To (bytes.Length \ 16) - 1
                                Dim byteArr(15) As Byte
                                Buffer.BlockCopy(bytes, i * 16, byteArr, 0, 16)
                                res.Add(New Guid(BitConverter.ToString(byteArr).Replace("-", "")))
                            Next
                            Return res.ToArray
                        Else

                        End If
                    End If
                End If
            ElseIf (_propID.Type And CType(&HFFF, PropID.PropType)) = PropID.PropType.Guid Then
                Dim obj = Value
                If Not IsNullOrEmpty() Then
                    If TypeOf obj Is Guid Then
                        Return New Guid() {CType(obj, Guid)}
                    ElseIf TypeOf obj Is Guid() Then
                        Return obj
                    Else
                    End If
                Else

                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' A missing value decodes to Nothing, which is neither String nor Byte(), so it reaches the
    ''' IsNullOrEmpty check and yields an empty string. Binary data is rendered as uppercase hex
    ''' with no separators.
    ''' </summary>
    Public ReadOnly Property AsString() As String
        Get
            If TypeOf Value Is String Then
                Return Value
            ElseIf TypeOf Value Is Byte() Then
                Return BitConverter.ToString(CType(Value, Byte())).Replace("-", "")
            Else
                If Not IsNullOrEmpty() Then
                    Return Value.ToString
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns only String() results, such as decoded multi-valued strings or REG_MULTI_SZ data,
    ''' and single strings wrapped in an array. Numbers, binary data and missing values give an
    ''' empty array.
    ''' </summary>
    Public ReadOnly Property AsStringArray() As String()
        Get
            If TypeOf Value Is String() Then
                Return CType(Value, String())
            ElseIf TypeOf Value Is String Then
                Return {Value}
            Else
                Return {}
            End If
        End Get
    End Property

    ''' <summary>
    ''' Date properties return the UTC DateTime that the getter built from the FILETIME. For Long
    ''' properties the 64-bit number is taken as .NET ticks, not as a FILETIME, so 864000000000 is
    ''' one day after DateTime.MinValue. A missing Long value converts from Nothing to 0 and gives
    ''' DateTime.MinValue, and any other type returns Nothing.
    ''' </summary>
    Public ReadOnly Property AsDate() As DateTime?
        Get
            If _propID.Type = PropID.PropType.Date Then
                Return Value
            ElseIf _propID.Type = PropID.PropType.Long Then
                Return New Date(CLng(Value))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Binary properties need exactly 16 bytes. By default the bytes are read in stored order as
    ''' hex text, while with AlternateFormat they go to New Guid(Byte()), which reads the first
    ''' three groups little-endian. Bytes 01 02 03 04 05 06 07 08 … give 01020304-0506-0708-… by
    ''' default and 04030201-0605-0807-… with AlternateFormat.
    ''' </summary>
    Public ReadOnly Property AsGuid(Optional AlternateFormat As Boolean = False) As Guid?
        Get
            If _propID.Type = PropID.PropType.Binary Then
                If TypeOf Value Is Byte() Then
                    Dim buff() As Byte = CType(Value, Byte())
                    If buff.Length = 16 Then
                        If AlternateFormat = True Then
                            Return New Guid(buff)
                        Else
                            Return New Guid(BitConverter.ToString(buff).Replace("-", ""))
                        End If
                    End If
                End If
            ElseIf _propID.Type = PropID.PropType.Guid Then
                If TypeOf Value Is Guid Then
                    Return CType(Value, Guid)
                Else
                End If
            ElseIf TypeOf Value Is String Then
                ' Only types other than Binary and Guid reach this branch; if Guid cannot parse
                ' the string, the exception is swallowed and the property returns Nothing.
                Try
                    Return New Guid(CStr(Value))
                Catch ex As Exception

                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter returns Nothing when no value exists or no case below applies; the setter stores
    ''' only what it manages to turn into a String or Byte().
    ''' </summary>
    Public Property Value() As Object
        Get
            ' Chooses whichever of the String and Unicode forms is present: a missing String is
            ' retried as Unicode, and a missing Unicode is retried as String. When neither exists,
            ' CoreType is left as String, and the change persists in _propID.
            If Not Exists AndAlso _propID.CoreType = PropID.PropType.String Then _propID.CoreType = PropID.PropType.Unicode
            If Not Exists AndAlso _propID.CoreType = PropID.PropType.Unicode Then _propID.CoreType = PropID.PropType.String
            If Exists Then
                ' Inside the Get, Value names the property's implicit return variable, so this
                ' stores the raw registry object and the later uses of Value read that local
                ' instead of calling the getter again.
                Value = _rk.GetValue(_propID.ToRegistryName)
                ' Types carrying the MultiValued flag match none of these cases and go on to the
                ' CoreType switch below.
                Select Case _propID.Type
                    Case PropID.PropType.Binary
                        Return Value
                    Case PropID.PropType.Boolean
                        ' Returns the raw Int16, not a Boolean; the Boolean conversion operator
                        ' turns any nonzero value into True.
                        Return BitConverter.ToInt16(Value, 0)
                    Case PropID.PropType.Date
                        ' The 8 bytes are a FILETIME, the form the setter writes with
                        ' ToFileTimeUtc.
                        Return DateTime.FromFileTimeUtc(BitConverter.ToInt64(Value, 0))
                    Case PropID.PropType.Guid
                        ' Reads the 16 bytes that the setter writes, in stored order.
                        Return New Guid(BitConverter.ToString(CType(Value, Byte())).Replace("-", ""))
                    Case PropID.PropType.Integer
                        Return BitConverter.ToInt32(Value, 0)
                    Case PropID.PropType.Long
                        Return BitConverter.ToInt64(Value, 0)
                    Case PropID.PropType.Short
                        Return BitConverter.ToInt16(Value, 0)
                    Case PropID.PropType.String
                        Return CStr(Value)
                    Case PropID.PropType.Unicode
                        ' The setter stores Unicode strings as UTF-16 bytes with a terminating
                        ' null, which is trimmed here.
                        Return System.Text.Encoding.Unicode.GetString(Value).TrimEnd(vbNullChar)
                End Select

                ' Integer, Long and Short arrays are packed back to back, and bytes left over past
                ' the last whole element are ignored.
                If _propID.IsMultivalued Then
                    Select Case _propID.CoreType
                        Case PropID.PropType.Integer
                            Dim bytes() As Byte = Value
                            Dim l As New List(Of Integer)
                            For i As Integer = 0 To bytes.Length \ 4 - 1
                                l.Add(BitConverter.ToInt32(bytes, i * 4))
                            Next
                            Return l.ToArray
                        Case PropID.PropType.Long
                            Dim bytes() As Byte = Value
                            Dim l As New List(Of Long)
                            For i As Integer = 0 To bytes.Length \ 8 - 1
                                l.Add(BitConverter.ToInt64(bytes, i * 8))
                            Next
                            Return l.ToArray
                        Case PropID.PropType.Short
                            Dim bytes() As Byte = Value
                            Dim l As New List(Of Short)
                            For i As Integer = 0 To bytes.Length \ 2 - 1
                                l.Add(BitConverter.ToInt16(bytes, i * 2))
                            Next
                            Return l.ToArray
                        Case PropID.PropType.String
                            If TypeOf Value Is String() Then
                                Return CType(Value, String())
                            ElseIf TypeOf Value Is Byte() Then
                                ' Layout written by the setter: an Int32 count, then count Int32
                                ' offsets from the buffer start, then the null-terminated strings.
                                ' The stream length is appended as a final offset, so each length
                                ' is the gap to the next offset. Reading continues right after the
                                ' table instead of seeking. Example: {"ab","c"} is stored as 2,
                                ' 12, 15 followed by "ab\0c\0", 17 bytes, giving lengths 3 and 2.
                                Dim sr As New List(Of String)
                                Dim br As New IO.BinaryReader(New IO.MemoryStream(CType(Value, Byte()), False))
                                Dim c As Integer = br.ReadInt32

                                Dim offs As New List(Of Integer)
                                For i As Integer = 0 To c - 1
                                    offs.Add(br.ReadInt32)
                                Next
                                offs.Add(CInt(br.BaseStream.Length))
                                For i As Integer = 0 To c - 1
                                    ' ReadChars decodes with the BinaryReader's default UTF-8
                                    ' encoding and counts characters; the null terminator is then
                                    ' trimmed.
                                    sr.Add(New String(br.ReadChars(offs(i + 1) - offs(i))).TrimEnd(Chr(0)))
                                Next

                                Return sr.ToArray

                            End If

                        Case PropID.PropType.Unicode
                            If TypeOf Value Is String() Then
                                Return CType(Value, String())
                            ElseIf TypeOf Value Is Byte() Then
                                ' Same layout as the String case, but the offsets count bytes of
                                ' UTF-16 text: {"ab","c"} gives offsets 12 and 18 and a 22-byte
                                ' buffer, so the slices are 6 and 4 bytes.
                                Dim sr As New List(Of String)
                                Dim br As New IO.BinaryReader(New IO.MemoryStream(CType(Value, Byte()), False))
                                Dim c As Integer = br.ReadInt32

                                Dim offs As New List(Of Integer)
                                For i As Integer = 0 To c - 1
                                    offs.Add(br.ReadInt32)
                                Next
                                offs.Add(CInt(br.BaseStream.Length))
                                For i As Integer = 0 To c - 1
                                    sr.Add(System.Text.Encoding.Unicode.GetString(br.ReadBytes(offs(i + 1) - offs(i))).TrimEnd(vbNullChar))
                                Next

                                Return sr.ToArray

                            End If
                        ' Binary arrays hold an Int32 count followed by one (length, offset) pair
                        ' per item, and each item is read by seeking to its offset. The loop never
                        ' uses the appended final pair.
                        Case PropID.PropType.Binary
                            Dim l As New List(Of Byte())
                            Dim br As New IO.BinaryReader(New IO.MemoryStream(CType(Value, Byte()), False))
                            Dim c As Integer = br.ReadInt32
                            Dim offs As New List(Of Integer())
                            For i As Integer = 0 To c - 1
                                offs.Add({br.ReadInt32, br.ReadInt32})
                            Next
                            offs.Add({CInt(br.BaseStream.Length - 1), 0})
                            For i As Integer = 0 To c - 1
                                br.BaseStream.Position = offs(i)(1)
                                l.Add(br.ReadBytes(offs(i)(0)))
                            Next
                            Return l.ToArray
                    End Select
                End If

            End If
        End Get
        Set(ByVal val As Object)
            ' Each case turns val into a String or a Byte(); a value left as any other type
            ' matches neither write at the end, so nothing is stored.
            Select Case _propID.Type
                Case PropID.PropType.Binary
                    If TypeOf val Is String Then
                        val = System.Text.Encoding.Default.GetBytes(val)
                    ElseIf TypeOf val Is Int64 Then
                        val = BitConverter.GetBytes(CLng(val))
                    ElseIf TypeOf val Is Integer Then
                        val = BitConverter.GetBytes(CInt(val))
                    ElseIf TypeOf val Is Int16 Then
                        val = BitConverter.GetBytes(CShort(val))
                    ElseIf TypeOf val Is Boolean Then
                        If val = True Then
                            ' Under Binary, booleans are stored as a 2-byte 1 or 0.
                            val = BitConverter.GetBytes(1S)
                        Else
                            val = BitConverter.GetBytes(0S)
                        End If
                    ElseIf TypeOf val Is Guid Then
                        val = Utility.GuidToRegBytes(CType(val, Guid))
                    ElseIf TypeOf val Is Date Then
                        Dim dt As Date = CDate(val)
                        val = BitConverter.GetBytes(dt.ToFileTimeUtc)
                    End If
                Case PropID.PropType.Boolean
                    If TypeOf val Is String Then
                        ' The pattern is unanchored, so any string containing yes, ok, true or 1,
                        ' ignoring case, becomes True, for example "10"; every other string
                        ' becomes False.
                        If Regex.IsMatch(val, "yes|ok|true|1", RegexOptions.IgnoreCase) Then
                            val = True
                        Else
                            val = False
                        End If
                    ElseIf IsNumeric(val) Then
                        val = CBool(val)
                    End If
                    If TypeOf val Is Boolean Then
                        ' CShort(True) is -1 in Visual Basic, so True is stored as FF FF and False
                        ' as 00 00.
                        val = BitConverter.GetBytes(CShort(val))
                    End If
                Case PropID.PropType.Date
                    If TypeOf val Is DateTime Then
                        Dim dt As Date = CDate(val)
                        val = BitConverter.GetBytes(dt.ToFileTimeUtc)
                    ElseIf IsDate(val) Then
                        Dim dt As Date = CDate(val)
                        val = BitConverter.GetBytes(dt.ToFileTimeUtc)
                    End If
                Case PropID.PropType.Guid
                    If TypeOf val Is Guid Then
                        val = Utility.GuidToRegBytes(CType(val, Guid))
                    Else
                        ' If the string does not parse, the exception is swallowed and val stays a
                        ' String, so it is written as a text value.
                        Try
                            If TypeOf val Is String Then
                                val = Utility.GuidToRegBytes(New Guid(CStr(val)))
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Case PropID.PropType.Integer
                    If IsNumeric(val) Then
                        ' Enums are first converted to their underlying integral type so the type
                        ' checks below see a plain number.
                        If TypeOf val Is [Enum] Then
                            Dim vt = val.GetType.GetEnumUnderlyingType
                            If vt Is GetType(Integer) Then
                                val = CInt(val)
                            ElseIf vt Is GetType(UInteger) Then
                                val = CUInt(val)
                            ElseIf vt Is GetType(Long) Then
                                val = CLng(val)
                            ElseIf vt Is GetType(ULong) Then
                                val = CULng(val)
                            ElseIf vt Is GetType(Byte) Then
                                val = CByte(val)
                            ElseIf vt Is GetType(Short) Then
                                val = CShort(val)
                            ElseIf vt Is GetType(UShort) Then
                                val = CUShort(val)
                            End If
                        End If
                        If TypeOf val Is Int32 Then
                            val = BitConverter.GetBytes(CInt(val))
                        ElseIf TypeOf val Is UInt32 Then
                            val = BitConverter.GetBytes(CUInt(val))
                        ElseIf TypeOf val Is Int64 Then
                            ' Int64 is accepted only between Int32.MinValue and UInt32.MaxValue
                            ' and is stored as its low 32 bits, so -1L becomes FF FF FF FF; values
                            ' outside that range stay Int64 and are not written.
                            If val <= UInt32.MaxValue AndAlso val >= Int32.MinValue Then
                                val = BitConverter.GetBytes(CUInt(CLng(val) And &HFFFFFFFFL))
                            End If
                        ElseIf TypeOf val Is Int16 OrElse TypeOf val Is UInt16 OrElse TypeOf val Is Boolean OrElse TypeOf val Is Byte Then
                            ' CInt widens the smaller types to 4 bytes, and CInt(True) is -1.
                            val = BitConverter.GetBytes(CInt(val))
                        ElseIf TypeOf val Is String Then
                            If Integer.TryParse(CStr(val), val) Then
                                val = BitConverter.GetBytes(CInt(val))
                            End If
                        End If
                    End If
                Case PropID.PropType.Long
                    If IsNumeric(val) Then
                        ' Every listed integral type is widened to 8 bytes.
                        If TypeOf val Is Int32 Then
                            val = BitConverter.GetBytes(CLng(val))
                        ElseIf TypeOf val Is UInt32 Then
                            val = BitConverter.GetBytes(CLng(val))
                        ElseIf TypeOf val Is Int64 Then
                            val = BitConverter.GetBytes(CLng(val))
                        ElseIf TypeOf val Is Int16 OrElse TypeOf val Is UInt16 OrElse TypeOf val Is Boolean OrElse TypeOf val Is Byte Then
                            val = BitConverter.GetBytes(CLng(val))
                        ElseIf TypeOf val Is String Then
                            If Long.TryParse(CStr(val), val) Then
                                val = BitConverter.GetBytes(CLng(val))
                            End If
                        End If
                    End If
                Case PropID.PropType.Short
                    If IsNumeric(val) Then
                        If TypeOf val Is Int32 Then
                            ' Values from Int16.MinValue to UInt16.MaxValue keep their low 16
                            ' bits, so -1 gives FF FF and 40000 gives 0x9C40; out-of-range values
                            ' are not written.
                            If val <= UInt16.MaxValue AndAlso val >= Int16.MinValue Then
                                val = BitConverter.GetBytes(CUShort(CInt(val) And &HFFFF))
                            End If
                        ElseIf TypeOf val Is UInt32 Then
                            If val <= UInt16.MaxValue AndAlso val >= Int16.MinValue Then
                                val = BitConverter.GetBytes(CUShort(val))
                            End If
                        ElseIf TypeOf val Is Int64 Then
                            If val <= UInt16.MaxValue AndAlso val >= Int16.MinValue Then
                                val = BitConverter.GetBytes(CUShort(CLng(val) And &HFFFF))
                            End If
                        ElseIf TypeOf val Is Int16 OrElse TypeOf val Is UInt16 OrElse TypeOf val Is Boolean OrElse TypeOf val Is Byte Then
                            val = BitConverter.GetBytes(CUShort(CInt(val) And &HFFFF))
                        ElseIf TypeOf val Is String Then
                            If Short.TryParse(CStr(val), val) Then
                                val = BitConverter.GetBytes(CShort(val))
                            End If
                        End If
                    End If
                Case PropID.PropType.String
                    ' Reuses an existing Unicode value when no String value exists, and falls back
                    ' to String when neither exists. The chosen type decides the encoding below
                    ' and persists in _propID.
                    If Not Exists() Then _propID.Type = PropID.PropType.Unicode
                    If Not Exists Then _propID.Type = PropID.PropType.String

                    If TypeOf val Is Byte() Then
                        val = System.Text.Encoding.Default.GetString(val)
                    ElseIf TypeOf val Is String Then
                        If _propID.Type = PropID.PropType.Unicode Then
                            ' Unicode values are stored as REG_BINARY UTF-16 with a terminating
                            ' null, which the getter trims.
                            val = System.Text.Encoding.Unicode.GetBytes(CStr(val) & Chr(0))
                        End If
                    Else
                        If _propID.Type = PropID.PropType.Unicode Then
                            val = System.Text.Encoding.Unicode.GetBytes(val.ToString & Chr(0))
                        Else
                            val = val.ToString

                        End If
                    End If
                Case PropID.PropType.Unicode
                    ' Mirror of the String case: an existing String form is reused, otherwise the
                    ' type stays Unicode.
                    If Not Exists() Then _propID.Type = PropID.PropType.String
                    If Not Exists Then _propID.Type = PropID.PropType.Unicode

                    ' A Byte() under the Unicode form is written as given, with no terminator
                    ' added.
                    If TypeOf val Is Byte() Then
                        If _propID.Type = PropID.PropType.String Then
                            val = System.Text.Encoding.Default.GetString(val)
                        End If
                    ElseIf TypeOf val Is String Then
                        If _propID.Type = PropID.PropType.String Then
                        Else
                            val = System.Text.Encoding.Unicode.GetBytes(CStr(val) & Chr(0))
                        End If
                    Else
                        If _propID.Type = PropID.PropType.String Then
                            val = val.ToString
                        Else
                            val = System.Text.Encoding.Unicode.GetBytes(val.ToString & Chr(0))
                        End If
                    End If
                Case Else

                    ' Only multi-valued properties are encoded here; any other unmatched type is
                    ' written only if val is already a String or Byte().
                    If _propID.IsMultivalued Then
                        Select Case _propID.CoreType
                            Case PropID.PropType.String
                                ' Tries the type value one above the current one and keeps it only
                                ' if a value exists under that name, otherwise steps back.
                                ' CoreType is checked again below because either form may have
                                ' been chosen.
                                If Not Exists() Then
                                    _propID.Type += 1
                                End If
                                If Not Exists() Then
                                    _propID.Type -= 1
                                End If
                                If TypeOf val Is String() Then
                                    If _propID.CoreType = PropID.PropType.String Then
                                        Dim v() As String = val
                                        Dim bw As New IO.BinaryWriter(New IO.MemoryStream)
                                        bw.Write(v.Length)
                                        ' The first string starts after the count and one Int32
                                        ' offset per string, 4 + 4n bytes; each later offset adds
                                        ' the previous string's length plus its null, giving the
                                        ' layout the getter reads.
                                        Dim off As Integer = v.Length * 4 + 4
                                        bw.Write(off)
                                        For i As Integer = 0 To v.Length - 2
                                            off += v(i).Length + 1
                                            bw.Write(off)
                                        Next
                                        For Each s As String In v
                                            ' BinaryWriter writes characters as UTF-8 by default,
                                            ' and Chr(0) as one byte.
                                            bw.Write(s.ToCharArray, 0, s.Length)
                                            bw.Write(Chr(0))
                                        Next
                                        val = CType(bw.BaseStream, IO.MemoryStream).ToArray

                                    ElseIf _propID.CoreType = PropID.PropType.Unicode Then
                                        Dim v() As String = val
                                        Dim bw As New IO.BinaryWriter(New IO.MemoryStream)
                                        bw.Write(v.Length)
                                        Dim off As Integer = v.Length * 4 + 4
                                        bw.Write(off)
                                        For i As Integer = 0 To v.Length - 2
                                            ' Offsets count bytes: two per UTF-16 character plus a
                                            ' two-byte null.
                                            off += v(i).Length * 2 + 2
                                            bw.Write(off)
                                        Next
                                        For Each s As String In v
                                            bw.Write(System.Text.Encoding.Unicode.GetBytes(s), 0, s.Length * 2)
                                            bw.Write(CShort(0))
                                        Next
                                        val = CType(bw.BaseStream, IO.MemoryStream).ToArray

                                    End If
                                End If
                            Case PropID.PropType.Unicode
                                If Not Exists() Then
                                    ' Steps one type value down first, the reverse of the String
                                    ' branch, and restores it if nothing exists there.
                                    _propID.Type -= 1
                                End If
                                If Not Exists() Then
                                    _propID.Type += 1
                                End If
                                If TypeOf val Is String() Then
                                    If _propID.CoreType = PropID.PropType.String Then
                                        Dim v() As String = val
                                        Dim bw As New IO.BinaryWriter(New IO.MemoryStream)
                                        bw.Write(v.Length)
                                        Dim off As Integer = v.Length * 4 + 4
                                        bw.Write(off)
                                        For i As Integer = 0 To v.Length - 2
                                            off += v(i).Length + 1
                                            bw.Write(off)
                                        Next
                                        For Each s As String In v
                                            bw.Write(s.ToCharArray, 0, s.Length)
                                            bw.Write(Chr(0))
                                        Next
                                        val = CType(bw.BaseStream, IO.MemoryStream).ToArray

                                    ElseIf _propID.CoreType = PropID.PropType.Unicode Then
                                        Dim v() As String = val
                                        Dim bw As New IO.BinaryWriter(New IO.MemoryStream)
                                        bw.Write(v.Length)
                                        Dim off As Integer = v.Length * 4 + 4
                                        bw.Write(off)
                                        For i As Integer = 0 To v.Length - 2
                                            off += v(i).Length * 2 + 2
                                            bw.Write(off)
                                        Next
                                        For Each s As String In v
                                            bw.Write(System.Text.Encoding.Unicode.GetBytes(s), 0, s.Length * 2)
                                            bw.Write(CShort(0))
                                        Next
                                        val = CType(bw.BaseStream, IO.MemoryStream).ToArray

                                    End If
                                End If
                            Case PropID.PropType.Binary
                                ' val must be a Byte()() here; a value of any other type fails the
                                ' cast.
                                Dim v As Byte()() = val
                                Dim bw As New IO.BinaryWriter(New IO.MemoryStream)
                                bw.Write(v.Length)
                                ' Items start after the count and one 8-byte (length, offset) pair
                                ' per item, and each offset adds the previous item's length. Blobs
                                ' of 3 and 5 bytes give pairs (3, 20) and (5, 23) and a 28-byte
                                ' buffer.
                                Dim off As Integer = v.Length * 8 + 4
                                If v.Length > 0 Then
                                    bw.Write(v(0).Length)
                                    bw.Write(off)
                                End If
                                For i As Integer = 1 To v.Length - 1
                                    off += v(i - 1).Length
                                    bw.Write(v(i).Length)
                                    bw.Write(off)
                                Next
                                For Each s As Byte() In v
                                    bw.Write(s)
                                Next
                                val = CType(bw.BaseStream, IO.MemoryStream).ToArray
                        End Select
                    End If
            End Select

            ' Strings go in as REG_SZ and byte arrays as REG_BINARY.
            If TypeOf val Is String Then
                _rk.SetValue(_propID.ToRegistryName, val, RegistryValueKind.String)
            ElseIf TypeOf val Is Byte() Then
                _rk.SetValue(_propID.ToRegistryName, val, RegistryValueKind.Binary)
            End If
            ' Forces the next Exists call to reread the value names, so a newly created value is
            ' seen at once.
            lastCheckNames = DateTime.MinValue
        End Set
    End Property

    ''' <summary>
    ''' Each conversion operator casts the decoded Value directly. A missing property gives Nothing,
    ''' which becomes 0, False, Guid.Empty or DateTime.MinValue for value types and stays Nothing
    ''' for String and Byte().
    ''' </summary>
    Public Shared Narrowing Operator CType(v As Prop) As Guid
        Return CType(v.Value, Guid)
    End Operator
    ''' <summary>
    ''' Boolean properties decode to Int16, which this conversion turns into True for any nonzero
    ''' value.
    ''' </summary>
    Public Shared Narrowing Operator CType(v As Prop) As Boolean
        Return CType(v.Value, Boolean)
    End Operator
    Public Shared Narrowing Operator CType(v As Prop) As DateTime
        Return CType(v.Value, DateTime)
    End Operator
    Public Shared Narrowing Operator CType(v As Prop) As Int64
        Return CType(v.Value, Int64)
    End Operator
    Public Shared Narrowing Operator CType(v As Prop) As Int32
        Return CType(v.Value, Int32)
    End Operator
    Public Shared Narrowing Operator CType(v As Prop) As Byte()
        Return CType(v.Value, Byte())
    End Operator
    Public Shared Narrowing Operator CType(v As Prop) As String
        Return CType(v.Value, String)
    End Operator
End Class
End Namespace

' Serializes values into a BinaryWriter as marker-framed records: a start marker from GetMarker, a
' payload, and a closing marker. The Element* writers close on ElementEnd, or ElementObjectEnd for
' structs, and the Object* writers close on ObjectEnd. Reference values are looked up in the
' shared oref list with GetRefIndex. A first occurrence is appended and written in full, and a
' later one becomes a linked-ref record carrying its oref index, so indexes depend on the order in
' which these methods run over a graph. Type names, culture names and StringBuilder text are
' shared the same way through sref and GetStrIndex, and structs recurse through FreezeField.
Imports System.Reflection
Imports System.Text
Imports System.IO
Imports System.Globalization


Partial Public Class FZ
    ''' <summary>
    ''' Writes a string array once, its items as plain strings (Nothing as ""); later copies become an
    ''' ElementIsLinkedRef to its oref index. Returns the
    ''' bytes written, measured from BaseStream.Position, so the stream must support Position.
    ''' </summary>
    Private Shared Function FreezeArrayElementStringArray(e As String(), oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1
        ' GetRefIndex gives -1 for an array not yet in oref. The array is appended before its
        ' items are written, so a later copy of the same array in this pass finds it and is
        ' written as a link.
        idx = GetRefIndex(e, oref)
        If idx = -1 Then oref.Add(e)

        If idx <> -1 Then
            ' A link record is the marker, the Int32 oref index and ElementEnd. Index 3, for
            ' example, puts 4 bytes between the two markers however long the array is.
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ElementIsStringArray))
        ' The Int32 count comes first, then one length-prefixed string per item in the writer's
        ' encoding. {"a", Nothing} under UTF-8 gives count 2, then "a" as a length byte 1 plus one
        ' byte, then "" as a single length byte 0.
        bw.Write(e.Length)
        For Each str As String In e
            ' Because Nothing is written as "", a Nothing item and an empty item produce the same
            ' bytes.
            bw.Write(If(str, ""))
        Next

        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' Text already in sref is written as an ElementIsLinkedStrBldr index, so the reader still gets a
    ''' new StringBuilder. The builder, not its string, is stored in oref, as the reader stores it.
    ''' </summary>
    Private Shared Function FreezeArrayElementStringBuilder(sb As StringBuilder, oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        ' The text is taken once and used both for the sref lookup and for the inline write at the
        ' end.
        Dim s As String = sb.ToString

        Dim srcStringIdx As Integer = GetStrIndex(s, sref)
        ' The text enters sref even when it is written inline below, so later GetStrIndex lookups
        ' for equal text find it.
        If srcStringIdx = -1 Then sref.Add(s)

        Dim idx As Integer = GetRefIndex(sb, oref)
        If idx = -1 Then oref.Add(sb)

        ' The oref link wins over the sref text index. A builder met a second time is linked as
        ' the same object, not rebuilt from its text.
        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        Else
            ' Text first met as a plain string is written as an sref index under
            ' ElementIsLinkedStrBldr, so the reader still gets a StringBuilder rather than a
            ' String.
            If srcStringIdx <> -1 Then
                bw.Write(GetMarker(Markers.ElementIsLinkedStrBldr))
                bw.Write(srcStringIdx)
                bw.Write(GetMarker(Markers.ElementEnd))
                Return bw.BaseStream.Position - start
            End If
        End If

        bw.Write(GetMarker(Markers.ElementIsStringBuilder))
        bw.Write(s)
        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' The type name is written as a plain string, which is what the reader of ElementIsType reads.
    ''' </summary>
    Private Shared Function FreezeArrayElementType(e As Type, oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1
        Dim asmName As String

        ' Only a Type already present in oref becomes a link. This method never adds e to oref
        ' itself.
        idx = GetRefIndex(e, oref)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        asmName = ""
        ' Types from mscorlib are named by FullName alone, and any other assembly adds
        ' ",AssemblyName". System.String gives "System.String", while a type Ns.Point in assembly
        ' Lib gives "Ns.Point,Lib". On .NET Core, core types live in System.Private.CoreLib, which
        ' does not match, so they get the suffix.
        If Not e.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then asmName = "," & e.Assembly.GetName.Name
        Dim fullName As String = e.FullName & asmName

        bw.Write(GetMarker(Markers.ElementIsType))

        bw.Write(fullName)

        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' Only the array enters oref. The element type names are written as plain strings.
    ''' </summary>
    Private Shared Function FreezeArrayElementTypeArray(e As Type(), oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1
        Dim asmName As String

        idx = GetRefIndex(e, oref)
        If idx = -1 Then oref.Add(e)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ElementIsTypeArray))
        ' Element names do not go through sref, so a type that appears twice in the array has its
        ' full name written twice.
        bw.Write(e.Length)
        For Each elem As Type In e
            asmName = ""
            ' This is the same suffix rule as for a single Type, applied to each element in turn.
            If Not elem.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then asmName = "," & elem.Assembly.GetName.Name
            Dim fullName As String = elem.FullName & asmName
            bw.Write(fullName)
        Next

        bw.Write(GetMarker(Markers.ElementEnd))

        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' Layout: marker, Int32 count, count values of 2 bytes each, then ElementEnd. Three elements
    ''' give 4 + 6 bytes between the markers.
    ''' </summary>
    Private Shared Function FreezeArrayElementUInt16Array(e As UInt16(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        ' The UInt16, UInt32 and UInt64 writers share this check-then-append order, so each array
        ' instance costs one full record per pass and links afterwards.
        idx = GetRefIndex(e, oref)
        If idx = -1 Then oref.Add(e)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ElementIsUInt16Array))
        bw.Write(e.Length)

        For Each elem As UInt16 In e
            bw.Write(elem)
        Next

        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' Same layout as the UInt16 form, with 4-byte values. Three elements give 4 + 12 bytes between
    ''' the markers.
    ''' </summary>
    Private Shared Function FreezeArrayElementUInt32Array(e As UInt32(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(e, oref)
        If idx = -1 Then oref.Add(e)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ElementIsUInt32Array))
        bw.Write(e.Length)

        For Each elem As UInteger In e
            bw.Write(elem)
        Next

        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' Same layout again, with 8-byte values. Three elements give 4 + 24 bytes between the markers.
    ''' </summary>
    Private Shared Function FreezeArrayElementUInt64Array(e As UInt64(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(e, oref)
        If idx = -1 Then oref.Add(e)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ElementIsUInt64Array))
        bw.Write(e.Length)

        For Each elem As ULong In e
            bw.Write(elem)
        Next

        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' A Uri is stored as its ToString text. A repeated Uri instance becomes an ElementIsLinkedRef.
    ''' </summary>
    Private Shared Function FreezeArrayElementURI(e As Uri, oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(e, oref)
        If idx = -1 Then oref.Add(e)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ElementIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ElementIsURI))
        bw.Write(e.ToString)
        bw.Write(GetMarker(Markers.ElementEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' Built-in numeric types, Boolean, Char, Date, SByte and Guid are matched by their boxed type
    ''' and get a fixed payload; for example, Int32 7 is written as marker, 4 bytes, ElementEnd. Any
    ''' other struct goes to the object path below. IgnoreUnsupportedTypes is only passed on to
    ''' FreezeField. Value types get no oref lookup, so every occurrence is written in full.
    ''' </summary>
    Private Shared Function FreezeArrayElementValueType(e As ValueType, oref As objRefs, sref As strRefs, bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer
        Dim start As Long = bw.BaseStream.Position

        If TypeOf e Is Boolean Then
            bw.Write(GetMarker(Markers.ElementIsBoolean))
            bw.Write(CBool(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Char Then
            bw.Write(GetMarker(Markers.ElementIsChar))
            bw.Write(CChar(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Byte Then
            bw.Write(GetMarker(Markers.ElementIsByte))
            bw.Write(CByte(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Int16 Then
            bw.Write(GetMarker(Markers.ElementIsInt16))
            bw.Write(CShort(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Int32 Then
            bw.Write(GetMarker(Markers.ElementIsInt32))
            bw.Write(CInt(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Long Then
            bw.Write(GetMarker(Markers.ElementIsInt64))
            bw.Write(CLng(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is UInt16 Then
            bw.Write(GetMarker(Markers.ElementIsUInt16))
            bw.Write(CUShort(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is UInt32 Then
            bw.Write(GetMarker(Markers.ElementIsUInt32))
            bw.Write(CUInt(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is UInt64 Then
            bw.Write(GetMarker(Markers.ElementIsUInt64))
            bw.Write(CULng(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Single Then
            bw.Write(GetMarker(Markers.ElementIsSingle))
            bw.Write(CSng(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Double Then
            bw.Write(GetMarker(Markers.ElementIsDouble))
            bw.Write(CDbl(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Decimal Then
            bw.Write(GetMarker(Markers.ElementIsDecimal))
            ' BinaryWriter writes a Decimal as 16 bytes.
            bw.Write(CDec(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Date Then
            bw.Write(GetMarker(Markers.ElementIsDate))
            ' Only Ticks is written. DateTimeKind is not part of that value, so it is not
            ' recorded.
            bw.Write(CDate(e).Ticks)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is SByte Then
            bw.Write(GetMarker(Markers.ElementIsSByte))
            bw.Write(CSByte(e))
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        ElseIf TypeOf e Is Guid Then
            bw.Write(GetMarker(Markers.ElementIsGuid))
            ' Write(Byte()) adds no length prefix. The 16 bytes from ToByteArray follow the marker
            ' directly.
            bw.Write(DirectCast(e, Guid).ToByteArray)
            bw.Write(GetMarker(Markers.ElementEnd))
            Return bw.BaseStream.Position - start
        End If

        Dim OBJ_T As Type = e.GetType
        ' GetFields on the runtime type returns its own fields and inherited non-private ones, but
        ' not private fields declared on base types. The base loop below collects those
        ' separately.
        Dim members As FieldInfo() = OBJ_T.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

        bw.Write(GetMarker(Markers.ElementObjectStart))

        Dim typeAssemblyString As String = ""
        If Not OBJ_T.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then typeAssemblyString = "," & OBJ_T.Assembly.GetName.Name
        Dim typeName As String = OBJ_T.FullName & typeAssemblyString

        ' A struct type name is written in full the first time and added to sref. A second value
        ' of the same type writes ObjectTypeNameRef and the Int32 sref index instead of the text.
        Dim idxOfString As Integer = GetStrIndex(typeName, sref)

        If idxOfString = -1 Then
            bw.Write(GetMarker(Markers.ObjectTypeName))
            bw.Write(typeName)
            sref.Add(typeName)
        Else
            bw.Write(GetMarker(Markers.ObjectTypeNameRef))
            bw.Write(idxOfString)
        End If
        ' A single zero byte follows the type-name header here. The base-type headers written in
        ' the loop below are not followed by one.
        bw.Write(CByte(0))

        For Each f As FieldInfo In members
            ' Fields are written in the order GetFields returns them, with OBJ_T passed as the
            ' declaring type.
            FreezeField(e, f, OBJ_T, oref, sref, bw, IgnoreUnsupportedTypes)
        Next

        Dim tmp As Type = OBJ_T.BaseType

        ' For a struct, BaseType is System.ValueType, which stops the loop at once. For an enum it
        ' is System.Enum, which the loop visits before reaching ValueType.
        While tmp IsNot Nothing AndAlso tmp IsNot GetType(Object) AndAlso tmp IsNot GetType(ValueType)
            Dim members2 As FieldInfo() = tmp.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' IsPrivate drops the fields already covered through the derived type's GetFields.
            ' DeclaringType Is tmp drops fields that belong to bases further up, which get their
            ' own pass.
            Dim privateMembers = From x In members2 Where x.IsPrivate AndAlso x.DeclaringType Is tmp

            ' A base with no such fields writes nothing, not even its BaseTypeStart header.
            If privateMembers.Count <> 0 Then

                bw.Write(GetMarker(Markers.BaseTypeStart))

                ' This builds the same ",AssemblyName" suffix as above, or an empty suffix for
                ' mscorlib.
                Dim tmpTypeName = ","
                If Not tmp.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
                    tmpTypeName &= tmp.Assembly.GetName.Name
                Else
                    tmpTypeName = ""
                End If

                Dim fullName = tmp.FullName & tmpTypeName

                ' Base type names share sref with object type names, so a name first seen as a
                ' base can later be written as a reference, and the reverse.
                Dim idxOfString2 As Integer = GetStrIndex(fullName, sref)

                If idxOfString2 = -1 Then
                    bw.Write(GetMarker(Markers.ObjectTypeName))
                    bw.Write(fullName)
                    sref.Add(fullName)
                Else
                    bw.Write(GetMarker(Markers.ObjectTypeNameRef))
                    bw.Write(idxOfString2)
                End If

                For Each pf In privateMembers
                    FreezeField(e, pf, tmp, oref, sref, bw, IgnoreUnsupportedTypes)
                Next
            End If

            tmp = tmp.BaseType
        End While

        ' The struct record closes on ElementObjectEnd, after all base sections, not on
        ' ElementEnd.
        bw.Write(GetMarker(Markers.ElementObjectEnd))
        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Primitive arrays close with ObjectEnd. This holds for full records and for repeats, and
    ''' repeats use ObjectIsLinkedRef.
    ''' </summary>
    Private Shared Function FreezeBooleanArray(obj As Boolean(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsBooleanArray))
        bw.Write(obj.Length)
        ' One byte per Boolean, so three values give 4 + 3 bytes between the markers.
        For Each bool As Boolean In obj
            bw.Write(bool)
        Next
        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeByteArray(obj As Byte(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsByteArray))
        bw.Write(obj.Length)
        ' The explicit Int32 length precedes the raw bytes because Write(Byte()) adds no prefix.
        ' Five bytes give 4 + 5 between the markers.
        bw.Write(obj)

        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeChar(obj As Object, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeCharArray(obj As Char(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsCharArray))
        ' No Int32 count is written. The chars go out as one length-prefixed string whose prefix
        ' counts encoded bytes, not chars, so under UTF-8 {"é"} has a prefix of 2.
        bw.Write(New String(obj))
        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeCultureInfo(obj As CultureInfo, oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsCultureInfo))
        ' A name's first appearance is written under CultureInfoName and added to sref. A repeated
        ' name is written as its Int32 sref index under the ObjectTypeNameRef marker.
        Dim idxOfString As Integer = GetStrIndex(obj.Name, sref)
        If idxOfString = -1 Then
            bw.Write(GetMarker(Markers.CultureInfoName))
            bw.Write(obj.Name)
            sref.Add(obj.Name)
        Else
            bw.Write(GetMarker(Markers.ObjectTypeNameRef))
            bw.Write(idxOfString)
        End If
        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    ''' <summary>
    ''' There is no oref lookup because Date is a value type. Every call writes the marker, 8 bytes
    ''' of ticks and ObjectEnd.
    ''' </summary>
    Private Shared Function FreezeDate(obj As Date, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        bw.Write(GetMarker(Markers.ObjectIsDate))
        bw.Write(obj.Ticks)

        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeDateArray(obj As Date(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsDateArray))
        bw.Write(obj.Length)
        ' Each Date takes 8 bytes of ticks, so two dates give 4 + 16 bytes between the markers.
        ' The Kind is not kept.
        For Each v As Date In obj
            bw.Write(v.Ticks)
        Next

        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeDecimalArray(obj As Decimal(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsDecimalArray))
        bw.Write(obj.Length)
        For Each v As Decimal In obj
            ' Each Decimal takes 16 bytes, so two values give 4 + 32 bytes between the markers.
            bw.Write(v)
        Next

        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function
    Private Shared Function FreezeDoubleArray(obj As Double(), oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim idx As Integer = -1

        idx = GetRefIndex(obj, oref)
        If idx = -1 Then oref.Add(obj)

        If idx <> -1 Then
            bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
            bw.Write(idx)
            bw.Write(GetMarker(Markers.ObjectEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.ObjectIsDoubleArray))
        bw.Write(obj.Length)

        For Each v As Double In obj
            ' Each Double takes 8 bytes, so three values give 4 + 24 bytes between the markers.
            bw.Write(v)
        Next

        bw.Write(GetMarker(Markers.ObjectEnd))
        Return bw.BaseStream.Position - start
    End Function

End Class

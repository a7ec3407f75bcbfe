Option Strict On

Imports System.Reflection
Imports System.IO

Partial Public Class FZ

#Region " FIELDS "

	Private Shared Function FreezeFieldUInt32Array(ByVal fobj As UInteger(), ByVal f As FieldInfo, ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer
		'lets see where we are starting from
		Dim start As Long = bw.BaseStream.Position
		Dim objIdx As Integer = -1
		' A result of -1 means this array has not been recorded yet, so it is written out in full
		' below.
		objIdx = GetRefIndex(fobj, oref)
		If objIdx = (-1) Then
			' The array is recorded before its contents are written, so its index is its place in
			' oref at first sight; any later field holding the same array becomes a back-reference
			' to that index, and a reader has to register arrays in the same order to resolve it.
			oref.Add(fobj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.FieldIsLinkedRef))
			bw.Write(f.Name)
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'write out a begin uint array marker
		bw.Write(GetMarker(Markers.FieldIsUInt32Array))
		bw.Write(f.Name)
		' The layout is marker, name, Int32 count, then the elements; three UInt32 values give a
		' 4-byte count plus 12 bytes of data, and an empty array writes a count of 0 and no
		' elements.
		bw.Write(fobj.Length)
		For Each u As UInteger In fobj
			bw.Write(u)
		Next
		'write out an end block marker
		bw.Write(GetMarker(Markers.FieldEnd))
		Return CInt(bw.BaseStream.Position - start)
	End Function

	Private Shared Function FreezeFieldUInt64Array(ByVal fobj As ULong(), ByVal f As FieldInfo, ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer
		'lets see where we are starting from
		Dim start As Long = bw.BaseStream.Position
		Dim objIdx As Integer = -1
		objIdx = GetRefIndex(fobj, oref)
		If objIdx = (-1) Then
			oref.Add(fobj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.FieldIsLinkedRef))
			bw.Write(f.Name)
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'write out a begin ulong array marker
		bw.Write(GetMarker(Markers.FieldIsUInt64Array))
		bw.Write(f.Name)
		' Same layout at 8 bytes per element, so three values give 24 bytes of data.
		bw.Write(fobj.Length)
		For Each u As ULong In fobj
			bw.Write(u)
		Next
		'write out an end block marker
		bw.Write(GetMarker(Markers.FieldEnd))
		Return CInt(bw.BaseStream.Position - start)
	End Function

	Private Shared Function FreezeFieldURI(ByVal fobj As System.Uri, ByVal f As FieldInfo, ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer
		'lets see where we are starting from
		Dim start As Long = bw.BaseStream.Position
		Dim objIdx As Integer = -1
		objIdx = GetRefIndex(fobj, oref)
		If objIdx = (-1) Then
			oref.Add(fobj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.FieldIsLinkedRef))
			bw.Write(f.Name)
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'write out a begin uri marker
		bw.Write(GetMarker(Markers.FieldIsURI))
		bw.Write(f.Name)
		' ToString returns the canonical unescaped text rather than OriginalString, so the stored
		' text can differ from the text the Uri was built from.
		bw.Write(fobj.ToString)
		'write out an end block marker
		bw.Write(GetMarker(Markers.FieldEnd))
		Return CInt(bw.BaseStream.Position - start)
	End Function

	Private Shared Function FreezeFieldValueType(ByVal fobj As System.ValueType, ByVal f As FieldInfo, ByVal oref As objRefs, ByVal sref As strRefs, ByVal bw As BinaryWriter, ByVal IgnoreUnsupportedTypes As Boolean) As Integer
		' The position is narrowed to Integer, so CInt throws OverflowException once the stream is
		' past Int32.MaxValue bytes.
		Dim initialPos As Integer = CInt(bw.BaseStream.Position)
		Dim enumTypeCode As TypeCode = TypeCode.Empty
		' An enum is written under the marker of its underlying integer type, so only its numeric
		' value is stored and no enum type name goes into the stream.
		If TypeOf fobj Is System.Enum Then
			enumTypeCode = CType(fobj, [Enum]).GetTypeCode
		End If
		'entry for Boolean types...
		If TypeOf fobj Is Boolean OrElse enumTypeCode = TypeCode.Boolean Then
			bw.Write(GetMarker(Markers.FieldIsBoolean))
			' Every field record carries its name as a length-prefixed string between the marker
			' and the value.
			bw.Write(f.Name)
			Dim b As Boolean
			b = CType(fobj, Boolean)
			bw.Write(b)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for Char types...
		If TypeOf fobj Is Char Then
			bw.Write(GetMarker(Markers.FieldIsChar))
			bw.Write(f.Name)
			' BinaryWriter encodes a Char with its encoding, UTF-8 by default, and throws
			' ArgumentException for a lone surrogate.
			bw.Write(CType(fobj, Char))
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the byte type...
		If TypeOf fobj Is System.Byte OrElse enumTypeCode = TypeCode.Byte Then
			bw.Write(GetMarker(Markers.FieldIsByte))
			bw.Write(f.Name)
			Dim byt As Byte
			byt = CType(fobj, Byte)
			bw.Write(byt)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the int16 type...
		If TypeOf fobj Is System.Int16 OrElse enumTypeCode = TypeCode.Int16 Then
			bw.Write(GetMarker(Markers.FieldIsInt16))
			bw.Write(f.Name)
			Dim i16 As Int16
			i16 = CType(fobj, Int16)
			bw.Write(i16)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the int32 type...
		If TypeOf fobj Is System.Int32 OrElse enumTypeCode = TypeCode.Int32 Then
			bw.Write(GetMarker(Markers.FieldIsInt32))
			bw.Write(f.Name)
			Dim i32 As Int32
			i32 = CType(fobj, Int32)
			bw.Write(i32)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the long type...
		If TypeOf fobj Is System.Int64 OrElse enumTypeCode = TypeCode.Int64 Then
			bw.Write(GetMarker(Markers.FieldIsInt64))
			bw.Write(f.Name)
			Dim i64 As Long
			i64 = CType(fobj, Long)
			bw.Write(i64)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the UInt16 type...
		If TypeOf fobj Is System.UInt16 OrElse enumTypeCode = TypeCode.UInt16 Then
			bw.Write(GetMarker(Markers.FieldIsUInt16))
			bw.Write(f.Name)
			Dim u16 As UInt16
			u16 = CType(fobj, UInt16)
			bw.Write(u16)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the UInt32 type...
		If TypeOf fobj Is System.UInt32 OrElse enumTypeCode = TypeCode.UInt32 Then
			bw.Write(GetMarker(Markers.FieldIsUInt32))
			bw.Write(f.Name)
			Dim u32 As UInt32
			u32 = CType(fobj, UInt32)
			bw.Write(u32)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the UInt64 type...
		If TypeOf fobj Is System.UInt64 OrElse enumTypeCode = TypeCode.UInt64 Then
			bw.Write(GetMarker(Markers.FieldIsUInt64))
			bw.Write(f.Name)
			Dim u64 As UInt64
			u64 = CType(fobj, UInt64)
			bw.Write(u64)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the Single type...
		If TypeOf fobj Is System.Single Then
			bw.Write(GetMarker(Markers.FieldIsSingle))
			bw.Write(f.Name)
			Dim s16 As Single
			s16 = CType(fobj, Single)
			bw.Write(s16)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the double type...
		If TypeOf fobj Is System.Double Then
			bw.Write(GetMarker(Markers.FieldIsDouble))
			bw.Write(f.Name)
			Dim d As Double
			d = CType(fobj, Double)
			bw.Write(d)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the Decimal type...
		If TypeOf fobj Is System.Decimal Then
			bw.Write(GetMarker(Markers.FieldIsDecimal))
			bw.Write(f.Name)
			Dim dec As Decimal
			dec = CType(fobj, Decimal)
			bw.Write(dec)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the datetime type...
		If TypeOf fobj Is System.DateTime Then
			bw.Write(GetMarker(Markers.FieldIsDate))
			bw.Write(f.Name)
			Dim d As DateTime
			d = CType(fobj, DateTime)
			' Only Ticks are stored, so the DateTime's Kind is not part of the record.
			bw.Write(d.Ticks)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the sbyte type...
		If TypeOf fobj Is System.SByte OrElse enumTypeCode = TypeCode.SByte Then
			bw.Write(GetMarker(Markers.FieldIsSByte))
			bw.Write(f.Name)
			Dim sb As SByte
			sb = CType(fobj, SByte)
			bw.Write(sb)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'entry for the system.guid type...
		If TypeOf fobj Is System.Guid Then
			bw.Write(GetMarker(Markers.FieldIsGuid))
			bw.Write(f.Name)
			' ToByteArray gives 16 bytes, and Write of a byte array puts them out with no length
			' prefix, so a reader must take exactly 16.
			bw.Write(DirectCast(fobj, System.Guid).ToByteArray)
			bw.Write(GetMarker(Markers.FieldEnd))
			Return CInt(bw.BaseStream.Position - initialPos)
		End If
		'dont deal with references in value types!!!
		'if this memeber is a structre, freeze each of its fields
		Dim objType As Type = fobj.GetType()
		Dim fields As FieldInfo() = objType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
		'write out a begin structure marker
		bw.Write(GetMarker(Markers.FieldObjectStart))
		'***************************************************
		'
		'write out the name of the field
		'
		'***************************************************
		bw.Write(f.Name)
		'
		Dim asmName As String
		asmName = ""
		' Types from mscorlib are named by full name alone, and all others get a comma and the
		' assembly name appended; for example Ns.Point in assembly Lib is stored as
		' "Ns.Point,Lib".
		If objType.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
			asmName = ""
		Else
			asmName = "," + objType.Assembly.GetName.Name
		End If
		Dim name As String
		name = objType.FullName + asmName
		'
		'***************************************************
		Dim strIndex As Integer
		' Each type name is written in full only the first time it is seen; after that just its
		' Int32 index in sref is written.
		strIndex = GetStrIndex(name, sref)
		'
		If strIndex = (-1) Then
			bw.Write(GetMarker(Markers.ObjectTypeName))
			' The name is written before it is added, so its index is the number of names stored
			' ahead of it.
			bw.Write(name)
			sref.Add(name)
		Else
			bw.Write(GetMarker(Markers.ObjectTypeNameRef))
			bw.Write(strIndex)
		End If
		'
		'***************************************************
		'
		bw.Write(CByte(0))
		'see if we need to serialize our objects fields
		Dim lfi As FieldInfo
		For Each lfi In fields
			' The struct itself is never added to oref, so the same struct value held in two
			' fields is written out twice.
			FreezeField(fobj, lfi, objType, oref, sref, bw, IgnoreUnsupportedTypes)
		Next
		'come back and do descendents...
		Dim baseType As Type = objType.BaseType
		' The walk stops at Object and ValueType, so their fields are never written.
		While (Not baseType Is Nothing) AndAlso baseType IsNot GetType(Object) AndAlso baseType IsNot GetType(System.ValueType)
			Dim bFields As FieldInfo() = baseType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
			Dim bFieldEnum As IEnumerable(Of FieldInfo)
			bFieldEnum = bFields.Where(Function(m) Not (m.IsPrivate))
			' BaseTypeStart and a type record are written only for a base type with at least one
			' non-private field; a level with none adds nothing to the stream.
			If bFieldEnum.Count <> 0 Then
				'if the object was a value type, then we need to preface the fields with
				'the type information - assuming that we actually have some to write out...
				bw.Write(GetMarker(Markers.BaseTypeStart))
				Dim asmName2 As String
				' The same mscorlib naming rule as the struct's own type name applies to each base
				' type name.
				asmName2 = "," + baseType.Assembly.GetName.Name
				If baseType.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
					asmName2 = ""
				End If
				Dim name2 As String
				name2 = baseType.FullName + asmName2
				'
				'***************************************************
				Dim strIndex2 As Integer
				strIndex2 = GetStrIndex(name2, sref)
				'
				If strIndex2 = (-1) Then
					bw.Write(GetMarker(Markers.ObjectTypeName))
					bw.Write(name2)
					sref.Add(name2)
				Else
					bw.Write(GetMarker(Markers.ObjectTypeNameRef))
					bw.Write(strIndex2)
				End If
				'
				For Each lfi In bFieldEnum
					FreezeField(fobj, lfi, baseType, oref, sref, bw, IgnoreUnsupportedTypes)
				Next
				'
			End If
			baseType = baseType.BaseType
		End While
		bw.Write(GetMarker(Markers.FieldObjectEnd))
		Return CInt(bw.BaseStream.Position - initialPos)
	End Function
#End Region

#Region "GUID SUPPORT"

	''' <summary>
	''' A Guid is a value, so it is not tracked in oref and each call writes the full 16 bytes
	''' between the value markers.
	''' </summary>
	Private Shared Function FreezeGuid(ByVal obj As System.Guid, ByVal bw As BinaryWriter) As Integer

		Dim start As Long = bw.BaseStream.Position
		bw.Write(GetMarker(Markers.ObjectIsGuid))
		bw.Write(obj.ToByteArray)
		bw.Write(GetMarker(Markers.ObjectEnd))
		Return CInt(bw.BaseStream.Position - start)

	End Function

	''' <summary>
	''' The standalone writers use the ObjectIs* markers and write no field name, unlike the field
	''' writers above; a repeated array becomes ObjectIsLinkedRef followed by its Int32 index.
	''' </summary>
	Private Shared Function FreezeGuidArray(ByVal obj As System.Guid(), ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer

		Dim start As Long = bw.BaseStream.Position
		'
		Dim objIdx As Integer = -1
		objIdx = GetRefIndex(obj, oref)
		If objIdx = (-1) Then
			oref.Add(obj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.ObjectEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'
		'write out a begin array marker
		bw.Write(GetMarker(Markers.ObjectIsGuidArray))
		'write how many items there are in our array...
		bw.Write(obj.Length)
		'enumerate the array...
		For Each g As System.Guid In obj
			' Each Guid takes 16 bytes, so n items give 4 + 16n bytes after the marker; for
			' example 2 Guids give 36.
			bw.Write(g.ToByteArray)
		Next
		bw.Write(GetMarker(Markers.ObjectEnd))
		Return CInt(bw.BaseStream.Position - start)

	End Function

	Private Shared Function FreezeInt16Array(ByVal obj As Int16(), ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer

		Dim start As Long = bw.BaseStream.Position
		'
		Dim objIdx As Integer = -1
		objIdx = GetRefIndex(obj, oref)
		If objIdx = (-1) Then
			oref.Add(obj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.ObjectEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'
		'write out a begin array marker
		bw.Write(GetMarker(Markers.ObjectIsInt16Array))
		'write how many items there are in our array...
		bw.Write(obj.Length)
		'enumerate the array...
		For Each i As Int16 In obj
			' Each Int16 takes 2 bytes after the Int32 count; for example 5 items give 4 + 10
			' bytes.
			bw.Write(i)
		Next
		bw.Write(GetMarker(Markers.ObjectEnd))
		Return CInt(bw.BaseStream.Position - start)

	End Function

	Private Shared Function FreezeInt32Array(ByVal obj As Int32(), ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer

		Dim start As Long = bw.BaseStream.Position
		'
		Dim objIdx As Integer = -1
		objIdx = GetRefIndex(obj, oref)
		If objIdx = (-1) Then
			oref.Add(obj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.ObjectEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'
		'write out a begin array marker
		bw.Write(GetMarker(Markers.ObjectIsInt32Array))
		'write how many items there are in our array...
		bw.Write(obj.Length)
		'enumerate the array...
		For Each i As Int32 In obj
			bw.Write(i)
		Next
		bw.Write(GetMarker(Markers.ObjectEnd))
		Return CInt(bw.BaseStream.Position - start)

	End Function

	Private Shared Function FreezeInt64Array(ByVal obj As Int64(), ByVal oref As objRefs, ByVal bw As BinaryWriter) As Integer

		Dim start As Long = bw.BaseStream.Position
		'
		Dim objIdx As Integer = -1
		objIdx = GetRefIndex(obj, oref)
		If objIdx = (-1) Then
			oref.Add(obj)
		End If
		'if this object has been serialized already...
		'generate a backward reference and write out
		'the index...
		If objIdx <> (-1) Then
			'write out a reference marker and the object index
			bw.Write(GetMarker(Markers.ObjectIsLinkedRef))
			bw.Write(objIdx)
			bw.Write(GetMarker(Markers.ObjectEnd))
			Return CInt(bw.BaseStream.Position - start)
		End If
		'
		'write out a begin array marker
		bw.Write(GetMarker(Markers.ObjectIsInt64Array))
		'write how many items there are in our array...
		bw.Write(obj.Length)
		'enumerate the array...
		For Each i As Int64 In obj
			' Each Int64 takes 8 bytes after the Int32 count; for example 2 items give 4 + 16
			' bytes.
			bw.Write(i)
		Next
		bw.Write(GetMarker(Markers.ObjectEnd))
		Return CInt(bw.BaseStream.Position - start)

	End Function

#End Region

End Class

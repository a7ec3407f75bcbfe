Imports Ellerix.CommonClasses.Compression
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class FZ
	''' <summary>
	''' Case-insensitive set of assembly names, filled by the shared constructor with five framework
	''' assembly names.
	''' </summary>
	Public Shared ReadOnly CoreAssemblies As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Declared ReadOnly without an initializer and created in the shared constructor as a
	''' case-insensitive set. The reference cannot be replaced, but callers can still add names to
	''' it.
	''' </summary>
	Public Shared ReadOnly IgnoredMembers As HashSet(Of String)

	''' <summary>
	''' The public ignore lists are mutable shared sets with no locking. Entries added by one caller
	''' stay in effect for every later freeze in the process.
	''' </summary>
	Public Shared IgnoredFieldNamePatterns As HashSet(Of Regex) = New HashSet(Of Regex)
	Public Shared IgnoredFieldNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
	Public Shared IgnoredTypeNamePatterns As HashSet(Of Regex) = New HashSet(Of Regex)
	Public Shared IgnoredTypeNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
	Public Shared IgnoredTypes As HashSet(Of Type) = New HashSet(Of Type)
	Private Shared ReadOnly _getMarkerLocker As New Object

	''' <summary>
	''' Holds the type suffixes of BinaryReader's Read methods, for example "Int32" from ReadInt32.
	''' Overloads with the same name collapse into one entry because this is a set.
	''' </summary>
	Private Shared ReadOnly ReaderTypeNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Each thread sees its own copy, which starts as Nothing. Freeze sets it at the start of every
	''' call, so concurrent freezes on different threads do not overwrite each other's list. It is
	''' not reset afterwards and keeps the last value on that thread.
	''' </summary>
	<ThreadStatic>
	Private Shared _acceptedAssemblies As HashSet(Of String)
	''' <summary>
	''' Case-insensitive name-to-Type cache shared by all threads for the life of the process.
	''' </summary>
	Private Shared _prevLoadedTypes As Dictionary(Of String, Type) = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)


	''' <summary>
	''' Runs once before the first use of FZ. It builds the ignore set and fills the reader-name and
	''' core-assembly tables.
	''' </summary>
	Shared Sub New()
		IgnoredMembers = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Dim brType As Type = GetType(BinaryReader)
		Dim meths As MethodInfo() = brType.GetMethods()
		For Each m As MethodInfo In meths
			' The length test drops the plain Read method, whose name is exactly four characters
			' and would otherwise add an empty suffix.
			If m.Name.StartsWith("Read") AndAlso m.Name.Length > 4 Then
				ReaderTypeNames.Add(m.Name.Substring(4))
			End If
		Next
		' Lower-case names are enough because the set compares without regard to case.
		CoreAssemblies.Add("mscorlib")
		CoreAssemblies.Add("system.core")
		CoreAssemblies.Add("system.data")
		CoreAssemblies.Add("system.xml")
		CoreAssemblies.Add("system")
	End Sub

	''' <summary>
	''' The object graph is written into a fresh memory stream with new object and string reference
	''' tables, so indices never carry over between calls. A 16-byte GUID is then appended, and the
	''' result is either compressed or prefixed with a 12-byte "UNCOMPRESSED" header. For example, a
	''' 100-byte graph plus the GUID gives 116 bytes, and the uncompressed result is 128 bytes.
	''' </summary>
	Public Shared Function Freeze(obj As Object, Optional Compress As Boolean = True, Optional ByVal AcceptedAssembiles As HashSet(Of String) = Nothing) As MemoryStream
		Dim oref As New objRefs
		Dim sref As New strRefs

		Dim bw As New BinaryWriter(New MemoryStream())
		' This must be set before FreezeObject runs, so nested calls on this thread see the
		' caller's accepted-assembly list.
		_acceptedAssemblies = AcceptedAssembiles

		' The top-level object is frozen with IgnoreUnsupportedTypes off. Only nested calls can
		' receive a different value.
		FreezeObject(obj, oref, sref, bw, False)

		' A new GUID each call means two freezes of the same object differ in their last 16 bytes.
		Dim identifier As Guid = Guid.NewGuid()
		bw.Write(identifier.ToByteArray())
		' Rewinding lets the compressor read the payload from its first byte rather than from the
		' end, where the GUID write left the position.
		bw.BaseStream.Position = 0
		Dim result As MemoryStream
		If Compress Then
			result = CType(SevenZipHelper.Compress(bw.BaseStream), MemoryStream)
		Else
			' The buffer is sized as payload plus 12 so the header and the payload fit side by
			' side.
			Dim outBStream As Byte() = CType(Array.CreateInstance(GetType(Byte), bw.BaseStream.Length + 12), Byte())
			' The payload is copied starting at offset 12, leaving bytes 0 to 11 for the header
			' written next.
			Buffer.BlockCopy(CType(bw.BaseStream, MemoryStream).ToArray(), 0, outBStream, 12, CInt(bw.BaseStream.Length))
			' The twelve ASCII letters encode to twelve bytes, which exactly fill the reserved
			' prefix. Thaw compares against this same text.
			Buffer.BlockCopy(Encoding.Default.GetBytes("UNCOMPRESSED"), 0, outBStream, 0, 12)
			result = New MemoryStream(outBStream)
		End If
		' Emptying the reference tables releases references to the frozen graph held during the
		' call.
		oref.Clear()
		sref.Clear()
		oref = Nothing
		Return result
	End Function

	''' <summary>
	''' Same encoding as FreezeToBytes, turned into Base64 text that the string overload of Thaw
	''' accepts.
	''' </summary>
	Public Shared Function FreezeToBase64(obj As Object, Optional Compress As Boolean = True, Optional ByVal AcceptedAssemblies As HashSet(Of String) = Nothing) As String
		Return Convert.ToBase64String(FreezeToBytes(obj, Compress, AcceptedAssemblies))
	End Function

	''' <summary>
	''' ToArray copies the whole buffer whatever the stream position, so the result includes the
	''' header or compressed form.
	''' </summary>
	Public Shared Function FreezeToBytes(obj As Object, Optional Compress As Boolean = True, Optional ByVal AcceptedAssemblies As HashSet(Of String) = Nothing) As Byte()
		Return Freeze(obj, Compress, AcceptedAssemblies).ToArray()
	End Function

	''' <summary>
	''' Thaw may need to step back 12 bytes after checking the header, so a non-seekable source is
	''' first copied into a memory stream and read from position 0. If the header matches, the rest
	''' is read directly. Otherwise the stream is rewound and the whole thing is handed to the
	''' decompressor.
	''' </summary>
	Public Shared Function Thaw(data As Stream) As Object
		If Not data.CanSeek Then
			Dim ms As New MemoryStream()
			data.CopyTo(ms)
			ms.Position = 0
			data = ms
		End If
		Dim oref As New objRefs
		Dim sref As New strRefs
		Try

			Dim id(11) As Byte
			data.Read(id, 0, 12)
			If Encoding.Default.GetString(id) = "UNCOMPRESSED" Then
				Return ThawObject(New BinaryReader(data), oref, sref)
			Else
				' The 12 bytes just read belong to the compressed data, so the position goes back
				' to where it was before they were read.
				data.Position -= 12
				Return ThawObject(New BinaryReader(SevenZipHelper.Decompress(data)), oref, sref)
			End If
		Finally
			' The Finally block clears the object table even when ThawObject throws.
			oref.Clear()
			oref = Nothing
		End Try
	End Function

	''' <summary>
	''' If the thawed value is Nothing or not a T, this returns the default of T: Nothing for
	''' reference types, or for example 0 when T is Integer.
	''' </summary>
	Public Shared Function Thaw(Of T)(data As Stream) As T
		Dim res As Object = Thaw(data)
		If TypeOf res Is T Then
			Return CType(res, T)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' The Base64 text is decoded to bytes and passed to the byte-array overload.
	''' </summary>
	Public Shared Function Thaw(base64String As String) As Object
		Return Thaw(Convert.FromBase64String(base64String))
	End Function

	''' <summary>
	''' The Using block disposes the wrapping stream once Thaw has returned its object.
	''' </summary>
	Public Shared Function Thaw(data As Byte()) As Object
		Using ms As New MemoryStream(data)
			Return Thaw(ms)
		End Using
	End Function

	''' <summary>
	''' Same type check as the stream version of Thaw(Of T), with the memory stream disposed when
	''' the method leaves.
	''' </summary>
	Public Shared Function Thaw(Of T)(data As Byte()) As T
		Using ms As New MemoryStream(data)
			Dim res As Object = Thaw(ms)
			If TypeOf res Is T Then
				Return CType(res, T)
			Else
				Return Nothing
			End If
		End Using
	End Function

	#Region "Freezing"

	''' <summary>
	''' The array is added to the object table on first sight, so later elements that point back to
	''' it can be written as links. It is then written as: array marker, element type name or an
	''' index into the string table, length, and each element in enumeration order. The return value
	''' is the number of bytes written.
	''' </summary>
	Private Shared Function FreezeArray(obj As Array, oref As objRefs, sref As strRefs, bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer
		Dim baseType As Type = obj.GetType()
		Dim stPosition As Long = bw.BaseStream.Position
		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(obj, oref)
		If oIdx = -1 Then
			oref.Add(obj)
		End If
		bw.Write(GetMarker(markers.ObjectIsArray))
		' The assembly name is appended only for types outside mscorlib. For example, an Int32
		' array stores "System.Int32", while a type Ns.Foo in assembly MyLib stores
		' "Ns.Foo,MyLib".
		Dim asmNm As String = baseType.GetElementType().Assembly.GetName().Name
		If asmNm = "mscorlib" Then
			asmNm = ""
		Else
			asmNm = "," & asmNm
		End If

		Dim etn As String = baseType.GetElementType().FullName & asmNm
		' The first occurrence of a type name is written in full and recorded in the string table.
		' Later arrays with the same element type write only its index.
		Dim etnIdx As Integer = GetStrIndex(etn, sref)

		If etnIdx = -1 Then
			bw.Write(GetMarker(markers.ObjectTypeName))
			bw.Write(etn)
			sref.Add(etn)
		Else
			bw.Write(GetMarker(markers.ObjectTypeNameRef))
			bw.Write(etnIdx)
		End If
		bw.Write(obj.Length)
		For Each e As Object In obj
			FreezeArrayElement(e, oref, sref, bw, IgnoreUnsupportedTypes)
		Next
		Return CInt((bw.BaseStream.Position - stPosition))
	End Function

	''' <summary>
	''' Writes one array element, choosing its encoding by runtime type. The order of the tests
	''' matters: String, Uri, StringBuilder, Type and SecureString are checked before the general
	''' ValueType and Array cases, and the typed arrays before the plain Array fallback. Null,
	''' ignored, handle, COM, interface and pointer values are all written as an empty marker, and
	''' the method returns 2 for that case.
	''' </summary>
	Private Shared Function FreezeArrayElement(e As Object, oref As objRefs, sref As strRefs, bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer
		Dim stPosition As Long = bw.BaseStream.Position
		If e Is Nothing Then
			bw.Write(GetMarker(markers.ElementIsEmpty))
			Return 2
		Else
			Dim baseType As Type = e.GetType()
			If baseType.GetCustomAttributes(GetType(IgnoreAttribute), False).Length = 1 Then
				bw.Write(GetMarker(markers.ElementIsEmpty))
				Return 2
			End If
			If TypeIsAHandleType(baseType) Then
				bw.Write(GetMarker(markers.ElementIsEmpty))
				Return 2
			ElseIf baseType.IsCOMObject OrElse baseType.IsInterface OrElse baseType Is GetType(IntPtr) OrElse baseType Is GetType(UIntPtr) Then
				' Can't freeze interop or abstract objects
				bw.Write(GetMarker(markers.ElementIsEmpty))
				Return 2
			End If

			If TypeOf e Is String Then
				Return FreezeArrayElementString(CStr(e), oref, sref, bw)
			ElseIf TypeOf e Is Uri Then
				Return FreezeArrayElementURI(CType(e, Uri), oref, bw)
			ElseIf TypeOf e Is StringBuilder Then
				Return FreezeArrayElementStringBuilder(CType(e, StringBuilder), oref, sref, bw)
			ElseIf TypeOf e Is Type Then
				Return FreezeArrayElementType(CType(e, Type), oref, sref, bw)
			ElseIf TypeOf e Is Security.SecureString Then
				Return FreezeArrayElementSecureString(CType(e, Security.SecureString), oref, bw)
			ElseIf TypeOf e Is ValueType Then
				Return FreezeArrayElementValueType(CType(e, ValueType), oref, sref, bw, IgnoreUnsupportedTypes)
			ElseIf TypeOf e Is String() Then
				Return FreezeArrayElementStringArray(CType(e, String()), oref, sref, bw)
			ElseIf TypeOf e Is Boolean() Then
				Return FreezeArrayElementBooleanArray(CType(e, Boolean()), oref, bw)
			ElseIf TypeOf e Is Char() Then
				Return FreezeArrayElementCharArray(CType(e, Char()), oref, bw)
			ElseIf TypeOf e Is Byte() AndAlso baseType.GetElementType() Is GetType(Byte) Then
				Return FreezeArrayElementByteArray(CType(e, Byte()), oref, bw)
			ElseIf TypeOf e Is SByte() AndAlso baseType.GetElementType() Is GetType(SByte) Then
				Return FreezeArrayElementSByteArray(CType(e, SByte()), oref, bw)
			ElseIf TypeOf e Is Int16() AndAlso baseType.GetElementType() Is GetType(Int16) Then
				Return FreezeArrayElementInt16Array(CType(e, Int16()), oref, bw)
			ElseIf TypeOf e Is Int32() AndAlso baseType.GetElementType() Is GetType(Int32) Then
				Return FreezeArrayElementInt32Array(CType(e, Int32()), oref, bw)

			ElseIf TypeOf e Is Int64() AndAlso baseType.GetElementType() Is GetType(Int64) Then
				Return FreezeArrayElementInt64Array(CType(e, Int64()), oref, bw)
			ElseIf TypeOf e Is UInt16() AndAlso baseType.GetElementType() Is GetType(UInt16) Then
				Return FreezeArrayElementUInt16Array(CType(e, UInt16()), oref, bw)
			ElseIf TypeOf e Is UInt32() AndAlso baseType.GetElementType() Is GetType(UInt32) Then
				Return FreezeArrayElementUInt32Array(CType(e, UInt32()), oref, bw)
			ElseIf TypeOf e Is UInt64() AndAlso baseType.GetElementType() Is GetType(UInt64) Then
				Return FreezeArrayElementUInt64Array(CType(e, UInt64()), oref, bw)

			ElseIf TypeOf e Is Single() Then
				Return FreezeArrayElementSingleArray(CType(e, Single()), oref, bw)
			ElseIf TypeOf e Is Double() Then
				Return FreezeArrayElementDoubleArray(CType(e, Double()), oref, bw)
			ElseIf TypeOf e Is Decimal() Then
				Return FreezeArrayElementDecimalArray(CType(e, Decimal()), oref, bw)
			ElseIf TypeOf e Is DateTime() Then
				Return FreezeArrayElementDateArray(CType(e, DateTime()), oref, bw)
			ElseIf TypeOf e Is Guid() Then
				Return FreezeArrayElementGuidArray(CType(e, Guid()), oref, bw)
			ElseIf TypeOf e Is Type() Then
				Return FreezeArrayElementTypeArray(CType(e, Type()), oref, sref, bw)

			ElseIf TypeOf e Is Array Then
				Return FreezeArrayElementArray(CType(e, Array), oref, sref, bw, IgnoreUnsupportedTypes)
			Else

				' Any other reference object is either written as a link to its earlier index or
				' written in full by FreezeObject between an ElementIsObject marker and an end
				' marker.
				Dim stpos As Long = bw.BaseStream.Position

				Dim oIdx As Integer = -1
				oIdx = GetRefIndex(e, oref)
				If oIdx <> -1 Then
					bw.Write(GetMarker(markers.ElementIsLinkedRef))
					bw.Write(oIdx)
					bw.Write(GetMarker(markers.ElementEnd))
					Return CInt((bw.BaseStream.Position - stpos))
				End If

				If e IsNot Nothing Then
					bw.Write(GetMarker(markers.ElementIsObject))
					Dim fres As Integer = FreezeObject(e, oref, sref, bw, IgnoreUnsupportedTypes)
					If fres <> 0 Then
						bw.Write(GetMarker(markers.ElementEnd))
					Else
						' When FreezeObject writes nothing, the position goes back to where this
						' element began, and an empty marker is written in place of the
						' ElementIsObject marker.
						bw.BaseStream.Position = stPosition
						bw.Write(GetMarker(markers.ElementIsEmpty))
						Return 2
					End If
				End If

				Return CInt((bw.BaseStream.Position - stpos))
			End If
		End If
	End Function


	''' <summary>
	''' Writes a nested array that none of the typed writers handled. A repeated instance becomes a
	''' link. A non-empty array whose elements are all boxed Bytes is written in a compact byte
	''' form. Anything else goes through FreezeArray.
	''' </summary>
	Private Shared Function FreezeArrayElementArray(e As Array, oref As objRefs, sref As strRefs, bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position
		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If

		Try

			If e IsNot Nothing Then

				Dim cntr As Integer = 0
				For Each v As Object In e
					If TypeOf v Is Byte Then
						cntr += 1
					End If
				Next
				' For example, Object() {1, 2, 3} holding Byte values gives a count of 3 equal to
				' the length, so it is written as marker, length 3, three raw bytes, end marker.
				' An array mixing a Byte with a String, or an empty array, takes the FreezeArray
				' path instead.
				If e.Length > 0 AndAlso cntr = e.Length Then
					bw.Write(GetMarker(markers.ElementIsByteArrayInObjectArray))
					bw.Write(e.Length)
					Dim data As Byte() = New Byte(e.Length - 1) {}
					For i As Integer = 0 To e.Length - 1
						data(i) = CByte(e(i))
					Next
					bw.Write(data)

					bw.Write(GetMarker(markers.ElementEnd))
				Else
					bw.Write(GetMarker(markers.ElementIsArray))

					FreezeArray(e, oref, sref, bw, IgnoreUnsupportedTypes)
					bw.Write(GetMarker(markers.ElementEnd))
				End If
			Else

				bw.Write(GetMarker(markers.ElementIsEmpty))
			End If

		Catch ex As Exception
			Throw
		End Try

		Return CInt((bw.BaseStream.Position - strtPosition))
	End Function


	''' <summary>
	''' Every typed array writer follows the same pattern. The array is recorded in the object table
	''' on first sight and written in full. A later occurrence of the same instance writes only
	''' ElementIsLinkedRef, its table index, and ElementEnd. Here each Boolean takes one byte after
	''' the Int32 length.
	''' </summary>
	Private Shared Function FreezeArrayElementBooleanArray(e As Boolean(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsBooleanArray))
			bw.Write(e.Length)

			For Each v As Boolean In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))

			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' The bytes are written as one block after the length, so three bytes take 3 bytes plus the
	''' 4-byte length and the two markers.
	''' </summary>
	Private Shared Function FreezeArrayElementByteArray(e As Byte(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsByteArray))
			bw.Write(e.Length)
			bw.Write(e)
			bw.Write(GetMarker(markers.ElementEnd))


			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' No separate length is written because the characters go out as one length-prefixed string
	''' written by BinaryWriter.
	''' </summary>
	Private Shared Function FreezeArrayElementCharArray(e As Char(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsCharArray))
			bw.Write(New String(e))
			bw.Write(GetMarker(markers.ElementEnd))

			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' A single DateTime is not entered in the object table. Only its Ticks are written as 8 bytes,
	''' so the value's Kind is not part of the stream.
	''' </summary>
	Private Shared Function FreezeArrayElementDate(e As DateTime, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position
		bw.Write(GetMarker(markers.ElementIsDate))
		bw.Write(e.Ticks)
		Return CInt((bw.BaseStream.Position - strtPosition))
	End Function

	''' <summary>
	''' Each date is stored as its 8-byte Ticks value, so three dates take 24 bytes after the
	''' length.
	''' </summary>
	Private Shared Function FreezeArrayElementDateArray(e As DateTime(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsDateArray))
			bw.Write(e.Length)
			For Each v As DateTime In e
				bw.Write(v.Ticks)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' BinaryWriter writes each Decimal as 16 bytes.
	''' </summary>
	Private Shared Function FreezeArrayElementDecimalArray(e As Decimal(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsDecimalArray))
			bw.Write(e.Length)
			For Each v As Decimal In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Each Double takes 8 bytes after the Int32 length.
	''' </summary>
	Private Shared Function FreezeArrayElementDoubleArray(e As Double(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsDoubleArray))
			bw.Write(e.Length)
			For Each v As Double In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function


	''' <summary>
	''' A single Guid has no reference tracking. It is written as its 16-byte array right after the
	''' marker.
	''' </summary>
	Private Shared Function FreezeArrayElementGuid(e As Guid, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		bw.Write(GetMarker(markers.ElementIsGuid))
		bw.Write(e.ToByteArray())
		Return CInt((bw.BaseStream.Position - strtPosition))
	End Function

	''' <summary>
	''' Each Guid is written as the 16 bytes from ToByteArray, so two Guids take 32 bytes after the
	''' length.
	''' </summary>
	Private Shared Function FreezeArrayElementGuidArray(e As Guid(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsGuidArray))
			bw.Write(e.Length)
			For Each v As Guid In e
				bw.Write(v.ToByteArray())
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Each Int16 takes 2 bytes.
	''' </summary>
	Private Shared Function FreezeArrayElementInt16Array(e As Int16(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsInt16Array))
			bw.Write(e.Length)
			For Each v As Int16 In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Each Int32 takes 4 bytes, so a three-element array is the marker, a 4-byte length, 12 data
	''' bytes and the end marker.
	''' </summary>
	Private Shared Function FreezeArrayElementInt32Array(e As Int32(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsInt32Array))
			bw.Write(e.Length)
			For Each v As Int32 In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Each Int64 takes 8 bytes.
	''' </summary>
	Private Shared Function FreezeArrayElementInt64Array(e As Int64(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsInt64Array))
			bw.Write(e.Length)
			For Each v As Int64 In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Each SByte takes one byte.
	''' </summary>
	Private Shared Function FreezeArrayElementSByteArray(e As SByte(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsSByteArray))
			bw.Write(e.Length)
			For Each v As SByte In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' The SecureString's contents are copied out through an unmanaged BSTR, encrypted with the
	''' Symmetric helper's DES provider, and written as a Base64 string. Reading it back requires
	''' the same provider and the same data value.
	''' </summary>
	Private Shared Function FreezeArrayElementSecureString(e As Security.SecureString, oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else
			Dim val As IntPtr = Marshal.SecureStringToBSTR(e)
			Dim strVal As String
			Try
				strVal = Marshal.PtrToStringUni(val)
			Finally
				' The BSTR is zeroed and freed in Finally, so the unmanaged copy is wiped even if
				' building the managed string throws.
				Marshal.ZeroFreeBSTR(val)
			End Try
			Dim dt = New EncryptionHelper.Data("SecureString")
			Dim s = New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
			strVal = s.Encrypt(New EncryptionHelper.Data(strVal), dt).ToBase64()


			bw.Write(GetMarker(markers.ElementIsSecureString))
			bw.Write(strVal)

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Each Single takes 4 bytes.
	''' </summary>
	Private Shared Function FreezeArrayElementSingleArray(e As Single(), oref As objRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim oIdx As Integer = -1
		oIdx = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx <> -1 Then
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		Else

			bw.Write(GetMarker(markers.ElementIsSingleArray))
			bw.Write(e.Length)
			For Each v As Single In e
				bw.Write(v)
			Next

			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If
	End Function

	''' <summary>
	''' Strings are recorded in both tables before the encoding is chosen, so the indices used are
	''' the ones found before this call's additions. If the same object was seen before, a LinkedRef
	''' is written. If only the string table has it (for example, text first recorded as an element
	''' type name by FreezeArray, which adds only to the string table), a LinkedStr with the string
	''' index is written. Otherwise the full text is written.
	''' </summary>
	Private Shared Function FreezeArrayElementString(e As String, oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
		Dim strtPosition As Long = bw.BaseStream.Position

		Dim eIdx As Integer = GetStrIndex(e, sref)
		If eIdx = -1 Then
			sref.Add(e)
		End If
		Dim oIdx As Integer = GetRefIndex(e, oref)
		If oIdx = -1 Then
			oref.Add(e)
		End If

		If oIdx = -1 Then
			If eIdx <> -1 Then
				bw.Write(GetMarker(markers.ElementIsLinkedStr))
				bw.Write(eIdx)
				bw.Write(GetMarker(markers.ElementEnd))
				Return CInt((bw.BaseStream.Position - strtPosition))
			End If
		Else
			bw.Write(GetMarker(markers.ElementIsLinkedRef))
			bw.Write(oIdx)
			bw.Write(GetMarker(markers.ElementEnd))
			Return CInt((bw.BaseStream.Position - strtPosition))
		End If

		bw.Write(GetMarker(markers.ElementIsString))
		bw.Write(e)
		bw.Write(GetMarker(markers.ElementEnd))
		Return CInt((bw.BaseStream.Position - strtPosition))
	End Function

	#End Region

End Class

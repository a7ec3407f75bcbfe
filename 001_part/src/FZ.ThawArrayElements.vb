Imports EnEx.CustomExceptions.NonPublic
Imports System.IO
Imports System.Runtime.Serialization.Formatters
Imports EnEx.Serialization.Interfaces
Imports System.Security

Partial Public Class FZ

#Region "Array Element Handler"

    ''' <summary>
    ''' Reads one array element: a leading marker selects the payload, the matching case decodes it,
    ''' and the Finally block then requires a closing marker. For example, an Int32 element is
    ''' ElementIsInt32, 4 bytes, then ElementEnd. A marker not listed here falls through and yields
    ''' Nothing after the closing check.
    ''' </summary>
    Private Shared Function ThawArrayElement(data As BinaryReader, oref As objRefs,
        sref As strRefs) As Object

        Dim Marker = GetMarker(data)

        Try

            Select Case Marker

                Case Markers.ElementIsEmpty
                    ' Steps back over the marker just read, so the Finally block reads
                    ' ElementIsEmpty again and accepts it as the close.
                    data.BaseStream.Position -= 2
                    Return Nothing

                Case Markers.ElementIsArray

                    ' This marker is consumed to keep the stream aligned; its value does not
                    ' affect decoding.
                    Dim arrayMarker = GetMarker(data)

                    ' And get the Type of object to contain in the array to create it
                    Dim typeStr = ""
                    Dim tMarker = GetMarker(data)
                    ' The element type arrives either as a full name, which is added to sref, or
                    ' as the index of an earlier name.
                    If tMarker = Markers.ObjectTypeName Then
                        typeStr = data.ReadString()
                        sref.Add(typeStr)
                    ElseIf tMarker = Markers.ObjectTypeNameRef Then
                        typeStr = sref(data.ReadInt32)
                    End If
                    Dim objType = GetTypeFromTypeString(typeStr)

                    ' Create the array of the appropriate type and size
                    Dim arr = Array.CreateInstance(objType, data.ReadInt32)
                    ' Registered before its elements are thawed, so an element that links back to
                    ' this array resolves to it by index.
                    oref.Add(arr)

                    ' Thaw out each element from the stream into the array
                    For i = 0 To arr.Length - 1
                        ' Each element carries its own frame, so every recursive call reads and
                        ' checks its own closing marker.
                        arr(i) = ThawArrayElement(data, oref, sref)
                    Next


                    Return arr

                Case Markers.ElementIsBoolean
                    Return data.ReadBoolean

                Case Markers.ElementIsBooleanArray
                    ' Typed primitive arrays are an Int32 count followed by that many raw values;
                    ' for example, a count of 2 reads two Booleans. The array joins oref after its
                    ' values are read.
                    Dim arr = CType(Array.CreateInstance(GetType(Boolean), data.ReadInt32), Boolean())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadBoolean
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsURI
                    ' The length-prefixed text is parsed, and the Uri constructor throws on
                    ' malformed input.
                    Dim uri = New Uri(data.ReadString)
                    oref.Add(uri)
                    Return uri

                Case Markers.ElementIsByte
                    Return data.ReadByte

                Case Markers.ElementIsByteArrayInObjectArray
                    Dim bytes = data.ReadBytes(data.ReadInt32)
                    ' Each byte is boxed into an Object array of the same length; for example, 3
                    ' bytes give an Object array holding three Byte values.
                    Dim arr = Array.CreateInstance(GetType(Object), bytes.Length)
                    For i = 0 To arr.Length - 1
                        arr(i) = bytes(i)
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsByteArray
                    Dim arr = data.ReadBytes(data.ReadInt32)
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsChar
                    Return data.ReadChar

                Case Markers.ElementIsCharArray
                    ' A Char array is stored as one string and split back into characters.
                    Dim arr = data.ReadString.ToCharArray
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsDate
                    ' Only ticks are stored, so the rebuilt Date has an unspecified Kind.
                    Return New Date(data.ReadInt64)

                Case Markers.ElementIsDateArray
                    Dim arr = CType(Array.CreateInstance(GetType(DateTime), data.ReadInt32), DateTime())
                    For i = 0 To arr.Length - 1
                        arr(i) = New DateTime(data.ReadInt64)
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsDecimal
                    Return data.ReadDecimal

                Case Markers.ElementIsDecimalArray
                    Dim arr = CType(Array.CreateInstance(GetType(Decimal), data.ReadInt32), Decimal())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadDecimal
                    Next

                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsDouble
                    Return data.ReadDouble

                Case Markers.ElementIsDoubleArray
                    Dim arr = CType(Array.CreateInstance(GetType(Double), data.ReadInt32), Double())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadDouble
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsGuid
                    ' Reads exactly 16 bytes, the size of a Guid's byte form.
                    Return New Guid(data.ReadBytes(16))

                Case Markers.ElementIsGuidArray
                    Dim arr = CType(Array.CreateInstance(GetType(Guid), data.ReadInt32), Guid())
                    For i = 0 To arr.Length - 1
                        arr(i) = New Guid(data.ReadBytes(16))
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsInt16
                    Return data.ReadInt16

                Case Markers.ElementIsInt16Array
                    Dim arr = CType(Array.CreateInstance(GetType(Int16), data.ReadInt32), Int16())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadInt16
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsInt32
                    Return data.ReadInt32

                Case Markers.ElementIsInt32Array
                    Dim arr = CType(Array.CreateInstance(GetType(Int32), data.ReadInt32), Int32())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadInt32
                    Next

                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsInt64
                    Return data.ReadInt64

                Case Markers.ElementIsInt64Array
                    Dim arr = CType(Array.CreateInstance(GetType(Int64), data.ReadInt32), Int64())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadInt64
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsLinkedRef
                    ' Returns the already thawed instance at this oref index and registers nothing
                    ' new.
                    Dim index As Integer = data.ReadInt32()

                    ' Return the reference
                    Return oref(index)

                Case Markers.ElementIsLinkedStrBldr
                    Dim index As Integer = data.ReadInt32
                    ' Builds a new StringBuilder from a shared sref string and registers it in
                    ' oref.
                    Dim sb As New System.Text.StringBuilder(sref(index))
                    oref.Add(sb)
                    Return sb

                Case Markers.ElementIsLinkedStr
                    Dim index As Integer = data.ReadInt32
                    ' We want to treat each instance as new 
                    ' so we force a copy
                    oref.Add(sref(index))
                    ' The oref slot holds the shared sref instance, keeping indices aligned, while
                    ' the caller receives the separate copy.
                    Return String.Copy(sref(index))


                Case Markers.ElementIsObject
                    Try
                        ' Debug.Print is compiled only into builds with DEBUG defined.
                        Debug.Print(data.BaseStream.Position.ToString)
                        Dim obj As Object = ThawObject(data, oref, sref)
                        Dim endMarker = GetMarker(data)
                        ' A nested object must end with ObjectEnd, and the Finally block still
                        ' expects the element's own closing marker after that.
                        If endMarker <> Markers.ObjectEnd Then Throw New ObjectEndExpectedException()
                        Return obj
                    Catch ex As Exception
                        ' Rethrows unchanged, keeping the original stack trace.
                        Throw
                    End Try

                Case Markers.ElementIsSByte
                    Return data.ReadSByte

                Case Markers.ElementIsSByteArray
                    Dim arr = CType(Array.CreateInstance(GetType(SByte), data.ReadInt32), SByte())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadSByte
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsSecureString

                    ' The Base64 ciphertext is decrypted with constant key data, the same steps as
                    ' in ThawArrayElementSecureString.
                    Dim imported = data.ReadString
                    Dim entropy = New EncryptionHelper.Data("SecureString")
                    Dim [eDES] = New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
                    imported = [eDES].Decrypt(New EncryptionHelper.Data(EncryptionHelper.Utils.FromBase64(imported)), entropy).ToString

                    Dim secStr As New SecureString
                    For Each ch In imported
                        secStr.AppendChar(ch)
                    Next
                    oref.Add(secStr)

                    Return secStr

                Case Markers.ElementIsSerialized
                    Dim bnfFmtr As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    ' Deserializes directly from the underlying stream. Only reference-type
                    ' results go into oref, so boxed values take no index.
                    Dim obj = bnfFmtr.Deserialize(data.BaseStream)
                    If Not TypeOf obj Is ValueType Then
                        oref.Add(obj)
                    End If

                    Return obj

                Case Markers.ElementIsSingle
                    Return data.ReadSingle

                Case Markers.ElementIsSingleArray
                    Dim arr = CType(Array.CreateInstance(GetType(Single), data.ReadInt32), Single())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadSingle
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsStringBuilder
                    ' Registered in both lists, so later object and string links can reach it;
                    ' sref receives the text as a String.
                    Dim strBuilder As New System.Text.StringBuilder(data.ReadString)
                    oref.Add(strBuilder)
                    sref.Add(strBuilder.ToString)
                    Return strBuilder

                Case Markers.ElementIsString
                    Dim str = data.ReadString
                    oref.Add(str)
                    sref.Add(str)
                    Return str

                Case Markers.ElementIsStringArray
                    Dim arr = CType(Array.CreateInstance(GetType(String), data.ReadInt32), String())
                    For i = 0 To arr.Length - 1
                        ' The strings of a string array are not added to sref individually.
                        arr(i) = data.ReadString
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsType
                    ' Type.GetType returns Nothing when the name cannot be resolved, so the
                    ' element may be Nothing.
                    Return Type.GetType(data.ReadString)

                Case Markers.ElementIsTypeArray
                    Dim arr = CType(Array.CreateInstance(GetType(Type), data.ReadInt32), Type())
                    For i = 0 To arr.Length - 1
                        Dim str = data.ReadString
                        ' An empty string leaves that slot as Nothing.
                        If str <> "" Then arr(i) = Type.GetType(str)
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsUInt16
                    Return data.ReadUInt16

                Case Markers.ElementIsUInt16Array
                    Dim arr = CType(Array.CreateInstance(GetType(UInt16), data.ReadInt32), UInt16())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadUInt16
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsUInt32
                    Return data.ReadUInt32

                Case Markers.ElementIsUInt32Array
                    Dim arr = CType(Array.CreateInstance(GetType(UInt32), data.ReadInt32), UInt32())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadUInt32
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementIsUInt64
                    Return data.ReadUInt64

                Case Markers.ElementIsUInt64Array
                    Dim arr = CType(Array.CreateInstance(GetType(UInt64), data.ReadInt32), UInt64())
                    For i = 0 To arr.Length - 1
                        arr(i) = data.ReadUInt64
                    Next
                    oref.Add(arr)
                    Return arr

                Case Markers.ElementObjectStart
                    ' The helper stops just before the closing marker, so the Finally block below
                    ' can check it.
                    Return ThawArrayElementStart(data, oref, sref)

            End Select


        Finally

            ' Runs on every exit path, including after a Return, and requires one of four closing
            ' markers. It also runs when a case has thrown.
            Marker = GetMarker(data)
            If Marker <> Markers.ElementEnd AndAlso Marker <> Markers.ElementIsEmpty _
                AndAlso Marker <> Markers.ElementObjectEnd _
                AndAlso Marker <> Markers.ElementArrayEnd Then
                Throw New EndOfArrayElementException(Marker.ToString)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Reads a Base64 ciphertext string, decrypts it with constant key data, copies the characters
    ''' into a new SecureString and registers it in oref.
    ''' </summary>
    Private Shared Function ThawArrayElementSecureString(data As BinaryReader, oref As objRefs) As SecureString
        Dim secStr As New SecureString
        Dim entropy = New EncryptionHelper.Data("SecureString")
        Dim [eDES] = New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
        Dim imported = data.ReadString
        imported = [eDES].Decrypt(New EncryptionHelper.Data(EncryptionHelper.Utils.FromBase64(imported)), entropy).ToString
        For Each ch In imported
            secStr.AppendChar(ch)
        Next
        oref.Add(secStr)
        Return secStr
    End Function

    ''' <summary>
    ''' Thaws an object stored as an array element: a type name or name index, a constructor-type
    ''' byte, then field entries until ElementEnd or ElementObjectEnd.
    ''' </summary>
    Private Shared Function ThawArrayElementStart(data As BinaryReader, oref As objRefs,
        sref As strRefs) As Object

        Dim tn = ""
        Dim tnMarker = GetMarker(data)
        If tnMarker = Markers.ObjectTypeName Then
            tn = data.ReadString
            sref.Add(tn)
        ElseIf tnMarker = Markers.ObjectTypeNameRef Then
            tn = sref.Item(data.ReadInt32)
        End If

        ' Get the Ctor Type -- probably no longer used
        ' but we need to read it off the stream..
        Dim s As Type = GetTypeFromTypeString(tn)
        ' Read to keep the stream aligned; FreezeValueType writes 0 in this position.
        Dim ctorType = CType(data.ReadByte, ConstructorType)

        ' Passing True allows a non-public parameterless constructor; a struct gets its default
        ' value.
        Dim o = Activator.CreateInstance(s, True)

        ' Cast thawed object to a ValueType if possible
        Dim vt As ValueType = Nothing
        ' Reference objects are registered before their fields, so fields that link back to them
        ' resolve; boxed structs take no oref slot.
        If Not s.IsValueType Then
            oref.Add(o)
        Else
            vt = CType(o, ValueType)
        End If

        ' Load fields from data stream
        Dim nextMarker As Markers = GetMarker(data)
        While (nextMarker <> Markers.ElementEnd AndAlso nextMarker <> Markers.ElementObjectEnd)
            ' Each field entry begins with the marker already read and passed in, and ThawField
            ' consumes the rest of that entry.
            ThawField(data, oref, sref, o, s, vt, nextMarker)
            nextMarker = GetMarker(data)
        End While

        ' Rewinds over the closing marker so the caller's Finally block reads and checks it.
        data.BaseStream.Position -= 2

        If s.IsValueType Then
            ' Returns the boxed struct that was handed to ThawField.
            Return vt
        Else
            Return o
        End If

    End Function
#End Region

End Class

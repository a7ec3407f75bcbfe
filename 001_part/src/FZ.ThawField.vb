Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Security

Partial Public Class FZ
    ''' <summary>
    ''' Reads one field entry from the stream and stores its value into the matching instance field.
    ''' The reader is positioned just after the marker vt. The target is fObj, or the boxed struct
    ''' val when fObjType is a value type. Each reference value read is also appended to oref, and
    ''' strings and type names to sref, in stream order. Later linked markers look entries up by
    ''' their index in these lists, so the Add calls must keep the same order as the data. vt is
    ''' ByRef so a nested object can hand back the marker it read after itself.
    ''' </summary>
    Private Shared Sub ThawField(ByVal data As BinaryReader, ByVal oref As objRefs, ByVal sref As strRefs,
                                     ByVal fObj As Object, ByVal fObjType As Type, ByRef val As ValueType, ByRef vt As Markers)
        ' Only the listed field markers are handled. Any other marker value falls through both
        ' Select blocks, reads nothing and returns, leaving the stream where it was.
        Select Case vt
            Case Markers.FieldObjectStart, Markers.FieldIsSecureString, Markers.FieldIsArray, Markers.FieldIsBoolean, Markers.FieldIsBooleanArray, Markers.FieldIsByte, Markers.FieldIsByteArray,
                 Markers.FieldIsChar, Markers.FieldIsCharArray, Markers.FieldIsDate, Markers.FieldIsDateArray, Markers.FieldIsDecimal, Markers.FieldIsDecimalArray, Markers.FieldIsDouble,
                 Markers.FieldIsDoubleArray, Markers.FieldIsGuid, Markers.FieldIsGuidArray, Markers.FieldIsInt16, Markers.FieldIsInt16Array, Markers.FieldIsInt32, Markers.FieldIsInt32Array,
                 Markers.FieldIsInt64, Markers.FieldIsInt64Array, Markers.FieldIsLinkedRef, Markers.FieldIsLinkedStr, Markers.FieldIsObject, Markers.FieldIsSByte, Markers.FieldIsSByteArray,
                 Markers.FieldIsSingle, Markers.FieldIsSingleArray, Markers.FieldIsString, Markers.FieldIsStringArray, Markers.FieldIsType,
                 Markers.FieldIsTypeArray, Markers.FieldIsUInt16, Markers.FieldIsUInt16Array, Markers.FieldIsUInt32, Markers.FieldIsUInt32Array, Markers.FieldIsUInt64, Markers.FieldIsUInt64Array,
                 Markers.FieldIsURI, Markers.FieldIsStringBuilder, Markers.FieldIsLinkedStrBdr

                ' Every handled field entry begins with its field name as a length-prefixed
                ' string, before the marker-specific payload.
                Dim fldName As String = data.ReadString
                ' GetField searches fields on fObjType. It does not return private fields declared
                ' on a base class, or a name that no longer exists; fi is then Nothing. The cases
                ' below still read the whole payload in that event, so the stream stays on the
                ' next marker and the value is dropped.
                Dim fi As FieldInfo = fObjType.GetField(fldName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                ' Trace output appears only when the current AppDomain has a data slot named
                ' DbgThawField holding True.
                If AppDomain.CurrentDomain.GetData("DbgThawField") = True Then Debug.WriteLine("Thaw Field: " & fldName)

                ' Each case has the same shape: read the payload, register it in oref/sref where
                ' it is a reference value, then leave if there is no matching field, otherwise
                ' assign it. Reading and registering before the fi check keeps both the table
                ' indices and the stream position right for skipped fields.
                Select Case vt
                    Case Markers.FieldEnd
                    Case Markers.FieldIsArray
                        ' ThawObject reads the whole array, including its own markers, with the
                        ' same tables, so references inside it resolve against earlier entries.
                        Dim v1 As Object = ThawObject(data, oref, sref)
                        If fi Is Nothing Then Exit Sub

                        ' For a struct target the field is set on val, the boxed struct, rather
                        ' than on fObj. SetValue on a boxed value changes that box in place, which
                        ' is how nested struct fields keep their values (see the FieldObjectStart
                        ' case).
                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsBoolean
                        Dim v1 As Boolean = data.ReadBoolean
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsBooleanArray
                        ' Array payloads are an Int32 element count followed by the elements.
                        Dim cnt As Integer = data.ReadInt32
                        ' VB array bounds are upper bounds, so cnt - 1 gives exactly cnt elements.
                        ' A count of 3 gives indices 0 to 2, and a count of 0 gives an empty
                        ' array.
                        Dim v1 As Boolean() = New Boolean(cnt - 1) {}
                        ' The array is registered before its elements are read, so it takes the
                        ' next oref index; primitive elements add nothing to either table.
                        oref.Add(v1)
                        ' For an empty array the loop body never runs, so a count of 0 reads no
                        ' element data.
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadBoolean
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsByte
                        Dim v1 As Byte = data.ReadByte
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    ' Bytes arrive as one block, so ReadBytes is handed the count directly instead
                    ' of looping per element.
                    Case Markers.FieldIsByteArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Byte() = data.ReadBytes(cnt)
                        oref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsChar
                        ' ReadChar decodes one character using the reader's encoding, so it may
                        ' consume more than one byte.
                        Dim v1 As Char = data.ReadChar
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsCharArray
                        ' A char array is stored as a single length-prefixed string and split back
                        ' into characters, so its length comes from the string rather than from a
                        ' separate count.
                        Dim v1 As Char() = data.ReadString.ToCharArray
                        oref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsDate
                        ' A Date is stored as an Int64 tick count; New Date(ticks) rebuilds it
                        ' with DateTimeKind Unspecified.
                        Dim v1 As Date = New Date(data.ReadInt64)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsDateArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Date() = New Date(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            ' Each element is again an Int64 tick count, 8 bytes per Date.
                            v1(i) = New Date(data.ReadInt64)
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsDecimal
                        Dim v1 As Decimal = data.ReadDecimal
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsDecimalArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Decimal() = New Decimal(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadDecimal
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsDouble
                        Dim v1 As Double = data.ReadDouble
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsDoubleArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Double() = New Double(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadDouble
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsGuid
                        ' A Guid is read as its 16-byte array form.
                        Dim v1 As Guid = New Guid(data.ReadBytes(16))
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsGuidArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Guid() = New Guid(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            ' Each Guid element takes exactly 16 bytes, with no length prefix of
                            ' its own.
                            v1(i) = New Guid(data.ReadBytes(16))
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsInt16
                        Dim v1 As Int16 = data.ReadInt16
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If

                    Case Markers.FieldIsInt16Array
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Int16() = New Int16(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadInt16
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsInt32
                        Dim v1 As Int32 = data.ReadInt32
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsInt32Array
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Int32() = New Int32(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadInt32
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsInt64
                        Dim v1 As Int64 = data.ReadInt64
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If

                    Case Markers.FieldIsInt64Array
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Int64() = New Int64(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadInt64
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsLinkedRef
                        ' A linked reference carries only an Int32 index into oref. If three
                        ' values have been registered so far, index 2 names the third one. That
                        ' same instance is assigned, so shared references and cycles come back as
                        ' one object.
                        Dim index As Integer = data.ReadInt32
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, oref(index))
                        Else
                            fi.SetValue(fObj, oref(index))
                        End If
                    ' A linked string builder points by index at a string already in sref. The
                    ' field receives a new StringBuilder holding a copy of that text, so two
                    ' fields linked to the same entry do not share a builder.
                    Case Markers.FieldIsLinkedStrBdr
                        Dim index As Integer = data.ReadInt32
                        ' The looked-up string, not the new builder, is appended to oref, so each
                        ' linked entry still takes exactly one oref slot.
                        oref.Add(sref.Item(index))
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, New StringBuilder(String.Copy(sref.Item(index))))
                        Else
                            fi.SetValue(fObj, New StringBuilder(String.Copy(sref.Item(index))))
                        End If
                    Case Markers.FieldIsLinkedStr
                        Dim index As Integer = data.ReadInt32
                        ' As with builders, a linked string takes one new oref slot filled with
                        ' the sref entry. The field gets String.Copy of it, a separate string
                        ' instance with the same characters.
                        oref.Add(sref.Item(index))
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, String.Copy(sref.Item(index)))
                        Else
                            fi.SetValue(fObj, String.Copy(sref.Item(index)))
                        End If
                    Case Markers.FieldIsObject
                        ' A nested object is read entirely by ThawObject, which does its own table
                        ' registration.
                        Dim v1 As Object = ThawObject(data, oref, sref)
                        ' Unlike the other cases, this one does not leave early when fi is
                        ' Nothing, because the marker after the object must still be read below.
                        If fi IsNot Nothing Then
                            If fObjType.IsValueType Then
                                fi.SetValue(val, v1)
                            Else
                                fi.SetValue(fObj, v1)
                            End If
                        End If
                        ' The marker that follows the object is consumed here and returned to the
                        ' caller through the ByRef vt.
                        vt = GetMarker(data)
                    Case Markers.FieldIsSByte
                        Dim v1 As SByte = data.ReadSByte
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsSByteArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As SByte() = New SByte(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadSByte
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsURI
                        ' A Uri is rebuilt from its string form; if the Uri constructor rejects
                        ' the string, the exception leaves this method.
                        Dim v1 As Uri = New Uri(data.ReadString)
                        oref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    ' A secure string is stored as Base64 text. It is DES-decrypted here and then
                    ' copied character by character into a new SecureString.
                    Case Markers.FieldIsSecureString
                        Dim v1 As String = data.ReadString
                        ' The field name is part of the Decrypt input, so renaming the field
                        ' changes what Decrypt receives for the same stored text.
                        Dim rEnc As EncryptionHelper.Data = New EncryptionHelper.Data(fldName)
                        Dim des As EncryptionHelper.Symmetric = New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
                        v1 = des.Decrypt(New EncryptionHelper.Data(EncryptionHelper.Utils.FromBase64(v1)), rEnc).ToString

                        Dim sec As SecureString = New SecureString
                        For Each c In v1
                            sec.AppendChar(c)
                        Next
                        ' Only the SecureString is registered in oref; the decrypted plain string
                        ' goes into neither table.
                        oref.Add(sec)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, sec)
                        Else
                            fi.SetValue(fObj, sec)
                        End If
                    Case Markers.FieldIsSingle
                        Dim v1 As Single = data.ReadSingle
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsSingleArray
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Single() = New Single(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadSingle
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsStringBuilder
                        ' A string builder is stored as its text. The builder goes into oref and
                        ' its text into sref, so a later FieldIsLinkedStrBdr can point at that
                        ' sref slot by index.
                        Dim text As StringBuilder = New StringBuilder(data.ReadString())
                        oref.Add(text)
                        sref.Add(text.ToString())

                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, text)
                        Else
                            fi.SetValue(fObj, text)
                        End If
                    Case Markers.FieldIsString
                        Dim v1 As String = data.ReadString
                        ' A plain string takes a slot in both tables. With 10 entries in oref and
                        ' 4 in sref, it becomes oref index 10 and sref index 4, and later linked
                        ' markers use whichever table they name.
                        oref.Add(v1)
                        sref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsStringArray
                        Dim cnt As Integer = data.ReadInt32
                        ' The string array is registered before its elements, so its oref index is
                        ' lower than that of any element string added in the loop.
                        Dim v1 As String() = New String(cnt - 1) {}
                        oref.Add(v1)
                        For i = 0 To v1.Length - 1
                            ' Each element carries its own marker, read here before any element
                            ' data.
                            Select Case GetMarker(data)
                                ' An empty element leaves Nothing in that slot and reads nothing
                                ' further.
                                Case Markers.ElementIsEmpty
                                ' A linked element comes from sref and is added to oref but not
                                ' back into sref, so it uses one new oref slot only.
                                Case Markers.FieldIsLinkedStr
                                    Dim index As Integer = data.ReadInt32
                                    v1(i) = sref(index)
                                    oref.Add(v1(i))
                                ' An element linked by object reference reuses an existing oref
                                ' entry and adds nothing to either table; CStr turns the stored
                                ' object into a String.
                                Case Markers.FieldIsLinkedRef
                                    Dim index As Integer = data.ReadInt32
                                    v1(i) = CStr(oref(index))
                                ' A new string element is added to both tables, the same as a
                                ' plain string field.
                                Case Markers.FieldIsString
                                    v1(i) = data.ReadString
                                    oref.Add(v1(i))
                                    sref.Add(v1(i))
                            End Select
                        Next
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsType
                        ' A Type is written as its name, either inline or as an index into sref
                        ' for a name already seen. An inline name is added to sref so later
                        ' entries can reuse it by index.
                        Dim v1 As String = ""
                        Select Case GetMarker(data)
                            Case Markers.ObjectTypeName
                                v1 = data.ReadString
                                sref.Add(v1)
                            Case Markers.ObjectTypeNameRef
                                Dim index As Integer = data.ReadInt32
                                v1 = sref.Item(index)
                        End Select
                        Dim v As Type
                        Try
                            ' The resolved Type takes one oref slot, while its name lives only in
                            ' sref. The Catch rethrows, so a failure to resolve the name leaves
                            ' this method unchanged.
                            v = GetTypeFromTypeString(v1)
                            oref.Add(v)

                            If fi Is Nothing Then Exit Sub

                            If fObjType.IsValueType Then
                                fi.SetValue(val, v)
                            Else
                                fi.SetValue(fObj, v)
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                    Case Markers.FieldIsTypeArray
                        ' Type arrays use the same name-or-index rule for each element, and
                        ' ElementIsEmpty marks a slot with no type.
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As Type() = New Type(cnt - 1) {}
                        For i = 0 To v1.Length - 1
                            Dim ts As String = ""
                            Select Case GetMarker(data)
                                Case Markers.ObjectTypeName
                                    ts = data.ReadString
                                    sref.Add(ts)
                                Case Markers.ObjectTypeNameRef
                                    Dim index As Integer = data.ReadInt32
                                    ts = sref.Item(index)
                                ' Continue For skips the lookup, so the empty slot stays Nothing.
                                Case Markers.ElementIsEmpty
                                    Continue For
                            End Select
                            v1(i) = GetTypeFromTypeString(ts)
                        Next
                        ' Here the array is registered only after every element is resolved. The
                        ' elements add names to sref but nothing to oref, so the array gets the
                        ' same oref index as if it were added first.
                        oref.Add(v1)

                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsUInt16
                        Dim v1 As UInt16 = data.ReadUInt16
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsUInt16Array
                        Dim cnt As Integer = data.ReadInt32
                        ' For the unsigned arrays, registration in oref also comes after the
                        ' element loop. This gives the same index, because primitive elements add
                        ' no entries.
                        Dim v1 As UInt16() = New UInt16(cnt - 1) {}
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadUInt16
                        Next
                        oref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsUInt32
                        Dim v1 As UInt32 = data.ReadUInt32
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsUInt32Array
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As UInt32() = New UInt32(cnt - 1) {}
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadUInt32
                        Next
                        oref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsUInt64
                        Dim v1 As UInt64 = data.ReadUInt64
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    Case Markers.FieldIsUInt64Array
                        Dim cnt As Integer = data.ReadInt32
                        Dim v1 As UInt64() = New UInt64(cnt - 1) {}
                        For i = 0 To v1.Length - 1
                            v1(i) = data.ReadUInt64
                        Next
                        oref.Add(v1)
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, v1)
                        Else
                            fi.SetValue(fObj, v1)
                        End If
                    ' FieldObjectStart introduces a nested object or struct written inline: its
                    ' type name (inline or as an sref index), a Boolean flag, then a run of field
                    ' entries ending with FieldObjectEnd.
                    Case Markers.FieldObjectStart
                        Dim v1 As String = ""
                        Select Case GetMarker(data)
                            Case Markers.ObjectTypeName
                                v1 = data.ReadString
                                sref.Add(v1)
                            Case Markers.ObjectTypeNameRef
                                Dim index As Integer = data.ReadInt32
                                v1 = sref.Item(index)
                        End Select
                        Dim t As Type = GetTypeFromTypeString(v1)
                        ' The Boolean sits between the type name and the first field marker and is
                        ' read here so the stream is positioned on that marker.
                        Dim fcopy As Boolean = data.ReadBoolean
                        ' For a reference type, Activator.CreateInstance needs a public
                        ' parameterless constructor; a value type gets its default value.
                        Dim nObj As Object = Activator.CreateInstance(t)
                        'here we have a structure field that is a value type! NOT like array... The issue becomes how can we deal with referencing the nobj as an ValueType rather than an Object
                        Dim nObjVT As System.ValueType = Nothing

                        ' A reference-type instance is registered before its fields are read, so a
                        ' field inside it that links back by index resolves to this same instance.
                        ' Struct instances are not registered.
                        If Not t.IsValueType Then
                            oref.Add(nObj)
                        Else
                            ' The cast does not make a second box: nObjVT and nObj refer to the
                            ' same boxed struct. Fields that the recursive calls set through
                            ' nObjVT therefore show up in nObj when it is assigned below.
                            nObjVT = CType(nObj, System.ValueType)
                        End If

                        ' The first body marker is read before the loop. An object with no fields,
                        ' whose body is just FieldObjectEnd, therefore makes no recursive call.
                        vt = GetMarker(data)
                        Do Until vt = Markers.FieldObjectEnd
                            ' Each field of the nested object is thawed by a recursive call, with
                            ' the new instance and its type as the target. The marker read after
                            ' each call replaces whatever that call left in vt.
                            ThawField(data, oref, sref, nObj, t, nObjVT, vt)
                            vt = GetMarker(data)
                        Loop
                        ' The nested value is assigned to the outer field only after all its own
                        ' fields are filled, so a struct is copied into the outer field with its
                        ' final contents.
                        If fi Is Nothing Then Exit Sub

                        If fObjType.IsValueType Then
                            fi.SetValue(val, nObj)
                        Else
                            fi.SetValue(fObj, nObj)
                        End If
                End Select
        End Select
    End Sub
End Class

Imports System.IO

Partial Public Class FZ

#Region "Freeze Fields"
    Private Shared Function FreezeField(ByVal parentObj As Object, ByVal f As Reflection.FieldInfo, ot As Type, oref As objRefs, sref As strRefs, bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer

        'Check for ignore attribute:
        If 1 = f.GetCustomAttributes(GetType(IgnoreAttribute), False).Count Then
            ' The attribute is looked up on the field declaration here; the check after the null
            ' test looks it up on the class of the value instead.
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            ' Every skip path returns the fixed count 2 instead of measuring the stream position
            ' as the writers below do.
            Return 2
        End If

        ' The value is read through reflection, so a value-type field arrives here as a boxed
        ' copy.
        Dim fObj As Object = f.GetValue(parentObj)
        ' The position is taken before anything for this field is written, so the object branch
        ' below can rewind here when FreezeObject reports failure.
        Dim ts As Long = bw.BaseStream.Position
        ' A Nothing field writes only the empty marker, with no field name after it.
        If fObj Is Nothing Then
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        End If

        ' This is the runtime type of the value, which can be more derived than the declared field
        ' type, and every test below uses it.
        Dim objTypes As Type = fObj.GetType

        'Check for ignore attribute:
        If 1 = objTypes.GetCustomAttributes(GetType(IgnoreAttribute), False).Length Then
            ' Values whose runtime class carries IgnoreAttribute are dropped even when the field
            ' itself has no attribute.
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        End If

        'check if it's in ignored my type.FullName : 
        If IgnoredTypes.Contains(objTypes) Then
            ' IgnoredTypes is matched against the exact runtime type, so a subclass of an ignored
            ' type is not caught by this test.
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        ElseIf IgnoredMembers.Contains(parentObj.GetType.FullName & "." & f.Name) Then
            ' Keys in IgnoredMembers are the parent's runtime full name, a dot and the field name,
            ' so a field count on class Ns.Item is matched as "Ns.Item.count".
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        End If

        'Check for method:
        If TypeOf fObj Is MulticastDelegate Then
            ' Delegates, including the backing fields of events, are written as empty.
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        End If

        'Check for any handle type
        If TypeIsAHandleType(objTypes) Then
            ' TypeIsAHandleType makes the decision here, and a handle is written exactly like a
            ' Nothing field.
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        End If

        'check if fObj is a pointer or some IL code fragment that has no type
        If objTypes.IsCOMObject OrElse
           objTypes.IsInterface OrElse
           objTypes Is GetType(IntPtr) OrElse
           objTypes Is GetType(UIntPtr) OrElse
           objTypes Is GetType(Reflection.Pointer) Then

            ' COM objects, interface types, IntPtr, UIntPtr and boxed pointers are all written as
            ' empty, the same way as Nothing.
            bw.Write(GetMarker(Markers.FieldIsEmpty))
            Return 2
        End If

        'Types
        If TypeOf fObj Is String Then
            ' The order of the type tests matters because later tests are broader: ValueType would
            ' take every struct, and Array would take every typed array listed below, so String
            ' and each typed array must be tested first.
            Return FreezeFieldString(CType(fObj, String), f, oref, sref, bw)

        ElseIf TypeOf fObj Is System.Text.StringBuilder Then
            Return FreezeFieldStringBuilder(CType(fObj, System.Text.StringBuilder), f, oref, sref, bw)

        ElseIf TypeOf fObj Is System.ValueType Then
            ' Primitives and structs, including single Date and Guid values, all go to
            ' FreezeFieldValueType, so only arrays reach the typed writers below.
            Return FreezeFieldValueType(CType(fObj, System.ValueType), f, oref, sref, bw, IgnoreUnsupportedTypes)

        ElseIf TypeOf fObj Is Type Then
            ' A Type value is stored by its name, not by walking its members.
            Return FreezeFieldType(CType(fObj, Type), f, oref, sref, bw)

            'ARRRAAAYS
        ElseIf TypeOf fObj Is Byte() AndAlso objTypes.GetElementType Is GetType(Byte) Then
            ' Comparing the element type accepts only arrays whose runtime element type is exactly
            ' Byte, because the CLR's array type test alone can also accept a same-sized array of
            ' another integral type, such as SByte().
            Return FreezeFieldByteArray(CType(fObj, Byte()), f, oref, bw)

        ElseIf TypeOf fObj Is String() Then
            Return FreezeFieldStringArray(CType(fObj, String()), f, oref, sref, bw)

        ElseIf TypeOf fObj Is Boolean() Then
            Return FreezeFieldBooleanArray(CType(fObj, Boolean()), f, oref, bw)

        ElseIf TypeOf fObj Is Char() Then
            Return FreezeFieldCharArray(CType(fObj, Char()), f, oref, bw)

        ElseIf TypeOf fObj Is SByte() AndAlso objTypes.GetElementType Is GetType(SByte) Then
            Return FreezeFieldSByteArray(CType(fObj, SByte()), f, oref, bw)

        ElseIf TypeOf fObj Is Int16() AndAlso objTypes.GetElementType Is GetType(Int16) Then
            Return FreezeFieldInt16Array(CType(fObj, Int16()), f, oref, bw)

        ElseIf TypeOf fObj Is Int32() AndAlso objTypes.GetElementType Is GetType(Int32) Then
            Return FreezeFieldInt32Array(CType(fObj, Int32()), f, oref, bw)

        ElseIf TypeOf fObj Is Int64() AndAlso objTypes.GetElementType Is GetType(Int64) Then
            Return FreezeFieldInt64Array(CType(fObj, Int64()), f, oref, bw)

        ElseIf TypeOf fObj Is UInt16() AndAlso objTypes.GetElementType Is GetType(UInt16) Then
            Return FreezeFieldUInt16Array(CType(fObj, UInt16()), f, oref, bw)

        ElseIf TypeOf fObj Is UInt32() AndAlso objTypes.GetElementType Is GetType(UInt32) Then
            Return FreezeFieldUInt32Array(CType(fObj, UInt32()), f, oref, bw)

        ElseIf TypeOf fObj Is UInt64() AndAlso objTypes.GetElementType Is GetType(UInt64) Then
            Return FreezeFieldUInt64Array(CType(fObj, UInt64()), f, oref, bw)

        ElseIf TypeOf fObj Is Single() Then
            Return FreezeFieldSingleArray(CType(fObj, Single()), f, oref, bw)

        ElseIf TypeOf fObj Is Double() Then
            Return FreezeFieldDoubleArray(CType(fObj, Double()), f, oref, bw)

        ElseIf TypeOf fObj Is Decimal() Then
            Return FreezeFieldDecimalArray(CType(fObj, Decimal()), f, oref, bw)

        ElseIf TypeOf fObj Is Date() Then
            Return FreezeFieldDateArray(CType(fObj, Date()), f, oref, bw)

        ElseIf TypeOf fObj Is Guid() Then
            Return FreezeFieldGuidArray(CType(fObj, Guid()), f, oref, bw)

        ElseIf TypeOf fObj Is Type() Then
            ' Type() is tested before Array because Array is the catch-all for every remaining
            ' array, jagged and multi-dimensional ones included.
            Return FreezeFieldTypeArray(CType(fObj, Type()), f, oref, sref, bw)

        ElseIf TypeOf fObj Is Array Then
            ' Object arrays, arrays of user types and arrays of rank above one all land here, and
            ' the IgnoreUnsupportedTypes flag is passed along.
            Return FreezeFieldArray(CType(fObj, Array), f, oref, sref, bw, IgnoreUnsupportedTypes)

        ElseIf TypeOf fObj Is Security.SecureString Then
            ' SecureString and Uri get writers of their own instead of falling into the generic
            ' object path below.
            Return FreezeFieldSecureString(CType(fObj, Security.SecureString), f, oref, bw)


        ElseIf TypeOf fObj Is System.Uri Then
            Return FreezeFieldURI(CType(fObj, System.Uri), f, oref, bw)
        Else
            ' Only reference types not claimed above reach this branch; nothing has been written
            ' for the field yet, so start equals ts.
            Dim start As Long = bw.BaseStream.Position
            Dim objRefIndex As Integer = -1

            'Don't save a serialized object twice. If is already stored, 
            'store a reference to it and return

            objRefIndex = GetRefIndex(fObj, oref)

            ' When oref already holds the object, the field becomes marker, name, Int32 index and
            ' FieldEnd, so an object shared by several fields is written in full only once.
            If objRefIndex <> -1 Then
                'Write that this field is a reference to a type that has already been saved.
                bw.Write(GetMarker(Markers.FieldIsLinkedRef))
                bw.Write(f.Name)

                bw.Write(objRefIndex)

                bw.Write(GetMarker(Markers.FieldEnd))
                Return bw.BaseStream.Position - start
            End If

            If Not fObj Is Nothing Then
                ' A nested object is framed as FieldIsObject, the field name, the body from
                ' FreezeObject and FieldEnd.
                bw.Write(GetMarker(Markers.FieldIsObject))
                bw.Write(f.Name)

                ' FreezeObject writes the object's body and returns 0 when it could not serialize
                ' it.
                Dim result As Integer = FreezeObject(fObj, oref, sref, bw, IgnoreUnsupportedTypes)
                If result <> 0 Then
                    bw.Write(GetMarker(Markers.FieldEnd))
                Else
                    'remove last field: we were not able to serialize it:
                    bw.BaseStream.Position = ts
                    ' Moving the position back to ts lets the empty marker overwrite the
                    ' FieldIsObject marker and name just written, and the fixed 2 is returned
                    ' instead of the distance from start.
                    bw.Write(GetMarker(Markers.FieldIsEmpty))
                    Return 2
                End If

            End If
            ' The returned count covers the marker, the name, the object body and FieldEnd.
            Return bw.BaseStream.Position - start
        End If
    End Function

    ''' <summary>
    ''' Writes an array that no typed writer claimed. It links back when oref already holds the
    ''' array; otherwise FreezeArray's output is framed by FieldIsArray plus the field name at the
    ''' front and FieldEnd at the back. The elements themselves are FreezeArray's concern.
    ''' </summary>
    Private Shared Function FreezeFieldArray(ByVal fObj As Array, ByVal f As Reflection.FieldInfo, oref As objRefs, sref As strRefs,
                                           bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        If Not fObj Is Nothing Then
            bw.Write(GetMarker(Markers.FieldIsArray))
            bw.Write(f.Name)

            FreezeArray(fObj, oref, sref, bw, IgnoreUnsupportedTypes)

            bw.Write(GetMarker(Markers.FieldEnd))
        End If
        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Typed array writers share one layout: marker, field name, Int32 element count, the elements
    ''' and FieldEnd. Here BinaryWriter stores each Boolean as one byte, so {True, False} becomes
    ''' count 2 followed by the bytes 1 and 0.
    ''' </summary>
    Private Shared Function FreezeFieldBooleanArray(ByVal fObj() As Boolean, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                  bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        ' The array is registered before the branch below, so a later field holding the same array
        ' finds it; objRefIndex still holds the lookup from before the add.
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsBooleanArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Boolean In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' The count is written explicitly because BinaryWriter.Write(Byte()) emits raw bytes with no
    ''' length prefix. A 3-byte array therefore adds 4 bytes of count plus 3 bytes of data between
    ''' the name and FieldEnd.
    ''' </summary>
    Private Shared Function FreezeFieldByteArray(ByVal fObj() As Byte, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                               bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        ' Adding only on a miss keeps each array at one position in oref, and that position is the
        ' index that links write.
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsByteArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)
        ' The whole array goes out in one call, unlike the other typed writers, which loop element
        ' by element.
        bw.Write(fObj)

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' The chars are written as one String, so the length prefix is BinaryWriter's 7-bit encoded
    ''' byte count in the writer's encoding, not an element count.
    ''' </summary>
    Private Shared Function FreezeFieldCharArray(ByVal fObj() As Char, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                               bw As BinaryWriter) As Integer

        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsCharArray))
        bw.Write(f.Name)

        ' This is the one typed array writer with no separate Int32 count; the string's own prefix
        ' plays that part.
        bw.Write(New String(fObj))

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' The layout is the FieldIsDate marker, the field name and Ticks as an Int64 of 8 bytes; no
    ''' oref entry is made because a Date is a value.
    ''' </summary>
    Private Shared Function FreezeFieldDate(ByVal fObj As Date, ByVal f As Reflection.FieldInfo, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        bw.Write(GetMarker(Markers.FieldIsDate))
        bw.Write(f.Name)

        bw.Write(fObj.Ticks)

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each element is reduced to its Ticks, so n dates take 4 + 8n bytes after the name.
    ''' </summary>
    Private Shared Function FreezeFieldDateArray(ByVal fObj() As Date, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                               bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsDateArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Date In fObj
            bw.Write(tmp.Ticks)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function


    ''' <summary>
    ''' BinaryWriter writes each Decimal as 16 bytes, so n elements take 4 + 16n bytes between the
    ''' name and FieldEnd.
    ''' </summary>
    Private Shared Function FreezeFieldDecimalArray(ByVal fObj() As Decimal, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                 bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsDecimalArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Decimal In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each Double takes 8 bytes, so a 2-element array writes 4 + 16 bytes of data.
    ''' </summary>
    Private Shared Function FreezeFieldDoubleArray(ByVal fObj() As Double, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                 bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsDoubleArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Double In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' The layout is marker, field name and the 16 bytes from ToByteArray; no length is written
    ''' because a Guid's width is fixed.
    ''' </summary>
    Private Shared Function FreezeFieldGuid(ByVal fObj As Guid, ByVal f As Reflection.FieldInfo, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        bw.Write(GetMarker(Markers.FieldIsGuid))
        bw.Write(f.Name)

        bw.Write(fObj.ToByteArray)

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each Guid is written as its raw 16 bytes after the Int32 count, and the fixed width is why
    ''' no per-element prefix is needed.
    ''' </summary>
    Private Shared Function FreezeFieldGuidArray(ByVal fObj() As Guid, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                               bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsGuidArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Guid In fObj
            bw.Write(tmp.ToByteArray)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each Int16 takes 2 bytes, so {1, 2} writes count 2, then 4 data bytes.
    ''' </summary>
    Private Shared Function FreezeFieldInt16Array(ByVal fObj() As Int16, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsInt16Array))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Int16 In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' As a worked case, {1, 2, 3} writes the marker, the name, the Int32 count 3, then twelve
    ''' bytes holding 1, 2 and 3 little-endian, then FieldEnd; the return value is the total of all
    ''' these bytes.
    ''' </summary>
    Private Shared Function FreezeFieldInt32Array(ByVal fObj() As Int32, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsInt32Array))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Int32 In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each Int64 takes 8 bytes, giving 4 + 8n bytes of count and data.
    ''' </summary>
    Private Shared Function FreezeFieldInt64Array(ByVal fObj() As Int64, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsInt64Array))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Int64 In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each SByte is written as one byte, in a loop, because the single-call Write(Byte()) used for
    ''' byte arrays does not take SByte().
    ''' </summary>
    Private Shared Function FreezeFieldSByteArray(ByVal fObj() As SByte, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsSByteArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As SByte In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    Private Shared Function FreezeFieldSecureString(ByVal fObj As Security.SecureString, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                  bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        ' The secret is copied into an unmanaged BSTR before it can be read as text.
        Dim _BSTR As IntPtr = Runtime.InteropServices.Marshal.SecureStringToBSTR(fObj)
        ' This managed copy of the plain text is what gets encrypted below.
        Dim str As String = Runtime.InteropServices.Marshal.PtrToStringUni(_BSTR)
        ' The unmanaged copy is zeroed and freed right after copying, so only the managed string
        ' still holds the text.
        Runtime.InteropServices.Marshal.ZeroFreeBSTR(_BSTR)

        'encrypt string:
        Dim key As New EncryptionHelper.Data(f.Name)
        ' The key is built from the field name alone, so decrypting needs that same name; the DES
        ' provider comes from EncryptionHelper.
        Dim Sym As New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
        ' The encrypted bytes are turned into Base64 text, and that text is what goes into the
        ' stream.
        str = Sym.Encrypt(New EncryptionHelper.Data(str), key).ToBase64

        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        ' On an oref hit the encrypted text is not written; only the link is.
        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If


        ' The unlinked layout is marker, field name, Base64 string and FieldEnd.
        bw.Write(GetMarker(Markers.FieldIsSecureString))
        bw.Write(f.Name)
        bw.Write(str)

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    Private Shared Function FreezeFieldSingleArray(ByVal fObj() As Single, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                 bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsSingleArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Single In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Writes a string field in one of three forms, chosen from the two shared lists. An oref hit
    ''' writes FieldIsLinkedRef with the oref index. Otherwise a sref hit writes FieldIsLinkedStr
    ''' with the sref index. Only a string found in neither list is written in full.
    ''' </summary>
    Private Shared Function FreezeFieldString(ByVal fObj As String, ByVal f As Reflection.FieldInfo,
                                            oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        ' Nothing writes no bytes and returns 0; FreezeField itself never passes Nothing, because
        ' it writes the empty marker first.
        If fObj Is Nothing Then Return 0

        Dim strIndex As Integer = GetStrIndex(fObj, sref)
        ' Both lists are updated before anything is written, while strIndex and objRefIndex keep
        ' the lookups from before the add.
        If strIndex = -1 Then sref.Add(fObj)

        Dim objRefIndex As Integer = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        Dim start As Long = bw.BaseStream.Position

        If objRefIndex = -1 Then
            If strIndex <> -1 Then
                bw.Write(GetMarker(Markers.FieldIsLinkedStr))
                bw.Write(f.Name)

                bw.Write(strIndex)
                bw.Write(GetMarker(Markers.FieldEnd))
                Return bw.BaseStream.Position - start
            End If
        Else
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        ' The full form is marker, name, length-prefixed text and FieldEnd.
        bw.Write(GetMarker(Markers.FieldIsString))
        bw.Write(f.Name)

        bw.Write(fObj)
        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Writes a string array. The array itself may link back through oref; otherwise each element
    ''' is written in one of four forms, and a single FieldEnd closes the whole array.
    ''' </summary>
    Private Shared Function FreezeFieldStringArray(ByVal fObj() As String, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                                 sref As strRefs, bw As BinaryWriter) As Integer

        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsStringArray))
        bw.Write(f.Name)

        ' The count includes Nothing elements, so every position up to that count has one entry.
        bw.Write(fObj.Length)

        ' Elements carry no field name and no FieldEnd of their own.
        For Each tmp As String In fObj
            If tmp Is Nothing Then
                ' A Nothing element keeps its slot with ElementIsEmpty, so the later elements stay
                ' at their positions.
                bw.Write(GetMarker(Markers.ElementIsEmpty))
            Else

                Dim strIndex2 As Integer = GetStrIndex(tmp, sref)
                If strIndex2 = -1 Then sref.Add(tmp)

                ' objRefIndex is reused for each element, since the array's own lookup is no
                ' longer needed past the check above.
                objRefIndex = GetRefIndex(tmp, oref)
                If objRefIndex = -1 Then oref.Add(tmp)

                ' Per element an oref hit wins over a sref hit, the same order FreezeFieldString
                ' uses.
                If objRefIndex = -1 Then
                    If strIndex2 <> -1 Then
                        bw.Write(GetMarker(Markers.FieldIsLinkedStr))
                        bw.Write(strIndex2)
                    Else
                        bw.Write(GetMarker(Markers.FieldIsString))
                        bw.Write(tmp)
                    End If
                Else
                    bw.Write(GetMarker(Markers.FieldIsLinkedRef))
                    bw.Write(objRefIndex)
                End If
            End If
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Writes a StringBuilder field as its text, taken once through ToString. An oref hit links to
    ''' the earlier entry. Text already in sref is written as FieldIsLinkedStrBdr with the sref
    ''' index. Only new text is written in full under FieldIsStringBuilder.
    ''' </summary>
    Private Shared Function FreezeFieldStringBuilder(ByVal fObj As System.Text.StringBuilder, ByVal f As Reflection.FieldInfo,
                                               oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer

        ' Nothing writes nothing and returns 0, the same as the string writer.
        If fObj Is Nothing Then Return 0

        Dim str As String = fObj.ToString
        Dim strIndex As Integer = GetStrIndex(str, sref)
        ' The text joins sref, so a later String field with equal text can link to it.
        If strIndex = -1 Then sref.Add(str)

        Dim comboIndex As Integer = GetRefIndex(fObj, oref)
        ' Stored as the reader stores it: the builder when its text is written, the string when linked.
        If comboIndex = -1 Then oref.Add(If(strIndex = -1, CObj(fObj), str))


        Dim start As Long = bw.BaseStream.Position
        ' The checks run in the same order as for strings: oref first, then sref, then the full
        ' text.
        If comboIndex = -1 Then
            If strIndex <> -1 Then
                bw.Write(GetMarker(Markers.FieldIsLinkedStrBdr))
                bw.Write(f.Name)
                bw.Write(strIndex)
                bw.Write(GetMarker(Markers.FieldEnd))
                Return bw.BaseStream.Position - start
            End If
        Else
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)
            bw.Write(comboIndex)
            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsStringBuilder))
        bw.Write(f.Name)
        ' The full form writes the builder's text as a length-prefixed string.
        bw.Write(str)

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Writes a Type field as a type-name string. The name is the FullName, with ",AssemblyName"
    ''' appended unless the assembly is mscorlib, and it is written once or as an sref index. The
    ''' Type object itself also joins oref, so a second field holding it becomes a link.
    ''' </summary>
    Private Shared Function FreezeFieldType(ByVal fObj As Type, ByVal f As Reflection.FieldInfo, oref As objRefs,
                                          sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position
        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If


        Dim tmpAssemblyName As String = ""
        ' As examples, System.Int32 gives "System.Int32", while a type Ns.Widget in an assembly
        ' named Widgets gives "Ns.Widget,Widgets".
        If Not fObj.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then tmpAssemblyName = "," & fObj.Assembly.GetName.Name

        bw.Write(GetMarker(Markers.FieldIsType))
        bw.Write(f.Name)

        Dim TypeString As String = fObj.FullName & tmpAssemblyName

        ' Type names share sref with ordinary strings, so a name already seen as text or as
        ' another type is written as ObjectTypeNameRef plus its index.
        Dim strIndex As Integer = GetStrIndex(TypeString, sref)
        If strIndex = -1 Then
            bw.Write(GetMarker(Markers.ObjectTypeName))
            bw.Write(TypeString)
            ' The name is added only after it has been written, so its index is first used by the
            ' next occurrence.
            sref.Add(TypeString)
        Else
            bw.Write(GetMarker(Markers.ObjectTypeNameRef))
            bw.Write(strIndex)
        End If

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Writes a Type array: marker, name, Int32 count, then one entry per element and a closing
    ''' FieldEnd. A Nothing element becomes ElementIsEmpty. Other elements become a type name or an
    ''' sref index, built the same way as in FreezeFieldType. Elements are not added to oref one by
    ''' one.
    ''' </summary>
    Private Shared Function FreezeFieldTypeArray(ByVal fObj() As Type, ByVal f As Reflection.FieldInfo,
                                               oref As objRefs, sref As strRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position


        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsTypeArray))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As Type In fObj
            If tmp Is Nothing Then
                bw.Write(GetMarker(Markers.ElementIsEmpty))
            Else

                Dim tmpAssemblyName As String = ""
                ' The mscorlib rule is applied per element, so one array can mix short and
                ' assembly-qualified names.
                If Not tmp.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then tmpAssemblyName = "," & tmp.Assembly.GetName.Name

                Dim TypeString As String = tmp.FullName & tmpAssemblyName

                Dim strIndex As Integer = GetStrIndex(TypeString, sref)
                If strIndex = -1 Then
                    bw.Write(GetMarker(Markers.ObjectTypeName))
                    bw.Write(TypeString)
                    sref.Add(TypeString)
                Else
                    bw.Write(GetMarker(Markers.ObjectTypeNameRef))
                    bw.Write(strIndex)
                End If

            End If

        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

    ''' <summary>
    ''' Each UInt16 takes 2 bytes, so n elements add 4 + 2n bytes between the name and FieldEnd.
    ''' </summary>
    Private Shared Function FreezeFieldUInt16Array(ByVal fObj() As UInt16, ByVal f As Reflection.FieldInfo,
                                                 oref As objRefs, bw As BinaryWriter) As Integer
        Dim start As Long = bw.BaseStream.Position

        Dim objRefIndex As Integer = -1

        objRefIndex = GetRefIndex(fObj, oref)
        If objRefIndex = -1 Then oref.Add(fObj)

        If objRefIndex <> -1 Then
            bw.Write(GetMarker(Markers.FieldIsLinkedRef))
            bw.Write(f.Name)

            bw.Write(objRefIndex)

            bw.Write(GetMarker(Markers.FieldEnd))
            Return bw.BaseStream.Position - start
        End If

        bw.Write(GetMarker(Markers.FieldIsUInt16Array))
        bw.Write(f.Name)

        bw.Write(fObj.Length)

        For Each tmp As UInt16 In fObj
            bw.Write(tmp)
        Next

        bw.Write(GetMarker(Markers.FieldEnd))

        Return bw.BaseStream.Position - start
    End Function

#End Region

End Class

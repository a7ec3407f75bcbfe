Imports EnEx.Serialization.Interfaces
Partial Public Class FZ

#Region " COM Support "

#End Region

#Region " Freeze Functions "

    ''' <summary>
    ''' Writes an object graph to a BinaryWriter as a stream of marker-delimited records.
    ''' FreezeObject is the dispatcher. It drops nulls, ignored types and delegates, and sends
    ''' strings, builders, value types, Type values, secure strings, URIs, arrays and cultures to
    ''' specialised writers. Anything else becomes a general record holding a type name, a
    ''' construction strategy and its fields. Two lists are shared by every call: oref holds objects
    ''' already written, so a repeat becomes a link to its index, and sref does the same for strings
    ''' and type names. Each writer emits a leading marker, a body and an ObjectEnd marker, and
    ''' returns the number of bytes it wrote.
    ''' </summary>
    Private Shared Function FreezeObject(ByVal obj As Object, ByVal oref As objRefs,
                                         ByVal sref As strRefs, ByVal bw As System.IO.BinaryWriter,
                                         ByVal IgnoreUnsupportedTypes As Boolean) As Integer

        ' A return of 0 means no bytes were written. It is used here and for every filtered type
        ' below, so a caller cannot tell a null from a skipped object by the count.
        If obj Is Nothing Then Return 0
        Dim t As Type = obj.GetType
        ' When _acceptedAssemblies is set, this check runs before the ignore lists. An ignored
        ' type from an unlisted assembly therefore throws instead of being skipped.
        If _acceptedAssemblies IsNot Nothing AndAlso Not _acceptedAssemblies.Contains(t.Assembly.GetName.Name) Then Throw New UnsupportedAssemblyException("The object type exists in an assembly for which the caller has not loaded.  Only types loaded in the caller's AppDomain are allowed because the 'AllowedAssemblies' option was used.", t.Assembly)
        ' A type is skipped if it matches the exact Type, its full name, or an IgnoreAttribute
        ' declared on the type itself. Inherited attributes are not seen because
        ' GetCustomAttributes is called with False. Delegates are never written.
        If IgnoredTypes.Contains(t) Then Return 0
        If IgnoredTypeNames.Contains(t.FullName) Then Return 0
        If t.GetCustomAttributes(False).Any(Function(__) TypeOf __ Is IgnoreAttribute) Then Return 0
        If TypeOf obj Is MulticastDelegate Then Return 0

        ' The order of these checks matters. ValueType catches every boxed primitive and struct
        ' before any array test, and the typed-array tests come before the generic Array case so
        ' that those arrays get compact element-by-element encodings.
        If TypeOf obj Is String Then Return FreezeString(CStr(obj), oref, sref, bw)
        If TypeOf obj Is Text.StringBuilder Then Return FreezeStringBuilder(CType(obj, Text.StringBuilder), oref, sref, bw)
        If TypeOf obj Is ValueType Then Return FreezeValueType(CType(obj, ValueType), oref, sref, bw, IgnoreUnsupportedTypes)
        If TypeOf obj Is Type Then Return FreezeType(CType(obj, Type), oref, sref, bw)
        If TypeOf obj Is Security.SecureString Then Return FreezeSecureString(CType(obj, Security.SecureString), oref, bw)
        If TypeOf obj Is Uri Then Return FreezeURI(CType(obj, Uri), oref, bw)
        If TypeOf obj Is String() Then Return FreezeStringArray(CType(obj, String()), oref, sref, bw)
        If TypeOf obj Is Boolean() Then Return FreezeBooleanArray(CType(obj, Boolean()), oref, bw)
        If TypeOf obj Is Char() Then Return FreezeCharArray(CType(obj, Char()), oref, bw)
        ' At run time the CLR lets TypeOf succeed across same-size signed and unsigned element
        ' types. For example, an SByte() passes TypeOf Byte(). The GetElementType test sends such
        ' an array on to its own writer instead of the wrong one.
        If TypeOf obj Is Byte() AndAlso t.GetElementType Is GetType(Byte) Then Return FreezeByteArray(CType(obj, Byte()), oref, bw)
        If TypeOf obj Is SByte() AndAlso t.GetElementType Is GetType(SByte) Then Return FreezeSByteArray(CType(obj, SByte()), oref, bw)
        If TypeOf obj Is Int16() AndAlso t.GetElementType Is GetType(Int16) Then Return FreezeInt16Array(CType(obj, Int16()), oref, bw)
        If TypeOf obj Is Int32() AndAlso t.GetElementType Is GetType(Int32) Then Return FreezeInt32Array(CType(obj, Int32()), oref, bw)
        If TypeOf obj Is Int64() AndAlso t.GetElementType Is GetType(Int64) Then Return FreezeInt64Array(CType(obj, Int64()), oref, bw)
        If TypeOf obj Is UInt16() AndAlso t.GetElementType Is GetType(UInt16) Then Return FreezeUInt16Array(CType(obj, UInt16()), oref, bw)
        If TypeOf obj Is UInt32() AndAlso t.GetElementType Is GetType(UInt32) Then Return FreezeUInt32Array(CType(obj, UInt32()), oref, bw)
        If TypeOf obj Is UInt64() AndAlso t.GetElementType Is GetType(UInt64) Then Return FreezeUInt64Array(CType(obj, UInt64()), oref, bw)
        If TypeOf obj Is Single() Then Return FreezeSingleArray(CType(obj, Single()), oref, bw)
        If TypeOf obj Is Double() Then Return FreezeDoubleArray(CType(obj, Double()), oref, bw)
        If TypeOf obj Is Decimal() Then Return FreezeDecimalArray(CType(obj, Decimal()), oref, bw)
        If TypeOf obj Is Date() Then Return FreezeDateArray(CType(obj, Date()), oref, bw)
        If TypeOf obj Is Guid() Then Return FreezeGuidArray(CType(obj, Guid()), oref, bw)
        If TypeOf obj Is Type() Then Return FreezeTypeArray(CType(obj, Type()), oref, sref, bw)
        If TypeOf obj Is Globalization.CultureInfo Then Return FreezeCultureInfo(CType(obj, Globalization.CultureInfo), oref, sref, bw)
        If TypeOf obj Is Array Then Return FreezeArray(CType(obj, Array), oref, sref, bw, IgnoreUnsupportedTypes)

        ' Exceptions do not return here; they continue into the general object path. First, the
        ' current StackTrace text is stored into the non-public _stackTraceString field of
        ' Exception, so that field's value is written with the other fields. This changes the
        ' caller's exception object.
        If TypeOf obj Is Exception Then
            ' Fix up the exceptions StackTrace to include the _stackTraceString data field
            Dim st As String = CType(obj, Exception).StackTrace
            Dim fi As Reflection.FieldInfo = GetType(Exception).GetField("_stackTraceString", Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            fi.SetValue(obj, st)
        End If

        ' Handle types, COM objects, interfaces and raw pointer types are dropped with a 0 result
        ' instead of being written.
        If TypeIsAHandleType(t) Then Return 0
        If t.IsCOMObject OrElse t.IsInterface OrElse t Is GetType(IntPtr) OrElse t Is GetType(UIntPtr) Then Return 0

        ' startPos lets every exit report the bytes written by this call, including everything
        ' written recursively for its fields.
        Dim startPos As Long = bw.BaseStream.Position
        Dim consType As ConstructorType = ConstructorType.Parameterless
        Dim statName As String = Nothing
        Dim refIndex As Integer = -1
        ' The object is registered in oref before any of its fields are written. A field that
        ' leads back to obj is then written as a linked reference instead of recursing without
        ' end. A repeat writes only the link marker, the Int32 index and ObjectEnd.
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If Not refIndex = -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        ' Constructors of any visibility are collected. The branches below choose consType, plus
        ' statName for factories, and the reader later gets both from the stream.
        Dim cons As Reflection.ConstructorInfo() = t.GetConstructors(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        ' With no instance constructors, the type is searched in a fixed order: public static
        ' property of type t, public static parameterless method returning t, then the non-public
        ' forms of both. The first match wins. If nothing matches, consType stays Parameterless
        ' and control still reaches GotConstructor.
        If cons.Length = 0 Then
            'A type with no public or private constructors.  Search for a suitible Property or Method to
            ' initialize the type with.
            '1)  Search for a static property of same type as initializes this type
            '2)  Search for a static method of same type as initializes this type
            For Each pi As Reflection.PropertyInfo In t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                ' Indexed properties are passed over because they cannot be read without
                ' arguments.
                If pi.GetIndexParameters.Length = 0 Then
                    If pi.PropertyType Is t Then
                        ' found a public static property of same type...
                        consType = ConstructorType.PublicFactoryProperty
                        statName = pi.Name
                        GoTo GotConstructor
                    End If
                End If
            Next
            ' Only parameterless static methods whose return type is exactly t qualify, such as a
            ' singleton accessor.
            For Each mi As Reflection.MethodInfo In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                If mi.GetParameters.Length = 0 Then
                    If mi.ReturnType Is t Then
                        ' found a public static Method of same type... this may be a Factory method...
                        consType = ConstructorType.PublicFactoryMethod
                        statName = mi.Name
                        GoTo GotConstructor
                    End If
                End If
            Next
            For Each pi As Reflection.PropertyInfo In t.GetProperties(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                If pi.GetIndexParameters.Length = 0 Then
                    If pi.PropertyType Is t Then
                        consType = ConstructorType.PrivateFactoryProperty
                        statName = pi.Name
                        GoTo GotConstructor
                    End If
                End If
            Next
            ' This is the last search. Exit For leaves the loop and falls through to the same
            ' GotConstructor label that the GoTo statements reach.
            For Each mi As Reflection.MethodInfo In t.GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                If mi.GetParameters.Length = 0 Then
                    If mi.ReturnType Is t Then
                        ' found a private static Method of same type... this may be a Factory method...
                        consType = ConstructorType.PrivateFactoryMethod
                        statName = mi.Name
                        Exit For
                    End If
                End If
            Next

        ElseIf cons.Length = 1 AndAlso cons(0).IsPrivate AndAlso cons(0).GetParameters.Length = 0 Then
            ' type has a single private constructor, search for a suitible Property or Method to
            ' initialize the type with.
            '1)  Search for a static property of same type as initializes this type
            '2)  Search for a static method of same type as initializes this type
            For Each pi As Reflection.PropertyInfo In t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                ' A type whose only constructor is a private parameterless one is handled exactly
                ' like a type with none: the same four-step factory search in the same order. If
                ' nothing is found it also falls through as Parameterless.
                If pi.GetIndexParameters.Length = 0 Then
                    If pi.PropertyType Is t Then
                        ' found a public static property of same type...
                        consType = ConstructorType.PublicFactoryProperty
                        statName = pi.Name
                        GoTo GotConstructor
                    End If
                End If
            Next
            For Each mi As Reflection.MethodInfo In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                If mi.GetParameters.Length = 0 Then
                    If mi.ReturnType Is t Then
                        ' found a public static Method of same type... this may be a Factory method...
                        consType = ConstructorType.PublicFactoryMethod
                        statName = mi.Name
                        GoTo GotConstructor
                    End If
                End If
            Next
            For Each pi As Reflection.PropertyInfo In t.GetProperties(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                If pi.GetIndexParameters.Length = 0 Then
                    If pi.PropertyType Is t Then
                        consType = ConstructorType.PrivateFactoryProperty
                        statName = pi.Name
                        GoTo GotConstructor
                    End If
                End If
            Next
            For Each mi As Reflection.MethodInfo In t.GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
                If mi.GetParameters.Length = 0 Then
                    If mi.ReturnType Is t Then
                        ' found a private static Method of same type... this may be a Factory method...
                        consType = ConstructorType.PrivateFactoryMethod
                        statName = mi.Name
                        Exit For
                    End If
                End If
            Next

        Else
            ' In every other case, any parameterless constructor, public or not, selects
            ' Parameterless.
            For Each ci As Reflection.ConstructorInfo In cons
                If ci.GetParameters.Length = 0 Then GoTo GotConstructor
            Next
            ' Value types keep Parameterless whatever constructors they declare.
            If t.IsValueType Then GoTo GotConstructor
            For Each ci As Reflection.ConstructorInfo In cons
                ' Next, a one-argument constructor is tried if its parameter's type name is in
                ' ReaderTypeNames. It is invoked with a probe argument: a static field named
                ' "empty" (matched without regard to case), else a zero-length array for an array
                ' parameter, else an Activator default instance. SingleParameter is chosen only if
                ' that call succeeds; any exception moves on to the next constructor.
                If ci.GetParameters.Length = 1 AndAlso ReaderTypeNames.Contains(ci.GetParameters(0).ParameterType.Name) Then
                    ' Create an 'empty' instance of the object type
                    Try
                        Dim paramType As Type = ci.GetParameters(0).ParameterType
                        Dim emptyField As Reflection.FieldInfo = paramType.GetField("empty", Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)

                        Dim nObj As Object
                        If emptyField IsNot Nothing Then
                            nObj = ci.Invoke({emptyField.GetValue(Nothing)})
                        ElseIf paramType.IsArray Then
                            nObj = ci.Invoke({Array.CreateInstance(paramType.GetElementType, 0)})
                        Else
                            Dim newObj As Object = Activator.CreateInstance(paramType)
                            nObj = ci.Invoke({newObj})
                        End If
                        consType = ConstructorType.SingleParameter

                    Catch ex As Exception
                        Continue For
                    End Try
                    GoTo GotConstructor
                End If
            Next
            ' if no suitible constructors found at this point check for Serializable types
            If t.GetCustomAttributes(GetType(SerializableAttribute), False).Length = 1 Then

                Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                Dim ms As New System.IO.MemoryStream
                Try
                    ' Test the object to see if it can really be serialized
                    bf.Serialize(ms, obj)

                    'Start the object
                    bw.Write(CUShort(GetMarker(Markers.ObjectIsSerialized)))
                    Dim nms As New System.IO.MemoryStream
                    bf.Serialize(nms, obj)
                    bw.Write(nms.ToArray)

                    'End the object
                    bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
                    Return CInt(bw.BaseStream.Position - startPos)

                Catch
                End Try
            End If

            ' When unsupported types are ignored, the oref entry added earlier is removed, so the
            ' list again holds only what was written, and 0 is returned. Otherwise a
            ' NotSupportedException names the type.
            If IgnoreUnsupportedTypes Then
                oref.RemoveAt(GetRefIndex(obj, oref))
                Return 0
            Else
                Throw New NotSupportedException("Cannot Freeze objects that do not have a parameterless constructor and are not decorated as Serializable.  ObjectType: " & t.FullName)
            End If
        End If

GotConstructor:

        ' The record begins with ObjectStart and the type name. The key is FullName alone for
        ' mscorlib types and "FullName,AssemblyName" for all others. The first use writes the text
        ' and adds it to sref, and later uses write only the index. Example: two objects of
        ' MyApp.Foo from assembly MyApp. The first writes ObjectTypeName "MyApp.Foo,MyApp", the
        ' second ObjectTypeNameRef with that entry's index.
        bw.Write(CUShort(GetMarker(Markers.ObjectStart)))

        If t.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
            Dim strIndex As Integer = GetStrIndex(t.FullName, sref)
            If strIndex = -1 Then
                sref.Add(t.FullName)
                bw.Write(CUShort(GetMarker(Markers.ObjectTypeName))) : bw.Write(t.FullName)
            Else
                bw.Write(CUShort(GetMarker(Markers.ObjectTypeNameRef))) : bw.Write(strIndex)
            End If
        Else
            Dim strIndex As Integer = GetStrIndex(t.FullName & "," & t.Assembly.GetName.Name, sref)
            If strIndex = -1 Then
                sref.Add(t.FullName & "," & t.Assembly.GetName.Name)
                bw.Write(CUShort(GetMarker(Markers.ObjectTypeName))) : bw.Write(t.FullName & "," & t.Assembly.GetName.Name)
            Else
                bw.Write(CUShort(GetMarker(Markers.ObjectTypeNameRef))) : bw.Write(strIndex)
            End If
        End If
        ' consType is written as one byte. Only the factory property and method cases add
        ' statName. Parameterless, SingleParameter, GetUninitializedObject and StaticField carry
        ' nothing more.
        bw.Write(CByte(consType))
        Select Case consType
            Case ConstructorType.Parameterless, ConstructorType.SingleParameter, ConstructorType.GetUninitializedObject
                'do nothing
            Case Else
                Select Case consType
                    Case ConstructorType.StaticField
                        'no extra information to write here
                        'statName contains the static field string used to construct
                    Case Else
                        'Write the name of the static property or method to use during construction
                        bw.Write(statName)
                End Select
        End Select

        ' Start Saving the fields of type...
        '---------------------------------------------------

        Dim fis As Reflection.FieldInfo() = t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        ' GetFields with these flags returns instance fields declared on t plus visible inherited
        ' ones, but not private fields of base classes; the loop below covers those. A field is
        ' skipped if its exact name is in IgnoredFieldNames or if any regex in
        ' IgnoredFieldNamePatterns matches it. All other fields go to FreezeField.
        For Each fi As Reflection.FieldInfo In fis
            If IgnoredFieldNames.Contains(fi.Name) Then
            ElseIf IgnoredFieldNamePatterns.Any(Function(pattern) pattern.IsMatch(fi.Name)) Then
            Else
                FreezeField(obj, fi, t, oref, sref, bw, IgnoreUnsupportedTypes)
            End If
        Next

        ' All fields have been written for this type, look for the marked field of inheriting types
        Dim inhType As Type = t.BaseType
        ' Base types are walked upward, stopping before Object or ValueType. At each level only
        ' fields marked with the HasHiddenFields attribute count, and a level with none writes
        ' nothing. A level with some writes BaseTypeStart, the base type name in the same sref
        ' scheme as above, and then those fields.
        While inhType IsNot Nothing AndAlso (Not inhType Is GetType(Object) AndAlso
                                             Not inhType Is GetType(ValueType))
            Dim flds As IEnumerable(Of Reflection.FieldInfo) = inhType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).Where(Function(fld) fld.GetCustomAttributes(GetType(HasHiddenFields), False).Length > 0)
            If flds.Count <> 0 Then
                bw.Write(CUShort(GetMarker(Markers.BaseTypeStart)))

                ' Write the inheriting object type information
                Dim CurrentAssemblyName As String = "," & inhType.Assembly.GetName.Name
                ' mscorlib base types drop the assembly suffix, so their key has the same form as
                ' the one built for t.
                If inhType.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then CurrentAssemblyName = ""
                Dim inheritRefKey As String = inhType.FullName & CurrentAssemblyName
                Dim refIndex3 As Integer = GetStrIndex(inheritRefKey, sref)
                If refIndex3 = -1 Then
                    sref.Add(inheritRefKey)
                    bw.Write(CUShort(GetMarker(Markers.ObjectTypeName))) : bw.Write(inheritRefKey)
                Else
                    bw.Write(CUShort(GetMarker(Markers.ObjectTypeNameRef))) : bw.Write(refIndex3)
                End If

                ' Write all the fields of the inhereting object type at this level
                Dim currentFieldName As String = Nothing
                For Each fld As Reflection.FieldInfo In flds
                    currentFieldName = fld.Name
                    FreezeField(obj, fld, inhType, oref, sref, bw, IgnoreUnsupportedTypes)
                Next
            End If
            inhType = inhType.BaseType
        End While

        'End the object
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        ' The total covers the whole record, including nested records that FreezeField wrote for
        ' the fields.
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' Layout: marker, Int32 length, one byte per element, ObjectEnd. A repeated instance becomes a
    ''' link instead. For example, {-1, 5} gives 2 + 4 + 2 + 2 = 10 bytes returned. The other
    ''' numeric array writers here use the same layout with wider elements.
    ''' </summary>
    Private Shared Function FreezeSByteArray(ByVal obj As SByte(), ByVal oref As objRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsSByteArray))) : bw.Write(obj.Length)
        For Each val As SByte In obj
            bw.Write(val)
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' The plaintext is copied out through a BSTR, then encrypted with the symmetric helper and the
    ''' Data built from "SecureString", and written as a Base64 string. The copying and encryption
    ''' run before the reference check, so they happen even when only a link ends up written.
    ''' </summary>
    Private Shared Function FreezeSecureString(ByVal obj As System.Security.SecureString,
                                               ByVal oref As objRefs, ByVal bw As System.IO.BinaryWriter) As Integer

        Dim startPos As Long = bw.BaseStream.Position
        ' ZeroFreeBSTR clears and releases the unmanaged copy right after it is read. The managed
        ' string str still holds the text until it is replaced by the ciphertext.
        Dim ptr As IntPtr = Runtime.InteropServices.Marshal.SecureStringToBSTR(obj)
        Dim str As String = Runtime.InteropServices.Marshal.PtrToStringUni(ptr)
        Runtime.InteropServices.Marshal.ZeroFreeBSTR(ptr)

        Dim ed As New EncryptionHelper.Data("SecureString")
        Dim encr As New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
        str = encr.Encrypt(New EncryptionHelper.Data(str), ed).ToBase64

        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If

        bw.Write(CUShort(GetMarker(Markers.ObjectIsSecureString))) : bw.Write(str)
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' Same layout as the SByte writer, with 4 bytes per element. For example, 3 elements give 2 +
    ''' 4 + 12 + 2 = 20 bytes.
    ''' </summary>
    Private Shared Function FreezeSingleArray(ByVal obj As Single(), ByVal oref As objRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsSingleArray))) : bw.Write(obj.Length)
        For Each val As Single In obj
            bw.Write(val)
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' A string is checked against both lists before either is updated. If oref already holds it, a
    ''' linked reference is written. Otherwise, if sref already holds the text, ObjectIsLinkedStr
    ''' with that index is written. Only a string found in neither writes its full text. Type names
    ''' share sref, so text equal to an earlier type-name key is also written as a link.
    ''' </summary>
    Private Shared Function FreezeString(ByVal obj As String, ByVal oref As objRefs, ByVal sref As strRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim strRefIndex As Integer = GetStrIndex(obj, sref)
        If strRefIndex = -1 Then sref.Add(obj)
        Dim refIndex As Integer = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        Dim startPos As Integer = CInt(bw.BaseStream.Position)
        If refIndex = -1 Then
            If Not strRefIndex = -1 Then
                bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedStr))) : bw.Write(strRefIndex)
            Else
                bw.Write(CUShort(GetMarker(Markers.ObjectIsString))) : bw.Write(obj)
            End If
        Else
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' The array itself is linked or registered first. Then each element takes the same three-way
    ''' choice as FreezeString, but without its own ObjectEnd; a single ObjectEnd closes the whole
    ''' array. Null elements write only ElementIsEmpty. Elements are added to both lists, so later
    ''' occurrences anywhere in the graph link back to them.
    ''' </summary>
    Private Shared Function FreezeStringArray(ByVal obj As String(), ByVal oref As objRefs, ByVal sref As strRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsStringArray))) : bw.Write(obj.Length)

        For Each s As String In obj
            If s Is Nothing Then bw.Write(CUShort(GetMarker(Markers.ElementIsEmpty))) : Continue For
            Dim strRefIndex As Integer = GetStrIndex(s, sref)
            If strRefIndex = -1 Then sref.Add(s)
            ' refIndex is reused here for each element after the array's own check has finished
            ' with it.
            refIndex = GetRefIndex(s, oref)
            If refIndex = -1 Then oref.Add(s)
            If refIndex = -1 Then
                If Not strRefIndex = -1 Then
                    bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedStr))) : bw.Write(strRefIndex)
                Else
                    bw.Write(CUShort(GetMarker(Markers.ObjectIsString))) : bw.Write(s)
                End If
            Else
                bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            End If
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' The builder's content is taken once with ToString and handled like FreezeString. It uses
    ''' ObjectIsStringBuilder and ObjectIsLinkedStrBldr markers, so the reader can tell a builder
    ''' from a plain string. Its text enters sref like any other string.
    ''' </summary>
    Private Shared Function FreezeStringBuilder(ByVal obj As Text.StringBuilder, ByVal oref As objRefs, ByVal sref As strRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim sobj As String = obj.ToString

        Dim strRefIndex As Integer = GetStrIndex(sobj, sref)
        If strRefIndex = -1 Then sref.Add(sobj)
        Dim refIndex As Integer = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(sobj)

        Dim startPos As Integer = CInt(bw.BaseStream.Position)
        If refIndex = -1 Then
            If Not strRefIndex = -1 Then
                bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedStrBldr))) : bw.Write(strRefIndex)
            Else
                bw.Write(CUShort(GetMarker(Markers.ObjectIsStringBuilder))) : bw.Write(sobj)
            End If
        Else
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' A Type value is written as FullName, plus ",AssemblyName" unless the type comes from
    ''' mscorlib. Examples: "System.Int32", or "MyApp.Foo,MyApp". Unlike type names in object
    ''' records, this text is neither looked up in nor added to sref.
    ''' </summary>
    Private Shared Function FreezeType(ByVal obj As Type, ByVal oref As objRefs, ByVal sref As strRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If

        Dim asName As String = ""
        If Not obj.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
            asName = "," & obj.Assembly.GetName.Name
        End If

        'Write the object start marker and object type
        bw.Write(CUShort(GetMarker(Markers.ObjectIsType))) : bw.Write(obj.FullName & asName)
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' After the Int32 count, each element is written as a length-prefixed name in the same form as
    ''' FreezeType. A null element becomes a zero-length string, and no per-element markers are
    ''' written.
    ''' </summary>
    Private Shared Function FreezeTypeArray(ByVal obj As Type(), ByVal oref As objRefs, ByVal sref As strRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsTypeArray))) : bw.Write(obj.Length)
        For Each f As Type In obj
            If f Is Nothing Then
                bw.Write("")
            Else
                Dim asName As String = ""
                If Not f.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
                    asName = "," & f.Assembly.GetName.Name
                End If
                bw.Write(f.FullName & asName)
            End If
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' Same layout as the other numeric arrays, with 2 bytes per element. For example, 4 elements
    ''' give 2 + 4 + 8 + 2 = 16 bytes.
    ''' </summary>
    Private Shared Function FreezeUInt16Array(ByVal obj As UInt16(), ByVal oref As objRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsUInt16Array))) : bw.Write(obj.Length)
        For Each val As UInt16 In obj
            bw.Write(val)
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' 4 bytes per element. For example, an empty array gives 2 + 4 + 0 + 2 = 8 bytes: the length 0
    ''' is still written, so the reader gets an empty array, not a null.
    ''' </summary>
    Private Shared Function FreezeUInt32Array(ByVal obj As UInt32(), ByVal oref As objRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsUInt32Array))) : bw.Write(obj.Length)
        For Each val As UInt32 In obj
            bw.Write(val)
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

    ''' <summary>
    ''' 8 bytes per element. For example, 2 elements give 2 + 4 + 16 + 2 = 24 bytes returned.
    ''' </summary>
    Private Shared Function FreezeUInt64Array(ByVal obj As UInt64(), ByVal oref As objRefs, ByVal bw As System.IO.BinaryWriter) As Integer
        Dim startPos As Long = bw.BaseStream.Position
        Dim refIndex As Integer = -1
        refIndex = GetRefIndex(obj, oref)
        If refIndex = -1 Then oref.Add(obj)
        If refIndex <> -1 Then
            bw.Write(CUShort(GetMarker(Markers.ObjectIsLinkedRef))) : bw.Write(refIndex)
            bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
            Return CInt(bw.BaseStream.Position - startPos)
        End If
        bw.Write(CUShort(GetMarker(Markers.ObjectIsUInt64Array))) : bw.Write(obj.Length)
        For Each val As UInt64 In obj
            bw.Write(val)
        Next
        bw.Write(CUShort(GetMarker(Markers.ObjectEnd)))
        Return CInt(bw.BaseStream.Position - startPos)
    End Function

#End Region

End Class

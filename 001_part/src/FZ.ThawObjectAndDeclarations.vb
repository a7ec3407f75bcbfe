Option Explicit On
Imports System
Imports System.Linq
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection

''' <summary>
''' Raised when an assembly cannot be handled; the two-argument constructors append a line naming
''' the assembly to the message and keep that name for the UnsupportedAssembly property.
''' </summary>
Public Class UnsupportedAssemblyException
    Inherits Exception

    ''' <summary>
    ''' Holds only the assembly's simple name; it stays Nothing when the parameterless or
    ''' message-only constructor is used.
    ''' </summary>
    Private _unsupportedAssembly As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal unsupportedAssembly As String)
        MyBase.New(Message + vbCrLf + "Unsupported Assemlby: " + unsupportedAssembly)
        _unsupportedAssembly = unsupportedAssembly
    End Sub

    Public Sub New(ByVal Message As String, ByVal unsupportedAssembly As [Assembly])
        ' GetName().Name is the simple name without version or culture, so two versions of one
        ' assembly produce the same text here.
        MyBase.New(Message + vbCrLf + "Unsupported Assemlby: " + unsupportedAssembly.GetName().Name)
        _unsupportedAssembly = unsupportedAssembly.GetName().Name
    End Sub

    Public ReadOnly Property UnsupportedAssembly() As String
        Get
            Return _unsupportedAssembly
        End Get
    End Property

End Class
''' <summary>
''' This IgnoreAttribute should be used to decorate properties of class
''' that are to be ignore when the FZ ReflectionSerializer serializes 
''' the FieldInfo members and objects.
''' </summary>
Public Class IgnoreAttribute
    Inherits Attribute

    Public Sub New()
        MyBase.New()
    End Sub

End Class

Public Class ObjectEndExpectedException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub
End Class
Partial Public Class FZ

#Region "private thaw"

    ''' <summary>
    ''' Reads one marker from the current position and builds the value it announces, recursing
    ''' through ThawArrayElement and ThawField for nested content. Reference-type results are
    ''' appended to oref and new strings to sref, so later LinkedRef and LinkedStr markers can name
    ''' them by list index. The order of these appends must therefore match the order in which the
    ''' writer numbered them. Markers with no Case here, including ObjectEnd and ObjectIsObject,
    ''' return Nothing and read nothing further.
    ''' </summary>
    Private Shared Function ThawObject(data As BinaryReader, oref As objRefs, sref As strRefs) As Object
        Dim rslt As Object

        ' This tests the length of the whole stream, not the bytes left, so any stream shorter
        ' than six bytes yields Nothing before a marker is read.
        If (data.BaseStream.Length < 6) Then Return Nothing

        Dim iMarker As Markers = GetMarker(data)

        Select Case iMarker

            Case Markers.ObjectEnd

            Case Markers.ObjectIsArray
                ' object array
                Dim objElementTypeName As String = ""
                ' The element type name comes either inline, and is then recorded in sref, or as
                ' an index into sref for a name seen earlier; any other marker leaves the name
                ' empty.
                Dim oTypeMarker As Markers = GetMarker(data)
                If (oTypeMarker = Markers.ObjectTypeName) Then
                    objElementTypeName = data.ReadString()
                    sref.Add(objElementTypeName)
                ElseIf (oTypeMarker = Markers.ObjectTypeNameRef) Then
                    objElementTypeName = sref(data.ReadInt32)
                End If
                Dim objElementType As Type = GetTypeFromTypeString(objElementTypeName)
                Dim elements As Integer = data.ReadInt32()
                Dim objA As Array = Array.CreateInstance(objElementType, elements)
                ' The array is registered before its elements are read, so an element that refers
                ' back to the array by index finds it already in oref.
                oref.Add(objA)
                For i As Integer = 0 To objA.Length - 1
                    objA(i) = ThawArrayElement(data, oref, sref)
                Next
                rslt = objA
            Case Markers.ObjectIsURI
                Dim o = New Uri(data.ReadString())
                oref.Add(o)
                rslt = o
            Case Markers.ObjectIsBoolean
                ' Boxed scalars such as this Boolean are never added to oref and so can never be
                ' the target of a linked reference.
                rslt = data.ReadBoolean()
            Case Markers.ObjectIsBooleanArray
                Dim a As Boolean() = Array.CreateInstance(GetType(Boolean), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadBoolean()
                Next
                ' Primitive arrays are registered only after they are filled, which is harmless
                ' because their elements cannot refer back to them.
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsByte
                rslt = data.ReadByte()
            Case Markers.ObjectIsByteArray
                ' BinaryReader.ReadBytes returns fewer bytes than requested when the stream ends
                ' early, so the array can be shorter than the stored count.
                Dim a As Byte() = data.ReadBytes(data.ReadInt32())
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsChar
                rslt = data.ReadChar()
            Case Markers.ObjectIsCharArray
                ' The characters are stored as a single length-prefixed string, so the array
                ' length is that string's length.
                Dim a As Char() = data.ReadString().ToCharArray()
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsDate
                ' The Int64 is a tick count; the DateTime built from it has Kind Unspecified,
                ' whatever it was when written.
                rslt = New DateTime(data.ReadInt64())
            Case Markers.ObjectIsDateArray
                Dim a As DateTime() = Array.CreateInstance(GetType(DateTime), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = New DateTime(data.ReadInt64())
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsDecimal
                rslt = data.ReadDecimal()
            Case Markers.ObjectIsDecimalArray
                Dim a As Decimal() = Array.CreateInstance(GetType(Decimal), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadDecimal()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsDouble
                rslt = data.ReadDouble()
            Case Markers.ObjectIsDoubleArray
                Dim a As Double() = Array.CreateInstance(GetType(Double), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadDouble()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsGuid
                ' A Guid takes exactly 16 raw bytes with no length prefix.
                rslt = New Guid(data.ReadBytes(16))
            Case Markers.ObjectIsGuidArray
                Dim a As Guid() = Array.CreateInstance(GetType(Guid), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = New Guid(data.ReadBytes(16))
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsInt16
                rslt = data.ReadInt16()
            Case Markers.ObjectIsInt16Array
                Dim a As Int16() = Array.CreateInstance(GetType(Int16), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadInt16()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsInt32
                rslt = data.ReadInt32()
            Case Markers.ObjectIsInt32Array
                Dim a As Int32() = Array.CreateInstance(GetType(Int32), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadInt32()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsInt64
                rslt = data.ReadInt64()
            Case Markers.ObjectIsInt64Array
                Dim a As Int64() = Array.CreateInstance(GetType(Int64), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadInt64()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsLinkedRef
                ' A linked reference adds nothing to oref; it returns the object already stored at
                ' that index.
                rslt = oref(data.ReadInt32())
            Case Markers.ObjectIsLinkedStrBldr
                ' The text comes from sref, and the new builder gets its own oref slot but no new
                ' sref entry.
                Dim sb = New StringBuilder(sref(data.ReadInt32()))
                oref.Add(sb)
                rslt = sb
            Case Markers.ObjectIsLinkedStr
                Dim s = sref(data.ReadInt32())
                ' Even a string taken from sref gets a fresh oref slot, so oref indices keep
                ' advancing for every string read.
                oref.Add(s)
                rslt = s
            Case Markers.ObjectIsObject

            Case Markers.ObjectIsSByte
                rslt = data.ReadSByte()
            Case Markers.ObjectIsSByteArray
                Dim a As SByte() = Array.CreateInstance(GetType(SByte), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadSByte()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsSecureString
                Dim sSecureString As String = data.ReadString()
                Dim key As New EncryptionHelper.Data("SecureString")
                Dim des As New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
                ' The stored text is Base64; it is decoded, decrypted with the symmetric helper
                ' under a key built from a fixed text, and then copied one character at a time
                ' into a new SecureString.
                sSecureString = des.Decrypt(New EncryptionHelper.Data(EncryptionHelper.Utils.FromBase64(sSecureString)), key).ToString()
                Dim secStr As New System.Security.SecureString()
                For Each c As Char In sSecureString
                    secStr.AppendChar(c)
                Next
                oref.Add(secStr)
                rslt = secStr
            Case Markers.ObjectIsSerialized
                Dim bf As New BinaryFormatter()
                ' The formatter reads straight from the underlying stream, bypassing the
                ' BinaryReader, and leaves the position after the serialized graph.
                Dim o = bf.Deserialize(data.BaseStream)
                ' Boxed value types are kept out of oref, matching how value-type objects are
                ' handled under ObjectStart.
                If Not TypeOf o Is [ValueType] Then
                    oref.Add(o)
                End If
                rslt = o
            Case Markers.ObjectIsSingle
                rslt = data.ReadSingle()
            Case Markers.ObjectIsSingleArray
                Dim a As Single() = Array.CreateInstance(GetType(Single), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadSingle()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsStringBuilder
                Dim sb = New StringBuilder(data.ReadString())
                oref.Add(sb)
                ' Registering the builder's text in sref lets a later ObjectIsLinkedStrBldr marker
                ' rebuild an equal builder from its index.
                sref.Add(sb.ToString())
                rslt = sb
            Case Markers.ObjectIsString
                Dim s = data.ReadString()
                oref.Add(s)
                sref.Add(s)
                rslt = s
            Case Markers.ObjectIsStringArray
                Dim a As String() = Array.CreateInstance(GetType(String), data.ReadInt32())
                ' The string array is registered before its elements, and each inline or linked
                ' element then takes its own oref slot, so for two inline strings the array sits
                ' at index n and the strings at n+1 and n+2.
                oref.Add(a)
                For i As Integer = 0 To a.Length - 1
                    Dim iMarker2 As Markers = GetMarker(data)
                    If iMarker2 = Markers.ObjectIsString Then
                        a(i) = data.ReadString()
                        oref.Add(a(i))
                        sref.Add(a(i))
                    ElseIf iMarker2 = Markers.ObjectIsLinkedStr Then
                        Dim iSref As Int32 = data.ReadInt32
                        a(i) = sref(iSref)
                        oref.Add(a(i))
                    ElseIf iMarker2 = Markers.ObjectIsLinkedRef Then
                        ' An element given as a linked reference reuses the stored object and,
                        ' unlike the other two branches, adds nothing to oref.
                        a(i) = oref(data.ReadInt32)
                    End If
                Next
                rslt = a
            Case Markers.ObjectIsType
                ' Type.GetType returns Nothing when the name cannot be resolved, so a Type result
                ' can be Nothing without an exception.
                rslt = Type.GetType(data.ReadString())
            Case Markers.ObjectIsTypeArray
                Dim a As Type() = Array.CreateInstance(GetType(Type), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = Type.GetType(data.ReadString())
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsUInt16
                rslt = data.ReadUInt16()
            Case Markers.ObjectIsUInt16Array
                Dim a As UInt16() = Array.CreateInstance(GetType(UInt16), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadUInt16()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsUInt32
                rslt = data.ReadUInt32()
            Case Markers.ObjectIsUInt32Array
                Dim a As UInt32() = Array.CreateInstance(GetType(UInt32), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadUInt32()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsUInt64
                rslt = data.ReadUInt64()
            Case Markers.ObjectIsUInt64Array
                Dim a As UInt64() = Array.CreateInstance(GetType(UInt64), data.ReadInt32())
                For i As Integer = 0 To a.Length - 1
                    a(i) = data.ReadUInt64()
                Next
                oref.Add(a)
                rslt = a
            Case Markers.ObjectIsCultureInfo
                Dim oCultureInfoMarker As Markers = GetMarker(data)
                Dim sCultureInfoName As String = ""
                ' The culture name follows the same inline-or-index scheme as type names, with
                ' CultureInfoName marking the inline form and ObjectTypeNameRef the index form.
                If (oCultureInfoMarker = Markers.CultureInfoName) Then
                    sCultureInfoName = data.ReadString()
                    sref.Add(sCultureInfoName)
                ElseIf (oCultureInfoMarker = Markers.ObjectTypeNameRef) Then
                    sCultureInfoName = sref(data.ReadInt32)
                End If
                Dim oCultureInfo = New System.Globalization.CultureInfo(sCultureInfoName)
                oref.Add(oCultureInfo)
                rslt = oCultureInfo

            Case Markers.ObjectStart
                Dim oThawedObject As Object = Nothing

                ' object type name
                Dim oTypeMarker As Markers = GetMarker(data)
                Dim objElementTypeName As String = ""
                ' A name read inline is appended to sref before any fields are read, so a field of
                ' the same type later in the stream can refer to it by index.
                If (oTypeMarker = Markers.ObjectTypeName) Then
                    objElementTypeName = data.ReadString()
                    sref.Add(objElementTypeName)
                ElseIf (oTypeMarker = Markers.ObjectTypeNameRef) Then
                    objElementTypeName = sref(data.ReadInt32)
                End If
                Dim t As Type = GetTypeFromTypeString(objElementTypeName)
                ' The single byte after the type name selects how the instance is created; values
                ' outside the enum fall through to Case Else.
                Dim constructType As ConstructorType = data.ReadByte()
                Select Case constructType
                    Case ConstructorType.GetUninitializedObject
                        ' This creates the instance without running any constructor, so all fields
                        ' start at their default values until ThawField fills them.
                        oThawedObject = FormatterServices.GetUninitializedObject(t)
                    Case ConstructorType.StaticField
                        Dim fieldName As String = data.ReadString
                        Dim flags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
                        ' The instance is the current value of a named static field, so the thawed
                        ' fields are written into that shared object.
                        oThawedObject = t.GetField(fieldName, flags).GetValue(Nothing)
                    Case ConstructorType.SingleParameter
                        Dim constructors As ConstructorInfo() = t.GetConstructors(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                        For Each ci As ConstructorInfo In constructors
                            ' Only the first constructor with exactly one parameter whose type
                            ' name is in ReaderTypeNames is used; if none matches, the instance
                            ' stays Nothing.
                            If ci.GetParameters().Length = 1 AndAlso ReaderTypeNames.Contains(ci.GetParameters()(0).ParameterType.Name) Then
                                Dim parameterType = ci.GetParameters()(0).ParameterType
                                ' Try and see if t has an "empty" field that can be used as a default value
                                Dim defaultField = parameterType.GetField("empty", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
                                If defaultField IsNot Nothing Then
                                    oThawedObject = ci.Invoke(New Object() {defaultField.GetValue(Nothing)})
                                ElseIf parameterType.IsArray Then
                                    ' Pass in an empty array to get a default value
                                    oThawedObject = ci.Invoke(New Object() {Array.CreateInstance(parameterType.GetElementType(), 0)})
                                Else
                                    Dim arr As Object = Activator.CreateInstance(parameterType)
                                    oThawedObject = ci.Invoke(New Object() {arr})
                                End If
                                Exit For
                            End If
                        Next
                    Case ConstructorType.PublicFactoryProperty
                        Dim propertyName As String = data.ReadString()
                        ' The property must be static, take no index arguments and return exactly
                        ' type t.
                        oThawedObject = t.GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Static, Nothing, t, New Type() {}, Nothing).GetValue(Nothing, Nothing)

                    Case ConstructorType.PublicFactoryMethod
                        Dim methodName As String = data.ReadString()
                        ' The factory method must be static and take no arguments.
                        oThawedObject = t.GetMethod(methodName, BindingFlags.Public Or BindingFlags.Static, Nothing, Type.EmptyTypes, Nothing).Invoke(Nothing, Nothing)

                    Case ConstructorType.PrivateFactoryProperty
                        Dim propertyName As String = data.ReadString()
                        oThawedObject = t.GetProperty(propertyName, BindingFlags.NonPublic Or BindingFlags.Static, Nothing, t, New Type() {}, Nothing).GetValue(Nothing, Nothing)

                    Case ConstructorType.PrivateFactoryMethod
                        Dim methodName As String = data.ReadString()
                        oThawedObject = t.GetMethod(methodName, BindingFlags.NonPublic Or BindingFlags.Static, Nothing, Type.EmptyTypes, Nothing).Invoke(Nothing, Nothing)

                    Case Else
                        ' Parameterless and any unlisted constructor byte end here; passing True
                        ' allows a non-public parameterless constructor.
                        oThawedObject = Activator.CreateInstance(t, True)
                End Select

                Dim ov As ValueType = Nothing
                ' Only reference-type instances get an oref slot; a value-type instance is never a
                ' linked-reference target and is handed to ThawField through ov.
                If (Not t.IsValueType) Then
                    oref.Add(oThawedObject)
                Else
                    ov = oThawedObject
                End If
#Region "thaw fields"
                ' Fields are read until ObjectEnd; each pass hands the marker just read to
                ' ThawField, which reads that field's content.
                iMarker = GetMarker(data)
                While iMarker <> Markers.ObjectEnd
                    ' A BaseTypeStart marker switches t to the named base type, so the fields that
                    ' follow are resolved against it until the next switch.
                    If iMarker = Markers.BaseTypeStart Then
                        Dim objBaseTypeName As String = ""
                        Dim oBaseTypeMarker As Markers = GetMarker(data)
                        If (oBaseTypeMarker = Markers.ObjectTypeName) Then
                            objBaseTypeName = data.ReadString()
                            sref.Add(objBaseTypeName)
                        ElseIf (oBaseTypeMarker = Markers.ObjectTypeNameRef) Then
                            Dim iSref As Int32 = data.ReadInt32
                            objBaseTypeName = sref(iSref)
                        End If
                        Dim tBase As Type = GetTypeFromTypeString(objBaseTypeName)
                        t = tBase
                        iMarker = GetMarker(data)
                    End If
                    ThawField(data, oref, sref, oThawedObject, t, ov, iMarker)
                    iMarker = GetMarker(data)
                End While

                ' Steps back two bytes, the size of a UShort marker, so the closing ObjectEnd
                ' stays unread in the stream.
                data.BaseStream.Position -= 2
#End Region
                rslt = oThawedObject

        End Select
        Return rslt

    End Function
    ''' <summary>
    ''' Passing False makes an unresolved name return Nothing instead of throwing.
    ''' </summary>
    Private Shared Function ThawType(data As BinaryReader, oref As objRefs) As Type
        Return Type.GetType(data.ReadString(), False)
    End Function
    ''' <summary>
    ''' Returns True when the type or any type in its base chain has a full name ending in "Handle"
    ''' and comes from an assembly whose full name starts with "mscorlib", for example
    ''' System.RuntimeTypeHandle on .NET Framework.
    ''' </summary>
    Private Shared Function TypeIsAHandleType(T As Type) As Boolean
        If (T.FullName.EndsWith("Handle") AndAlso T.Assembly.FullName.StartsWith("mscorlib")) Then
            Return True
        Else
            Dim tBase As Type
            tBase = T.BaseType
            While tBase IsNot Nothing

                If (tBase.FullName.EndsWith("Handle") AndAlso tBase.Assembly.FullName.StartsWith("mscorlib")) Then
                    Return True
                End If
                tBase = tBase.BaseType
            End While

        End If


        Return False
    End Function

#End Region
#Region "class decls"
    ''' <summary>
    ''' String table for the thaw pass; a string's position in the list is the index that
    ''' linked-string and type-name-reference markers carry.
    ''' </summary>
    Private Class strRefs
        Inherits List(Of String)
        Public Sub New()
            MyBase.New()
        End Sub
        Public Overloads Sub Add(s As String)
            MyBase.Add(s)
        End Sub
    End Class
    ''' <summary>
    ''' Object table for the thaw pass; an object's position in the list is the index that
    ''' linked-reference markers carry.
    ''' </summary>
    Private Class objRefs
        Inherits List(Of Object)
        Public Sub New()
            MyBase.New()
        End Sub

        Public Overloads Sub Add(o As Object)
            MyBase.Add(o)
        End Sub
    End Class
    Private Class DebugWL
        ''' <summary>
        ''' A named mutex is shared across the operating system, so this orders debug lines from
        ''' every thread and process that uses the same name.
        ''' </summary>
        Private Shared mx As New Threading.Mutex(False, "GetMarker")
        Public Shared Sub WriteLine(message As String)
            mx.WaitOne()
            Debug.WriteLine(message)
            mx.ReleaseMutex()
        End Sub
    End Class


    ''' <summary>
    ''' Holds a named mutex from construction until Dispose, so a Using block around shared work
    ''' keeps other threads and processes with the same name waiting.
    ''' </summary>
    Private Class MutexThis
        Implements IDisposable
        Private disposedValue As Boolean = False        ' To detect redundant calls
        Private m As Threading.Mutex
        ' IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If m IsNot Nothing Then
                        Try
                            ' ReleaseMutex throws when the calling thread does not own the mutex,
                            ' and that error is swallowed so the handle is still closed.
                            m.ReleaseMutex()
                        Catch
                        End Try
                        m.Close()
                    End If
                End If
            End If
            ' The flag is set even when disposing is False, so a later Dispose(True) will not
            ' release or close the mutex.
            Me.disposedValue = True
        End Sub

        Public Sub New(Name As String)
            Try
                ' A backslash in a mutex name is read as a namespace separator, so a path such as
                ' C:\data\x.bin becomes the name C__data_x.bin.
                Name = Name.Replace(":", "_").Replace("\", "_")
                m = New Threading.Mutex(False, Name)
                ' If WaitOne raises AbandonedMutexException, the mutex is still owned by this
                ' thread, and the empty handler lets construction finish holding it.
                If m IsNot Nothing Then m.WaitOne()
            Catch e As Threading.AbandonedMutexException

            End Try
        End Sub

    End Class
#End Region
#Region "enums"
    ''' <summary>
    ''' These byte values are written into the data after each object's type name, so changing a
    ''' number makes existing data choose the wrong way to create an instance.
    ''' </summary>
    Public Enum ConstructorType As Byte
        Parameterless = 0
        SingleParameter = 1
        PublicFactoryProperty = 2
        PrivateFactoryProperty = 3
        PublicFactoryMethod = 4
        PrivateFactoryMethod = 5
        StaticField = 6
        GetUninitializedObject = 7
    End Enum

    ''' <summary>
    ''' Each value is stored in the data as a UShort, so renumbering breaks reading of existing
    ''' data; the Element, Field and Object groups mark array elements, object fields and standalone
    ''' values.
    ''' </summary>
    Friend Enum Markers As UShort
        Unknown = 0
        BaseTypeStart = 1
        ElementObjectStart = 2
        ElementObjectEnd = 3
        ElementArrayEnd = 4
        ElementEnd = 5
        ElementIsArray = 6
        ElementIsBoolean = 7
        ElementIsBooleanArray = 8
        ElementIsByte = 9
        ElementIsByteArray = 10
        ElementIsByteArrayInObjectArray = 11
        ElementIsChar = 12
        ElementIsCharArray = 13
        ElementIsDate = 14
        ElementIsDateArray = 15
        ElementIsDecimal = 16
        ElementIsDecimalArray = 17
        ElementIsDouble = 18
        ElementIsDoubleArray = 19
        ElementIsEmpty = 20
        ElementIsException = 21
        ElementIsGuid = 22
        ElementIsGuidArray = 23
        ElementIsInt16 = 24
        ElementIsInt16Array = 25
        ElementIsInt32 = 26
        ElementIsInt32Array = 27
        ElementIsInt64 = 28
        ElementIsInt64Array = 29
        ElementIsLinkedRef = 30
        ElementIsLinkedStr = 31
        ElementIsObject = 32
        ElementIsSByte = 33
        ElementIsSByteArray = 34
        ElementIsSecureString = 35
        ElementIsSerialized = 36
        ElementIsSingle = 37
        ElementIsSingleArray = 38
        ElementIsString = 39
        ElementIsStringArray = 40
        ElementIsType = 41
        ElementIsTypeArray = 42
        ElementIsUInt16 = 43
        ElementIsUInt16Array = 44
        ElementIsUInt32 = 45
        ElementIsUInt32Array = 46
        ElementIsUInt64 = 47
        ElementIsUInt64Array = 48
        FieldObjectStart = 49
        FieldObjectEnd = 50
        FieldArrayEnd = 51
        FieldEnd = 52
        FieldIsArray = 53
        FieldIsBoolean = 54
        FieldIsBooleanArray = 55
        FieldIsByte = 56
        FieldIsByteArray = 57
        FieldIsChar = 58
        FieldIsCharArray = 59
        FieldIsDate = 60
        FieldIsDateArray = 61
        FieldIsDecimal = 62
        FieldIsDecimalArray = 63
        FieldIsDouble = 64
        FieldIsDoubleArray = 65
        FieldIsEmpty = 66
        FieldIsException = 67
        FieldIsGuid = 68
        FieldIsGuidArray = 69
        FieldIsInt16 = 70
        FieldIsInt16Array = 71
        FieldIsInt32 = 72
        FieldIsInt32Array = 73
        FieldIsInt64 = 74
        FieldIsInt64Array = 75
        FieldIsLinkedRef = 76
        FieldIsLinkedStr = 77
        FieldIsObject = 78
        FieldIsSByte = 79
        FieldIsSByteArray = 80
        FieldIsSecureString = 81
        FieldIsSerialized = 82
        FieldIsSingle = 83
        FieldIsSingleArray = 84
        FieldIsString = 85
        FieldIsStringArray = 86
        FieldIsType = 87
        FieldIsTypeArray = 88
        FieldIsUInt16 = 89
        FieldIsUInt16Array = 90
        FieldIsUInt32 = 91
        FieldIsUInt32Array = 92
        FieldIsUInt64 = 93
        FieldIsUInt64Array = 94
        ObjectArrayEnd = 95
        ObjectStart = 96
        ObjectEnd = 97
        ObjectTypeName = 98
        ObjectTypeNameRef = 99
        ObjectIsArray = 100
        ObjectIsBoolean = 101
        ObjectIsBooleanArray = 102
        ObjectIsByte = 103
        ObjectIsByteArray = 104
        ObjectIsChar = 105
        ObjectIsCharArray = 106
        ObjectIsDate = 107
        ObjectIsDateArray = 108
        ObjectIsDecimal = 109
        ObjectIsDecimalArray = 110
        ObjectIsDouble = 111
        ObjectIsDoubleArray = 112
        ObjectIsEmpty = 113
        ObjectIsException = 114
        ObjectIsGuid = 115
        ObjectIsGuidArray = 116
        ObjectIsInt16 = 117
        ObjectIsInt16Array = 118
        ObjectIsInt32 = 119
        ObjectIsInt32Array = 120
        ObjectIsInt64 = 121
        ObjectIsInt64Array = 122
        ObjectIsLinkedRef = 123
        ObjectIsLinkedStr = 124
        ObjectIsObject = 125
        ObjectIsSByte = 126
        ObjectIsSByteArray = 127
        ObjectIsSecureString = 128
        ObjectIsSerialized = 129
        ObjectIsSingle = 130
        ObjectIsSingleArray = 131
        ObjectIsString = 132
        ObjectIsStringArray = 133
        ObjectIsType = 134
        ObjectIsTypeArray = 135
        ObjectIsUInt16 = 136
        ObjectIsUInt16Array = 137
        ObjectIsUInt32 = 138
        ObjectIsUInt32Array = 139
        ObjectIsUInt64 = 140
        ObjectIsUInt64Array = 141
        ''' <summary>
        ''' The culture, URI and StringBuilder markers come after 141, outside their groups, so
        ''' adding them did not shift any number already stored.
        ''' </summary>
        ObjectIsCultureInfo = 142
        CultureInfoName = 143
        ObjectIsURI = 144
        FieldIsURI = 145
        ElementIsURI = 146
        ObjectIsStringBuilder = 147
        ObjectIsLinkedStrBldr = 148
        FieldIsStringBuilder = 149
        FieldIsLinkedStrBdr = 150
        ElementIsLinkedStrBldr = 151
        ElementIsStringBuilder = 152
    End Enum
#End Region
End Class

Imports System.IO
Imports System.Security
Imports System.Reflection

Partial Public Class FZ

#Region "Freezing Methods"
    ''' <summary>
    ''' Writes a Uri either in full or, when this same instance was already written in this pass, as
    ''' a back-reference to its oref position, and returns the bytes written. For example, a repeat
    ''' of the first registered Uri writes the marker, Int32 index 0 and ObjectEnd, which is 2 + 4 +
    ''' 2 = 8 bytes.
    ''' </summary>
    Private Shared Function FreezeURI(obj As Uri, oref As objRefs, bw As BinaryWriter) As Integer
        Dim pos = bw.BaseStream.Position
        Dim refidx As Integer = -1
        ' The lookup is by reference identity, so two distinct Uri objects with equal text are
        ' each written in full.
        refidx = GetRefIndex(obj, oref)
        ' Registering here keeps this Uri's oref index in step with the reader, which adds a Uri
        ' when it reads its text.
        If refidx = -1 Then oref.Add(obj)
        If refidx <> -1 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsLinkedRef), UInt16))
            bw.Write(refidx)
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        Else
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsURI), UInt16))
            ' BinaryWriter writes a length-prefixed string, which the thaw side reads back with
            ' ReadString.
            bw.Write(obj.ToString)
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        End If
    End Function

    ''' <summary>
    ''' Writes a boxed value type as a marker, payload and ObjectEnd frame, and returns the byte
    ''' count written since entry. Known primitives, DateTime and Guid get fixed payloads; any other
    ''' struct is written field by field under its type name. For example, an Int32 takes 2 + 4 + 2
    ''' = 8 bytes and a Boolean takes 2 + 1 + 2 = 5.
    ''' </summary>
    Private Shared Function FreezeValueType(obj As ValueType, oref As objRefs, sref As strRefs, bw As BinaryWriter, IgnoreUnsupportedTypes As Boolean) As Integer
        Dim ots As Type
        Dim fields As FieldInfo()
        Dim vstr, tstr As String
        Dim idx As Integer
        ' Position is a Long narrowed to Integer, so the conversion overflows for offsets beyond
        ' Integer.MaxValue.
        Dim pos As Integer = bw.BaseStream.Position
        'Primitive types
        If TypeOf obj Is Boolean Then
            ' Each marker is written as a 2-byte UInt16, and every primitive branch follows the
            ' same pattern: start marker, value, then ObjectEnd.
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsBoolean), UInt16))
            bw.Write(CBool(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is Char Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsChar), UInt16))
            ' BinaryWriter encodes a Char through its text encoding, so this payload is not a
            ' fixed width.
            bw.Write(CChar(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is [Byte] Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsByte), UInt16))
            bw.Write(CByte(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is Int16 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsInt16), UInt16))
            bw.Write(CShort(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is Int32 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsInt32), UInt16))
            bw.Write(CInt(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is Int64 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsInt64), UInt16))
            bw.Write(CLng(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is UInt16 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsUInt16), UInt16))
            bw.Write(CUShort(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is UInt32 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsUInt32), UInt16))
            bw.Write(CUInt(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is UInt64 Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsUInt64), UInt16))
            bw.Write(CULng(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is [Single] Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsSingle), UInt16))
            bw.Write(CSng(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is [Double] Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsDouble), UInt16))
            bw.Write(CDbl(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is [Decimal] Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsDecimal), UInt16))
            bw.Write(CDec(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is DateTime Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsDate), UInt16))
            ' Only Ticks is stored, as an Int64, and the reader rebuilds the value with New
            ' Date(ticks), so DateTimeKind is not carried.
            bw.Write(CDate(obj).Ticks)
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is [SByte] Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsSByte), UInt16))
            bw.Write(CSByte(obj))
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        ElseIf TypeOf obj Is System.Guid Then
            bw.Write(DirectCast(GetMarker(Markers.ObjectIsGuid), UInt16))
            ' Writes 16 raw bytes with no length prefix, and the reader takes exactly 16 bytes
            ' back.
            bw.Write(CType(obj, System.Guid).ToByteArray())
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            Return bw.BaseStream.Position - pos
        Else
            'Handle beginning marker
            ots = obj.GetType
            ' Takes the struct's own public and private fields; private fields declared on base
            ' types are picked up by the loop further down.
            fields = ots.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            bw.Write(DirectCast(GetMarker(Markers.ObjectStart), UInt16))
            vstr = ""
            ' mscorlib types are named by FullName alone, and others get ",AssemblyName" appended.
            ' For example, a struct Geo.Point in assembly Geo becomes "Geo.Point,Geo", which is
            ' the form GetTypeFromTypeString splits apart when thawing.
            If Not ots.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
                If _acceptedAssemblies IsNot Nothing Then
                    ' When an accepted-assembly list is set, a struct from an assembly outside it
                    ' (other than mscorlib) throws after ObjectStart has already been written.
                    If Not _acceptedAssemblies.Contains(ots.Assembly.GetName.Name) Then Throw New UnsupportedAssemblyException("The object type exists in an assembly for which the caller has not loaded.  Only types loaded in the caller's AppDomain are allowed because the 'AllowedAssemblies' option was used.", ots.Assembly)
                End If
                vstr = "," & ots.Assembly.GetName.Name
            End If
            tstr = ots.FullName & vstr
            ' Type names are shared through sref: the first occurrence writes the full string and
            ' adds it, and later ones write only its Int32 index. Writer and reader must therefore
            ' add names to sref in the same order.
            idx = GetStrIndex(tstr, sref)
            If idx = -1 Then
                bw.Write(DirectCast(GetMarker(Markers.ObjectTypeName), UInt16))
                bw.Write(tstr)
                sref.Add(tstr)
            Else
                bw.Write(DirectCast(GetMarker(Markers.ObjectTypeNameRef), UInt16))
                bw.Write(idx)
            End If
            ' This single zero byte sits where ThawArrayElementStart reads a constructor-type byte
            ' after the type name.
            bw.Write(System.Convert.ToByte(0))
            For Each fld As FieldInfo In fields
                FreezeField(obj, fld, ots, oref, sref, bw, IgnoreUnsupportedTypes)
            Next
            Dim bt = ots.BaseType
            'Serialize private members of a derived base type; stop at ValueType to exclude System.ValueType and System.Object
            While bt IsNot Nothing AndAlso bt IsNot GetType(Object) AndAlso bt IsNot GetType(ValueType)
                Dim pfields = bt.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                ' Only private fields are taken, because GetFields on the derived type already
                ' returns inherited non-private instance fields.
                Dim pf = (From mb In pfields Where mb.IsPrivate())
                ' A base with no private fields writes nothing, not even BaseTypeStart.
                If pf.Count <> 0 Then
                    bw.Write(DirectCast(GetMarker(Markers.BaseTypeStart), UInt16))
                    vstr = "," & bt.Assembly.GetName.Name
                    If bt.Assembly.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
                        vstr = ""
                    End If
                    tstr = bt.FullName & vstr
                    idx = GetStrIndex(tstr, sref)
                    If idx = -1 Then
                        bw.Write(DirectCast(GetMarker(Markers.ObjectTypeName), UInt16))
                        bw.Write(tstr)
                        sref.Add(tstr)
                    Else
                        bw.Write(DirectCast(GetMarker(Markers.ObjectTypeNameRef), UInt16))
                        bw.Write(idx)
                    End If
                    For Each fld As FieldInfo In pf
                        FreezeField(obj, fld, bt, oref, sref, bw, IgnoreUnsupportedTypes)
                    Next
                End If
                ' Moves one level up per pass until Object, ValueType or Nothing is reached.
                bt = bt.BaseType
            End While
            'Complete
            bw.Write(DirectCast(GetMarker(Markers.ObjectEnd), UInt16))
            ' The count runs from ObjectStart through ObjectEnd and includes all nested field
            ' output.
            Return bw.BaseStream.Position - pos
        End If
    End Function

    ''' <summary>
    ''' Restores a SecureString field. The stream holds the field name and a Base64 ciphertext
    ''' string; the ciphertext is decrypted with key data built from that field name, then copied
    ''' into a new SecureString one character at a time.
    ''' </summary>
    Private Shared Sub GetFieldSecureString(data As BinaryReader, ot As Type, ByRef obj As Object, oref As objRefs)
        Dim ss As New SecureString
        Dim vname As String = data.ReadString
        Dim mykey As New EncryptionHelper.Data(vname)
        Dim symmetric As New EncryptionHelper.Symmetric(EncryptionHelper.Symmetric.Provider.DES, True)
        Dim myfi = ot.GetField(vname, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim et As String = data.ReadString
        et = symmetric.Decrypt(New EncryptionHelper.Data(EncryptionHelper.Utils.FromBase64(et)), mykey).ToString
        For Each c As Char In et
            ss.AppendChar(c)
        Next
        ' For a struct, SetValue changes the boxed instance, and the box is assigned back through
        ' ByRef obj so the caller holds the updated value.
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, ss)
            obj = x
        Else
            myfi.SetValue(obj, ss)
        End If
        ' Registered after the field is set; later linked references to this SecureString resolve
        ' to this oref position.
        oref.Add(ss)
    End Sub

#End Region

#Region "Thawing Methods"
    ''' <summary>
    ''' Reads a field name, an Int32 count and that many bytes; for example, a count of 3 reads 3
    ''' bytes. ReadBytes returns fewer only if the stream ends first.
    ''' </summary>
    Private Shared Sub GetFieldByteArray(data As BinaryReader, ot As Type, ByRef obj As Object, oref As objRefs)
        Dim ftn As String = data.ReadString
        Dim myfi = ot.GetField(ftn, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim length As Integer = data.ReadInt32
        Dim ba = data.ReadBytes(length)
        ' Added to oref before assignment, so its index matches the order in which objects were
        ' recorded.
        oref.Add(ba)
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, ba)
            obj = x
        Else
            myfi.SetValue(obj, ba)
        End If
    End Sub

    ''' <summary>
    ''' Handles a field holding a nested object: after the name, an Int32 is consumed, and
    ''' ThawObject decodes what follows and registers whatever it creates.
    ''' </summary>
    Private Shared Sub GetFieldFrozenValue(data As BinaryReader, ot As Type, ByRef obj As Object, oref As objRefs, sref As strRefs)
        Dim ftn As String = data.ReadString
        Dim myfi = ot.GetField(ftn, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim length As Integer = data.ReadInt32
        Dim tmp As Object = ThawObject(data, oref, sref)
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, tmp)
            obj = x
        Else
            myfi.SetValue(obj, tmp)
        End If
    End Sub

    ''' <summary>
    ''' The Int32 read into length is an oref index, so the target must already be thawed. For
    ''' example, 2 resolves to the third registered object, and that same instance is shared rather
    ''' than copied.
    ''' </summary>
    Private Shared Sub GetFieldLinkedRef(data As BinaryReader, ot As Type, ByRef obj As Object, oref As objRefs)
        Dim ftn As String = data.ReadString
        Dim myfi = ot.GetField(ftn, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim length As Integer = data.ReadInt32
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, oref(length))
            obj = x
        Else
            myfi.SetValue(obj, oref(length))
        End If
    End Sub

    ''' <summary>
    ''' The Int32 here indexes sref. String.Copy gives the field its own string instance, and
    ''' nothing is added to oref.
    ''' </summary>
    Private Shared Sub GetFieldLinkedStr(data As BinaryReader, ot As Type, ByRef obj As Object, sref As strRefs)
        Dim ftn As String = data.ReadString
        Dim myfi = ot.GetField(ftn, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim length As Integer = data.ReadInt32
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, String.Copy(sref(length)))
            obj = x
        Else
            myfi.SetValue(obj, String.Copy(sref(length)))
        End If
    End Sub

    ''' <summary>
    ''' A literal string goes into both sref and oref, so later linked-string and linked-reference
    ''' entries can point back to it by position.
    ''' </summary>
    Private Shared Sub GetFieldString(data As BinaryReader, ot As Type, ByRef obj As Object, oref As objRefs, sref As strRefs)
        Dim tmp As String
        Dim ftn As String = data.ReadString
        Dim myfi = ot.GetField(ftn, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        tmp = data.ReadString
        sref.Add(tmp)
        oref.Add(tmp)
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, tmp)
            obj = x
        Else
            myfi.SetValue(obj, tmp)
        End If
    End Sub

    ''' <summary>
    ''' The second string names a BinaryReader method by suffix; for example, "Int32" invokes
    ''' ReadInt32 and "Double" invokes ReadDouble. The value is read before the field is looked up.
    ''' </summary>
    Private Shared Sub GetFieldValueTypeReadable(data As BinaryReader, ot As Type, ByRef obj As Object)
        Dim tmp As Object
        Dim ftn As String = data.ReadString
        Dim ft As String = data.ReadString
        tmp = data.GetType.GetMethod("Read" & ft).Invoke(data, Nothing)
        Dim myfi = ot.GetField(ftn, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If ot.IsValueType Then
            Dim x = CType(obj, ValueType)
            myfi.SetValue(x, tmp)
            obj = x
        Else
            myfi.SetValue(obj, tmp)
        End If
    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Reads the next 2 bytes as a UInt16 and casts them to Markers, without checking that the
    ''' value is a defined member.
    ''' </summary>
    Private Shared Function GetMarker(Data As BinaryReader) As Markers
        Dim marker = DirectCast(Data.ReadUInt16, Markers)
        Return marker
    End Function

    ''' <summary>
    ''' Returns its argument unchanged, so writers call it in the same shape as readers before
    ''' casting to UInt16.
    ''' </summary>
    Private Shared Function GetMarker(marker As Markers) As Markers
        Return marker
    End Function

    ''' <summary>
    ''' Scans linearly by reference identity (Is) and returns the first matching index, or -1 when
    ''' nothing matches or oRef is empty.
    ''' </summary>
    Private Shared Function GetRefIndex(o As Object, oRef As objRefs) As Integer
        Dim idx As Integer = -1
        For idx = 0 To oRef.Count - 1
            If oRef(idx) Is o Then Return idx
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Scans linearly by string value, so any equal string matches, and returns the first index or
    ''' -1.
    ''' </summary>
    Private Shared Function GetStrIndex(o As String, sref As strRefs) As Integer
        Dim idx As Integer = -1
        For idx = 0 To sref.Count - 1
            If sref(idx) = o Then Return idx
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Resolves a type name within a named assembly. It enforces the accepted-assembly list, then
    ''' tries the cache, mscorlib, the loaded assemblies, and finally loads the assembly by name.
    ''' </summary>
    Private Shared Function GetTypeFromLoadedAssemblies(tname As String, aname As String) As Type
        Dim x As Type, y As System.Reflection.Assembly
        Dim q As IEnumerable(Of System.Reflection.Assembly)
        ' mscorlib is always allowed. The exception carries the loaded assembly with that name, or
        ' Nothing if none is loaded.
        If _acceptedAssemblies IsNot Nothing AndAlso Not aname.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) AndAlso Not _acceptedAssemblies.Contains(aname) Then
            Throw New UnsupportedAssemblyException("The object type exists in an assembly for which the caller has not loaded.  Only types loaded in the caller's AppDomain are allowed because the 'AllowedAssemblies' option was used.", AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(candidate) candidate.GetName.Name.Equals(aname, StringComparison.OrdinalIgnoreCase)))
        End If
        ' The cache is keyed by type name alone, so a name resolved once is reused for any
        ' assembly name, including a cached Nothing.
        If _prevLoadedTypes.ContainsKey(tname) Then Return _prevLoadedTypes(tname)
        'Handle mscorlib first (and faster)
        If aname.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) Then
            ' The assembly that defines String serves as mscorlib; if the name is not found there,
            ' the search continues below.
            x = System.Reflection.Assembly.GetAssembly(GetType(String)).GetType(tname)
            If x IsNot Nothing Then Return x
        End If
        q = From asm In AppDomain.CurrentDomain.GetAssemblies Where asm.GetName.Name.Equals(aname, StringComparison.OrdinalIgnoreCase)
        'If q.Count between 1 - infinity, we found the type already loaded (or gacced) and we just need to know which one
        If q.Count = 1 Then
            x = q(0).GetType(tname)
            If x Is Nothing Then
                For Each asm In AppDomain.CurrentDomain.GetAssemblies
                    If _acceptedAssemblies IsNot Nothing AndAlso Not asm.GetName.Name.Equals("mscorlib", StringComparison.OrdinalIgnoreCase) AndAlso Not _acceptedAssemblies.Contains(asm.GetName.Name) Then Continue For
                    x = asm.GetType(tname)
                    If x IsNot Nothing Then Exit For
                Next
            End If
        ElseIf q.Count > 1 Then
            y = q.FirstOrDefault(Function(candidate) Not String.IsNullOrEmpty(candidate.Location))
            If y IsNot Nothing Then
                x = y.GetType(tname)
            Else
                x = q(0).GetType(tname)
            End If
        Else 'We need to load the assembly into our AppDomain
            ' No assembly with this name is loaded yet; Load throws if it cannot be found, and the
            ' type is then resolved by its assembly-qualified name.
            AppDomain.CurrentDomain.Load(aname)
            x = System.Type.GetType(tname & "," & aname)
        End If
        _prevLoadedTypes(tname) = x
        Return x
    End Function

    ''' <summary>
    ''' Splits a frozen type string into type and assembly; for example, "Geo.Point,Geo" gives type
    ''' "Geo.Point" and assembly "Geo". A string with no trailing assembly part, such as
    ''' "System.TimeSpan", defaults to mscorlib.
    ''' </summary>
    Private Shared Function GetTypeFromTypeString(type As String) As Type
        Dim asm As String = "mscorlib"
        Dim tname = type
        Dim x = System.Text.RegularExpressions.Regex.Match(type, ",\s*[^\\/:*?""<>|](?:.(?!\]))+$", System.Text.RegularExpressions.RegexOptions.Compiled)
        If x.Success Then
            ' Strips the leading comma and the surrounding spaces from the match.
            asm = x.Value.Trim(","c, " "c).Trim(" "c)
            tname = type.Substring(0, x.Index)
        End If
        Return GetTypeFromLoadedAssemblies(tname, asm)
    End Function

#End Region

End Class

' Describes how objects of type T are indexed and stored: which fields and properties are indexed,
' compared without case, unique, or grouped into multi-member unique constraints, plus per-type
' and per-member value converters, a row-ID member, sort settings, column renames and a
' serializer. The parameterless constructor reads Indexed attributes first, and every other
' constructor chains to it before adding members by name, so attribute and name settings add
' together in the shared HashSets. ColumnAlteration turns short strings into add, remove or rename
' steps. ObjectSerializer gives subclasses a per-thread MemoryStream and connects the typed
' ToBytes/FromBytes to the untyped IObjectSerializer.
Imports System.Reflection

Public MustInherit Class ObjectDescriptor(Of T)

    Sub New()

        For Each fld As FieldInfo In GetType(T).GetFields(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            ' Only the first IndexedAttribute on a member counts, and passing False means
            ' attributes inherited from an overridden base member are not read.
            Dim indexSpec As IndexedAttribute = fld.GetCustomAttributes(False).OfType(Of IndexedAttribute).FirstOrDefault
            If indexSpec IsNot Nothing Then
                _indexedMembers.Add(fld)
                If indexSpec.IgnoreCase Then _ignoreCaseMembers.Add(fld)
                If indexSpec.Unique Then _uniqueMembers.Add(fld)
                ' A member converter takes precedence over a type converter on the same attribute.
                ' The created instance must implement IMemberValueConverter for this assignment to
                ' succeed.
                If indexSpec.MemberConverterType IsNot Nothing Then
                    MemberConverters(fld.Name) = Activator.CreateInstance(indexSpec.MemberConverterType)
                ElseIf indexSpec.TypeConverterType IsNot Nothing Then
                    ' Type converters are keyed by the member's type, so one applies to every
                    ' member of that type, and a later member of the same type replaces it.
                    TypeConverters(fld.FieldType) = Activator.CreateInstance(indexSpec.TypeConverterType)
                End If
            End If
        Next

        For Each prp As PropertyInfo In GetType(T).GetProperties(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            Dim indexSpec As IndexedAttribute = prp.GetCustomAttributes(False).OfType(Of IndexedAttribute).FirstOrDefault
            If indexSpec IsNot Nothing Then
                _indexedMembers.Add(prp)
                If indexSpec.IgnoreCase Then _ignoreCaseMembers.Add(prp)
                If indexSpec.Unique Then _uniqueMembers.Add(prp)
                If indexSpec.MemberConverterType IsNot Nothing Then
                    MemberConverters(prp.Name) = Activator.CreateInstance(indexSpec.MemberConverterType)
                ElseIf indexSpec.TypeConverterType IsNot Nothing Then
                    TypeConverters(prp.PropertyType) = Activator.CreateInstance(indexSpec.TypeConverterType)
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Every name passed here is also marked as ignore-case.
    ''' </summary>
    Sub New(ParamArray IndexedMembers As String())
        Me.New(IndexedMembers, True)
    End Sub

    Sub New(IndexedMembers As String(), AllMembersAreIgnoreCase As Boolean)
        Me.New(IndexedMembers, If(AllMembersAreIgnoreCase, IndexedMembers, Nothing), Nothing, Nothing)
    End Sub

    Sub New(IndexedMembers As String(), IgnoreCaseMembers As String())
        Me.New(IndexedMembers, IgnoreCaseMembers, Nothing, Nothing)
    End Sub

    Sub New(IndexedMembers As String(), IgnoreCaseMembers As String(), Serializer As ObjectSerializer(Of T))
        Me.New(IndexedMembers, IgnoreCaseMembers, Serializer, Nothing)
    End Sub

    Sub New(IndexedMembers As String(), IgnoreCaseMembers As String(), Serializer As ObjectSerializer(Of T), TypeConverters As IObjectTypeConverter())
        ' The attribute scan runs first; the names below only add to it because the HashSets drop
        ' duplicates. Converters passed in replace attribute-created converters that have the same
        ' ObjectType key.
        Me.New
        SetIndexedMembers(IndexedMembers)
        SetIgnoreCaseMembers(IgnoreCaseMembers)
        Me.Serializer = Serializer
        If TypeConverters IsNot Nothing Then

            For Each cnvtr As IObjectTypeConverter In TypeConverters
                Me.TypeConverters(cnvtr.ObjectType) = cnvtr
            Next
        End If
    End Sub

    ''' <summary>
    ''' Names match members without regard to case, and names that match nothing are ignored.
    ''' Properties must be readable to be indexed; fields have no such check. The
    ''' IgnoreCaseAttribute is read here as well.
    ''' </summary>
    Public Sub SetIndexedMembers(ParamArray MemberNames As String())

        If MemberNames Is Nothing OrElse
         MemberNames.Length = 0 Then Return

        For Each prp As Reflection.PropertyInfo In GetType(T).GetProperties(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)

            If MemberNames.Any(Function(__) __.Equals(prp.Name, StringComparison.OrdinalIgnoreCase)) Then
                If prp.CanRead Then
                    _indexedMembers.Add(prp)
                    If prp.GetCustomAttributes(GetType(IgnoreCaseAttribute), False).Length <> 0 Then
                        _ignoreCaseMembers.Add(prp)
                    End If
                End If
            End If

        Next
        For Each fld As Reflection.FieldInfo In GetType(T).GetFields(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If MemberNames.Any(Function(__) __.Equals(fld.Name, StringComparison.OrdinalIgnoreCase)) Then
                _indexedMembers.Add(fld)
                If fld.GetCustomAttributes(GetType(IgnoreCaseAttribute), False).Length <> 0 Then
                    _ignoreCaseMembers.Add(fld)
                End If
            End If
        Next


    End Sub
    Public Sub SetIgnoreCaseMembers(ParamArray MemberNames As String())
        If MemberNames Is Nothing OrElse
         MemberNames.Length = 0 Then Return
        ' Indexing comes first so that the lookups below can find the members. For example, with
        ' "Name" as String and "Age" as Integer, both are indexed but only Name becomes
        ' ignore-case. String is not a primitive type, so it is never skipped.
        SetIndexedMembers(MemberNames)
        For Each memName As String In MemberNames
            Dim currentMember As MemberInfo = _indexedMembers.FirstOrDefault(Function(__) __.Name.Equals(memName, StringComparison.OrdinalIgnoreCase))
            If currentMember IsNot Nothing Then
                If currentMember.MemberType = MemberTypes.Property Then
                    If DirectCast(currentMember, PropertyInfo).PropertyType.IsPrimitive Then Continue For
                ElseIf currentMember.MemberType = MemberTypes.Field Then
                    If DirectCast(currentMember, FieldInfo).FieldType.IsPrimitive Then Continue For
                End If
                _ignoreCaseMembers.Add(_indexedMembers.First(Function(__) __.Name.Equals(memName, StringComparison.OrdinalIgnoreCase)))
            End If
        Next
    End Sub

    Public Sub SetUniqueMembers(ParamArray MemberNames As String())
        If MemberNames Is Nothing OrElse
         MemberNames.Length = 0 Then Return
        ' Each unique member is indexed first, so every entry in _uniqueMembers is also in
        ' _indexedMembers.
        SetIndexedMembers(MemberNames)
        For Each memName As String In MemberNames
            If _indexedMembers.Any(Function(__) __.Name.Equals(memName, StringComparison.OrdinalIgnoreCase)) Then
                _uniqueMembers.Add(_indexedMembers.First(Function(__) __.Name.Equals(memName, StringComparison.OrdinalIgnoreCase)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' This method does not index anything itself, so it must run after the members are indexed.
    ''' Names not yet indexed are dropped without notice, and if none match, an empty set is still
    ''' added. Members must not be Nothing, or the loop throws.
    ''' </summary>
    Public Sub SetMultiMemberUniqueConstraint(ParamArray Members As String())
        Dim currentSet As New HashSet(Of MemberInfo)
        For Each memName As String In Members
            If _indexedMembers.Any(Function(__) __.Name.Equals(memName, StringComparison.OrdinalIgnoreCase)) Then
                currentSet.Add(_indexedMembers.First(Function(__) __.Name.Equals(memName, StringComparison.OrdinalIgnoreCase)))
            End If
        Next
        _multiPropUnique.Add(currentSet)
    End Sub


    Public Overridable ReadOnly Property StoreObjIDAsText As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' These Friend sets are read by other code in the assembly; HashSet keeps each MemberInfo once
    ''' whichever setup path adds it.
    ''' </summary>
    Friend _indexedMembers As New HashSet(Of MemberInfo)
    Friend _ignoreCaseMembers As New HashSet(Of MemberInfo)
    Private _uniqueMembers As New HashSet(Of MemberInfo)
    Friend _multiPropUnique As New List(Of HashSet(Of MemberInfo))
    Friend _rowIDMember As MemberInfo

    Public Property RowIDMemberName As String
        Get
            Return _rowIDMember?.Name
        End Get
        Set(value As String)
            ' Clearing first means a blank name, an unknown name, or a name that resolves to a
            ' method or event leaves no row-ID member. The lookup ignores case, so setting "rowid"
            ' for a property RowId makes the getter return "RowId".
            _rowIDMember = Nothing
            If Not String.IsNullOrWhiteSpace(value) Then
                Dim ObjType = GetType(T)
                Dim objMem As MemberInfo = ObjType.GetMember(value, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).FirstOrDefault
                If objMem IsNot Nothing AndAlso ((objMem.MemberType = MemberTypes.Field) OrElse (objMem.MemberType = MemberTypes.Property)) Then
                    _rowIDMember = objMem
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because of the widening operator on ColumnAlteration, a plain string such as "Old New" can
    ''' be added to this list.
    ''' </summary>
    Public ReadOnly Property ColumnAlterations As New List(Of ColumnAlteration)

    Public Property Serializer As ObjectSerializer(Of T)

    Private Property TypeConverters As New Dictionary(Of Type, IObjectTypeConverter)
    ''' <summary>
    ''' Member converters are found by member name without regard to case, which matches how members
    ''' are matched elsewhere in this class.
    ''' </summary>
    Private Property MemberConverters As New Dictionary(Of String, IMemberValueConverter)(StringComparer.OrdinalIgnoreCase)

    Public Overridable ReadOnly Property DefaultSortColumn As String
        Get
            Return _DefaultSortColumn
        End Get
    End Property

    Public Property CurrentSortColumn As String
    Public Property CurrentSortColumnSort As Data.SqlClient.SortOrder

    Public Overridable ReadOnly Property DefaultSortColumnDirection As Data.SqlClient.SortOrder
        Get
            ' With no default sort column and row IDs in use, sorting falls back to descending; in
            ' every other case it is ascending.
            If String.IsNullOrEmpty(DefaultSortColumn) AndAlso UseRowID Then Return Data.SqlClient.SortOrder.Descending
            Return Data.SqlClient.SortOrder.Ascending
        End Get
    End Property
    ''' <summary>
    ''' Each call returns a new array copy, so changes to the array do not reach the sets.
    ''' </summary>
    Public ReadOnly Property IndexedMembers As MemberInfo()
        Get
            Return _indexedMembers.ToArray
        End Get
    End Property
    Public ReadOnly Property IgnoreCaseMembers As MemberInfo()
        Get
            Return _ignoreCaseMembers.ToArray
        End Get
    End Property
    Public ReadOnly Property UniqueIndexMembers As MemberInfo()
        Get
            Return _uniqueMembers.ToArray
        End Get
    End Property
    Public Overridable ReadOnly Property UseRowID As Boolean
        Get
            Return _UseRowID
        End Get
    End Property

    ''' <summary>
    ''' Does nothing by default; derived descriptors override it to react when an object is given
    ''' its Guid.
    ''' </summary>
    Public Overridable Sub OnSetObjectID(objID As Guid, obj As T)

    End Sub


    Public Function TypeConverterExists(type As Type) As Boolean
        If TypeConverters.ContainsKey(type) Then Return True
        ' An exact key match is checked first. After that, any registered base type or interface
        ' matches, for example a converter for Stream also matches MemoryStream. When several keys
        ' match, which one is chosen depends on dictionary enumeration order.
        Return TypeConverters.Any(Function(__) __.Key.IsAssignableFrom(type))
    End Function

    Public Sub AddTypeConverter(converter As IObjectTypeConverter)
        TypeConverters(converter.ObjectType) = converter
    End Sub

    Public Sub RemoveTypeConverter(type As Type)
        If TypeConverters.ContainsKey(type) Then TypeConverters.Remove(type)
    End Sub

    Public Function GetTypeConverter(type As Type) As IObjectTypeConverter
        If TypeConverters.ContainsKey(type) Then Return TypeConverters(type)
        ' Returns Nothing when no key matches, because the default KeyValuePair has a Nothing
        ' Value.
        Return TypeConverters.FirstOrDefault(Function(__) __.Key.IsAssignableFrom(type)).Value
    End Function

    ''' <summary>
    ''' The lookup uses FromType only. The stored converter must be an ObjectTypeConverter(Of
    ''' FromType, ToType) for the conversion of the returned value to succeed.
    ''' </summary>
    Public Function GetTypeConverter(Of FromType, ToType)() As ObjectTypeConverter(Of FromType, ToType)
        If TypeConverters.ContainsKey(GetType(FromType)) Then Return TypeConverters(GetType(FromType))
        Return TypeConverters.FirstOrDefault(Function(__) __.Key.IsAssignableFrom(GetType(FromType))).Value
    End Function

    Public Function MemberConverterExists(memberName As String) As Boolean
        If MemberConverters.ContainsKey(memberName) Then Return True
        Return False
    End Function

    Public Sub AddMemberConverter(converter As IMemberValueConverter)
        MemberConverters(converter.MemberName) = converter
    End Sub

    ''' <summary>
    ''' Despite its name, this String overload removes a member converter; the Type overload above
    ''' removes type converters.
    ''' </summary>
    Public Sub RemoveTypeConverter(memberName As String)
        If MemberConverters.ContainsKey(memberName) Then MemberConverters.Remove(memberName)
    End Sub

    Public Function GetMemberConverter(memberName As String) As IMemberValueConverter
        If MemberConverters.ContainsKey(memberName) Then Return MemberConverters(memberName)
        Return Nothing
    End Function

    Private _DefaultSortColumn As String
    Private _UseRowID As Boolean

End Class

Public Class ColumnAlteration
    Public Property OldName As String
    Public Property NewName As String

    Public Sub New()
    End Sub
    Public Sub New(oldName As String, newName As String)
        Me.OldName = oldName
        Me.NewName = newName
    End Sub

    ''' <summary>
    ''' Both names empty gives Remove, because NewName is checked first. For example, ("Col", "")
    ''' gives Remove, ("", "Col") gives Add, and ("A", "B") gives Rename.
    ''' </summary>
    Public ReadOnly Property Operation As AlterationType
        Get
            If String.IsNullOrEmpty(NewName) Then Return AlterationType.Remove
            If String.IsNullOrEmpty(OldName) Then Return AlterationType.Add
            If Not String.IsNullOrEmpty(OldName) AndAlso Not String.IsNullOrEmpty(NewName) Then Return AlterationType.Rename
        End Get
    End Property

    Public Shared Widening Operator CType(var As String) As ColumnAlteration
        Dim currentAlteration As New ColumnAlteration
        ' Splits on runs of non-word characters. "Old -> New" yields ["Old", "New"], which is a
        ' rename. "Old" alone yields a removal. A leading separator, as in ", New", yields ["",
        ' "New"], which is an add. Parts after the second are ignored.
        Dim currentParts = Text.RegularExpressions.Regex.Split(var, "\W+")
        If currentParts.Length > 1 Then
            currentAlteration.OldName = currentParts(0).Trim
            currentAlteration.NewName = currentParts(1).Trim
            Return currentAlteration
        ElseIf currentParts.Length = 1 Then
            currentAlteration.OldName = currentParts(0).Trim
            currentAlteration.NewName = ""
            Return currentAlteration
        End If

        Return Nothing
    End Operator

End Class
Public MustInherit Class ObjectSerializer(Of T)
    Implements IObjectSerializer

    ''' <summary>
    ''' ThreadStatic gives each thread its own stream per closed type T, shared by all serializers
    ''' of that T on the thread. It starts as Nothing on every thread, so subclasses must call
    ''' InitStream before using it.
    ''' </summary>
    <ThreadStatic> Protected Shared serialStream As IO.MemoryStream
    Protected Shared ReadOnly streamLocker As New Object


    Public MustOverride Function ToBytes(obj As T) As Byte()
    Public MustOverride Function FromBytes(bytes As Byte()) As T

    Protected Sub InitStream(bytes() As Byte)
        If serialStream Is Nothing Then serialStream = New IO.MemoryStream
        ' The length is reset before writing so that bytes from an earlier, longer payload do not
        ' remain. The position is then rewound so that reading starts at the first byte.
        serialStream.SetLength(0)
        serialStream.Write(bytes, 0, bytes.Length)
        serialStream.Position = 0
    End Sub

    Protected Sub InitStream()
        If serialStream Is Nothing Then serialStream = New IO.MemoryStream
        serialStream.SetLength(0)
        serialStream.Position = 0
    End Sub

    Private Function IObjectSerializer_ToBytes(obj As Object) As Byte() Implements IObjectSerializer.ToBytes
        ' CType throws when obj is not a T, so the untyped interface accepts only objects of the
        ' descriptor's type.
        Return ToBytes(CType(obj, T))
    End Function

    Private Function IObjectSerializer_FromBytes(bytes() As Byte) As Object Implements IObjectSerializer.FromBytes
        Return FromBytes(bytes)
    End Function

End Class

' These structures mirror the native MAPI restriction, property-tag array, property tag and
' result-code layouts, and convert between native pointers and managed values. Casting an IntPtr
' to SRestriction reads the type code and marshals the matching union member. Child restrictions
' stay as pointers and are read again each time a Restriction or Restrictions property is
' accessed, so a tree is walked on demand. EnumRes replays such a tree into RestrictionBuilder
' Begin/End calls, and the narrowing cast to IntPtr builds new native memory through that builder.
' PropTag splits a 32-bit tag into a 16-bit ID and a 16-bit type, and resolves names through
' static tables filled from the Tags enum.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Unmanaged

Namespace Structs

    ''' <summary>
    ''' One field exists per restriction kind, but the IntPtr cast fills only the field that matches
    ''' Type; every other field keeps its default value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SRestriction
        Public Type As Enums.RestrictionTypes
        Public CompareProps As SComparePropsRestriction
        Public [And] As SAndOrRestriction
        Public [Or] As SAndOrRestriction
        Public [Not] As SNotRestriction
        Public Content As SContentRestriction
        Public [Property] As SPropertyRestriction
        Public BitMask As SBitmaskRestriction
        Public Size As SSizeRestriction
        Public Exists As SExistRestriction
        Public SubRestriction As SSubRestriction
        Public Comment As SCommentRestriction
        Public Count As SCountRestriction
        Public Annotation As SCommentRestriction '(Annotation is same structure as a comment.)
        ''' <summary>
        ''' A zero pointer yields a default value with Type 0 and an empty And member, which the
        ''' RestrictionBuilder cast treats as no restriction.
        ''' </summary>
        Shared Widening Operator CType(value As IntPtr) As SRestriction
            Dim res As New SRestriction()
            If value = 0 Then Return res
            res.Type = CType(CType(Marshal.ReadInt32(value), UInt32), Enums.RestrictionTypes)
            ' Type is a 32-bit value, but the union after it holds pointers and is
            ' pointer-aligned, so it starts 8 bytes in on 64-bit processes and 4 bytes in on
            ' 32-bit ones.
            If IntPtr.Size = 8 Then
                value += 8
            Else
                value += 4
            End If
            ' A type code with no case here leaves every member at its default, with only Type
            ' set.
            Select Case res.Type
                Case Enums.RestrictionTypes.RES_AND
                    res.And = CType(Marshal.PtrToStructure(value, GetType(SAndOrRestriction)), SAndOrRestriction)
                Case Enums.RestrictionTypes.RES_OR
                    res.Or = CType(Marshal.PtrToStructure(value, GetType(SAndOrRestriction)), SAndOrRestriction)
                Case Enums.RestrictionTypes.RES_ANNOTATION
                    res.Annotation = CType(Marshal.PtrToStructure(value, GetType(SCommentRestriction)), SCommentRestriction)
                Case Enums.RestrictionTypes.RES_BITMASK
                    res.BitMask = CType(Marshal.PtrToStructure(value, GetType(SBitmaskRestriction)), SBitmaskRestriction)
                Case Enums.RestrictionTypes.RES_COMMENT
                    res.Comment = CType(Marshal.PtrToStructure(value, GetType(SCommentRestriction)), SCommentRestriction)
                Case Enums.RestrictionTypes.RES_COMPAREPROPS
                    res.CompareProps = CType(Marshal.PtrToStructure(value, GetType(SComparePropsRestriction)), SComparePropsRestriction)
                Case Enums.RestrictionTypes.RES_CONTENT
                    res.Content = CType(Marshal.PtrToStructure(value, GetType(SContentRestriction)), SContentRestriction)
                Case Enums.RestrictionTypes.RES_COUNT
                    res.Count = CType(Marshal.PtrToStructure(value, GetType(SCountRestriction)), SCountRestriction)
                Case Enums.RestrictionTypes.RES_EXIST
                    res.Exists = CType(Marshal.PtrToStructure(value, GetType(SExistRestriction)), SExistRestriction)
                Case Enums.RestrictionTypes.RES_NOT
                    res.Not = CType(Marshal.PtrToStructure(value, GetType(SNotRestriction)), SNotRestriction)
                Case Enums.RestrictionTypes.RES_PROPERTY
                    res.Property = CType(Marshal.PtrToStructure(value, GetType(SPropertyRestriction)), SPropertyRestriction)
                Case Enums.RestrictionTypes.RES_SIZE
                    res.Size = CType(Marshal.PtrToStructure(value, GetType(SSizeRestriction)), SSizeRestriction)
                Case Enums.RestrictionTypes.RES_SUBRESTRICTION
                    res.SubRestriction = CType(Marshal.PtrToStructure(value, GetType(SSubRestriction)), SSubRestriction)
            End Select
            Return res
        End Operator
        ''' <summary>
        ''' A default value (Type 0, And.Count 0) returns Nothing, and so does a real AND with no
        ''' children, since both look the same here.
        ''' </summary>
        Shared Widening Operator CType(value As SRestriction) As Wrappers.Restrictions.RestrictionBuilder
            If value.Type = 0 AndAlso value.And.Count = 0 Then Return Nothing
            Dim rb As New Wrappers.Restrictions.RestrictionBuilder
            EnumRes(value, rb)
            Return rb
        End Operator

        ''' <summary>
        ''' The result is not the pointer the value was read from: a new native restriction is built
        ''' from the managed tree, or IntPtr.Zero is returned when there is nothing to build.
        ''' </summary>
        Shared Narrowing Operator CType(var As SRestriction) As IntPtr
            Dim rb As Wrappers.Restrictions.RestrictionBuilder = var
            If rb Is Nothing Then Return IntPtr.Zero
            Return rb.ToMapiRestriction(Nothing)
        End Operator
        ''' <summary>
        ''' Walks the tree depth first, comparing the raw type codes in the Case lines with
        ''' res.Type. Each compound kind calls Begin, recurses into its children, then calls the
        ''' matching End, so the builder calls stay paired. Type codes without a case add nothing to
        ''' the builder.
        ''' </summary>
        Private Shared Sub EnumRes(res As SRestriction, rb As Wrappers.Restrictions.RestrictionBuilder)
            Select Case res.Type
                Case 0
                    rb.BeginAnd()
                    For Each andres In res.And.Restrictions
                        EnumRes(andres, rb)
                    Next
                    rb.EndAnd()
                Case 10
                    ' Each native property value is converted to a PropValue through the list's
                    ' element type before it is passed to BeginComment.
                    Dim props As New List(Of Wrappers.PropValue)
                    For Each prop In res.Comment.Props
                        props.Add(prop)
                    Next
                    rb.BeginComment(props.ToArray)
                    EnumRes(res.Comment.Restriction, rb)
                    rb.EndComment()
                Case 2
                    rb.BeginNot()
                    EnumRes(res.Not.Restriction, rb)
                    rb.EndNot()
                Case 1
                    rb.BeginOr()
                    For Each orres In res.Or.Restrictions
                        EnumRes(orres, rb)
                    Next
                    rb.EndOr()
                Case 9
                    ' Only the attachment and recipient sub-object types are mapped; any other
                    ' SubObjectType adds nothing.
                    If res.SubRestriction.SubObjectType = Flags.SubObjectTypes.PR_MESSAGE_ATTACHMENTS Then
                        rb.BeginAttachmentRestriction()
                        EnumRes(res.SubRestriction.Restriction, rb)
                        rb.EndAttachmentRestriction()
                    ElseIf res.SubRestriction.SubObjectType = Flags.SubObjectTypes.PR_MESSAGE_RECIPIENTS Then
                        rb.BeginRecipientRestriction()
                        EnumRes(res.SubRestriction.Restriction, rb)
                        rb.EndRecipientRestriction()
                    End If
                Case 6 ' bitmask
                    ' Only the EQZ and NEZ operators are handled; any other operator value adds
                    ' nothing.
                    If res.BitMask.Operator = Enums.BitmaskOperators.BMR_EQZ Then
                        rb.AddBitmaskEqualZeroCompare(res.BitMask.PropTag, res.BitMask.Mask)
                    ElseIf res.BitMask.Operator = Enums.BitmaskOperators.BMR_NEZ Then
                        rb.AddBitmaskNotZeroCompare(res.BitMask.PropTag, res.BitMask.Mask)
                    End If
                Case 5 ' prop compare prop
                    rb.AddPropCompare(res.CompareProps.PropTag1, res.CompareProps.PropTag2, res.CompareProps.Operator)
                Case 3
                    ' The native value is read through its pointer into a PropValue, and its
                    ' indexer with False supplies the value passed to the builder.
                    Dim pv As Wrappers.PropValue = res.Content.Value.Value
                    rb.AddStringCompare(res.Content.Prop, pv(False), res.Content.FuzzyLevel)
                Case 8
                    rb.AddPropExistsCompare(res.Exists.PropTag)
                Case 4
                    Dim pv As Wrappers.PropValue = res.Property.PropValue.Value
                    rb.AddValueCompare(res.Property.PropTag, pv(False), res.Property.Operator)
            End Select
        End Sub

        ''' <summary>
        ''' This is the native size of one SRestriction and the stride used to step through
        ''' restriction arrays. For example, on 64-bit, element 2 starts at base + 2 * 32 = base +
        ''' 64 bytes.
        ''' </summary>
        Private Shared _sizeOf As Integer = If(IntPtr.Size = 4, 16, 32)
        Public Shared ReadOnly Property SizeOf As Integer
            Get
                Return _sizeOf
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The field order, a count followed by a pointer, must match the native count restriction for
    ''' PtrToStructure to read it correctly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SCountRestriction
        ' SResCount. ulCount, lpRes
        Public Count As Integer
        Private _restrictions As IntPtr
        Public Property Restrictions As SRestriction()
            Get
                ' A Count of 0 gives an empty array (0 To -1), and the pointer is not read.
                Dim res(0 To Count - 1) As SRestriction
                For i As Integer = 0 To Count - 1
                    res(i) = CType(_restrictions + (i * SRestriction.SizeOf), SRestriction)
                Next
                Return res
            End Get
            Set(value As SRestriction())
            End Set
        End Property
    End Structure
    ''' <summary>
    ''' Fields are declared in native order: the property count, then the restriction pointer, then
    ''' the pointer to Count property values.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SCommentRestriction
        'SResComment
        Public Count As Integer
        Private _restriction As IntPtr
        Private _props As IntPtr

        ''' <summary>
        ''' Steps through the native property array at SPropValue.SizeOf per element; each element
        ''' is converted from its address by SPropValue's own conversion.
        ''' </summary>
        Public ReadOnly Property Props As SPropValue()
            Get
                Dim propValues(0 To Count - 1) As SPropValue
                For i = 0 To Count - 1
                    propValues(i) = _props + (i * SPropValue.SizeOf)
                Next
                Return propValues
            End Get
        End Property

        Public ReadOnly Property Restriction As SRestriction
            Get
                ' Reads the child restriction again on each access; a zero pointer gives the
                ' default value.
                Return CType(_restriction, SRestriction)
            End Get
        End Property
    End Structure
    ''' <summary>
    ''' SubObjectType chooses in EnumRes whether the child becomes an attachment or a recipient
    ''' restriction.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SSubRestriction 'SResSub
        Public SubObjectType As Flags.SubObjectTypes
        Private _restriction As IntPtr
        Public ReadOnly Property Restriction As SRestriction
            Get
                Return CType(_restriction, SRestriction)
            End Get
        End Property
    End Structure
    ''' <summary>
    ''' Shared by both AND and OR: Count children laid out one after another in native memory,
    ''' starting at the pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SAndOrRestriction
        Public Count As Integer
        Private _restrictions As IntPtr
        Public Property Restrictions As SRestriction()
            Get
                Dim res(0 To Count - 1) As SRestriction
                For i As Integer = 0 To Count - 1
                    ' Each child starts SRestriction.SizeOf bytes after the previous one. For
                    ' example, on 32-bit, child 3 starts at base + 48.
                    res(i) = CType(_restrictions + (i * SRestriction.SizeOf), SRestriction)
                Next
                Return res
            End Get
            Set(value As SRestriction())
                'no need to handle this
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' The unused integer sits before the pointer so that the pointer falls at the offset the
    ''' native layout uses.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SNotRestriction
        Private reserved As Integer
        Private _restriction As IntPtr

        Public Property Restriction As SRestriction
            Get
                Return CType(_restriction, SRestriction)
            End Get
            Set(value As SRestriction)
                'no need to handle this
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Wraps a pointer to a native block that holds a 32-bit count followed by that many 32-bit
    ''' tags. TagIDs reads the raw bytes into Tags values, and Tags reads each entry through
    ''' PtrToStructure into a PropTag.
    ''' </summary>
    Public Structure LPSPropTagArray
        Public ReadOnly Property TagIDs As Tags()
            Get
                ' A zero pointer gives Nothing, not an empty array, so callers must check before
                ' enumerating.
                If _ptr = IntPtr.Zero Then Return Nothing
                Dim count As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(_ptr)
                Dim ptrs As New List(Of Tags)
                Dim buffer(0 To 3) As Byte
                For i As Integer = 0 To count - 1
                    ' Entries are stepped by the marshaled size of PropTag, starting 4 bytes past
                    ' the count. BitConverter reads the 4 bytes in machine byte order.
                    Marshal.Copy(_ptr + 4 + (Marshal.SizeOf(GetType(PropTag)) * i), buffer, 0, 4)
                    ptrs.Add(CType(System.BitConverter.ToUInt32(buffer, 0), Tags))
                Next
                Return ptrs.ToArray
            End Get
        End Property


        Public ReadOnly Property Tags As PropTag()
            Get
                If _ptr = IntPtr.Zero Then Return Nothing
                Dim count As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(_ptr)
                Dim ptrs As New List(Of PropTag)
                For i As Integer = 0 To count - 1
                    ptrs.Add(CType(Marshal.PtrToStructure(_ptr + 4 + (Marshal.SizeOf(GetType(PropTag)) * i), GetType(PropTag)), PropTag))
                Next
                Return ptrs.ToArray
            End Get
        End Property

        Private _ptr As IntPtr
        ''' <summary>
        ''' Allocates 4 + 4 * n bytes through MapiAllocateBuffer: the count at offset 0, then each
        ''' tag. For example, 3 tags take 16 bytes, with the tags at offsets 4, 8 and 12. Nothing or
        ''' an empty array gives the default value, whose pointer is zero.
        ''' </summary>
        Public Shared Widening Operator CType(tags As Tags()) As LPSPropTagArray
            If tags Is Nothing OrElse tags.Count = 0 Then Return Nothing
            Dim res As New LPSPropTagArray()
            MapiAllocateBuffer(tags.Count * 4 + 4, res._ptr)
            Dim prop As SPropTagArray = tags
            System.Runtime.InteropServices.Marshal.WriteInt32(res._ptr, tags.Count)
            For i As Integer = 0 To tags.Count - 1
                Marshal.Copy(System.BitConverter.GetBytes(CType(tags(i), UInt32)), 0, res._ptr + 4 + (i * 4), 4)
            Next
            Return res
        End Operator
        ''' <summary>
        ''' Hands back the wrapped pointer itself; no copy is made, so the caller still holds the
        ''' MAPI-allocated memory.
        ''' </summary>
        Public Shared Narrowing Operator CType(tagArray As LPSPropTagArray) As IntPtr
            Return tagArray._ptr
        End Operator

        ''' <summary>
        ''' Wraps an existing native pointer without reading or copying it; the getters read it
        ''' later.
        ''' </summary>
        Public Shared Widening Operator CType(value As IntPtr) As LPSPropTagArray
            Return New LPSPropTagArray With {._ptr = value}
        End Operator

        ''' <summary>
        ''' Left at its default, so its pointer is IntPtr.Zero and both getters return Nothing.
        ''' </summary>
        Public Shared ReadOnly Null As LPSPropTagArray
    End Structure

    ''' <summary>
    ''' A managed-side tag list whose array is marshaled as a pointer to its elements, with Count
    ''' kept separately.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SPropTagArray
        'only widening from array of proptags
        '2d arrays not supported
        Public Count As Integer
        <MarshalAs(UnmanagedType.LPArray)>
        Private PropTags() As PropTag
        ReadOnly Property Tags As PropTag()
            Get
                ' Pins the array so its address stays fixed while entries are read as 4-byte
                ' integers at offset i * 4; the pin is released before returning.
                Dim src As GCHandle = GCHandle.Alloc(PropTags, GCHandleType.Pinned)
                Dim ptrs As New List(Of PropTag)
                For i As Integer = 0 To Count - 1
                    ptrs.Add(CType(CType(Marshal.ReadInt32(src.AddrOfPinnedObject, i * 4), UInt32), PropTag))
                Next
                src.Free()
                Return ptrs.ToArray
            End Get
        End Property
        ''' <summary>
        ''' True only when no array has been assigned; a zero-length array counts as not empty.
        ''' </summary>
        ReadOnly Property IsEmpty As Boolean
            Get
                Return PropTags Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Accepts any Array. Each entry goes through CUInt and then the UInt32-to-PropTag
        ''' conversion, and Count comes from Value.Length.
        ''' </summary>
        Public Shared Widening Operator CType(Value As Array) As SPropTagArray
            Dim l As New List(Of PropTag)
            For Each entry In Value
                l.Add(CType(CUInt(entry), PropTag))
            Next
            Dim ptr As New SPropTagArray
            ptr.Count = Value.Length
            ptr.PropTags = l.ToArray
            Return ptr
        End Operator
    End Structure

    ''' <summary>
    ''' A property tag kept as two halves: ID holds the high 16 bits and Type the low 16. Equality,
    ''' hashing and comparisons all work on the recombined 32-bit value.
    ''' </summary>
    Public Structure PropTag
        Implements IEqualityComparer(Of PropTag)

        ''' <summary>
        ''' Name-to-tag lookup, case-insensitive. It holds every enum name and also, for PR_ names,
        ''' a short key with the prefix and underscores removed.
        ''' </summary>
        Private Shared _tagsDictionary As New Dictionary(Of String, Tags)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Gives each tag value the single name that ToString returns.
        ''' </summary>
        Private Shared _propIDs As New Dictionary(Of Tags, String)
        ''' <summary>
        ''' Lists every name for tag values that more than one enum name maps to.
        ''' </summary>
        Private Shared _sharedIDs As New Dictionary(Of Tags, HashSet(Of String))
        ''' <summary>
        ''' Groups names by the 16-bit ID alone, whatever their type.
        ''' </summary>
        Private Shared _alternateIDs As New Dictionary(Of UInt16, HashSet(Of String))

        ''' <summary>
        ''' Runs once before first use. Each enum name loses any trailing "_A" and is registered
        ''' under its full name and a short form; for example, PR_MESSAGE_CLASS is also stored as
        ''' MESSAGECLASS. A later name with the same key overwrites an earlier one.
        ''' </summary>
        Shared Sub New()
            'Enumerate Tags enum to build lookup tables
            Dim tagNames = System.Enum.GetNames(GetType(Tags)).Cast(Of String)()
            Try
                For Each curName As String In tagNames
                    Dim val As Tags = CUInt(System.Enum.Parse(GetType(Tags), curName))

                    If curName.EndsWith("_A") Then
                        curName = curName.Substring(0, curName.Length - 2)
                    End If
                    _tagsDictionary(curName) = val
                    If curName.StartsWith("PR_") Then
                        _tagsDictionary(curName.Substring(3).Replace("_", "")) = val
                    End If
                    ' When a value is seen again, the first name seeds its shared set. The
                    ' preferred name stays if it starts with "PR_", otherwise the newer name
                    ' replaces it. Continue For also skips the _alternateIDs step for that name.
                    If _propIDs.ContainsKey(val) Then
                        If Not _sharedIDs.ContainsKey(val) Then
                            _sharedIDs(val) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            _sharedIDs(val).Add(_propIDs(val))
                        End If
                        _sharedIDs(val).Add(curName)
                        If _propIDs(val).StartsWith("PR_") Then
                            Continue For
                        Else
                            _propIDs(val) = curName
                        End If
                    Else
                        _propIDs(val) = curName
                    End If

                    ' The tag is converted to a PropTag only to get its high 16-bit ID as the
                    ' grouping key.
                    Dim cv = CType(val, PropTag)
                    If Not _alternateIDs.ContainsKey(cv.ID) Then _alternateIDs(cv.ID) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    _alternateIDs(cv.ID).Add(curName)
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Sub SetMultiValueInstanceFlag()
            ' Sets both the 0x1000 and 0x2000 bits of the type; for example, type 0x001F becomes
            ' 0x301F.
            Me.Type = Me.Type Or &H3000
        End Sub

        Public Sub ChangeType(newType As Mapi.NET.Enums.PROP_TYPE)
            Me.Type = newType
        End Sub

        Public ReadOnly Property Prop As Tags
            Get
                ' Recombines the halves: ID 0x0037 and Type 0x001F give 0x0037001F.
                Return CType((CType(ID, UInt32) << 16) Or CType(Type, UInt32), Tags)
            End Get
        End Property

        Public ReadOnly Property CoreType As Enums.PROP_TYPE
            Get
                ' Clears the top four bits of the type; the second mask is already covered by the
                ' first. For example, 0x301F gives 0x001F.
                Return (Me.Type And (Not &HF000US) And (Not &H1000US))
            End Get
        End Property
        Public ReadOnly Property IsMultiValued As Boolean
            Get
                ' Non-zero only when bit 0x1000 is set. For example, 0x301F: 0x3000 And 0x1000 =
                ' 0x1000, which converts to True.
                Return (Me.Type And &HF000) And &H1000
            End Get
        End Property
        Public Overrides Function ToString() As String
            ' An unknown tag prints as uppercase hex without padding, for example "0x8001001F".
            If Not _propIDs.ContainsKey(Me.Prop) Then
                Return "0x" & CUInt(Me.Prop).ToString("X")
            Else
                Return _propIDs(Me.Prop)
            End If
        End Function
        Public ReadOnly Property AlternateNames() As IEnumerable(Of String)
            Get
                ' A tag with only one name returns a one-element array holding ToString's result.
                If Not _sharedIDs.ContainsKey(Me.Prop) Then Return New String() {Me.ToString}
                Return _sharedIDs(Me.Prop)
            End Get
        End Property

        Public Overloads Function ToString(format As String) As String
            ' "all", "first", "last" and "index:N" choose among a tag's shared names; first and
            ' last follow the HashSet's enumeration order. Any other format returns the Tags
            ' enum's own ToString.
            If format.Equals("all", StringComparison.OrdinalIgnoreCase) Then
                If _sharedIDs.ContainsKey(Me.Prop) Then
                    Return String.Join(", ", _sharedIDs(Me.Prop).ToArray)
                Else
                    Return Me.ToString
                End If
            ElseIf format.Equals("first", StringComparison.OrdinalIgnoreCase) Then
                If _sharedIDs.ContainsKey(Me.Prop) Then
                    Return _sharedIDs(Me.Prop).First
                Else
                    Return Me.ToString
                End If
            ElseIf format.Equals("last", StringComparison.OrdinalIgnoreCase) Then
                If _sharedIDs.ContainsKey(Me.Prop) Then
                    Return _sharedIDs(Me.Prop).Last
                Else
                    Return Me.ToString
                End If
            ElseIf format.StartsWith("index:", StringComparison.OrdinalIgnoreCase) Then
                ' Integer.Parse throws if the text after the colon is not a number. An index at or
                ' past the number of names falls back to ToString.
                Dim index As Integer = Integer.Parse(format.Substring(format.IndexOf(":") + 1))
                If _sharedIDs.ContainsKey(Me.Prop) Then
                    If _sharedIDs(Me.Prop).Count > index Then
                        Return _sharedIDs(Me.Prop).ElementAtOrDefault(index)
                    End If
                End If
                Return Me.ToString
            Else
                Return Me.Prop.ToString
            End If
        End Function
        ''' <summary>
        ''' Text starting with "0x" or "&amp;H" is parsed as hex, so "&amp;H0037001F" gives ID 0x37
        ''' and type 0x1F. Other text loses a trailing "_A" and is looked up case-insensitively. An
        ''' unknown name returns the default tag, for which IsEmpty is True.
        ''' </summary>
        Public Shared Function FromPropName(prop As String) As PropTag
            Dim retval As PropTag
            If prop.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse prop.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then
                retval = CType(UInt32.Parse(prop.Substring(2), Globalization.NumberStyles.HexNumber), PropTag)
            Else
                If prop.EndsWith("_A") Then prop = prop.Substring(0, prop.Length - 2)
                If _tagsDictionary.ContainsKey(prop) Then
                    retval = CType(_tagsDictionary(prop), PropTag)
                End If
            End If

            Return retval
        End Function

        ''' <summary>
        ''' Matches every lookup key, short forms included, against a VB Like pattern with both
        ''' sides lowercased. A tag stored under several keys is added once per match, so
        ''' "*subject*" can return the same tag for both PR_SUBJECT and SUBJECT.
        ''' </summary>
        Public Shared Function SearchForTags(propToSearch As String) As PropTag()
            Dim res As New List(Of PropTag)
            If propToSearch.EndsWith("_A") Then
                propToSearch = propToSearch.Substring(0, propToSearch.Length - 2)
            End If
            For Each tag In _tagsDictionary.Keys.Where(Function(tagName) tagName.ToLower Like propToSearch.ToLower)
                res.Add(CType(_tagsDictionary(tag), PropTag))
            Next
            Return res.ToArray
        End Function

        ''' <summary>
        ''' Both fields share offset 0, so writing one reinterprets the same 32 bits as the other.
        ''' For example, U = 0x8001001F reads back as I = -2147418081.
        ''' </summary>
        <System.Runtime.InteropServices.StructLayout(LayoutKind.Explicit)>
        Public Structure IntToUInt
            <System.Runtime.InteropServices.FieldOffset(0)>
            Dim I As Integer

            <System.Runtime.InteropServices.FieldOffset(0)>
            Dim U As UInteger

            Sub New(I As Integer)
                Me.I = I
            End Sub

            Sub New(U As UInteger)
                Me.U = U
            End Sub

        End Structure
        ''' <summary>
        ''' Uses the overlay instead of a checked conversion, so tags with the high bit set become
        ''' negative integers instead of overflowing.
        ''' </summary>
        Public Shared Narrowing Operator CType(var As PropTag) As Integer
            Dim val As New IntToUInt
            val.U = var.Prop
            Return val.I
        End Operator
        Public Shared Widening Operator CType(tag As UInt32) As PropTag
            Dim pt As New PropTag()
            ' Splits the tag: 0x0037001F gives ID 0x0037 and Type 0x001F.
            pt.ID = CType((tag And &HFFFF0000) >> 16, UInt16)
            pt.Type = CType(tag And &HFFFF, Enums.PROP_TYPE)
            Return pt
        End Operator
        Public Shared Widening Operator CType(tag As Tags) As PropTag
            Dim pt As New PropTag()
            pt.ID = CType((CType(tag, UInt32) And &HFFFF0000UI) >> 16, UInt16)
            pt.Type = CType((CType(tag, UInt32) And &HFFFFUI), Enums.PROP_TYPE)
            Return pt
        End Operator
        ''' <summary>
        ''' The comparison operators against a UInt32 compare the recombined 32-bit tag value.
        ''' </summary>
        Public Shared Operator <(v As PropTag, i As UInt32) As Boolean
            Return CType(v, UInt32) < i
        End Operator
        Public Shared Operator >(v As PropTag, i As UInt32) As Boolean
            Return CType(v, UInt32) > i
        End Operator
        Public Shared Operator And(v As PropTag, i As UInt32) As UInt32
            Return CType(v, UInt32) And i
        End Operator
        Public Shared Operator <=(v As PropTag, i As UInt32) As Boolean
            Return CType(v, UInt32) <= i
        End Operator
        Public Shared Operator >=(v As PropTag, i As UInt32) As Boolean
            Return CType(v, UInt32) >= i
        End Operator
        Public Shared Operator =(v As PropTag, i As UInt32) As Boolean
            Return CType(v, UInt32) = i
        End Operator
        Public Shared Operator <>(v As PropTag, i As UInt32) As Boolean
            Return CType(v, UInt32) <> i
        End Operator
        Public Shared Narrowing Operator CType(tag As PropTag) As UInt32
            Return CUInt(tag.Prop)
        End Operator
        Public Shared Narrowing Operator CType(tag As PropTag) As Tags
            Return tag.Prop
        End Operator
        ''' <summary>
        ''' Lets a name or hex string be used wherever a PropTag is expected; an unknown name
        ''' quietly becomes the empty tag.
        ''' </summary>
        Public Shared Widening Operator CType(tagName As String) As PropTag
            Return FromPropName(tagName)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is PropTag Then
                ' Any object that is not a PropTag, including Nothing, is unequal.
                Return Me.Prop = CType(obj, PropTag).Prop
            Else
                Return False
            End If
        End Function

        Public Shared Operator =(a As PropTag, b As PropTag) As Boolean
            Return a.Prop = b.Prop
        End Operator

        Public Shared Operator <>(a As PropTag, b As PropTag) As Boolean
            Return a.Prop <> b.Prop
        End Operator

        ''' <summary>
        ''' Lets a PropTag value itself serve as an equality comparer for PropTag collections.
        ''' </summary>
        Public Overloads Function Equals(x As Structs.PropTag, y As Structs.PropTag) As Boolean Implements IEqualityComparer(Of Structs.PropTag).Equals
            Return x = y
        End Function
        Public Overloads Overrides Function GetHashCode() As Integer
            ' Pins a boxed copy of the tag and reads its bits as Int32, so equal tags hash
            ' equally. For example, 0x8001001F hashes to -2147418081.
            Dim handle As GCHandle = GCHandle.Alloc(CType(Me.Prop, UInt32), GCHandleType.Pinned)
            Dim i = Marshal.ReadInt32(handle.AddrOfPinnedObject)
            handle.Free()
            Return i
        End Function

        Private Function GetHashCode1(obj As PropTag) As Integer Implements IEqualityComparer(Of PropTag).GetHashCode
            Return GetHashCode()
        End Function

        Public Function IsEmpty() As Boolean
            ' Only the ID is checked; a tag with ID 0 counts as empty whatever its type.
            Return ID = 0
        End Function


        ''' <summary>
        ''' PtrToStructure fills fields in this order, Type before ID, when LPSPropTagArray.Tags
        ''' reads native entries.
        ''' </summary>
        Dim Type As Enums.PROP_TYPE
        Dim ID As UInt16
    End Structure

    ''' <summary>
    ''' Wraps an unsigned 32-bit result code; zero means success.
    ''' </summary>
    Public Structure HResult
        Dim _result As UInt32
        ReadOnly Property Success As Boolean
            Get
                Return _result = 0
            End Get
        End Property
        ReadOnly Property ErrorsReturned As Boolean
            Get
                ' Compares exactly against one fixed code; any other value, zero included, gives
                ' False.
                Return _result = &H40380
            End Get
        End Property
        ReadOnly Property PartialCompletion As Boolean
            Get
                ' Also an exact match against one code, so flags combined with it are not
                ' recognised.
                Return _result = &H40680
            End Get
        End Property

        ReadOnly Property MapiError As Enums.Mapi_Error
            Get
                ' The bits are reinterpreted unchanged; a code with no matching Mapi_Error member
                ' comes back as its plain number.
                Return CUInt([Enum].ToObject(GetType(Enums.Mapi_Error), BitConverter.ToUInt32(BitConverter.GetBytes(_result), 0)))
            End Get
        End Property

        ReadOnly Property MapiErrorString As String
            Get
                ' Gives the enum name (or the number when there is no name) followed by the padded
                ' hex code, for example "... [0x00040380]".
                Return [Enum].ToObject(GetType(Enums.Mapi_Error), BitConverter.ToUInt32(BitConverter.GetBytes(_result), 0)).ToString & " [0x" & _result.ToString("X8") & "]"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return MapiErrorString
        End Function

        ''' <summary>
        ''' Builds the exception from the code and the extra text. On failure, when a delegate is
        ''' given, it asks that delegate for the last error. If that call succeeds and returns an
        ''' error, the exception's private _message field is overwritten through reflection to
        ''' include the error and component text. Any failure during the overwrite is ignored, and
        ''' the first message stays.
        ''' </summary>
        ReadOnly Property Exception(Optional GetLastErrorDelegate As Delegates.D_GETLASTERROR = Nothing, Optional ExtraMessageText As String = "") As MapiException
            Get
                Dim m As New MapiException(Me.MapiErrorString & ": " & ExtraMessageText, Me._result)
                Dim lastError As Wrappers.MapiError = Nothing
                If Me._result <> 0 AndAlso GetLastErrorDelegate IsNot Nothing Then
                    If GetLastErrorDelegate(Me, 0, lastError).Success AndAlso lastError IsNot Nothing Then
                        Try
                            Dim additionalMessage As String = lastError.ErrorText & $"; Component = {lastError.ComponentText} | " & ExtraMessageText
                            Dim info As System.Reflection.FieldInfo = GetType(System.Exception).GetField("_message", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.NonPublic)
                            info.SetValue(m, Me.MapiErrorString & ": " & additionalMessage)
                        Catch ex As System.Exception

                        End Try
                    End If
                End If

                Return m
            End Get
        End Property


        Public Shared Widening Operator CType(i As Integer) As HResult
            ' The bits are reinterpreted rather than converted, so negative integers keep their
            ' pattern; for example, -1 becomes 0xFFFFFFFF.
            Return New HResult With {._result = BitConverter.ToUInt32(BitConverter.GetBytes(i), 0)}
        End Operator

        Public Shared Widening Operator CType(i As UInt32) As HResult
            Return New HResult With {._result = i}
        End Operator

        Public Shared Narrowing Operator CType(h As HResult) As UInt32
            Return h._result
        End Operator
    End Structure
End Namespace

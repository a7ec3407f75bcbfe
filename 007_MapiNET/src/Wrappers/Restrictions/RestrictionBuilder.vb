' Collects MAPI restriction clauses into a Tree of RestrictionTypes, then marshals that tree into
' the unmanaged SRestriction layout. Callers open groups with a Begin call, add leaf comparisons,
' and close each group with the matching End call. _currentNode tracks the innermost open group:
' each leaf goes under it, or at the root when no group is open. ToMapiRestriction writes the root
' node into a buffer it allocates and passes each child list to WriteRestriction, which recurses
' through the tree filling arrays of SRestriction.SizeOf-byte slots. ToString and IterateNodes
' walk the same tree from its first node.
Imports System.Text
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports System.Runtime.InteropServices

Namespace Wrappers.Restrictions
''' <summary>
''' Builds an LPSRestriction structure by adding Restrictions
''' </summary>
Public Class RestrictionBuilder
    ''' <summary>
    ''' Returns a restriction builder that is marked as empty.
    ''' </summary>
    Public Shared ReadOnly Property Empty As RestrictionBuilder
        Get
            ' The object initializer runs New() first, so this builder also gets an empty tree and
            ' no open group; it differs from a fresh builder only in the _isEmpty flag.
            Return New RestrictionBuilder With {._isEmpty = True}
        End Get
    End Property

    ''' <summary>
    ''' _res holds every node added so far. _currentNode is the innermost group opened by a Begin
    ''' call and not yet closed; while it is Nothing, leaf adds create root nodes. _isEmpty is set
    ''' to True only by the Empty property.
    ''' </summary>
    Private _res As Tree(Of RestrictionTypes) : Private _currentNode As TreeNode(Of RestrictionTypes) : Private _isEmpty As Boolean

    Public Sub New()
        ' Starts with an empty tree and no open group, so the first Begin call or leaf add creates
        ' the root node.
        _res = New Tree(Of RestrictionTypes)(Nothing) : _isEmpty = False
    End Sub

    ''' <summary>
    ''' Reports only the flag set by Empty and never inspects the tree. A builder obtained from
    ''' Empty that later receives nodes therefore still reports True, and a fresh builder reports
    ''' False even though its tree is empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _isEmpty
        End Get
    End Property

    Public Function Clone() As RestrictionBuilder
        ' Copies the tree through Tree.Clone but does not copy _currentNode or _isEmpty. The clone
        ' starts with no open group and IsEmpty False whatever this builder's state, so callers
        ' should close every Begin/End pair before cloning if the copy will be extended.
        Dim nres As New RestrictionBuilder() : nres._res = Me._res.Clone() : Return nres
    End Function

    ''' <summary>
    ''' This is the only restriction that accepts a Non-Scoped PropTag.  It is used to determine if a
    ''' property is present on objects in the restriction table.
    ''' </summary>
    Public Sub AddPropExistsCompare(ByVal Prop As Tags)
        ' With no open group, the existence test becomes a root node. Otherwise the open group's
        ' type decides whether it may take another child.
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                ' Leaf comparisons may sit at the root or under any group type. ATTACHMENT covers
                ' both attachment and recipient sub-restrictions, since both use that node type.
                ' Adding a leaf does not change _currentNode, so the enclosing group stays open
                ' for more siblings. NOT, ATTACHMENT and COMMENT take one child, as in BeginAnd.
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("EXISTS restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            ' The tag is stored under key prop. Both marshalling methods read that key back and
            ' copy its first 4 bytes into the tag field, with zeros on either side.
            Dim compare = _currentNode.AddNode(RestrictionTypes.EXIST) : compare.Properties("prop") = Prop
        Else
            Dim compare = _res.AddRootNode(RestrictionTypes.EXIST) : compare.Properties("prop") = Prop
        End If
    End Sub

    ''' <summary>
    ''' Placed by the same rules as AddPropExistsCompare. The node records zero=True, so marshalling
    ''' writes 0 in the relation field, the equal-to-zero test, followed by Prop and then Bitmask.
    ''' </summary>
    Public Sub AddBitmaskEqualZeroCompare(ByVal Prop As Tags, ByVal Bitmask As Integer)
        Dim compare As TreeNode(Of Enums.RestrictionTypes) = Nothing
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("BITMASK restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            compare = _currentNode.AddNode(RestrictionTypes.BITMASK)
        Else
            compare = _res.AddRootNode(RestrictionTypes.BITMASK)
        End If
        With compare
            ' The keys zero, bitmask and prop are read back by the BITMASK cases of
            ' ToMapiRestriction and WriteRestriction, so any key renamed here must be renamed
            ' there as well.
            .Properties("zero") = True : .Properties("bitmask") = Bitmask : .Properties("prop") = Prop
        End With
    End Sub

    ''' <summary>
    ''' Identical to AddBitmaskEqualZeroCompare except that zero=False, which both marshalling
    ''' methods write as 1 in the relation field instead of 0.
    ''' </summary>
    Public Sub AddBitmaskNotZeroCompare(ByVal Prop As Tags, ByVal Bitmask As Integer)
        Dim compare As TreeNode(Of Enums.RestrictionTypes) = Nothing
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("BITMASK restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            compare = _currentNode.AddNode(RestrictionTypes.BITMASK)
        Else
            compare = _res.AddRootNode(RestrictionTypes.BITMASK)
        End If
        With compare
            .Properties("zero") = False : .Properties("bitmask") = Bitmask : .Properties("prop") = Prop
        End With
    End Sub

    ''' <summary>
    ''' Records the tag, the Size value and the relational operator on a SIZE node. It is placed by
    ''' the same parent-type rules and single-child check as every other leaf add.
    ''' </summary>
    Public Sub AddSizeCompare(ByVal Prop As Tags, ByVal Size As Integer, ByVal [Operator] As Enums.Operators)
        Dim compare As TreeNode(Of Enums.RestrictionTypes) = Nothing
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("Size Compare restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            compare = _currentNode.AddNode(RestrictionTypes.SIZE)
        Else
            compare = _res.AddRootNode(RestrictionTypes.SIZE)
        End If
        With compare
            .Properties("prop") = Prop : .Properties("size") = Size : .Properties("operator") = [Operator]
        End With
    End Sub

    ''' <summary>
    ''' Compares two properties of the same object with Operator. Both tags are kept on the node,
    ''' under prop1 and prop2, so that marshalling can write them into adjacent 4-byte fields after
    ''' the operator.
    ''' </summary>
    Public Sub AddPropCompare(ByVal Prop1 As Tags, ByVal Prop2 As Tags, ByVal [Operator] As Enums.Operators)
        Dim compare As TreeNode(Of Enums.RestrictionTypes) = Nothing
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("Prop Compare restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            compare = _currentNode.AddNode(RestrictionTypes.PROPCOMPARE)
        Else
            compare = _res.AddRootNode(RestrictionTypes.PROPCOMPARE)
        End If
        With compare
            .Properties("prop1") = Prop1 : .Properties("prop2") = Prop2 : .Properties("operator") = [Operator]
        End With
    End Sub

    ''' <summary>
    ''' Value is stored as a plain Object with no conversion here. It is turned into an unmanaged
    ''' property value only at marshalling time, when PropValue.Factory builds it from the stored
    ''' tag and this value.
    ''' </summary>
    Public Sub AddValueCompare(ByVal Prop As Tags, ByVal Value As Object, ByVal [Operator] As Enums.Operators)
        Dim compare As TreeNode(Of Enums.RestrictionTypes) = Nothing
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("Value Compare restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            compare = _currentNode.AddNode(RestrictionTypes.VALUECOMPARE)
        Else
            compare = _res.AddRootNode(RestrictionTypes.VALUECOMPARE)
        End If
        ' The value and operator keys are shared with AddStringCompare. The marshalling cases for
        ' both node types therefore read the same key names.
        With compare
            .Properties("prop") = Prop : .Properties("value") = Value : .Properties("operator") = [Operator]
        End With
    End Sub

    Public Sub AddDateCompare(ByVal Prop As Tags, ByVal Value As Date, ByVal [Operator] As Enums.Operators)
        ' DateTime.MinValue lies before the FILETIME epoch and cannot be expressed as a FILETIME.
        ' It is replaced by the epoch itself, Date.FromFileTimeUtc(0), which is the earliest
        ' instant a FILETIME holds. Any other date passes through unchanged as an ordinary value
        ' comparison.
        If Value = System.DateTime.MinValue Then
            Value = Date.FromFileTimeUtc(0)
        End If
        AddValueCompare(Prop, Value, [Operator])
    End Sub

    ''' <summary>
    ''' Builds a CONTENTCOMPARE node. The FuzzyLevels argument is stored under the same operator key
    ''' used by value comparisons, and marshalling writes it as the 32-bit field right after the
    ''' type slot.
    ''' </summary>
    Public Sub AddStringCompare(ByVal Prop As Tags, ByVal CompareValue As Object, ByVal [Operator] As Enums.FuzzyLevels)
        Dim compare As TreeNode(Of Enums.RestrictionTypes) = Nothing
        If _currentNode IsNot Nothing Then
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                Case RestrictionTypes.NOTOP, RestrictionTypes.ATTACHMENT, RestrictionTypes.COMMENT : CheckSingleChildFree()
                Case Else : Throw New NotSupportedException("String Compare restrictions can only be added as a root item or as a child of an AND, OR, NOT, ATTACH, RECIP, or COMMENT restriction")
            End Select
            compare = _currentNode.AddNode(RestrictionTypes.CONTENTCOMPARE)
        Else
            compare = _res.AddRootNode(RestrictionTypes.CONTENTCOMPARE)
        End If
        With compare
            ' CompareValue may be any object. Nothing checks it against the tag's type here; the
            ' pairing is only resolved when PropValue.Factory runs during marshalling.
            .Properties("prop") = Prop : .Properties("value") = CompareValue : .Properties("operator") = [Operator]
        End With
    End Sub

    ''' <summary>
    ''' A NOT, COMMENT or sub-restriction holds one child, so a leaf is refused once it has one.
    ''' </summary>
    Private Sub CheckSingleChildFree()
        ' The message names the type of the first existing child in upper case. For example, it
        ' says EXIST when the open NOT already wraps an existence test.
        If _currentNode.Count > 0 Then Throw New NotSupportedException("NOT, COMMENT and SubRestriction restrictions only accept a single element.  The current one already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
    End Sub

    ''' <summary>
    ''' On an empty tree the AND becomes the root; otherwise it nests under the open group. Either
    ''' way it becomes _currentNode, so later adds land inside it until EndAnd. The Else branch
    ''' reads _currentNode, so once the tree has nodes, a group must still be open before another
    ''' can be nested.
    ''' </summary>
    Public Sub BeginAnd()
        If _res.Count = 0 Then
            _currentNode = _res.AddRootNode(RestrictionTypes.ANDOP)
        Else
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP : _currentNode = _currentNode.AddNode(RestrictionTypes.ANDOP)
                ' A sub-restriction wraps one child, so a group is accepted under it only while it
                ' is still empty.
                Case RestrictionTypes.ATTACHMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("Attachment and Recipient SubRestrictions only accepts a single element.  The current SubRestriction already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ANDOP)
                Case RestrictionTypes.COMMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("COMMENT restrictions only accepts a single element.  The current COMMENT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ANDOP)
                ' NOT takes one operand. To negate several clauses, open an AND or OR under the
                ' NOT first and add the clauses there.
                Case RestrictionTypes.NOTOP : If _currentNode.Count > 0 Then Throw New NotSupportedException("NOT restrictions only accept a single element.  Use and AND or OR operator to combine multiple restrictions under a NOT operator.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ANDOP)
                Case Else
                    Throw New NotSupportedException("AND restrictions can only be added as a root item or as a child of an AND, OR, or Comment restriction")
            End Select
        End If
    End Sub

    Public Sub EndAnd()
        ' Precondition: the innermost open group must be an AND. Moving to Parent reopens the
        ' enclosing group for further siblings, and closing the root moves to the root's Parent.
        If _currentNode.Value <> RestrictionTypes.ANDOP Then Throw New NotSupportedException("The current restriction type is '" & _currentNode.Value.ToString.ToUpper & "'.  This method is only used to close an open AND operation.")
        _currentNode = _currentNode.Parent
    End Sub

    ''' <summary>
    ''' Mirrors BeginAnd but creates an OR node, with the same root handling, nesting targets and
    ''' single-child checks for sub-restriction, COMMENT and NOT parents.
    ''' </summary>
    Public Sub BeginOr()
        If _res.Count = 0 Then
            _currentNode = _res.AddRootNode(RestrictionTypes.OROP)
        Else
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP : _currentNode = _currentNode.AddNode(RestrictionTypes.OROP)
                Case RestrictionTypes.ATTACHMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("Attachment and Recipient SubRestrictions only accepts a single element.  The current SubRestriction already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.OROP)
                Case RestrictionTypes.COMMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("COMMENT restrictions only accepts a single element.  The current COMMENT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.OROP)
                Case RestrictionTypes.NOTOP : If _currentNode.Count > 0 Then Throw New NotSupportedException("NOT restrictions only accept a single element.  Use and AND or OR operator to combine multiple restrictions under a NOT operator.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.OROP)
                Case Else
                    Throw New NotSupportedException("OR restrictions can only be added as a root item or as a child of an AND, OR, or Comment restriction")
            End Select
        End If
    End Sub

    Public Sub EndOr()
        ' Precondition: the innermost open group must be an OR. Afterwards, adds go to the group
        ' that enclosed it.
        If _currentNode.Value <> RestrictionTypes.OROP Then Throw New NotSupportedException("The current restriction type is '" & _currentNode.Value.ToString.ToUpper & "'.  This method is only used to close an open OR operation.")
        _currentNode = _currentNode.Parent
    End Sub

    ''' <summary>
    ''' Works like BeginAnd, except that a NOT may not directly wrap another NOT.
    ''' </summary>
    Public Sub BeginNot()
        If _res.Count = 0 Then
            _currentNode = _res.AddRootNode(RestrictionTypes.NOTOP)
        Else
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP : _currentNode = _currentNode.AddNode(RestrictionTypes.NOTOP)
                Case RestrictionTypes.ATTACHMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("Attachment and Recipient SubRestrictions only accepts a single element.  The current SubRestriction already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.NOTOP)
                Case RestrictionTypes.COMMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("COMMENT restrictions only accepts a single element.  The current COMMENT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.NOTOP)
                ' Double negation is refused outright, even when the open NOT is still empty.
                Case RestrictionTypes.NOTOP : Throw New NotSupportedException("Adding a NOT operator to an existing NOT operator is not supported.")
                Case Else
                    Throw New NotSupportedException("NOT restrictions can only be added as a root item or as a child of an AND, OR, or Comment restriction")
            End Select
        End If
    End Sub

    Public Sub EndNot()
        ' Precondition: the innermost open group must be a NOT. After it closes, its single child
        ' is fixed and the enclosing group receives later adds.
        If _currentNode.Value <> RestrictionTypes.NOTOP Then Throw New NotSupportedException("The current restriction type is '" & _currentNode.Value.ToString.ToUpper & "'.  This method is only used to close an open NOT operation.")
        _currentNode = _currentNode.Parent
    End Sub

    ''' <summary>
    ''' Opens an ATTACHMENT node tagged with subtype attach; marshalling turns that subtype into the
    ''' property tag written in the node's second field. The new node becomes _currentNode. A
    ''' sub-restriction cannot sit directly inside another one, and COMMENT or NOT parents must
    ''' still be empty.
    ''' </summary>
    Public Sub BeginAttachmentRestriction()
        If _res.Count = 0 Then
            _currentNode = _res.AddRootNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "attach"
        Else
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP : _currentNode = _currentNode.AddNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "attach"
                Case RestrictionTypes.ATTACHMENT : Throw New NotSupportedException("A SubRestriction already exists at this level.")
                Case RestrictionTypes.COMMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("COMMENT restrictions only accepts a single element.  The current COMMENT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "attach"
                Case RestrictionTypes.NOTOP : If _currentNode.Count > 0 Then Throw New NotSupportedException("NOT restrictions only accepts a single element.  The current NOT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "attach"
                Case Else
                    Throw New NotSupportedException("NOT restrictions can only be added as a root item or as a child of an AND, OR, or Comment restriction")
            End Select
        End If
    End Sub

    Public Sub EndAttachmentRestriction()
        ' Checks only the node type, which attachment and recipient sub-restrictions share. It
        ' therefore closes whichever of the two is innermost.
        If _currentNode.Value <> RestrictionTypes.ATTACHMENT Then Throw New NotSupportedException("The current restriction type is '" & _currentNode.Value.ToString.ToUpper & "'.  This method is only used to close an open SubRestriction operation.")
        _currentNode = _currentNode.Parent
    End Sub

    ''' <summary>
    ''' Same as BeginAttachmentRestriction, but the node is tagged subtype recip, which marshalling
    ''' writes as a different property tag.
    ''' </summary>
    Public Sub BeginRecipientRestriction()
        If _res.Count = 0 Then
            _currentNode = _res.AddRootNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "recip"
        Else
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP : _currentNode = _currentNode.AddNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "recip"
                Case RestrictionTypes.ATTACHMENT : Throw New NotSupportedException("A SubRestriction already exists at this level.")
                Case RestrictionTypes.COMMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("COMMENT restrictions only accepts a single element.  The current COMMENT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "recip"
                Case RestrictionTypes.NOTOP : If _currentNode.Count > 0 Then Throw New NotSupportedException("NOT restrictions only accepts a single element.  The current NOT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.ATTACHMENT) : _currentNode.Properties("subtype") = "recip"
                Case Else
                    Throw New NotSupportedException("NOT restrictions can only be added as a root item or as a child of an AND, OR, or Comment restriction")
            End Select
        End If
    End Sub

    Public Sub EndRecipientRestriction()
        ' Like EndAttachmentRestriction, this tests only for the shared ATTACHMENT node type
        ' before stepping back to the parent.
        If _currentNode.Value <> RestrictionTypes.ATTACHMENT Then Throw New NotSupportedException("The current restriction type is '" & _currentNode.Value.ToString.ToUpper & "'.  This method is only used to close an open SubRestriction operation.")
        _currentNode = _currentNode.Parent
    End Sub

    ''' <summary>
    ''' Opens a COMMENT node that keeps the given PropValue array under key comments. The array's
    ''' Length becomes the value count written during marshalling, and ToString prints each entry.
    ''' The node nests under AND, OR, a sub-restriction, an empty COMMENT or an empty NOT, and
    ''' becomes _currentNode.
    ''' </summary>
    Public Sub BeginComment(ParamArray comments As PropValue())
        If _res.Count = 0 Then
            _currentNode = _res.AddRootNode(RestrictionTypes.COMMENT) : _currentNode.Properties("comments") = comments
        Else
            Select Case _currentNode.Value
                Case RestrictionTypes.ANDOP, RestrictionTypes.OROP : _currentNode = _currentNode.AddNode(RestrictionTypes.COMMENT) : _currentNode.Properties("comments") = comments
                Case RestrictionTypes.ATTACHMENT : _currentNode = _currentNode.AddNode(RestrictionTypes.COMMENT) : _currentNode.Properties("comments") = comments
                Case RestrictionTypes.COMMENT : If _currentNode.Count > 0 Then Throw New NotSupportedException("COMMENT restrictions only accepts a single element.  The current COMMENT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.COMMENT) : _currentNode.Properties("comments") = comments
                Case RestrictionTypes.NOTOP : If _currentNode.Count > 0 Then Throw New NotSupportedException("MOT restrictions only accepts a single element.  The current NOT already contains a " & _currentNode.First().Value.ToString.ToUpper & " restriction.")
                    _currentNode = _currentNode.AddNode(RestrictionTypes.COMMENT) : _currentNode.Properties("comments") = comments
                Case Else
                    Throw New NotSupportedException("NOT restrictions can only be added as a root item or as a child of an AND, OR, or Comment restriction")
            End Select
        End If
    End Sub

    Public Sub EndComment()
        ' Precondition: the innermost open group must be a COMMENT. The comment values stay
        ' attached to the closed node.
        If _currentNode.Value <> RestrictionTypes.COMMENT Then Throw New NotSupportedException("The current restriction type is '" & _currentNode.Value.ToString.ToUpper & "'.  This method is only used to close an open COMMENT operation.")
        _currentNode = _currentNode.Parent
    End Sub

    Public Sub ProcessRestrictionNodes(ByVal processor As TreeNode(Of Enums.RestrictionTypes).D_NodeProcessor)
        ' Starts the processor at the root node, using the tree's own NodeProcessor traversal.
        _res.FirstNode.NodeProcessor(processor)
    End Sub

    ''' <summary>
    ''' Returns the root node, the entry point that ToMapiRestriction, ToString and
    ''' ProcessRestrictionNodes all start from.
    ''' </summary>
    Public ReadOnly Property FirstNode As TreeNode(Of Enums.RestrictionTypes)
        Get
            Return _res.FirstNode
        End Get
    End Property

    ''' <summary>
    ''' Each node becomes one SRestriction.SizeOf slot whose first IntPtr.Size bytes hold the node
    ''' type as an Int32, followed by type-specific fields. With rootBuffer set, every allocation
    ''' comes from MapiAllocateMore against it; otherwise the root slot and each child array come
    ''' from separate MapiAllocateBuffer calls. The root is written here and its children by
    ''' WriteRestriction.
    ''' </summary>
    Public Function ToMapiRestriction(Optional ByVal rootBuffer As IntPtr = Nothing) As LPSRestriction
        ' resPtr receives the root slot and is what the function returns. Marshalling always
        ' starts from FirstNode.
        Dim resPtr As IntPtr : Dim currentNode = _res.FirstNode
        Select Case currentNode.Value
            Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                ' For an IntPtr, Nothing means IntPtr.Zero, so this test asks whether a parent
                ' buffer was supplied.
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf, resPtr)
                End If
                ' AND and OR layout: type at 0, child count at IntPtr.Size, pointer to the child
                ' array at twice IntPtr.Size. In a 64-bit process these are offsets 0, 8 and 16;
                ' in a 32-bit process, 0, 4 and 8.
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                Marshal.WriteInt32(resPtr + offset, currentNode.Count) : offset += IntPtr.Size
                ' The child array is one block of Count slots filled in order. With three
                ' children, the slots start at subAlloc, subAlloc+SizeOf and subAlloc+2*SizeOf.
                If currentNode.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootBuffer <> Nothing Then
                        MapiAllocateMore(currentNode.Count * SRestriction.SizeOf, rootBuffer, subAlloc)
                    Else
                        MapiAllocateBuffer(currentNode.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In currentNode
                        ' WriteRestriction fills this slot in place and allocates any deeper
                        ' arrays itself. rootBuffer is passed down so every level makes the same
                        ' allocation choice.
                        WriteRestriction(rootBuffer, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    ' An empty group is written as a count of zero with a null array pointer.
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size

            Case RestrictionTypes.ATTACHMENT
                If rootBuffer <> Nothing Then
                    ' For a sub-restriction root, SizeOf*(Count+1) bytes are allocated, rather
                    ' than the single slot used by leaf types.
                    MapiAllocateMore(SRestriction.SizeOf * (currentNode.Count + 1), rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf * (currentNode.Count + 1), resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                ' The second field holds the property tag that selects the sub-object table:
                ' &HE13000D for subtype attach and &HE12000D for recip. Any other subtype writes
                ' nothing there.
                If currentNode.Properties("subtype") = "attach" Then
                    Marshal.WriteInt32(resPtr + offset, &HE13000D)
                ElseIf currentNode.Properties("subtype") = "recip" Then
                    Marshal.WriteInt32(resPtr + offset, &HE12000D)
                End If

                offset += IntPtr.Size
                ' The wrapped restriction goes in the third field as a pointer to a child array,
                ' built the same way as for AND and OR.
                If currentNode.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootBuffer <> Nothing Then
                        MapiAllocateMore(currentNode.Count * SRestriction.SizeOf, rootBuffer, subAlloc)
                    Else
                        MapiAllocateBuffer(currentNode.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In currentNode
                        WriteRestriction(rootBuffer, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size

            Case RestrictionTypes.COMMENT
                If rootBuffer <> Nothing Then
                    ' COMMENT layout: type, number of comment values, pointer to the child array,
                    ' then a pointer to the comment values. The root slot is allocated at twice
                    ' SRestriction.SizeOf.
                    MapiAllocateMore(SRestriction.SizeOf * 2, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf * 2, resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                ' The count is the Length of the PropValue array that BeginComment stored under
                ' comments. An empty ParamArray gives 0.
                Marshal.WriteInt32(resPtr + offset, currentNode.Properties("comments").length) : offset += IntPtr.Size
                If currentNode.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootBuffer <> Nothing Then
                        MapiAllocateMore(currentNode.Count * SRestriction.SizeOf, rootBuffer, subAlloc)
                    Else
                        MapiAllocateBuffer(currentNode.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In currentNode
                        WriteRestriction(rootBuffer, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size
                ' LPSPropValues.FromPropArray converts the stored comment array into the pointer
                ' that fills the fourth field.
                Marshal.WriteIntPtr(resPtr + offset, LPSPropValues.FromPropArray(currentNode.Properties("comments")))
                offset += IntPtr.Size

            Case RestrictionTypes.NOTOP
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf * 2, rootBuffer, resPtr)
                Else
                    ' NOT layout: type, then a zero in the second field, then the pointer to the
                    ' single child in the third field.
                    MapiAllocateBuffer(SRestriction.SizeOf * 2, resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                Marshal.WriteInt32(resPtr + offset, 0) : offset += IntPtr.Size
                If currentNode.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootBuffer <> Nothing Then
                        MapiAllocateMore(currentNode.Count * SRestriction.SizeOf, rootBuffer, subAlloc)
                    Else
                        MapiAllocateBuffer(currentNode.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In currentNode
                        WriteRestriction(rootBuffer, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size

            Case RestrictionTypes.BITMASK
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf, resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                ' BITMASK layout: the relation goes right after the type slot, 0 for the zero test
                ' and 1 otherwise. In 64-bit the relation lands at 8, the tag at 12 and the mask
                ' at 16; in 32-bit at 4, 8 and 12.
                If currentNode.Properties("zero") Then Marshal.WriteInt32(resPtr + offset, 0) Else Marshal.WriteInt32(resPtr + offset, 1)
                offset += 4
                ' Only the first 4 bytes produced by BitConverter.GetBytes for the stored tag are
                ' copied into the tag field.
                Marshal.Copy(BitConverter.GetBytes(currentNode.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteInt32(resPtr + offset, currentNode.Properties("bitmask")) : offset += IntPtr.Size

            Case RestrictionTypes.PROPCOMPARE
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf, resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                ' PROPCOMPARE layout: the operator right after the type slot, then the two tags in
                ' consecutive 4-byte fields, at offsets 8, 12 and 16 in 64-bit.
                Marshal.WriteInt32(resPtr + offset, currentNode.Properties("operator")) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(currentNode.Properties("prop1")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.Copy(BitConverter.GetBytes(currentNode.Properties("prop2")), 0, resPtr + offset, 4)
                offset += IntPtr.Size

            Case RestrictionTypes.CONTENTCOMPARE
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf, resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                Marshal.WriteInt32(resPtr + offset, currentNode.Properties("operator")) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(currentNode.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                ' The comparison value is converted now by PropValue.Factory from the stored tag
                ' and value. Its pointer fills the last field, after the operator at 8 and the tag
                ' at 12 in 64-bit.
                Marshal.WriteIntPtr(resPtr + offset, PropValue.Factory(currentNode.Properties("prop"), currentNode.Properties("value")))
                offset += IntPtr.Size

            Case RestrictionTypes.EXIST
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf, resPtr)
                End If
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                ' EXIST writes zeros around the tag: a zero 4-byte field, then the tag, then a
                ' zero in the final field.
                Marshal.WriteInt32(resPtr + offset, 0) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(currentNode.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteInt32(resPtr + offset, 0) : offset += IntPtr.Size

            Case RestrictionTypes.VALUECOMPARE
                If rootBuffer <> Nothing Then
                    MapiAllocateMore(SRestriction.SizeOf, rootBuffer, resPtr)
                Else
                    MapiAllocateBuffer(SRestriction.SizeOf, resPtr)
                End If
                ' VALUECOMPARE shares the CONTENTCOMPARE layout. In 64-bit: type at 0, operator at
                ' 8, tag at 12, and at 16 a pointer to the value that PropValue.Factory builds
                ' from the tag and the stored object.
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, currentNode.Value) : offset += IntPtr.Size
                Marshal.WriteInt32(resPtr + offset, currentNode.Properties("operator")) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(currentNode.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteIntPtr(resPtr + offset, PropValue.Factory(currentNode.Properties("prop"), currentNode.Properties("value")))
                offset += IntPtr.Size

        End Select

        ' Only the root slot is returned; every child is reachable through the array pointers
        ' written into it.
        Return resPtr
    End Function

    ''' <summary>
    ''' Writes one node into a slot that the caller already allocated as part of its child array.
    ''' Unlike ToMapiRestriction, it never allocates the node's own slot, only the arrays for its
    ''' children. rootPtr is passed unchanged to every level, so either all child arrays come from
    ''' MapiAllocateMore against it or each from its own MapiAllocateBuffer.
    ''' </summary>
    Private Sub WriteRestriction(ByVal rootPtr As IntPtr, ByVal resPtr As IntPtr, ByVal res As TreeNode(Of RestrictionTypes))
        Select Case res.Value
            Case RestrictionTypes.ANDOP, RestrictionTypes.OROP
                ' Same three-field group layout as the root case: type, child count, then the
                ' child array pointer.
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                Marshal.WriteInt32(resPtr + offset, res.Count) : offset += IntPtr.Size
                If res.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootPtr <> Nothing Then
                        MapiAllocateMore(res.Count * SRestriction.SizeOf, rootPtr, subAlloc)
                    Else
                        MapiAllocateBuffer(res.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In res
                        WriteRestriction(rootPtr, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size

            Case RestrictionTypes.ATTACHMENT
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' The sub-object tag is chosen from subtype exactly as in the root case, and the
                ' single child follows in the third field.
                If res.Properties("subtype") = "attach" Then
                    Marshal.WriteInt32(resPtr + offset, &HE13000D)
                ElseIf res.Properties("subtype") = "recip" Then
                    Marshal.WriteInt32(resPtr + offset, &HE12000D)
                End If

                offset += IntPtr.Size
                If res.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootPtr <> Nothing Then
                        MapiAllocateMore(res.Count * SRestriction.SizeOf, rootPtr, subAlloc)
                    Else
                        MapiAllocateBuffer(res.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In res
                        WriteRestriction(rootPtr, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size

            Case RestrictionTypes.COMMENT
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' The comment count comes from the stored array; the child array pointer and the
                ' comment values pointer follow it.
                Marshal.WriteInt32(resPtr + offset, res.Properties("comments").length) : offset += IntPtr.Size
                If res.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootPtr <> Nothing Then
                        MapiAllocateMore(res.Count * SRestriction.SizeOf, rootPtr, subAlloc)
                    Else
                        MapiAllocateBuffer(res.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In res
                        WriteRestriction(rootPtr, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size
                Marshal.WriteIntPtr(resPtr + offset, LPSPropValues.FromPropArray(res.Properties("comments")))

            Case RestrictionTypes.NOTOP
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' NOT writes zero in its second field and its single child's array pointer in the
                ' third.
                Marshal.WriteInt32(resPtr + offset, 0) : offset += IntPtr.Size
                If res.Count <> 0 Then
                    Dim subAlloc As IntPtr
                    If rootPtr <> Nothing Then
                        MapiAllocateMore(res.Count * SRestriction.SizeOf, rootPtr, subAlloc)
                    Else
                        MapiAllocateBuffer(res.Count * SRestriction.SizeOf, subAlloc)
                    End If
                    Marshal.WriteIntPtr(resPtr + offset, subAlloc)
                    Dim subOffset = 0
                    For Each r In res
                        WriteRestriction(rootPtr, subAlloc + subOffset, r)
                        subOffset += SRestriction.SizeOf
                    Next
                Else
                    Marshal.WriteIntPtr(resPtr + offset, Nothing)
                End If
                offset += IntPtr.Size

            Case RestrictionTypes.BITMASK
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' BITMASK writes the same fields as the root case: relation 0 or 1, then the tag,
                ' then the mask.
                If res.Properties("zero") Then Marshal.WriteInt32(resPtr + offset, 0) Else Marshal.WriteInt32(resPtr + offset, 1)
                offset += 4
                Marshal.Copy(BitConverter.GetBytes(res.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteInt32(resPtr + offset, res.Properties("bitmask")) : offset += IntPtr.Size

            Case RestrictionTypes.PROPCOMPARE
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' PROPCOMPARE writes the operator, then prop1 and prop2 in consecutive 4-byte
                ' fields.
                Marshal.WriteInt32(resPtr + offset, res.Properties("operator")) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(res.Properties("prop1")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.Copy(BitConverter.GetBytes(res.Properties("prop2")), 0, resPtr + offset, 4)
                offset += IntPtr.Size

            Case RestrictionTypes.CONTENTCOMPARE
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                Marshal.WriteInt32(resPtr + offset, res.Properties("operator")) : offset += 4
                ' At this nesting depth, the stored Tags value is converted through CUInt to a
                ' PropTag, and ptag.Prop supplies the 4 bytes written. The same PropTag is passed
                ' to PropValue.Factory.
                Dim ptag = CType(CUInt(res.Properties("prop")), PropTag)
                Dim bytes = BitConverter.GetBytes(ptag.Prop)
                Marshal.Copy(bytes, 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteIntPtr(resPtr + offset, PropValue.Factory(ptag, res.Properties("value")))
                offset += IntPtr.Size

            Case RestrictionTypes.EXIST
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' Same zero, tag, zero sequence as the root EXIST case.
                Marshal.WriteInt32(resPtr + offset, 0) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(res.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteInt32(resPtr + offset, 0) : offset += IntPtr.Size

            Case RestrictionTypes.VALUECOMPARE
                Dim offset = 0 : Marshal.WriteInt32(resPtr + offset, res.Value) : offset += IntPtr.Size
                ' Operator, tag, then the pointer to the value built by PropValue.Factory from the
                ' stored tag and object.
                Marshal.WriteInt32(resPtr + offset, res.Properties("operator")) : offset += 4
                Marshal.Copy(BitConverter.GetBytes(res.Properties("prop")), 0, resPtr + offset, 4)
                offset += 4
                Marshal.WriteIntPtr(resPtr + offset, PropValue.Factory(res.Properties("prop"), res.Properties("value")))
                offset += IntPtr.Size

        End Select
    End Sub

    ''' <summary>
    ''' Renders the tree as indented text, one tab per nesting level, starting from FirstNode at
    ''' level 0.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim str As New StringBuilder()
        enumResToString(_res.FirstNode, str, 0)
        Return str.ToString()
    End Function

    ''' <summary>
    ''' Recursive worker: writes the node header at level tabs, its children or fields deeper, and a
    ''' closing parenthesis at level+1 tabs. For example, an AND holding one EXIST prints AND(, then
    ''' a tab and EXIST(, then two tabs and PROP= with the value and no trailing separator, then two
    ''' tabs and ), then one tab and ).
    ''' </summary>
    Private Sub enumResToString(ByVal res As TreeNode(Of Enums.RestrictionTypes), ByRef sb As StringBuilder, ByVal level As Integer)
        sb.Append(New String(ControlChars.Tab, level))
        Select Case res.Value
            Case Enums.RestrictionTypes.ANDOP, Enums.RestrictionTypes.OROP, Enums.RestrictionTypes.NOTOP
                sb.AppendLine(res.Value.ToString().ToUpper & "(")
                For Each subRes In res
                    enumResToString(subRes, sb, level + 1)
                Next
            Case Enums.RestrictionTypes.COMMENT
                sb.AppendLine(res.Value.ToString().ToUpper & "(")
                ' Each comment value prints as its tag name in upper case, an equals sign, and the
                ' value from c(False).
                For Each c As PropValue In res.Properties("comments")
                    sb.Append(New String(ControlChars.Tab, level + 1))
                    sb.Append(c.PropTag.ToString.ToUpper)
                    sb.Append("=")
                    sb.AppendLine(c(False).ToString & "; ")
                Next
                ' With a two-character newline, removing 4 characters drops the last entry's
                ' semicolon, space and line break; AppendLine then restores the break. Only the
                ' final entry loses its separator.
                sb.Length -= 4 : sb.AppendLine()
                ' Children of a COMMENT are indented two levels past the header, one more than
                ' children of other groups.
                For Each subRes In res
                    enumResToString(subRes, sb, level + 2)
                Next
            Case Enums.RestrictionTypes.ATTACHMENT
                ' Sub-restrictions print their subtype in upper case, ATTACH or RECIP, instead of
                ' the node type name.
                sb.AppendLine(res.Properties("subtype").ToString().ToUpper() & "(")
                For Each subRes In res
                    enumResToString(subRes, sb, level + 1)
                Next
            Case Enums.RestrictionTypes.CONTENTCOMPARE, Enums.RestrictionTypes.VALUECOMPARE, Enums.RestrictionTypes.PROPCOMPARE, Enums.RestrictionTypes.BITMASK, Enums.RestrictionTypes.EXIST
                sb.AppendLine(res.Value.ToString().ToUpper() & "(")
                ' Every stored key is printed as KEY=value, in the order Properties enumerates
                ' them. The bitmask zero flag, for instance, appears as ZERO=True or ZERO=False.
                For Each kv In res.Properties
                    sb.Append(New String(ControlChars.Tab, level + 1))
                    sb.Append(kv.Key.ToUpper)
                    sb.Append("=")
                    sb.AppendLine(kv.Value.ToString() & "; ")
                Next
                sb.Length -= 4 : sb.AppendLine()
        End Select
        sb.Append(New String(ControlChars.Tab, level + 1))
        sb.AppendLine(")")
    End Sub

    ''' <summary>
    ''' Runs deferred: nothing is read from the tree until the caller enumerates. Each node is
    ''' passed through from Tree.IterateNodes in that method's order.
    ''' </summary>
    Public Iterator Function IterateNodes() As IEnumerable(Of TreeNode(Of RestrictionTypes))
        For Each n In Me._res.IterateNodes()
            Yield n
        Next
    End Function

End Class
End Namespace

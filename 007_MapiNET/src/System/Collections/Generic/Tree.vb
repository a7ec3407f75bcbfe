' Keeps a forest of nodes, each holding a value, a case-insensitive property bag and children
' keyed by a freshly generated Guid. Tree keeps the root nodes in a dictionary. Each TreeNode
' keeps its children in a dictionary for lookup by ID and in a list that records the order they
' were added, and the list is what the sibling properties read. Find, FindNodes, cloning and the
' iterators all walk depth-first, visiting a node before its descendants. Nodes can only be
' created through AddRootNode or AddNode, which assign the ID and, for children, the parent link.
Imports Mapi.NET
Namespace Global.System.Collections.Generic

#Region "Tree Class"

  Public Class Tree(Of TValue)
    Implements ICloneable

    Private _rootNodes As Dictionary(Of Guid, TreeNode(Of TValue))

    ''' <summary>
    ''' The comparer applies only to lookups among the root nodes; each node's own children
    ''' dictionary uses the default Guid comparer.
    ''' </summary>
    Public Sub New(Optional KeyComparer As IEqualityComparer(Of Guid) = Nothing)
      _rootNodes = New Dictionary(Of Guid, TreeNode(Of TValue))(KeyComparer)
    End Sub
    Public Function AddRootNode(value As TValue) As TreeNode(Of TValue)
      Dim NewNode As New TreeNode(Of TValue)(value)
      _rootNodes.Add(NewNode.ID, NewNode)
      Return NewNode
    End Function
    ''' <summary>
    ''' Returns Nothing when the ID is not a root; the removed node keeps its whole subtree.
    ''' </summary>
    Public Function RemoveRootNode(ID As Guid) As TreeNode(Of TValue)
      Dim r As TreeNode(Of TValue)
      If _rootNodes.ContainsKey(ID) Then
        Dim nd As TreeNode(Of TValue) = _rootNodes(ID)
        _rootNodes.Remove(ID)
        Return nd
      End If
      Return r
    End Function
    Public ReadOnly Property RootNodes As TreeNode(Of TValue)()

      Get
        Return _rootNodes.Values.ToArray
      End Get    ' Properties.Get

    End Property    ' Properties
    ''' <summary>
    ''' Both ends follow the dictionary's enumeration order and are Nothing when the tree has no
    ''' roots.
    ''' </summary>
    Public ReadOnly Property FirstNode As TreeNode(Of TValue)

      Get
        Return _rootNodes.Values.FirstOrDefault
      End Get    ' Properties.Get

    End Property    ' Properties
    Public ReadOnly Property LastNode As TreeNode(Of TValue)

      Get
        Return _rootNodes.Values.LastOrDefault
      End Get    ' Properties.Get

    End Property    ' Properties

    Public Function Exists(ID As Guid) As Boolean
      Return _rootNodes.ContainsKey(ID)
    End Function

    Public ReadOnly Property Count As Integer

      Get
        Return _rootNodes.Count
      End Get    ' Properties.Get

    End Property    ' Properties

    ''' <summary>
    ''' Unlike Find, this only sees root nodes, and an unknown ID throws the dictionary's
    ''' KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property Item(ID As Guid) As TreeNode(Of TValue)

      Get
        Return _rootNodes(ID)
      End Get    ' Properties.Get

    End Property    ' Properties

    ''' <summary>
    ''' Each root's Find checks the root itself before its descendants, so the first match in root
    ''' order wins; the result is Nothing when no node matches.
    ''' </summary>
    Public Function Find(ID As Guid) As TreeNode(Of TValue)
      Dim r As TreeNode(Of TValue)

      For Each rn As TreeNode(Of TValue) In _rootNodes.Values
        Dim res As TreeNode(Of TValue) = rn.Find(ID)
        If res IsNot Nothing Then
          r = res
          Exit For
        End If
      Next


      Return r
    End Function
    ''' <summary>
    ''' Results are concatenated root by root, each root contributing itself first if it matches,
    ''' then its matching descendants.
    ''' </summary>
    Public Function FindNodes([Property] As Object) As TreeNode(Of TValue)()
      Dim Result As New List(Of TreeNode(Of TValue))
      For Each rn As TreeNode(Of TValue) In _rootNodes.Values
        Result.AddRange(rn.FindNodes([Property]))
      Next
      Return Result.ToArray
    End Function


    Public Function ICloneable_Clone() As Object Implements ICloneable.Clone
      Return Clone()
    End Function

    ''' <summary>
    ''' Copies children recursively; each copy gets a new ID from AddNode, and property values are
    ''' copied by reference, not deep-cloned.
    ''' </summary>
    Private Sub CloningEnumerator(ByVal srcNode As TreeNode(Of TValue), dstNode As TreeNode(Of TValue))

      For Each N As TreeNode(Of TValue) In srcNode
        Dim r As TreeNode(Of TValue) = dstNode.AddNode(N.Value)
        For Each p As KeyValuePair(Of String, Object) In N.Properties
          r.Properties.Item(p.Key) = p.Value
        Next
        CloningEnumerator(N, r)
      Next
    End Sub
    ''' <summary>
    ''' The copy is built with the default key comparer, and all of its node IDs differ from the
    ''' source's, so IDs from the original cannot be used on it.
    ''' </summary>
    Public Function Clone() As Tree(Of TValue)
      Dim r As New Tree(Of TValue)
      For Each rn As TreeNode(Of TValue) In RootNodes
        Dim nN As TreeNode(Of TValue) = r.AddRootNode(rn.Value)
        For Each p As KeyValuePair(Of String, Object) In rn.Properties
          nN.Properties.Item(p.Key) = p.Value
        Next
        CloningEnumerator(rn, nN)
      Next
      Return r
    End Function

    ''' <summary>
    ''' Pre-order walk: each root is yielded, then its descendants. A Count of zero converts to
    ''' False, so leaves are not descended into.
    ''' </summary>
    Public Iterator Function IterateNodes() As IEnumerable(Of TreeNode(Of TValue))
      For Each rn As TreeNode(Of TValue) In _rootNodes.Values
        Yield rn
        If rn.Count Then
          For Each i In IterateNodes(rn)
            Yield i
          Next
        End If
      Next
    End Function  ' EnumNodes

    ''' <summary>
    ''' Yields only the descendants of startingNode, not startingNode itself.
    ''' </summary>
    Public Iterator Function IterateNodes(startingNode As TreeNode(Of TValue)) As IEnumerable(Of TreeNode(Of TValue))
      For Each set1 In startingNode
        Yield set1

        If set1.Count Then
          For Each set2 In IterateNodes(set1)
            Yield set2
          Next   ' For Each set2
        End If
      Next   ' For Each set1
    End Function  ' EnumNodes



  End Class


#End Region

#Region "TreeNode Class"


  Public Class TreeNode(Of TValue)
    Implements IEnumerable(Of TreeNode(Of TValue))

    ''' <summary>
    ''' _children serves ID lookups and enumeration, while _index keeps the order children were
    ''' added; AddNode and RemoveNode update both so the two stay in step.
    ''' </summary>
    Private _children As Dictionary(Of Guid, TreeNode(Of TValue))
    Private _index As List(Of TreeNode(Of TValue))
    Private _id As Guid = Guid.NewGuid

    Friend Sub New(Value As TValue)
      MyBase.New()
      ' Property keys compare ordinally and ignore case, so "Name" and "name" are the same entry.
      Properties = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      _children = New Dictionary(Of Guid, TreeNode(Of TValue))
      _index = New List(Of TreeNode(Of TValue))
      _id = Me.ID
      _Value = Value

    End Sub

    Public ReadOnly Property ID As Guid

      Get
        Return _id
      End Get    ' Properties.Get

    End Property    ' Properties


    Public ReadOnly Property Count As Integer

      Get
        Return _children.Count
      End Get    ' Properties.Get

    End Property    ' Properties
    ''' <summary>
    ''' Builds the full SubTree list on each call just to count it, so the result is the number of
    ''' all descendants, not only direct children.
    ''' </summary>
    Public ReadOnly Property SubtreeCount As Integer

      Get
        Return SubTree.Count
      End Get    ' Properties.Get

    End Property    ' Properties

    Public Property Value As TValue
    Public Property Properties As Dictionary(Of String, Object)

    ''' <summary>
    ''' Values are compared with Visual Basic's late-bound Object equality. The node itself is
    ''' tested first, then every descendant through NodeProcessor, and a node is added once even if
    ''' several of its values match.
    ''' </summary>
    Public Function FindNodes([Property] As Object) As TreeNode(Of TValue)()
      Dim r As New List(Of TreeNode(Of TValue))
      If Properties.Values.Any(Function(__) __ = [Property]) Then
        r.Add(Me)
      End If
      Me.NodeProcessor(Sub(i, n, ByRef c)
                         Dim colls As Dictionary(Of String, Object) = n.Properties
                         If colls.Values.Any(Function(__) __ = [Property]) Then
                           r.Add(n)
                         End If
                       End Sub)
      Return r.ToArray
    End Function
    ''' <summary>
    ''' Matches this node first, then searches descendants and sets the cancel flag to stop the walk
    ''' at the first hit; the result is Nothing when no match is found.
    ''' </summary>
    Public Function Find(ID As Guid) As TreeNode(Of TValue)
      Dim r As TreeNode(Of TValue)
      If _children.Comparer IsNot Nothing Then
        If _children.Comparer.Equals(Me.ID, [ID]) Then
          r = Me
          Return r
        End If
      Else
        If Me.ID.Equals([ID]) Then
          r = Me
          Return r
        End If
      End If

      Me.NodeProcessor(Sub(i, n, ByRef c)
                         If _children.Comparer IsNot Nothing Then
                           If _children.Comparer.Equals(i, [ID]) Then
                             r = n
                             c = True
                           End If
                         Else
                           If i.Equals([ID]) Then
                             r = n
                             c = True
                           End If
                         End If
                       End Sub
                      )
      Return r
    End Function

    ''' <summary>
    ''' Setting Cancel to True inside the callback stops the whole traversal, because the flag is
    ''' passed ByRef through every level.
    ''' </summary>
    Public Delegate Sub D_NodeProcessor(id As Guid, node As TreeNode(Of TValue), ByRef Cancel As Boolean)
    ''' <summary>
    ''' Visits every descendant in pre-order but not this node itself.
    ''' </summary>
    Public Sub NodeProcessor(p As D_NodeProcessor)
      Dim cncl As Boolean = False
      NodeEnumerator(Me, p, cncl)
    End Sub
    Private Sub NodeEnumerator(node As TreeNode(Of TValue), delg As D_NodeProcessor, ByRef Cancel As Boolean)
      For Each n As TreeNode(Of TValue) In node

        delg.Invoke(n.ID, n, Cancel)
        If Cancel Then
          Exit Sub
        End If
        NodeEnumerator(n, delg, Cancel)
        ' Checking again after the recursive call lets a cancel raised deep in the tree unwind
        ' through every level.
        If Cancel Then Exit Sub
      Next

    End Sub

    Private _parent As TreeNode(Of TValue)
    Public ReadOnly Property Parent As TreeNode(Of TValue)

      Get
        Return _parent
      End Get    ' Properties.Get

    End Property    ' Properties
    ''' <summary>
    ''' Looks only at direct children and returns Nothing rather than throwing when the ID is not
    ''' one of them.
    ''' </summary>
    Default Public ReadOnly Property Node(ID As Guid) As TreeNode(Of TValue)

      Get
        Dim r As TreeNode(Of TValue)
        If _children.ContainsKey(ID) Then
          r = _children(ID)
        End If
        Return r
      End Get    ' Properties.Get

    End Property    ' Properties
    Public Function AddNode(value As TValue) As TreeNode(Of TValue)
      Dim NewNode As New TreeNode(Of TValue)(value)
      NewNode._parent = Me
      _children(NewNode.ID) = NewNode
      _index.Add(NewNode)
      Return NewNode
    End Function
    Public ReadOnly Property FirstChild As TreeNode(Of TValue)

      Get
        If _index.Count = 0 Then Return Nothing Else Return _index.Item(0)
      End Get    ' Properties.Get

    End Property    ' Properties
    Public ReadOnly Property LastChild As TreeNode(Of TValue)

      Get
        If _index.Count = 0 Then Return Nothing Else Return _index.Item(_index.Count - 1)
      End Get    ' Properties.Get

    End Property    ' Properties
    ''' <summary>
    ''' A node counts as its own sibling here, so an only child is both its first and last sibling.
    ''' Root and detached nodes have no parent and return Nothing.
    ''' </summary>
    Public ReadOnly Property FirstSibling As TreeNode(Of TValue)

      Get
        If Parent IsNot Nothing Then
          Return Parent._index.Item(0)
        Else
          Return Nothing
        End If
      End Get    ' Properties.Get

    End Property    ' Properties
    Public ReadOnly Property LastSibling As TreeNode(Of TValue)

      Get
        If Parent IsNot Nothing Then
          Return Parent._index.Item(Parent._index.Count - 1)
        Else
          Return Nothing
        End If
      End Get    ' Properties.Get

    End Property    ' Properties
    ''' <summary>
    ''' Finds its position by a linear IndexOf in the parent's ordered list. With children [A, B,
    ''' C], B is at 1 and gets A, while A is at 0 and gets Nothing.
    ''' </summary>
    Public ReadOnly Property PreviousSibling As TreeNode(Of TValue)

      Get
        If Parent IsNot Nothing Then
          If Parent.Count > 1 Then
            If Parent._index.IndexOf(Me) > 0 Then
              Return Parent._index.Item(Parent._index.IndexOf(Me) - 1)
            Else
              Return Nothing
            End If
          Else
            Return Nothing
          End If
        Else
          Return Nothing
        End If
      End Get    ' Properties.Get

    End Property    ' Properties
    Public ReadOnly Property NextSibling As TreeNode(Of TValue)

      Get
        If Parent IsNot Nothing Then
          If Parent.Count > 1 Then
            ' With children [A, B, C], C is at index 2, which is not below 3 - 1, so C has no next
            ' sibling.
            If Parent._index.IndexOf(Me) < Parent.Count - 1 Then
              Return Parent._index.Item(Parent._index.IndexOf(Me) + 1)
            Else
              Return Nothing
            End If
          Else
            Return Nothing
          End If
        Else
          Return Nothing
        End If
      End Get    ' Properties.Get

    End Property    ' Properties
    ''' <summary>
    ''' Only detaches a direct child: it is removed from both collections and its parent link is
    ''' cleared, but its own subtree stays attached to it. Returns Nothing if the key is not a
    ''' direct child.
    ''' </summary>
    Public Function RemoveNode(key As Guid) As TreeNode(Of TValue)
      Dim r As TreeNode(Of TValue)
      If _children.ContainsKey(key) Then
        Dim n As TreeNode(Of TValue) = _children(key)
        _index.Remove(n)
        n._parent = Nothing
        _children.Remove(key)
        r = n
      End If
      Return r
    End Function


    ''' <summary>
    ''' The type parameter named guid shadows System.Guid in this class, so ID has whatever type is
    ''' supplied; SubTree supplies Guid.
    ''' </summary>
    Public Class SubtreeListItem(Of guid, T2)
      Public Sub New(iD As guid, value As TreeNode(Of T2), level As Integer)
        Me.ID = iD
        Me.Value = value
        Me.Level = level
      End Sub

      Public ID As guid
      Public Value As TreeNode(Of T2)
      Public Level As Integer

    End Class

    ''' <summary>
    ''' Flattens the descendants in pre-order with their depths: direct children get level 1,
    ''' grandchildren level 2, and this node is not included.
    ''' </summary>
    Public Function SubTree() As List(Of SubtreeListItem(Of Guid, TValue))
      Dim r As New List(Of SubtreeListItem(Of Guid, TValue))
      EnumTree(Me, r, 0)
      Return r
    End Function


    Private Sub EnumTree(node As TreeNode(Of TValue), ByRef list As List(Of SubtreeListItem(Of Guid, TValue)), Level As Integer)
      For Each set1 In node
        list.Add(New SubtreeListItem(Of Guid, TValue)(set1.ID, set1, Level + 1))
        EnumTree(set1, list, Level + 1)
      Next
    End Sub

    ''' <summary>
    ''' Enumerates direct children in the dictionary's order, which need not match the order kept in
    ''' _index.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of TreeNode(Of TValue)) Implements IEnumerable(Of TreeNode(Of TValue)).GetEnumerator
      Return _children.Values.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Yields every descendant in pre-order but not this node itself.
    ''' </summary>
    Public Iterator Function IterateNodes() As IEnumerable(Of TreeNode(Of TValue))
      For Each rn As TreeNode(Of TValue) In _children.Values
        Yield rn
        For Each i In IterateNodes(rn)
          Yield i
        Next
      Next
    End Function  ' EnumNodes

    Private Iterator Function IterateNodes(startingNode As TreeNode(Of TValue)) As IEnumerable(Of TreeNode(Of TValue))
      For Each set1 In startingNode
        Yield set1

        If set1.Count Then
          For Each set2 In IterateNodes(set1)
            Yield set2
          Next   ' For Each set2
        End If
      Next   ' For Each set1
    End Function  ' EnumNodes


  End Class


#End Region

End Namespace

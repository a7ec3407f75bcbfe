' KeyedTree keeps a dictionary of root nodes, and each KeyedTreeNode holds its own dictionary of
' children keyed by TKey, a value, and a case-insensitive Properties bag. The key comparer given
' to the tree is handed to each root and then from parent to child, so every level matches keys
' the same way. Find and FindNodes walk descendants depth-first through NodeProcessor, which stops
' early when its delegate sets Cancel. SubTree flattens the descendants of a node into a list with
' depths, and AddNode and RemoveNode keep the Parent links in step.
Imports Mapi.NET
Imports System.Runtime.CompilerServices

Namespace Global.System.Collections.Generic
Public Class KeyedTree(Of TKey, TValue)
    ''' <summary>
    ''' Root nodes keyed by ID, using the comparer passed to the constructor.
    ''' </summary>
    Dim _rootNodes As Dictionary(Of TKey, KeyedTreeNode(Of TKey, TValue))

    Sub New(Optional KeyComparer As IEqualityComparer(Of TKey) = Nothing)
        _rootNodes = New Dictionary(Of TKey, KeyedTreeNode(Of TKey, TValue))(KeyComparer)
    End Sub

    Public Function AddRootNode(ByVal ID As TKey, ByVal value As TValue) As KeyedTreeNode(Of TKey, TValue)
        ' The root takes the dictionary's comparer so its children use the same key equality.
        Dim newNode As New KeyedTreeNode(Of TKey, TValue)(ID, value, _rootNodes.Comparer)
        ' Dictionary.Add throws on a duplicate root ID, unlike AddNode, which replaces an existing
        ' child.
        _rootNodes.Add(ID, newNode)
        Return newNode
    End Function


    ''' <summary>
    ''' Returns Nothing when ID is not a root; the removed root keeps its whole subtree.
    ''' </summary>
    Public Function RemoveRootNode(ByVal ID As TKey) As KeyedTreeNode(Of TKey, TValue)
        If _rootNodes.ContainsKey(ID) Then
            Dim node = _rootNodes(ID)
            _rootNodes.Remove(ID)
            Return node
        End If
    End Function

    Public Function Exists(ByVal ID As TKey) As Boolean
        Return _rootNodes.ContainsKey(ID)
    End Function

    Default Public ReadOnly Property Item(ByVal ID As TKey) As KeyedTreeNode(Of TKey, TValue)
        Get
            ' Only roots are looked up here, and a missing ID throws KeyNotFoundException, so
            ' check Exists first or use Find for descendants.
            Return _rootNodes.Item(ID)
        End Get
    End Property

    ''' <summary>
    ''' Each root's Find also tests the root itself, so the first match is returned in root order,
    ''' or Nothing if no tree holds the ID.
    ''' </summary>
    Public Function Find(ByVal ID As TKey) As KeyedTreeNode(Of TKey, TValue)
        For Each rootNode In _rootNodes.Values
            Dim Found = rootNode.Find(ID)
            If Found IsNot Nothing Then
                Return Found
            End If
        Next
    End Function


    ''' <summary>
    ''' A node matches when any of its property values equals the argument; matches from all roots
    ''' are concatenated.
    ''' </summary>
    Public Function FindNodes([Property] As Object) As KeyedTreeNode(Of TKey, TValue)()
        Dim foundNodes As New List(Of KeyedTreeNode(Of TKey, TValue))

        For Each root In _rootNodes.Values
            foundNodes.AddRange(root.FindNodes([Property]))
        Next
        Return foundNodes.ToArray
    End Function
End Class

Public Class KeyedTreeNode(Of TKey, TValue)
    Implements IEnumerable(Of KeyedTreeNode(Of TKey, TValue))
    Dim _children As Dictionary(Of TKey, KeyedTreeNode(Of TKey, TValue))
    Dim _id As TKey
    Public Property Value As TValue
    Public Property Properties As Dictionary(Of String, Object)

    Friend Sub New(ID As TKey, Value As TValue, Optional KeyComparer As IEqualityComparer(Of TKey) = Nothing)
        Properties = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        _children = New Dictionary(Of TKey, KeyedTreeNode(Of TKey, TValue))(KeyComparer)
        _id = ID
        Me.Value = Value
    End Sub


    Property ID As TKey
        Get
            Return _id
        End Get
        Set(value As TKey)
            _id = value
        End Set
    End Property

    Public Function FindNodes([Property] As Object) As KeyedTreeNode(Of TKey, TValue)()
        Dim foundNodes As New List(Of KeyedTreeNode(Of TKey, TValue))

        ' Values are compared with Visual Basic's late-bound = on Object; this node is tested
        ' first, then its descendants in pre-order.
        If Properties.Values.Any(Function(__) __ = [Property]) Then foundNodes.Add(Me)
        Me.NodeProcessor(Sub(i, n, ByRef c)
                             Dim Props = n.Properties
                             ' The delegate never sets Cancel, so the whole subtree is searched.
                             If Props.Any(Function(__ As KeyValuePair(Of String, Object)) __.Value = [Property]) Then foundNodes.Add(n)
                         End Sub)
        Return foundNodes.ToArray
    End Function


    Public Function Find(ByVal ID As TKey) As KeyedTreeNode(Of TKey, TValue)
        Dim foundNode As KeyedTreeNode(Of TKey, TValue)

        ' The node's own ID is checked first so a search can return the node it starts from.
        If Me._children.Comparer IsNot Nothing Then
            If Me._children.Comparer.Equals(Me.ID, ID) Then Return Me
        Else
            If Me.ID.Equals(ID) Then Return Me
        End If

        ' Setting c stops the walk at the first matching descendant, so the result is the first
        ' match in pre-order.
        Me.NodeProcessor(Sub(i, n, ByRef c)
                             If Me._children.Comparer IsNot Nothing Then
                                 If Me._children.Comparer.Equals(i, ID) Then
                                     foundNode = n
                                     c = True
                                 End If
                             Else
                                 If i.Equals(ID) Then
                                     foundNode = n
                                     c = True
                                 End If
                             End If
                         End Sub)

        Return foundNode
    End Function


    ''' <summary>
    ''' Cancel is ByRef so a handler can end the traversal.
    ''' </summary>
    Delegate Sub D_NodeProcessor(ByVal id As TKey, ByVal node As KeyedTreeNode(Of TKey, TValue), ByRef Cancel As Boolean)
    Sub NodeProcessor(ByVal p As D_NodeProcessor)
        NodeEnumerator(Me, p, False)
    End Sub

    ''' <summary>
    ''' Cancel is passed ByRef through the recursion so a cancel deep down unwinds every level; with
    ''' A→B→C and a handler cancelling at B, C is never visited.
    ''' </summary>
    Private Sub NodeEnumerator(ByVal node As KeyedTreeNode(Of TKey, TValue), ByVal delg As D_NodeProcessor, ByRef Cancel As Boolean)
        For Each k In node
            delg(k.ID, k, Cancel)
            If Cancel Then Exit Sub
            NodeEnumerator(k, delg, Cancel)
            If Cancel Then Exit Sub
        Next
    End Sub

    Public ReadOnly Property Parent As KeyedTreeNode(Of TKey, TValue)
        Get
            Return _parent
        End Get
    End Property

    Public Function AddNode(ByVal key As TKey, ByVal value As TValue) As KeyedTreeNode(Of TKey, TValue)
        Dim newNode As New KeyedTreeNode(Of TKey, TValue)(key, value, Me._children.Comparer)
        newNode._parent = Me
        ' Assigning through the indexer replaces a child with the same key instead of throwing.
        Me._children.Item(key) = newNode
        Return newNode
    End Function


    ''' <summary>
    ''' Clearing _parent makes the detached node report no Parent; Nothing is returned if the key is
    ''' absent.
    ''' </summary>
    Public Function RemoveNode(ByVal key As TKey) As KeyedTreeNode(Of TKey, TValue)
        If _children.ContainsKey(key) Then
            Dim node = _children.Item(key)
            node._parent = Nothing
            _children.Remove(key)
            Return node
        End If
    End Function


    Default Public ReadOnly Property Node(ByVal id As TKey) As KeyedTreeNode(Of TKey, TValue)
        Get
            ' Scans direct children with the comparer and returns Nothing, not an exception, when
            ' none matches.
            For Each pair In _children
                If Me._children.Comparer IsNot Nothing Then
                    If _children.Comparer.Equals(pair.Key, id) Then
                        Return pair.Value
                    End If
                Else
                    If pair.Key.Equals(id) Then
                        Return pair.Value
                    End If
                End If
            Next
        End Get
    End Property


    ''' <summary>
    ''' Enumerates the subtree below this node
    ''' </summary>
    Public Function SubTree() As List(Of SubtreeListItem(Of TKey, TValue))
        Dim tree = New List(Of SubtreeListItem(Of TKey, TValue))()
        ' This node counts as level 0, so children get 1 and grandchildren 2.
        EnumTree(Me, tree, 0)
        Return tree
    End Function

    Private Sub EnumTree(ByVal node As KeyedTreeNode(Of TKey, TValue), ByRef list As List(Of SubtreeListItem(Of TKey, TValue)), ByVal Level As Integer)
        ' Each node is added before its descendants, giving pre-order.
        For Each n In node
            list.Add(New SubtreeListItem(Of TKey, TValue)(n.ID, n, Level + 1))
            EnumTree(n, list, Level + 1)
        Next
    End Sub
    ''' <summary>
    ''' Set by AddNode and cleared by RemoveNode.
    ''' </summary>
    Private _parent As KeyedTreeNode(Of TKey, TValue)

    Public Function GetEnumerator() As IEnumerator(Of KeyedTreeNode(Of TKey, TValue)) Implements IEnumerable(Of KeyedTreeNode(Of TKey, TValue)).GetEnumerator
        ' Enumerating a node yields only its direct children, not deeper descendants.
        Return Me._children.Values.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>
''' One entry per descendant from SubTree; Level is the depth below the node SubTree was called on.
''' </summary>
Public Class SubtreeListItem(Of TKey, TValue)
    Sub New(ByVal iD As TKey, ByVal value As KeyedTreeNode(Of TKey, TValue), ByVal level As Integer)
        Me.ID = iD
        Me.Value = value
        Me.Level = level
    End Sub

    Public ID As TKey
    Public Value As KeyedTreeNode(Of TKey, TValue)
    Public Level As Integer
End Class
End Namespace

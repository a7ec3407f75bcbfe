' Gives typed access to a restriction tree node whose Value is Bitmask, and keeps its fields in
' the node's Properties dictionary under the keys "zero", "bitmask" and "prop". Every read and
' write goes straight to the wrapped node and nothing is cached, so changes show through any other
' reference to that node. When a key is missing, TryGetValue leaves the getter's result at its
' default value.
Namespace Wrappers.Restrictions
    Public Class BitmaskNode

        Private _node As TreeNode(Of Enums.RestrictionTypes)

        Public Sub New(node As TreeNode(Of Enums.RestrictionTypes))

            ' The check runs in the constructor, so the implicit conversion below can throw as
            ' well.
            If Not node.Value = Enums.RestrictionTypes.Bitmask Then Throw New InvalidCastException("The provided node is not a RestrionTypes.Bitmask node")
            _node = node

        End Sub

        Public Property Zero As Boolean
            Get
                _node.Properties.TryGetValue("zero", Zero)
            End Get
            Set(value As Boolean)
                _node.Properties("zero") = value
            End Set
        End Property

        Public Property Bitmask As Integer
            Get
                _node.Properties.TryGetValue("bitmask", Bitmask)
            End Get
            Set(value As Integer)
                _node.Properties("bitmask") = value
            End Set
        End Property

        Public Property Prop As Tags
            Get
                _node.Properties.TryGetValue("prop", Prop)
            End Get
            Set(value As Tags)
                _node.Properties("prop") = value
            End Set
        End Property

        Public Shared Widening Operator CType(var As TreeNode(Of Enums.RestrictionTypes)) As BitmaskNode
            Return New BitmaskNode(var)
        End Operator

    End Class
End Namespace

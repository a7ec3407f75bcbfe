' Typed view over a CompareProps restriction node that compares two property tags using an
' operator. The left and right tags are stored under "prop1" and "prop2", and the operator under
' "operator", in the wrapped node's Properties. Getters return the default when a key is absent,
' and setters write straight into the node, so the wrapper holds no state of its own.
Namespace Wrappers.Restrictions
    Public Class PropCompareNode

        Private _node As TreeNode(Of Enums.RestrictionTypes)

        Public Sub New(node As TreeNode(Of Enums.RestrictionTypes))

            ' This rejects nodes of any other type, so the widening conversion below can throw.
            If Not node.Value = Enums.RestrictionTypes.CompareProps Then Throw New InvalidCastException("The provided node is not a RestrionTypes.CompareProps node")
            _node = node

        End Sub

        Public Property LeftProp As Tags
            Get
                _node.Properties.TryGetValue("prop1", LeftProp)
            End Get
            Set(value As Tags)
                _node.Properties("prop1") = value
            End Set
        End Property

        Public Property RightProp As Tags
            Get
                _node.Properties.TryGetValue("prop2", RightProp)
            End Get
            Set(value As Tags)
                _node.Properties("prop2") = value
            End Set
        End Property

        Public Property [Operator] As Enums.Operators
            Get
                _node.Properties.TryGetValue("operator", [Operator])
            End Get
            Set(value As Enums.Operators)
                _node.Properties("operator") = value
            End Set
        End Property


        Public Shared Widening Operator CType(var As TreeNode(Of Enums.RestrictionTypes)) As PropCompareNode
            Return New PropCompareNode(var)
        End Operator

    End Class
End Namespace

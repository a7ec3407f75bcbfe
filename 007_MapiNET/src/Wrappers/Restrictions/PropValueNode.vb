' Typed view over a Property restriction node that holds a tag, a value and an operator under
' "prop", "value" and "operator" in the node's Properties. Value is untyped, so any object can be
' stored and the caller must know its type. Unset fields read as defaults, and every write goes
' directly into the wrapped node.
Namespace Wrappers.Restrictions

    Public Class PropValueNode

        Private _node As TreeNode(Of Enums.RestrictionTypes)

        Public Sub New(node As TreeNode(Of Enums.RestrictionTypes))

            ' The check in the constructor also makes the widening CType below throw for other
            ' node types.
            If Not node.Value = Enums.RestrictionTypes.Property Then Throw New InvalidCastException("The provided node is not a RestrionTypes.Property node")
            _node = node

        End Sub

        Public Property Prop As Tags
            Get
                _node.Properties.TryGetValue("prop", Prop)
            End Get
            Set(value As Tags)
                _node.Properties("prop") = value
            End Set
        End Property

        Public Property Value
            Get
                ' Starting from Nothing means an unset value is returned as Nothing.
                Dim g As Object = Nothing
                _node.Properties.TryGetValue("value", g)
                Return g
            End Get
            Set(value)
                _node.Properties("value") = value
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

        Public Shared Widening Operator CType(var As TreeNode(Of Enums.RestrictionTypes)) As PropValueNode
            Return New PropValueNode(var)
        End Operator

    End Class

End Namespace

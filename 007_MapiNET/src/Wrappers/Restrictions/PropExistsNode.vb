' Typed view over an Exist restriction node, whose only field is the property tag kept under
' "prop" in the node's Properties; an unset tag reads as the default.
Namespace Wrappers.Restrictions
    Public Class PropExistsNode

        Private _node As TreeNode(Of Enums.RestrictionTypes)

        Public Sub New(node As TreeNode(Of Enums.RestrictionTypes))

            ' Because of this check, the implicit conversion throws for nodes of any other type.
            If Not node.Value = Enums.RestrictionTypes.Exist Then Throw New InvalidCastException("The provided node is not a RestrionTypes.Exist node")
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

        Public Shared Widening Operator CType(var As TreeNode(Of Enums.RestrictionTypes)) As PropExistsNode
            Return New PropExistsNode(var)
        End Operator

    End Class
End Namespace

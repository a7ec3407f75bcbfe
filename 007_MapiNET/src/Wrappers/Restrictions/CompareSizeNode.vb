' Typed view over a Size restriction node, storing the property tag, size and operator in the
' node's Properties under "prop", "size" and "operator". Each getter uses TryGetValue on the
' getter's own result, so an unset field reads as its type's default instead of throwing. Writes
' go directly into the shared node.
Namespace Wrappers.Restrictions
    Public Class CompareSizeNode

        Private _node As TreeNode(Of Enums.RestrictionTypes)

        Public Sub New(node As TreeNode(Of Enums.RestrictionTypes))

            ' This rejects nodes of any other type, and the widening CType at the end throws for
            ' them too.
            If Not node.Value = Enums.RestrictionTypes.Size Then Throw New InvalidCastException("The provided node is not a RestrionTypes.Size node")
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
        Public Property Size As Integer
            Get
                _node.Properties.TryGetValue("size", Size)
            End Get
            Set(value As Integer)
                _node.Properties("size") = value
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

        Public Shared Widening Operator CType(var As TreeNode(Of Enums.RestrictionTypes)) As CompareSizeNode
            Return New CompareSizeNode(var)
        End Operator

    End Class
End Namespace

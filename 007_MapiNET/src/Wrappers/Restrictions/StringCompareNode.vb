' Typed view over a Content restriction node, with the tag under "prop", the comparison string
' under "value" and a FuzzyLevels setting under "operator". The value key is the same one
' PropValueNode uses, but here it is read as a String, and an unset string reads as Nothing.
' Writes go directly into the wrapped node.
Namespace Wrappers.Restrictions
    Public Class StringCompareNode

        Private _node As TreeNode(Of Enums.RestrictionTypes)

        Public Sub New(node As TreeNode(Of Enums.RestrictionTypes))

            ' Other node types are rejected here, so the implicit conversion can throw.
            If Not node.Value = Enums.RestrictionTypes.Content Then Throw New InvalidCastException("The provided node is not a RestrionTypes.Content node")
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

        Public Property CompareTo As String
            Get
                _node.Properties.TryGetValue("value", CompareTo)
            End Get
            Set(value As String)
                _node.Properties("value") = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other nodes, the "operator" key here holds a FuzzyLevels value instead of an
        ''' Operators value.
        ''' </summary>
        Public Property [Operator] As Enums.FuzzyLevels
            Get
                _node.Properties.TryGetValue("operator", [Operator])
            End Get
            Set(value As Enums.FuzzyLevels)
                _node.Properties("operator") = value
            End Set
        End Property

        Public Shared Widening Operator CType(var As TreeNode(Of Enums.RestrictionTypes)) As StringCompareNode
            Return New StringCompareNode(var)
        End Operator

    End Class
End Namespace

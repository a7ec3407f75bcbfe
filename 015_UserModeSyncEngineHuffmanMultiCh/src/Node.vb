''' <summary>
''' Huffman tree node: ID is the weight, Value the leaf string, and BranchBit the bit on the edge
''' from its parent.
''' </summary>
Public Class Node
    Public parent As Node
    Public Value As String
    Public ID As Decimal

    Public Zero As Node
    Public One As Node

    Public BranchBit As Integer

    Public Overrides Function ToString() As String
        Return String.Format("ID = {0}; Value = {1}", ID, Value)
    End Function

End Class

' Builds a Huffman code whose symbols are single bytes plus byte runs of two to four bytes that
' repeat in a sample text, and keeps the resulting lookup tables. Build counts the sample's bytes
' and runs and gives every byte value a leaf. It turns the counts into shares, lets the fixed
' table set or raise single-character weights, and merges the two lightest nodes until one root is
' left. The root's weight and children are copied onto the tree object itself. Each leaf's code is
' then read by climbing parent links back to the root.
Imports System.Text

''' <summary>
''' One node of the code tree. Leaves hold their symbol in Value and merged nodes leave it empty; ID
''' is the weight, and OZ is the bit on the edge from the parent to this node.
''' </summary>
Public Class HuffmanNode
    Public parent As HuffmanNode
    Public Value As String
    Public ID As Decimal
    Public Zero As HuffmanNode
    Public One As HuffmanNode
    Public OZ As Integer
    Public Overrides Function ToString() As String
        Return String.Format("ID = {0}; Value = {1}", ID, Value)
    End Function
End Class

Public Class HuffmanTree
    Inherits HuffmanNode
    ''' <summary>
    ''' Maps each symbol to its bit code, first bit nearest the root.
    ''' </summary>
    Friend CharIndex As New Dictionary(Of String, BitArray)
    ''' <summary>
    ''' Every leaf, heaviest first once Build has run.
    ''' </summary>
    Friend SortedNodes As New List(Of HuffmanNode)
    Friend NodeIndex As New Dictionary(Of String, HuffmanNode)
    Private engFreq As New Dictionary(Of Char, Double)
    Private usingDefault As Boolean
    Private Shared _defaultTree As New HuffmanTree

    Public Shared ReadOnly Property DefaultInstance As HuffmanTree
        Get
            Return _defaultTree
        End Get
    End Property

    ''' <summary>
    ''' Field initialisers run before this body, so the shared instance exists and is built before
    ''' DefaultInstance can return it.
    ''' </summary>
    Shared Sub New()
        _defaultTree.BuildDefault()
    End Sub

    ''' <summary>
    ''' Puts the first bit in the highest used position: bits 1,0,1 give binary 101, which is 5.
    ''' </summary>
    Private Function BitsToLong(bits As BitArray) As ULong
        Dim result As ULong
        For i = 0 To bits.Length - 1
            If bits(i) Then result = result Or 1
            If i < bits.Length - 1 Then
                result = result << 1
            End If
        Next
        Return result
    End Function

    Public Sub New()
        ' Build reads the fixed table, so it must be filled before any Build call.
        BuildETAOIN()
    End Sub

    Private Sub BuildETAOIN()
        ' Fixed weights in percent for single characters; Build uses them as the weight, or as a
        ' floor for the weight, of those symbols.
        engFreq.Add(" ", 20.7)
        engFreq.Add("e", 12.7)
        engFreq.Add("t", 9.05)
        engFreq.Add("a", 8.16)
        engFreq.Add("o", 7.5)
        engFreq.Add("i", 6.96)
        engFreq.Add("n", 6.74)
        engFreq.Add("s", 6.32)
        engFreq.Add("h", 6.09)
        engFreq.Add("r", 5.98)
        engFreq.Add("d", 4.25)
        engFreq.Add("l", 4.02)
        engFreq.Add("c", 2.78)
        engFreq.Add("u", 2.78)
        engFreq.Add("m", 2.75)
        engFreq.Add("w", 2.4)
        engFreq.Add("f", 2.36)
        engFreq.Add("g", 2.22)
        engFreq.Add("y", 1.97)
        engFreq.Add("p", 1.92)
        engFreq.Add("b", 1.49)
        engFreq.Add("v", 9.7)
        engFreq.Add("k", 7.7)
        engFreq.Add("j", 1.5)
        engFreq.Add("x", 1.4)
        engFreq.Add("q", 0.9)
        engFreq.Add("z", 0.7)
        'Frequency of space-invaders in code-output
        engFreq.Add("\", 3)
        engFreq.Add(".", 4)
        engFreq.Add(",", 1)
        engFreq.Add("?", 2)
        engFreq.Add("!", 1)
    End Sub
    Public Sub BuildDefault()
        usingDefault = True
        ' With an empty sample only the filler weights exist, and the fixed table then replaces
        ' them for the characters it lists.
        Build("", True)
    End Sub
    Public Sub Build(inputData As String)
        usingDefault = False
        Build(inputData, False)
    End Sub
    Private Sub Build(inputData As String, skipMultiChar As Boolean)
        ' Counting works on UTF-8 bytes, each made into a one-character string by Chr, so a
        ' multi-byte character yields several symbols.
        Dim buff = Encoding.UTF8.GetBytes(inputData)
        CharIndex.Clear()
        SortedNodes.Clear()
        NodeIndex.Clear()
        Dim stats As New Dictionary(Of String, Decimal)
        For Each b In buff
            If stats.ContainsKey(Chr(b)) Then
                stats(Chr(b)) += 1
            Else
                stats(Chr(b)) = 1
            End If
        Next
        ' Gives each byte value missing from the sample a weight just above 0.5, so it still gets
        ' a code. Lower values get slightly more: code 1 gets 0.500255 and code 255 gets 0.500001,
        ' which keeps their weights apart.
        For code = 1 To 255
            If Not stats.ContainsKey(Chr(code)) Then
                stats(Chr(code)) = 0.5 + Convert.ToDouble(CDec(256 - code) / 1000000)
            End If
        Next

        ' The null character ends up with weight 0 even when the sample contains zero bytes.
        stats("" + vbNullChar) = 0D
        If Not skipMultiChar Then
            ' Each overlapping pair adds its length, 2, per occurrence; the triples and quads
            ' below add 3 and 4.
            For c = 0 To buff.Length - 2
                Dim key = Chr(buff(c)) & Chr(buff(c + 1))
                If stats.ContainsKey(key) Then
                    stats(key) += 2
                Else
                    stats(key) = 2
                End If
            Next

            For c = 0 To buff.Length - 3
                Dim key = Chr(buff(c)) & Chr(buff(c + 1)) & Chr(buff(c + 2))
                If stats.ContainsKey(key) Then
                    stats(key) += 3

                Else
                    stats(key) = 3

                End If
            Next

            For c = 0 To buff.Length - 4
                Dim key = Chr(buff(c)) & Chr(buff(c + 1)) & Chr(buff(c + 2)) & Chr(buff(c + 3))
                If stats.ContainsKey(key) Then
                    stats(key) += 4

                Else
                    stats(key) = 4
                End If
            Next
        End If
        ' A run survives only if its total is at least twice its length, that is if it occurs twice
        ' or more: a pair seen twice has 4.
        For Each x In stats.ToArray
            ' For the sample abab, ab reaches 4 and stays, while ba (2), aba and bab (3 each) and
            ' abab (4) are dropped; single bytes are never dropped.
            If x.Key.Length > 1 Then
                If x.Value < x.Key.Length * 2 Then
                    stats.Remove(x.Key)
                End If
            End If
        Next
        'Probability counts
        Dim d As New Dictionary(Of String, Double)
        Dim total = stats.Sum(Function(c) c.Value)
        For Each kvp In stats
            ' In percent as the fixed frequencies. The default tree keeps the plain share, as the
            ' text coded with it must still decode.
            d(kvp.Key) = kvp.Value / total * If(usingDefault, 1, 100)
            If kvp.Key.Length = 1 AndAlso engFreq.ContainsKey(kvp.Key) Then
                If usingDefault Then
                    d(kvp.Key) = engFreq(kvp.Key)
                Else
                    If d(kvp.Key) < engFreq(kvp.Key) Then
                        d(kvp.Key) = engFreq(kvp.Key)
                    End If
                End If
            End If
        Next
        Dim _nodes As New List(Of HuffmanNode)
        For Each kvp In d
            Dim hn As New HuffmanNode With {.ID = kvp.Value, .Value = kvp.Key}
            _nodes.Add(hn)
            SortedNodes.Add(hn)
        Next
        Dim comparer As New nodeComparer
        SortedNodes.Sort(comparer)
        SortedNodes.Reverse()
        _nodes.Sort(comparer)

        ' There are always at least 256 leaves, so the loop runs and the root has two children,
        ' giving every symbol at least one bit.
        While _nodes.Count > 1
            Dim nd1 = _nodes(0)
            _nodes.RemoveAt(0)
            Dim nd2 = _nodes(0)
            ' The lighter node takes the 0 edge with OZ left at 0. Each node is merged only once,
            ' so its OZ is set at most once.
            nd2.OZ = 1
            _nodes.RemoveAt(0)

            Dim newNode As New HuffmanNode With {.ID = nd1.ID + nd2.ID, .Zero = nd1, .One = nd2}
            newNode.Zero.parent = newNode
            newNode.One.parent = newNode

            _nodes.Add(newNode)
            ' Merged nodes have no Value, so the comparer sorts them after leaves of equal weight.
            _nodes.Sort(comparer)
        End While
        ' The children's parent links still point at _nodes(0), not at this object, which is why
        ' the climb below stops there.
        ID = _nodes(0).ID
        Zero = _nodes(0).Zero
        One = _nodes(0).One

        For Each n In SortedNodes
            Dim x = n
            Dim bits As New List(Of Boolean)
            Do Until x Is _nodes(0)
                ' Inserting at the front while climbing gives root-first order; OZ 1 becomes True
                ' and 0 becomes False.
                bits.Insert(0, x.OZ)
                x = x.parent
            Loop
            CharIndex(n.Value) = New BitArray(bits.ToArray)
            NodeIndex(n.Value) = n
        Next

    End Sub

    Private Class nodeComparer
        Inherits Comparer(Of HuffmanNode)
        ''' <summary>
        ''' Orders by weight, then puts nodes without Value last, then longer symbols first, then by
        ''' string comparison, so equal weights sort the same way each time.
        ''' </summary>
        Public Overrides Function Compare(x As HuffmanNode, y As HuffmanNode) As Integer
            Dim result = x.ID.CompareTo(y.ID)
            If result = 0 Then
                If String.IsNullOrEmpty(x.Value) AndAlso String.IsNullOrEmpty(y.Value) Then Return 0
                If String.IsNullOrEmpty(x.Value) Then Return 1
                If String.IsNullOrEmpty(y.Value) Then Return -1
                result = x.Value.Length.CompareTo(y.Value.Length) * -1
                If result = 0 Then result = x.Value.CompareTo(y.Value)
            End If
            Return result
        End Function
    End Class



End Class

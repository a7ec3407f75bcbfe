' Builds a Huffman code over single bytes and, for custom input, over 2 to 4 byte runs that
' repeat, weighting them by counts raised to an English frequency table. The constructor fills
' that table, then Build or BuildDefault clears and refills three indexes: bit codes per string,
' leaf per string, and leaves sorted by weight. The finished root's ID, Zero and One are copied
' onto the Tree itself. A shared instance is built once from empty input. The indexes are empty
' until a Build call has run.
Imports System.Text

Public Class Tree
    Inherits Node

    Public Sub New()
        BuildETAOIN()
    End Sub

    ''' <summary>
    ''' Maps each leaf string to its code, read from the root down.
    ''' </summary>
    Friend CharIndex As New Dictionary(Of String, BitArray)
    ''' <summary>
    ''' Every leaf, heaviest first once Build has finished.
    ''' </summary>
    Friend SortedNodes As New List(Of Node)
    Friend NodeIndex As New Dictionary(Of String, Node)

    ''' <summary>
    ''' Packs bits with the first bit as most significant: {1,0,1} gives 1, then 2, then 4, then 5;
    ''' bits beyond 64 push the leading ones out.
    ''' </summary>
    Private Function BitsToLong(bits As BitArray) As ULong
        Dim res As ULong = 0

        For i As Integer = 0 To bits.Length - 1
            If bits(i) Then
                res = res Or 1
            End If
            If i < bits.Length - 1 Then
                res <<= 1
            End If
        Next

        Return res
    End Function


    ''' <summary>
    ''' Englische Buchstabenhäufigkeit https://de.wikipedia.org/wiki/Buchstabenhäufigkeit
    ''' </summary>
    Private engFreq As New Dictionary(Of Char, Double)
    ''' <summary>
    ''' Called only from the constructor; Dictionary.Add throws on an existing key, so a second call
    ''' on one instance would fail.
    ''' </summary>
    Private Sub BuildETAOIN()

        'Nicht auf genauen prozent werte achten da muster vom sender bekannt ist.
        'z.B. Leerzeichen immer 20,7% aller zeichen
        'da das leerzeichen die häufigsten strings anderer zeichen bildet ist das viel wichtiger als buchstaben e = 12,7%, 
        'da dann immer space + X als kombinationsstring rauskommt, was das e verdrängt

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

        'Sonderzeichen aus replace (interne sonder zeichen)
        engFreq.Add("\", 3.0)

        'sätzezeichen andere wurden ignoriert
        engFreq.Add(".", 4.0)
        engFreq.Add(",", 1.0)
        engFreq.Add("?", 2.0)
        engFreq.Add("!", 1.0)
    End Sub

    ''' <summary>
    ''' With usingDefault set, table characters take their English value directly, while every other
    ''' byte keeps a raw share near 0.5/127.53 ≈ 0.0039, so the table characters get the short
    ''' codes.
    ''' </summary>
    Public Sub BuildDefault()
        usingDefault = True
        Build("", True)
    End Sub

    ''' <summary>
    ''' Clears usingDefault so counted shares are scaled to percent before being compared with the
    ''' English table.
    ''' </summary>
    Public Sub Build(inputData As String)
        usingDefault = False
        Build(inputData, False)
    End Sub

    Private usingDefault As Boolean
    Private Sub Build(inputData As String, skipMultiChar As Boolean)
        Dim byteInput As Byte() = System.Text.Encoding.UTF8.GetBytes(inputData)

        ' Each build replaces the previous code completely.
        CharIndex.Clear()
        SortedNodes.Clear()
        NodeIndex.Clear()

        Dim charFreq As New Dictionary(Of String, Decimal)

        'Einzelne Chars zählen
        For Each ByteChar As Byte In byteInput
            ' Each UTF-8 byte becomes a one-character string through Chr, so non-ASCII text is
            ' counted byte by byte.
            If charFreq.ContainsKey(Chr(ByteChar)) Then
                charFreq(Chr(ByteChar)) += 1
            Else
                charFreq(Chr(ByteChar)) = 1
            End If
        Next


        'Alle Chars falls nicht existent hinzufügen, Decimal Range 7.9x10^28
        'Damit wird verhindert das zB z (0.7) vergessen wird und 0 als häufigkeit hat.
        For i = 1 To 255
            If Not charFreq.ContainsKey(Chr(i)) Then
                ' Bytes that never appear get a weight just above 0.5, falling with the code: 1
                ' gives 0.500255 and 255 gives 0.500001, so no two filler weights are equal.
                charFreq(Chr(i)) = (256 - i) / 1000000D + 0.5
            End If
        Next
        'Null isn nicht druckbar
        charFreq(vbNullChar) = 0

        ' Each occurrence of a run adds its own length, so a run seen n times weighs n times its
        ' length.
        If Not skipMultiChar Then
            'Aufeinanderfolgende Chars zählen 2-4 Chars

            '2 chars
            For i As Integer = 0 To byteInput.Length - 2
                Dim key As String = Chr(byteInput(i)) + Chr(byteInput(i + 1))
                If charFreq.ContainsKey(key) Then
                    charFreq(key) += 2
                Else
                    charFreq(key) = 2
                End If
            Next

            '3 chars
            For i As Integer = 0 To byteInput.Length - 3
                Dim key As String = Chr(byteInput(i)) + Chr(byteInput(i + 1)) + Chr(byteInput(i + 2))
                If charFreq.ContainsKey(key) Then
                    charFreq(key) += 3
                Else
                    charFreq(key) = 3
                End If
            Next

            '4 chars
            For i As Integer = 0 To byteInput.Length - 4
                Dim key As String = Chr(byteInput(i)) + Chr(byteInput(i + 1)) + Chr(byteInput(i + 2)) + Chr(byteInput(i + 3))
                If charFreq.ContainsKey(key) Then
                    charFreq(key) += 4
                Else
                    charFreq(key) = 4
                End If
            Next
        End If

        ' Iterates a copy, because removing keys while enumerating the dictionary itself would
        ' throw.
        For Each pair In charFreq.ToArray
            'Mindestens 2 fach vorkommend
            If pair.Key.Length > 1 AndAlso pair.Value < pair.Key.Length * 2 Then
                charFreq.Remove(pair.Key)
            End If
        Next

        Dim charProp As New Dictionary(Of String, Double)

        Dim total As Decimal = charFreq.Sum(Function(freq) freq.Value)

        For Each entry In charFreq
            ' Share of the total weight, in percent as the English table. The default tree keeps
            ' the plain share, as the text coded with it must still decode.
            charProp(entry.Key) = entry.Value / total * If(usingDefault, 1, 100)

            ' For a custom build, a table character only ever rises: if 'e' is 5% of the weight,
            ' it becomes 12.7.
            If entry.Key.Length = 1 AndAlso engFreq.ContainsKey(entry.Key) Then
                If usingDefault Then
                    charProp(entry.Key) = engFreq(entry.Key)
                ElseIf charProp(entry.Key) < engFreq(entry.Key) Then
                    charProp(entry.Key) = engFreq(entry.Key)
                End If
            End If
        Next

        Dim pq As New List(Of Node)

        For Each prop In charProp
            Dim n As New Node With {
                .ID = prop.Value,
                .Value = prop.Key
                }
            pq.Add(n)
            SortedNodes.Add(n)
        Next

        ' The comparer orders by weight and then breaks ties, so the same input always yields the
        ' same tree.
        Dim nc As New nodeComparer
        SortedNodes.Sort(nc)
        SortedNodes.Reverse()

        ' The queue is ascending, so the two lightest nodes are at the front.
        pq.Sort(nc)

        Dim s1 As Node
        Dim s2 As Node
        While pq.Count > 1
            ' The lightest node goes to the Zero side and keeps BranchBit 0. The next one goes to
            ' the One side. Their parent carries the summed weight and is sorted back into the
            ' queue. At least 256 single-byte entries exist, so the loop always runs.
            s1 = pq(0)
            pq.RemoveAt(0)

            s2 = pq(0)
            s2.BranchBit = 1
            pq.RemoveAt(0)

            Dim c As New Node With {
            .ID = s1.ID + s2.ID,
            .Zero = s1,
            .One = s2
            }
            c.Zero.parent = c
            c.One.parent = c

            pq.Add(c)
            pq.Sort(nc)
        End While

        ' The children still point to pq(0) as their parent rather than to this Tree, which is why
        ' the code walk below stops at pq(0).
        ID = pq.Item(0).ID
        Zero = pq.Item(0).Zero
        One = pq.Item(0).One

        For Each Sortnode In SortedNodes
            Dim it As Node = Sortnode
            Dim bits As New List(Of Boolean)
            ' Climbs from the leaf to the root and inserts each bit at the front so the code reads
            ' from root to leaf: a leaf reached by One and then Zero gets {True, False}.
            While it IsNot pq(0)
                bits.Insert(0, it.BranchBit)
                it = it.parent
            End While

            CharIndex(Sortnode.Value) = New BitArray(bits.ToArray)
            NodeIndex(Sortnode.Value) = Sortnode
        Next

    End Sub

    Private Class nodeComparer
        Inherits Comparer(Of Node)

        ''' <summary>
        ''' Ascending by weight. On a tie, a node without a Value sorts after a leaf, longer strings
        ''' come before shorter ones, and String.CompareTo decides the rest.
        ''' </summary>
        Public Overrides Function Compare(x As Node, y As Node) As Integer
            Dim res As Integer = x.ID.CompareTo(y.ID)

            If res = 0 Then
                If String.IsNullOrEmpty(x.Value) AndAlso String.IsNullOrEmpty(y.Value) Then
                    Return 0
                ElseIf String.IsNullOrEmpty(x.Value) Then
                    Return 1
                ElseIf String.IsNullOrEmpty(y.Value) Then
                    Return -1
                End If

                'multichar kommt höher
                res = x.Value.Length.CompareTo(y.Value.Length) * -1

                If res = 0 Then
                    res = x.Value.CompareTo(y.Value)
                End If
            End If
            Return res
        End Function

    End Class

    ''' <summary>
    ''' The instance constructor fills the English table first, then the shared constructor builds
    ''' the default code on it.
    ''' </summary>
    Private Shared _defaultTree As New Tree

    Shared Sub New()
        _defaultTree.BuildDefault()
    End Sub

    Public Shared ReadOnly Property DefaultInstance As Tree
        Get
            Return _defaultTree
        End Get
    End Property

End Class

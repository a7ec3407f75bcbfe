Imports System.Security

Public Class FZTests
    ''' <summary>
    ''' A value type, so the graph carries a structure both as a field and boxed inside Items, where
    ''' the test casts it back to Pair.
    ''' </summary>
    Public Structure Pair
        Public Key As String
        Public Value As Integer
    End Structure

    ''' <summary>
    ''' Each field holds a different kind of value, so one round trip covers arrays, a nested
    ''' object, a shared reference, a date, a structure, an enum, a dictionary, a SecureString and a
    ''' StringBuilder.
    ''' </summary>
    Public Class Node
        Public Name As String
        Public Numbers As Integer()
        Public Words As String()
        Public Items As Object()
        Public Child As Node
        Public SharedNode As Node
        Public [When] As Date
        Public Point As Pair
        Public Kind As DayOfWeek
        Public Table As Dictionary(Of String, Object)
        Public Secret As SecureString
        Public Note As StringBuilder
    End Class

    ''' <summary>
    ''' NetworkCredential turns the SecureString back into an ordinary string through its Password
    ''' property, so the tests can compare the text.
    ''' </summary>
    Private Shared Function Plain(s As SecureString) As String
        Return New Net.NetworkCredential("", s).Password
    End Function

    ''' <summary>
    ''' Runs the same graph twice, once with compress True and once with False, so both forms must
    ''' thaw to the same values.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ObjectGraphRoundTrips(compress As Boolean)
        Dim shared1 As New Node With {.Name = "shared"}
        ' shared1 is reached three ways (root.SharedNode, Child.SharedNode and Items(3)), Words
        ' holds a Nothing and a repeated "a", and Table uses a case-insensitive comparer, which
        ' the lookup with "ONE" below only finds if that comparer comes back too.
        Dim root As New Node With {
            .Name = "root", .Numbers = {1, 2, 3}, .Words = {"a", Nothing, "root", "a"},
            .[When] = New Date(2020, 5, 6, 7, 8, 9), .Point = New Pair With {.Key = "k", .Value = 7}, .Kind = DayOfWeek.Friday,
            .Child = New Node With {.Name = "child", .SharedNode = shared1},
            .SharedNode = shared1,
            .Items = New Object() {"text", 42, Nothing, shared1, New Integer() {9}, 2.5, New Pair With {.Key = "p", .Value = 1}},
            .Table = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"one", 1}, {"two", "zwei"}}}

        Dim back = DirectCast(FZ.Thaw(FZ.Freeze(root, compress)), Node)

        Assert.Equal("root", back.Name)
        Assert.Equal(New Integer() {1, 2, 3}, back.Numbers)
        Assert.Equal(New String() {"a", Nothing, "root", "a"}, back.Words)
        Assert.Equal(root.[When], back.[When])
        Assert.Equal("k", back.Point.Key)
        Assert.Equal(7, back.Point.Value)
        Assert.Equal(DayOfWeek.Friday, back.Kind)
        Assert.Equal("child", back.Child.Name)
        Assert.Equal("shared", back.SharedNode.Name)
        ' Assert.Same checks identity, so all three paths must lead to one thawed object rather
        ' than to separate copies.
        Assert.Same(back.SharedNode, back.Child.SharedNode)
        Assert.Same(back.SharedNode, back.Items(3))
        Assert.Equal("text", back.Items(0))
        ' The comparison is made as Object, so 42 must come back boxed as an Integer; a Long or
        ' Double of the same value would not be equal.
        Assert.Equal(42, back.Items(1))
        Assert.Null(back.Items(2))
        Assert.Equal(New Integer() {9}, back.Items(4))
        Assert.Equal(2.5, back.Items(5))
        Assert.Equal("p", DirectCast(back.Items(6), Pair).Key)
        Assert.Equal(1, back.Table("ONE"))
        Assert.Equal("zwei", back.Table("two"))
    End Sub

    <Fact>
    Public Sub NestedMultiDimensionalByteArrayFailsToFreeze()
        ' New Byte(1, 1) {} is a two-dimensional 2×2 array, and the test expects Freeze to throw
        ' RankException for it rather than write it.
        Dim root As New Node With {.Items = New Object() {New Byte(1, 1) {}}}
        Assert.Throws(Of RankException)(Function() FZ.Freeze(root))
    End Sub

    <Fact>
    Public Sub EmptyNestedArrayKeepsItsElementType()
        ' The inner Node() has no elements to show its type, so the assertion passes only if the
        ' array's own element type was written.
        Dim back = DirectCast(FZ.Thaw(FZ.Freeze(New Node With {.Items = New Object() {New Node() {}}})), Node)
        Assert.IsType(Of Node())(back.Items(0))
    End Sub

    <Fact>
    Public Sub StringAfterStringBuildersOfSameTextThawsAsString()
        ' Both StringBuilders and the final string hold the same empty text; the assertions check
        ' that the string does not thaw as a third StringBuilder and the builders do not thaw as
        ' strings.
        Dim root As New Node With {.Items = New Object() {New Node With {.Note = New StringBuilder()}, New StringBuilder(), ""}}
        Dim back = DirectCast(FZ.Thaw(FZ.Freeze(root)), Node)
        Assert.IsType(Of StringBuilder)(DirectCast(back.Items(0), Node).Note)
        Assert.IsType(Of StringBuilder)(back.Items(1))
        Assert.IsType(Of String)(back.Items(2))
    End Sub

    <Fact>
    Public Sub SecureStringRoundTrips()
        Dim s As New SecureString()
        ' The password includes ö, so characters beyond ASCII are covered.
        For Each c In "pa$$wörd" : s.AppendChar(c) : Next
        ' The SecureString goes first alone through FreezeToBytes, then as a field of a Node
        ' through Freeze.
        Assert.Equal("pa$$wörd", Plain(DirectCast(FZ.Thaw(FZ.FreezeToBytes(s)), SecureString)))
        Dim n = DirectCast(FZ.Thaw(FZ.Freeze(New Node With {.Secret = s})), Node)
        Assert.Equal("pa$$wörd", Plain(n.Secret))
    End Sub
End Class

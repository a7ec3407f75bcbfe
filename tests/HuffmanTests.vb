Imports HuffmanMultiChar

''' <summary>
''' HuffmanCompress and HuffmanDecompress are imported from HuffmanMultiChar; each test checks that
''' decompressing gives back exactly the original text.
''' </summary>
Public Class HuffmanTests
    ''' <summary>
    ''' One case is a folder path with backslashes and spaces, and the other mixes accented letters
    ''' with characters beyond Latin-1.
    ''' </summary>
    <Theory>
    <InlineData("Inbox\Sub folder\Meeting notes")>
    <InlineData("Héllo wörld – ünïcode ✓ Á")>
    Public Sub CompressesAndDecompressesBack(text As String)
        Assert.Equal(text, HuffmanDecompress(HuffmanCompress(text)))
    End Sub

    <Fact>
    Public Sub CustomTreeRoundTripsNonAsciiText()
        Dim tree As New HuffmanTree()
        ' The tree is built from text that holds every character of the string compressed below,
        ' and the same tree is passed to both calls.
        tree.Build("Größe Größe Ärger Ärger")
        Assert.Equal("Größe Ärger", HuffmanDecompress(HuffmanCompress("Größe Ärger", tree), tree))
    End Sub
End Class

''' <summary>
''' Each test reads JSON through a SeekingTextReader, whose character position can be set back, as
''' the last test checks.
''' </summary>
Public Class JsonParserTests
    ''' <summary>
    ''' Each call makes a new reader and parser over the UTF-8 bytes, so a lookup starts at the
    ''' beginning of the text unless one parser is reused.
    ''' </summary>
    Private Shared Function Parser(json As String) As JsonParser
        Return New JsonParser(New SeekingTextReader(New MemoryStream(Encoding.UTF8.GetBytes(json)), Encoding.UTF8))
    End Function

    <Fact>
    Public Sub FindsValuesByNameAndPath()
        Dim json = "{""a"":""x"",""b"":{""c"":42},""d"":[10,20],""g"":true}"
        ' Paths use "\" between nesting levels and a zero-based "[n]" into arrays, so "d[1]" gives
        ' 20; results come back as text without their quotes.
        Assert.Equal("x", Parser(json).FindValue("a"))
        Assert.Equal("42", Parser(json).FindValue("b\c"))
        Assert.Equal("20", Parser(json).FindValue("d[1]"))
        Assert.Equal("true", Parser(json).FindValue("g"))
        Dim p = Parser(json)
        ' An index past the end gives an empty string and FindValueStart with True returns 0, yet
        ' the same parser still finds "a" afterwards.
        Assert.Equal("", p.FindValue("d[5]"))
        Assert.Equal(0, p.FindValueStart("d[5]", True))
        Assert.Equal("x", p.FindValue("a"))
        Dim start = p.FindValueStart("b\c")
        ' The value "42" is two characters long, so its end lies two past its start.
        Assert.Equal(start + 2, p.FindValueEnd())
        ' A nesting level steps over an earlier match that holds a number.
        Assert.Equal("3", Parser("{""a"":1,""b"":2,""a"":3}").FindValue("a(1)"))
    End Sub

    <Fact>
    Public Sub StringWithEscapedQuoteIsWhole()
        Dim json = "{""a"":""say \""hi\"" now"",""b"":1}"
        ' The escaped quotes do not end the string, and the backslashes stay in the result as
        ' written.
        Assert.Equal("say \""hi\"" now", Parser(json).FindValue("a"))
        Assert.Equal("1", Parser(json).FindValue("b"))
    End Sub

    <Fact>
    Public Sub FindsValueFarIntoTheText()
        ' The 3000-character padding puts "v" far from the start, so the search must carry on well
        ' past the opening stretch of text.
        Dim json = "{""pad"":""" & New String("x"c, 3000) & """,""v"":""found""}"
        Assert.Equal("found", Parser(json).FindValue("v"))
    End Sub

    <Fact>
    Public Sub ReaderStepsBackOverTextReadAsAString()
        ' In UTF-8, "é" takes two bytes, so the four characters read here span five bytes, and
        ' character positions no longer match byte positions.
        Dim reader As New SeekingTextReader(New MemoryStream(Encoding.UTF8.GetBytes("aébcd")), Encoding.UTF8)
        Assert.Equal("aébc", reader.ReadString(4))
        ' Moves back to character 1, the "é", after the reader has already passed it.
        reader.CharPosition = 1
        Assert.Equal("é"c, reader.ReadChar())
        Assert.Equal("bcd", reader.ReadLine())
        Assert.Equal(-1, reader.Read())
        ' A reader opened from a path lets go of its file when disposed.
        Dim path = IO.Path.GetTempFileName()
        Call New SeekingTextReader(path, Encoding.UTF8).Dispose()
        ' Opening with FileShare.None fails while any other handle is open, so this succeeds only
        ' if Dispose released the file.
        IO.File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        IO.File.Delete(path)
    End Sub
End Class

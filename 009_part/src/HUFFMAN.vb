''' <summary>
''' The length-prefixed form of 004's Huffman coder (HuffmanMultiChar.Extensions) that the tracking
''' records use: a 7-bit length prefix, low group first, then the coded bytes. A tree of Nothing is
''' the coder's default tree.
''' </summary>
Public Module HUFFMAN
    Public Function CompressWithLengthPrefix(stringIn As String, tree As HuffmanMultiChar.HuffmanTree) As Byte()
        Dim data = HuffmanMultiChar.Extensions.HuffmanCompress(If(stringIn, ""), tree)
        Dim dataLen = CUInt(data.Length)
        Dim ret As New List(Of Byte)
        While dataLen >= &H80UI
            ret.Add(CByte((dataLen Or &H80UI) And &HFFUI))
            dataLen >>= 7
        End While
        ret.Add(CByte(dataLen))
        ret.AddRange(data)
        Return ret.ToArray
    End Function

    Public Function ReadLengthPrefix(rdr As IO.BinaryReader) As Integer
        Dim len = 0, shift = 0
        Do
            If shift = 35 Then Throw New FormatException("The compressed data length prefix is corrupted.")
            Dim byteVal = rdr.ReadByte()
            len = len Or ((byteVal And &H7F) << shift)
            shift += 7
            If (byteVal And &H80) = 0 Then Exit Do
        Loop
        Return len
    End Function

    Public Function Decompress(data As Byte(), tree As HuffmanMultiChar.HuffmanTree) As String
        If data Is Nothing OrElse data.Length = 0 Then Return ""
        Return HuffmanMultiChar.Extensions.HuffmanDecompress(data, tree)
    End Function
End Module

''' <summary>
''' Wraps SmazSharp string compression and can add a length prefix written as a base-128 varint.
''' Each prefix byte carries seven bits of the length, low bits first, with the high bit set on all
''' but the last byte. For example, 300 compressed bytes give the prefix AC 02. Both readers decode
''' this prefix and throw FormatException if a fifth byte still has its high bit set. An empty
''' string or Nothing compresses to no bytes, and an empty array or a lone zero byte decompresses to
''' an empty string.
''' </summary>
Public Module SMAZ
    Public Function CompressWithLengthPrefix(stringIn As String) As Byte()
        Dim CompressedData = Compress(stringIn)
        Dim dataLen = CUInt(CompressedData.Length)
        Dim retList As New List(Of Byte)()

        While (dataLen >= &H80)
            retList.Add(CType(((dataLen Or &H80UL) And &HFFUL), Byte))
            dataLen >>= 7
        End While

        retList.Add(CType(dataLen, Byte))
        retList.AddRange(CompressedData)
        Return retList.ToArray
    End Function

    Public Function Compress(stringIn As String) As Byte()
        If stringIn = "" Then Return New Byte() {}
        Return SmazSharp.Smaz.Compress(stringIn)
    End Function

    Public Function ReadLengthPrefix(rdr As IO.BinaryReader) As Integer
        Dim len As Integer = 0
        Dim shift = 0

        Do
            If shift = &H23 Then Throw New FormatException("The compressed data length prefix is corrupted.")

            Dim byteVal = rdr.ReadByte()

            len = len Or ((byteVal And &H7F) << shift)
            shift += 7
            If (byteVal And &H80) = 0 Then Exit Do
        Loop

        Return len
    End Function

    Public Function DecompressWithLengthPrefix(data As Byte()) As String
        Dim len = 0
        Dim shift = 0
        Dim byteVal As Byte
        Dim c = 0

        Do
            If shift = &H23 Then Throw New FormatException("The compressed data length prefix is corrupted.")
            byteVal = data(c)
            len = len Or ((byteVal And &H7F) << shift)
            shift += 7
            c += 1
            If (byteVal And &H80) = 0 Then Exit Do
        Loop

        Return Decompress(data.Skip(c).Take(len).ToArray)
    End Function

    Public Function Decompress(data As Byte()) As String
        If data Is Nothing Then Return Nothing
        If data.Length = 0 Then Return ""
        If (data.Length = 1 AndAlso data(0) = 0) Then Return ""

        Return SmazSharp.Smaz.Decompress(data)
    End Function
End Module

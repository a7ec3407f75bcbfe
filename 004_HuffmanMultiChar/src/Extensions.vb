''' <summary>
''' Text is coded from its UTF-8 bytes, so every group and single in a tree's CharIndex is a string
''' of chars each standing for one byte.
''' </summary>
Public Module Extensions

    ' This method will decompress the given byte array data into a String using the given huffman tree. It will decompress as much
    ' data as possible given the data after running out of data in the tree indicates the end of the data. If tree is Nothing
    ' the default tree will be used.
    Public Function HuffmanDecompress(data As Byte(), tree As HuffmanTree) As String
        'If the data given does not have a specific huffman tree, the default tree will be used instead
        If tree Is Nothing Then
            tree = Extensions.DefaultTree
        End If
        'The current byte bits will be shifted out of the array until all have been read (shifted byte is set to 0)
        Dim tmp As Byte() = New Byte(data.Length - 1) {}
        Array.Copy(data, tmp, data.Length)
        'The output result is built with a StringBuilder since a large number of concatenations will be performed
        Dim sbStringOut As New System.Text.StringBuilder()
        Dim currentTreeNode As HuffmanNode = tree 'Start current huffman tree node at root node of tree (since it is also a node)
        ' Bit j is bit j And 7 of byte j \ 8, least-significant first, matching the packing in
        ' HuffmanCompress. For example, byte 0x06 yields 0, 1, 1, 0, 0, 0, 0, 0.
        For j = 0 To tmp.Length * 8 - 1 Step 1
            Dim [option] As Integer = (tmp(j \ 8) And 1)
            'Shift to next bit in the current byte that shift is being processed
            tmp(j \ 8) = tmp(j \ 8) >> 1
            'Select the node based on the option (0 = zero, 1 = one)
            If [option] <> 0 Then
                currentTreeNode = currentTreeNode.One
            Else
                currentTreeNode = currentTreeNode.Zero
            End If
            ' Only leaves carry a Value. At an inner node it is Nothing and the walk goes on with
            ' the next bit. A leaf value may be a group of several characters, and it is appended
            ' whole.
            If currentTreeNode.Value IsNot Nothing Then
                'If value is not null then a leaf node was selected and the value should be added to the stream
                If currentTreeNode.Value = Chr(0) Then
                    ' Each decoded char stands for one UTF-8 byte that Chr turned into a char
                    ' during compression. The ANSI code page that Chr used maps these chars back to the same
                    ' bytes for the UTF-8 decode to see the original sequence. A two-byte
                    ' character such as é arrives here as two chars.
                    Dim byteConvertedString As Byte() = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(sbStringOut.ToString())
                    Dim decompressedString As String = System.Text.Encoding.UTF8.GetString(byteConvertedString)
                    Return decompressedString
                Else
                    sbStringOut.Append(currentTreeNode.Value)
                    ' Restart at the root after each leaf so the next code is read from its first
                    ' bit.
                    currentTreeNode = tree
                End If
            End If
        Next
        ' Bits ran out without a terminator. The text decoded so far is returned, and the bits of
        ' an unfinished code are dropped.
        Dim byteConvertedStringOut As Byte() = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(sbStringOut.ToString())
        Dim decompressedStringOut As String = System.Text.Encoding.UTF8.GetString(byteConvertedStringOut)
        Return decompressedStringOut
    End Function

    ' This method will decompress the given byte array data into a String using the default huffman tree.
    ' It will decompress as much data as possible given the data after running out of data in the tree indicates the end of the data.
    Public Function HuffmanDecompress(data As Byte()) As String
        Return HuffmanDecompress(data, Extensions.DefaultTree)
    End Function

    Public Function HuffmanCompress(stringIn As String) As Byte()
        Return HuffmanCompress(stringIn, Extensions.DefaultTree)
    End Function

    Public Function HuffmanCompress(stringIN As String, tree As HuffmanTree) As Byte()
        If tree Is Nothing Then
            tree = HuffmanTree.DefaultInstance
        End If

        ' The UTF-8 bytes get one extra zero byte at the end. Coded as Chr(0), it is the
        ' terminator HuffmanDecompress stops on, so the tree must hold a code for Chr(0). An empty
        ' string encodes only the terminator. A Nothing string makes GetBytes throw.
        Dim bytesIn As Byte() = System.Text.Encoding.UTF8.GetBytes(stringIN).Concat(New Byte(0) {}).ToArray()
        Dim tmpByteList As New List(Of Byte)
        tmpByteList.Add(0) 'Add initial byte to list

        'currByteCounter is the spot in the current byte for the current insert
        Dim currByteCounter As Integer = 0

        'Dictionary<key string, bit array>
        Dim charIndex As Dictionary(Of String, BitArray) = tree.CharIndex

        For bytesInIndex = 0 To bytesIn.Length - 1 Step 1
            'Super inefficient for multiple compares
            'Quads and triples
            Dim currQuad As String = Nothing
            ' Window guards are measured against the terminator index T = bytesIn.Length - 1. No
            ' group ever takes in the terminator, so the final Else always codes it alone. For
            ' "Hello", T is 5: the four-byte window exists only at index 0 (0 + 4 < 5), three-byte
            ' windows at 0 and 1, and two-byte windows at 0 to 2.
            If bytesInIndex + 4 < bytesIn.Length - 1 Then
                currQuad = Chr(bytesIn(bytesInIndex)) & Chr(bytesIn(bytesInIndex + 1)) & Chr(bytesIn(bytesInIndex + 2)) & Chr(bytesIn(bytesInIndex + 3))
            End If
            Dim currTrip0 As String = Nothing
            If bytesInIndex + 3 < bytesIn.Length - 1 Then
                currTrip0 = Chr(bytesIn(bytesInIndex)) & Chr(bytesIn(bytesInIndex + 1)) & Chr(bytesIn(bytesInIndex + 2))
            End If
            Dim currTrip1 As String = Nothing
            If bytesInIndex + 4 < bytesIn.Length - 1 Then
                currTrip1 = Chr(bytesIn(bytesInIndex + 1)) & Chr(bytesIn(bytesInIndex + 2)) & Chr(bytesIn(bytesInIndex + 3))
            End If
            'Doubles
            Dim currDbl0 As String = Nothing
            If bytesInIndex + 2 < bytesIn.Length - 1 Then
                currDbl0 = Chr(bytesIn(bytesInIndex)) & Chr(bytesIn(bytesInIndex + 1))
            End If
            Dim currDbl1 As String = Nothing
            If bytesInIndex + 3 < bytesIn.Length - 1 Then
                currDbl1 = Chr(bytesIn(bytesInIndex + 1)) & Chr(bytesIn(bytesInIndex + 2))
            End If
            Dim currDbl2 As String = Nothing
            If bytesInIndex + 4 < bytesIn.Length - 1 Then
                currDbl2 = Chr(bytesIn(bytesInIndex + 2)) & Chr(bytesIn(bytesInIndex + 3))
            End If
            'Singles
            Dim currChar0 As Char = Chr(bytesIn(bytesInIndex))
            ' Singles left unset keep the Char default, Chr(0). Each branch below reads only
            ' windows whose guards follow from its own guard (i + 4 < T implies i + 2 < T). So no
            ' unset single and no Nothing window is ever looked up or passed to ContainsKey.
            Dim currChar1 As Char
            If bytesInIndex + 2 < bytesIn.Length - 1 Then
                currChar1 = Chr(bytesIn(bytesInIndex + 1))
            End If
            Dim currChar2 As Char
            If bytesInIndex + 3 < bytesIn.Length - 1 Then
                currChar2 = Chr(bytesIn(bytesInIndex + 2))
            End If
            Dim currChar3 As Char
            If bytesInIndex + 4 < bytesIn.Length - 1 Then
                currChar3 = Chr(bytesIn(bytesInIndex + 3))
            End If

            ' Only the longest window that exists whole in the index picks the branch. The best
            ' split is then searched within those bytes only, never across into the next window.
            ' Every split covers exactly the same bytes, which is why the index advance at the end
            ' of each branch is fixed.
            If currQuad IsNot Nothing AndAlso charIndex.ContainsKey(currQuad) Then
                'Select the best route
                Dim tmpBinList As New List(Of UInteger) From {
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue
                    }
                ' Each slot holds the total code length in bits for one way of splitting the four
                ' bytes. Slots whose groups are not in the index stay at UInteger.MaxValue, so Min
                ' never picks them. Slot positions must match QuadWeightIndexes, because the
                ' winning position is compared against those values. Slots 0 and 7 are always
                ' filled.
                tmpBinList(QuadWeightIndexes.QuadChar) = charIndex(currQuad).Count

                If charIndex.ContainsKey(currTrip0) Then
                    tmpBinList(QuadWeightIndexes.TripOne) = charIndex(currTrip0).Count
                    tmpBinList(QuadWeightIndexes.TripOne) += charIndex(CStr(currChar3)).Count
                End If

                If charIndex.ContainsKey(currTrip1) Then
                    tmpBinList(QuadWeightIndexes.OneTrip) = charIndex(currChar0).Count
                    tmpBinList(QuadWeightIndexes.OneTrip) += charIndex(currTrip1).Count
                End If

                If charIndex.ContainsKey(currDbl0) AndAlso
                    charIndex.ContainsKey(currDbl2) Then
                    tmpBinList(QuadWeightIndexes.DblDbl) = charIndex(currDbl0).Count
                    tmpBinList(QuadWeightIndexes.DblDbl) += charIndex(currDbl2).Count
                End If

                If charIndex.ContainsKey(currDbl0) Then
                    tmpBinList(QuadWeightIndexes.DblOneOne) = charIndex(currDbl0).Count
                    tmpBinList(QuadWeightIndexes.DblOneOne) += charIndex(CStr(currChar2)).Count
                    tmpBinList(QuadWeightIndexes.DblOneOne) += charIndex(CStr(currChar3)).Count
                End If

                If charIndex.ContainsKey(currDbl1) Then
                    tmpBinList(QuadWeightIndexes.OneDblOne) = charIndex(currChar0).Count
                    tmpBinList(QuadWeightIndexes.OneDblOne) += charIndex(currDbl1).Count
                    tmpBinList(QuadWeightIndexes.OneDblOne) += charIndex(CStr(currChar3)).Count
                End If

                If charIndex.ContainsKey(currDbl2) Then
                    tmpBinList(QuadWeightIndexes.OneOneDbl) = charIndex(currChar0).Count
                    tmpBinList(QuadWeightIndexes.OneOneDbl) += charIndex(CStr(currChar1)).Count
                    tmpBinList(QuadWeightIndexes.OneOneDbl) += charIndex(currDbl2).Count
                End If

                ' The all-singles split is always filled and is the fallback. Single characters
                ' are looked up without ContainsKey, so the tree must hold a code for every
                ' character that can occur, or KeyNotFoundException is raised.
                tmpBinList(QuadWeightIndexes.FourChar) = charIndex(currChar0).Count
                tmpBinList(QuadWeightIndexes.FourChar) += charIndex(CStr(currChar1)).Count
                tmpBinList(QuadWeightIndexes.FourChar) += charIndex(CStr(currChar2)).Count
                tmpBinList(QuadWeightIndexes.FourChar) += charIndex(CStr(currChar3)).Count

                ' IndexOf returns the first position holding the minimum, so on a tie the split
                ' listed earlier wins. If the whole group costs 9 bits and four singles cost 3 + 2
                ' + 2 + 2 = 9, QuadChar is chosen.
                Select Case tmpBinList.IndexOf(tmpBinList.Min())
                    Case QuadWeightIndexes.QuadChar
                        ' OfType(Of Boolean) turns the non-generic BitArray into a typed sequence
                        ' in index order. Convert.ToByte gives 1 for True and 0 for False, ready
                        ' for the shift.
                        For Each bitBool As Byte In tree.CharIndex(currQuad).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            ' Bits are packed least-significant first: stream bit k lands at bit k
                            ' And 7 of byte k \ 8, the order HuffmanDecompress reads them in.
                            ' BitArray index 0 is written first, so it must be the first branch
                            ' taken from the root.
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.DblDbl
                        For Each bitBool As Byte In tree.CharIndex(currDbl0).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(currDbl2).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.DblOneOne
                        For Each bitBool As Byte In tree.CharIndex(currDbl0).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar2)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar3)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.OneDblOne
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(currDbl1).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar3)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.OneOneDbl
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar1)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(currDbl2).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.TripOne
                        For Each bitBool As Byte In tree.CharIndex(currTrip0).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar3)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.OneTrip
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(currTrip1).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case QuadWeightIndexes.FourChar
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar1)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar2)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar3)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                End Select
                ' Together with the For loop's own Step 1, this moves past all four bytes of the
                ' window. VB lets the body change the loop variable.
                bytesInIndex += 3
            ElseIf currTrip0 IsNot Nothing AndAlso charIndex.ContainsKey(currTrip0) Then
                'No quad, test the triple
                Dim tmpBinList As New List(Of UInteger) From {
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue,
                        UInteger.MaxValue
                    }
                ' Same scheme for three bytes. Slot positions must match TripWeightIndexes, and
                ' slots 0 and 3 are always filled.
                tmpBinList(TripWeightIndexes.TripChar) = charIndex(currTrip0).Count

                If charIndex.ContainsKey(currDbl0) Then
                    tmpBinList(TripWeightIndexes.DblOne) = charIndex(currDbl0).Count
                    tmpBinList(TripWeightIndexes.DblOne) += charIndex(CStr(currChar2)).Count
                End If

                If charIndex.ContainsKey(currDbl1) Then
                    tmpBinList(TripWeightIndexes.OneDbl) = charIndex(currChar0).Count
                    tmpBinList(TripWeightIndexes.OneDbl) += charIndex(currDbl1).Count
                End If

                tmpBinList(TripWeightIndexes.ThreeChar) = charIndex(currChar0).Count
                tmpBinList(TripWeightIndexes.ThreeChar) += charIndex(CStr(currChar1)).Count
                tmpBinList(TripWeightIndexes.ThreeChar) += charIndex(CStr(currChar2)).Count

                Select Case tmpBinList.IndexOf(tmpBinList.Min())
                    Case TripWeightIndexes.TripChar
                        For Each bitBool As Byte In tree.CharIndex(currTrip0).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case TripWeightIndexes.DblOne
                        For Each bitBool As Byte In tree.CharIndex(currDbl0).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar2)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                    Case TripWeightIndexes.OneDbl
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(currDbl1).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case TripWeightIndexes.ThreeChar
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar1)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar2)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                End Select
                ' Together with Step 1, this moves past all three bytes of the window.
                bytesInIndex += 2
            ElseIf currDbl0 IsNot Nothing AndAlso charIndex.ContainsKey(currDbl0) Then
                'No triple, test the double
                Dim tmpBinList As New List(Of UInteger) From {
                        UInteger.MaxValue,
                        UInteger.MaxValue
                    }
                ' Two bytes: the pair as one group against two singles. Slot positions must match
                ' DblWeightIndexes.
                tmpBinList(DblWeightIndexes.Dbl) = charIndex(currDbl0).Count
                tmpBinList(DblWeightIndexes.TwoChar) = charIndex(CStr(currChar0)).Count
                tmpBinList(DblWeightIndexes.TwoChar) += charIndex(CStr(currChar1)).Count

                Select Case tmpBinList.IndexOf(tmpBinList.Min())
                    Case DblWeightIndexes.Dbl
                        For Each bitBool As Byte In tree.CharIndex(currDbl0).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                    Case DblWeightIndexes.TwoChar
                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next

                        For Each bitBool As Byte In tree.CharIndex(CStr(currChar1)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                            tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                            currByteCounter += 1

                            'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                            If currByteCounter = 8 Then
                                currByteCounter = 0
                                tmpByteList.Add(0) 'add new byte
                            End If
                        Next
                End Select
                ' Together with Step 1, this moves past both bytes of the pair.
                bytesInIndex += 1
            Else
                ' No group applies, so one byte is coded alone. This is also the path that always
                ' codes the Chr(0) terminator.
                For Each bitBool As Byte In tree.CharIndex(CStr(currChar0)).OfType(Of Boolean).Select(Function(__) Convert.ToByte(__))
                    tmpByteList(tmpByteList.Count - 1) = tmpByteList(tmpByteList.Count - 1) Or CByte(bitBool << (currByteCounter And 7))
                    currByteCounter += 1

                    'When 8 bits in the current byte are full, add a new byte for the next set of bits to be added
                    If currByteCounter = 8 Then
                        currByteCounter = 0
                        tmpByteList.Add(0) 'add new byte
                    End If
                Next
            End If
        Next

        Dim ret As Byte() = tmpByteList.ToArray()
        Return ret
    End Function

    ''' <summary>
    ''' Read once from HuffmanTree.DefaultInstance when the module is first used. DefaultTree
    ''' returns this same object every time.
    ''' </summary>
    Private _DefaultTree As HuffmanTree = HuffmanTree.DefaultInstance

    Public ReadOnly Property DefaultTree() As HuffmanTree
        Get
            Return _DefaultTree
        End Get
    End Property

    ''' <summary>
    ''' Values are positions in the four-byte cost list and must stay in step with the order its
    ''' slots are filled. 0 is the whole group and 7 is four singles. 1 to 6 are the mixed splits,
    ''' read left to right.
    ''' </summary>
    Private Enum QuadWeightIndexes
        QuadChar = 0
        TripOne = 1
        OneTrip = 2
        DblDbl = 3
        DblOneOne = 4
        OneDblOne = 5
        OneOneDbl = 6
        FourChar = 7
    End Enum

    ''' <summary>
    ''' Positions in the three-byte cost list. 0 is the whole group and 3 is three singles.
    ''' </summary>
    Private Enum TripWeightIndexes
        TripChar = 0
        DblOne = 1
        OneDbl = 2
        ThreeChar = 3
    End Enum

    ''' <summary>
    ''' Positions in the two-byte cost list. 0 is the pair and 1 is two singles.
    ''' </summary>
    Private Enum DblWeightIndexes
        Dbl = 0
        TwoChar = 1
    End Enum

End Module

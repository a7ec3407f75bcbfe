' Reads characters from a byte stream through a given Encoding and counts them, so CharPosition
' can be set forward or back. Each read takes a few raw bytes, decodes them, and moves the stream
' back by the bytes it did not use. This leaves the stream just after the last character returned.
' ReadChar and Read also note each byte position where character widths change, and the
' CharPosition setter walks these notes backwards to go back. Peek methods decode the same way but
' restore the stream position.
Imports System.IO
Imports System.Text

Public Class SeekingTextReader
    Inherits TextReader
    Private _baseStream As Stream
    Private _encoding As Encoding
    Private _decoder As Decoder
    Private _encoder As Encoder
    Private _charPos As Integer
    ''' <summary>
    ''' Entries are (byte position, byte width). One is added only when a character starts after the
    ''' last entry and its width differs, so each entry opens a run of characters of one width.
    ''' </summary>
    Private _mbi As List(Of (Integer, Byte))
    Private _ownsStream As Boolean
    ''' <summary>
    ''' Largest chunk, in characters, read at a time when CharPosition moves forward.
    ''' </summary>
    Public Property SeekBufferSize As Integer = 256
    Public Sub New(path As String, encoding As Encoding)
        Me.New(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 512), encoding)
        _ownsStream = True
    End Sub

    ''' <summary>
    ''' Closes the file that the reader opened from a path; a stream handed in stays open.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _ownsStream Then _baseStream.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Sub New(baseStream As Stream, encoding As Encoding)
        _baseStream = baseStream
        _encoding = encoding
        _decoder = encoding.GetDecoder
        _encoder = encoding.GetEncoder
        _SeekBufferSize = 256
        _mbi = New List(Of (Integer, Byte))

    End Sub

    ''' <summary>
    ''' Decodes up to count characters from room for four bytes each, then restores the stream, so
    ''' _charPos and _mbi are unchanged. With buff Nothing only the count is returned.
    ''' </summary>
    Public Overloads Function Peek(ByRef buff() As Char, index As Integer, count As Integer) As Integer
        Dim charBuff(count - 1) As Char
        Dim pos = _baseStream.Position
        Dim byteBuff(count * 4 - 1) As Byte
        Dim byteCount = _baseStream.Read(byteBuff, 0, byteBuff.Length)
        Dim outChars As Integer
        Dim bytesUsed As Integer
        Dim completed As Boolean
        ' Flushing resets the decoder on each call, so no partial character carries over to the
        ' next call.
        _decoder.Convert(byteBuff, 0, byteCount, charBuff, 0, count, True, bytesUsed, outChars, completed)
        _baseStream.Position = pos
        If buff Is Nothing Then Return outChars
        ' BlockCopy offsets are in bytes, two per Char, and all count slots are copied; slots past
        ' outChars hold null characters.
        Buffer.BlockCopy(charBuff, 0, buff, index * 2, count * 2)
        Return outChars
    End Function

    Public Overrides Function Read(buff() As Char, index As Integer, count As Integer) As Integer
        Dim charBuff(count - 1) As Char
        Dim pos = _baseStream.Position
        Dim byteBuff(count * 4 - 1) As Byte
        Dim byteCount = _baseStream.Read(byteBuff, 0, byteBuff.Length)
        Dim outChars As Integer
        Dim bytesUsed As Integer
        Dim completed As Boolean
        _decoder.Convert(byteBuff, 0, byteCount, charBuff, 0, count, True, bytesUsed, outChars, completed)
        ' Rewinds past the bytes the decoder left unused, so the stream sits right after the last
        ' decoded character.
        _baseStream.Position -= (byteCount - bytesUsed)
        ' Records the byte widths as ReadChar does, so CharPosition can step back over this text.
        For i = 0 To outChars - 1
            Dim width = _encoder.GetByteCount(charBuff, i, 1, True)
            If _mbi.LastOrDefault.Item1 < pos AndAlso Not _mbi.LastOrDefault.Item2 = width Then _mbi.Add((pos, width))
            pos += width
        Next
        _charPos += outChars
        If buff Is Nothing Then Return outChars
        Buffer.BlockCopy(charBuff, 0, buff, index * 2, count * 2)
        Return outChars
    End Function
    Public ReadOnly Property ByteLength As Integer
        Get
            Return _baseStream.Length
        End Get
    End Property
    Public ReadOnly Property BytePosition As Integer
        Get
            Return _baseStream.Position
        End Get
    End Property
    Public Property CharPosition As Integer
        Get
            Return _charPos
        End Get
        Set(value As Integer)
            If value = _charPos Then
                Exit Property
            ElseIf value > _baseStream.Length - 1 Then
                Throw New EndOfStreamException("Cannot seek past the end of the stream.")
            End If

            ' Moving ahead reads and discards characters in chunks of at most SeekBufferSize,
            ' recording widths in _mbi along the way.
            If value > _charPos Then
                Dim numToSeek = value - _charPos
                Dim readSize = Me.SeekBufferSize
                If readSize > numToSeek Then readSize = numToSeek
                If numToSeek = 1 Then
                    Read()
                    Exit Property
                Else
                    While numToSeek <> 0
                        Dim buff() As Char = Nothing
                        Dim readCount = Me.Read(buff, 0, Math.Min(readSize, numToSeek))
                        numToSeek -= readCount
                    End While
                End If

            Else

                Dim numToSeek = _charPos - value
                ' A target of zero or less rewinds straight to the start without using the width
                ' list.
                If _charPos - numToSeek <= 0 Then
                    _baseStream.Position = 0
                    _charPos = 0
                    Exit Property
                End If

                ' Steps back through the recorded widths, newest first. Each step moves back one
                ' character of that width until _charPos reaches the target. ReadChar and Read
                ' record the widths.
                For c = _mbi.Count - 1 To 0 Step -1

                    ' For UTF-8 text aé b read to the end, the list holds (1,2) and (3,1), with
                    ' the stream at 5 and _charPos at 4. A target of 1 steps back one byte at a
                    ' time from 5 to 3, then two bytes to 1, landing on é.
                    If _mbi(c).Item1 > _baseStream.Position Then Continue For
                    Do Until _baseStream.Position <= _mbi(c).Item1
                        _baseStream.Position -= _mbi(c).Item2
                        _charPos -= 1
                        If _charPos = value Then
                            Exit Property
                        End If
                    Loop
                Next

            End If
        End Set
    End Property
    Public Function PeekString(charCount As Integer) As String
        Dim buff(charCount - 1) As Char
        Dim chars = Peek(buff, 0, charCount)
        Return New String(buff.Take(chars).ToArray)
    End Function
    ''' <summary>
    ''' Throws when no character decodes, as at end of stream; Peek checks for the end first.
    ''' </summary>
    Public Function PeekChar() As Char
        Dim pos = _baseStream.Position
        Dim bytes(3) As Byte
        Dim size = _baseStream.Read(bytes, 0, 4)
        _baseStream.Position = pos
        Dim charOut(3) As Char
        Dim charCount = _decoder.GetChars(bytes, 0, size, charOut, 0, True)
        If charCount Then
            Return charOut(0)
        Else
            Throw New InvalidDataException("Unable to convert the next character")
        End If
    End Function
    ''' <summary>
    ''' Returns -1 at end of stream, as Read does.
    ''' </summary>
    Public Overrides Function Peek() As Integer
        If _baseStream.Position >= _baseStream.Length Then Return -1
        Return AscW(PeekChar())
    End Function
    Public Overrides Function Read() As Integer
        If _baseStream.Position >= _baseStream.Length Then Return -1
        Return AscW(ReadChar())

    End Function
    ''' <summary>
    ''' Returns fewer than charLen characters when the stream runs out.
    ''' </summary>
    Public Function ReadString(charLen As Integer) As String
        Dim buff(charLen - 1) As Char
        Dim chars = Read(buff, 0, charLen)
        Return New String(buff.Take(chars).ToArray)
    End Function
    Public Function ReadChar() As Char
        Dim pos = _baseStream.Position
        Dim bytes(3) As Byte
        Dim size = _baseStream.Read(bytes, 0, 4)
        Dim charOut(3) As Char
        Dim charCount = _decoder.GetChars(bytes, 0, size, charOut, 0, True)
        If charCount Then
            ' The width comes from encoding the first character again, because the four bytes read
            ' may hold several characters.
            Dim byteCount = _encoder.GetByteCount(charOut, 0, 1, True)

            ' With an empty list the default entry (0, 0) is compared, so a character at position
            ' 0 is never recorded; a backward seek to 0 rewinds directly instead.
            If _mbi.LastOrDefault.Item1 < pos Then
                If Not _mbi.LastOrDefault.Item2 = byteCount Then
                    _mbi.Add((pos, byteCount))
                End If
            End If
            ' Moves back over the bytes that belong to later characters.
            _baseStream.Position -= (size - byteCount)
            _charPos += 1
            Return charOut(0)
        Else
            Throw New InvalidDataException("Unable to convert the next character")
        End If
    End Function
End Class

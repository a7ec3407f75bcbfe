' Scans JSON text held by a SeekingTextReader without building a tree, and finds the character
' range of a value named by a backslash-separated path. The public FindValue, FindValueBounds and
' FindValueStart split the path into segments, then drive private Move helpers that read or peek
' characters, skip whitespace and record in _cursorState where they stopped. Each helper leaves
' CharPosition just past, or for peeked starts exactly at, the structural character it found, and
' the next helper continues from there, so the order of calls decides which characters are read.
' FindValueEnd uses the recorded cursor state to choose how to skip the current value, and the
' shared UnEscapeJsonText overloads turn JSON escape sequences into characters.
Imports System.Text

''' <summary>
''' An instance keeps its reader position and cursor state between calls, so each public call
''' continues from wherever the previous one left the reader unless that call restored CharPosition.
''' </summary>
Public Class JsonParser
    ''' <summary>
    ''' The last structural point a helper stopped at; FindValueEnd switches on it to decide how far
    ''' to skip.
    ''' </summary>
    Public Enum CursorStates
        Unk
        AtKeyValueDelimiter
        AtKeyStart
        AtArrayStart
        AtObjectStart
        AtNextValueDelimiter
        AtObjectEnd
        AtArrayEnd
        AtKeyValueEnd
        AtValueEnd

        AtStringValueStart
        AtNumberValueStart
        AtTrueValueStart
        AtNullValueStart
        AtFalseValueStart
    End Enum

    ''' <summary>
    ''' What follows a value: a comma, a closing brace or a closing bracket.
    ''' </summary>
    Public Enum Terminators
        Unk
        NextValue
        ObjEnd
        ArrEnd
    End Enum

    ''' <summary>
    ''' What MoveToObjStart found next: a quoted key (KVP), an array or an object.
    ''' </summary>
    Public Enum ObjTypes
        Unk
        Obj
        KVP
        Arr
    End Enum


    ''' <summary>
    ''' Kind of value, chosen by MoveToValueStart from the value's first character; ArrEnd marks a
    ''' closed array in MoveToNextArrayElement.
    ''' </summary>
    Public Enum ValueTypes
        Unk
        Obj
        Str
        Num
        Arr
        ArrEnd
        [True]
        [False]
        Null

    End Enum

    Private json As SeekingTextReader
    Private _cursorState As CursorStates
    ''' <summary>
    ''' A number ends at the first character outside this set, so "12," ends before the comma; the
    ''' set does not check the format, and "1e+-5" is read as one number.
    ''' </summary>
    Private Const jsonNumChars As String = "-+0123456789.eE"
    ''' <summary>
    ''' Scratch buffer for ReadString, emptied at the start of each call.
    ''' </summary>
    Private strBuilder As New Text.StringBuilder

    Public Sub New(jsonData As SeekingTextReader)
        json = jsonData
    End Sub

    Public ReadOnly Property CursorState As CursorStates
        Get
            Return _cursorState
        End Get
    End Property

    ''' <summary>
    ''' Consumes whitespace and then one colon; the first other character is consumed too, and the
    ''' function returns False.
    ''' </summary>
    Private Function MoveToKeyValueDelimiter() As Boolean
        Dim curChar As Char
        Do While Not EOF()
            curChar = json.ReadChar()

            If curChar = ":"c Then
                _cursorState = CursorStates.AtKeyValueDelimiter
                Return True
            ElseIf Not (Char.IsWhiteSpace(curChar)) Then
                Return False
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as MoveToKeyValueDelimiter for an opening quote, leaving the reader just after
    ''' the quote.
    ''' </summary>
    Private Function MoveToKeyStart() As Boolean
        Dim curChar As Char
        Do While Not EOF()
            curChar = json.ReadChar()

            If curChar = ControlChars.Quote Then
                _cursorState = CursorStates.AtKeyStart
                Return True
            ElseIf Not (Char.IsWhiteSpace(curChar)) Then
                Return False
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Same pattern for an opening bracket, leaving the reader just after it.
    ''' </summary>
    Private Function MoveToArrayStart() As Boolean
        Dim curChar As Char
        Do While Not EOF()
            curChar = json.ReadChar()

            If curChar = "["c Then
                _cursorState = CursorStates.AtArrayStart
                Return True
            ElseIf Not (Char.IsWhiteSpace(curChar)) Then
                Return False
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Reads forward past whitespace, and on a quote, bracket or brace steps CharPosition back one,
    ''' so the found character stays unread for the next helper. A quote right after a backslash is
    ''' not a key start and ends in False.
    ''' </summary>
    Private Function MoveToObjStart(ByRef objType As ObjTypes) As Boolean
        Dim curChar As Char
        Do While Not EOF()
            ' On the first pass curChar still holds the default Char (code 0), so the first quote
            ' always counts as unescaped.
            Dim prevChar = curChar
            curChar = json.ReadChar()

            If curChar = ControlChars.Quote AndAlso prevChar <> "\"c Then
                json.CharPosition -= 1
                _cursorState = CursorStates.AtKeyStart
                objType = ObjTypes.KVP
                Return True
            ElseIf curChar = "["c Then
                objType = ObjTypes.Arr
                _cursorState = CursorStates.AtArrayStart
                json.CharPosition -= 1
                Return True
            ElseIf curChar = "{"c Then
                objType = ObjTypes.Obj
                _cursorState = CursorStates.AtObjectStart
                json.CharPosition -= 1
                Return True
            ElseIf Not (Char.IsWhiteSpace(curChar)) Then
                Return False
            End If
        Loop
        Return False
    End Function
    ''' <summary>
    ''' Consumes whitespace and then one comma, closing brace or closing bracket, and reports which
    ''' one; any other character gives False.
    ''' </summary>
    Private Function MoveToValueTerminator(ByRef terminatorType As Terminators) As Boolean
        Dim curChar As Char
        Do While Not EOF()
            curChar = json.ReadChar()
            If curChar = ","c Then
                terminatorType = Terminators.NextValue
                _cursorState = CursorStates.AtNextValueDelimiter
                Return True
            ElseIf curChar = "}"c Then
                terminatorType = Terminators.ObjEnd
                _cursorState = CursorStates.AtObjectEnd
                Return True
            ElseIf curChar = "]"c Then
                terminatorType = Terminators.ArrEnd
                _cursorState = CursorStates.AtArrayEnd
                Return True
            ElseIf Not (Char.IsWhiteSpace(curChar)) Then
                Return False
            End If
        Loop
        Return False

    End Function


    ''' <summary>
    ''' For arrays and objects, counts nesting until the matching closer. For a key/value pair,
    ''' reads the key, the colon and the whole value.
    ''' </summary>
    Private Function MoveToObjectEnd(objType As ObjTypes) As Boolean
        Dim inQuotes As Boolean
        Dim inObjQuotes As Boolean
        Select Case objType
            Case ObjTypes.Arr
                ' Starts at -1 because the opening bracket is still unread. For "[[1],2]" the
                ' first [ gives 0, the second 1, the first ] brings it back to 0, and the last ]
                ' at 0 ends the scan. Brackets inside quoted strings are ignored.
                Dim skipped As Int32 = -1
                Dim curChar As Char
                Do While Not EOF()
                    Dim prevChar = curChar
                    curChar = json.ReadChar()

                    If curChar = ControlChars.Quote AndAlso prevChar <> "\"c Then
                        inQuotes = Not inQuotes
                    ElseIf curChar = "["c AndAlso inQuotes = False Then
                        skipped += 1
                    ElseIf curChar = "]"c AndAlso inQuotes = False Then
                        If skipped <> 0 Then
                            skipped -= 1
                        Else
                            _cursorState = CursorStates.AtArrayEnd
                            Return True
                        End If
                    End If
                Loop
                Return False
            Case ObjTypes.Obj
                Dim skipped As Int32 = -1
                Dim curChar As Char
                Do While Not EOF()
                    Dim prevChar = curChar
                    curChar = json.ReadChar()

                    If curChar = ControlChars.Quote AndAlso prevChar <> "\"c Then
                        inObjQuotes = Not inObjQuotes
                    ElseIf curChar = "{"c AndAlso inObjQuotes = False Then
                        skipped += 1
                    ElseIf curChar = "}"c AndAlso inObjQuotes = False Then
                        If skipped <> 0 Then
                            skipped -= 1
                        Else
                            _cursorState = CursorStates.AtObjectEnd
                            Return True
                        End If
                    End If
                Loop
                Return False
            ' The reader is at the key's opening quote, which MoveToObjStart left unread, so
            ' ReadString consumes the whole key before the colon is sought.
            Case ObjTypes.KVP
                ReadString()
                If Not MoveToKeyValueDelimiter() Then Return False
                Dim vt As ValueTypes
                If Not MoveToValueStart(vt) Then Return False
                If Not MoveToValueEnd(vt) Then Return False
                _cursorState = CursorStates.AtKeyValueEnd
                Return True
        End Select

    End Function

    ''' <summary>
    ''' Advances past a value whose kind MoveToValueStart reported. Its first character has only
    ''' been peeked, so each case begins reading at that character.
    ''' </summary>
    Private Function MoveToValueEnd(valueType As ValueTypes) As Boolean
        Select Case valueType
            Case ValueTypes.Num
                Dim curChar As Char
                ' If the text ends inside a number, the loop exits and the function falls off its
                ' end, returning the Boolean default False.
                Do While Not EOF()
                    curChar = json.ReadChar()
                    If jsonNumChars.IndexOf(curChar) = -1 Then
                        ' Steps back so the terminator after the number stays unread for
                        ' MoveToValueTerminator.
                        json.CharPosition -= 1
                        _cursorState = CursorStates.AtValueEnd
                        Return True
                    End If
                Loop
            Case ValueTypes.Str
                Dim curChar As Char
                Dim prevChar As Char
                Dim inQuotes As Boolean
                ' Holds the run of consecutive backslashes; a quote is unescaped only after an
                ' even count. For a\\" the count is 2 and the quote closes the string, while for
                ' a\" the count is 1 and the quote is kept as text.
                Dim escapeCount As New List(Of Char)
                Do While Not EOF()
                    prevChar = curChar
                    curChar = json.ReadChar()

                    ' The first unescaped quote is the opening one at the peeked start; the second
                    ' ends the string and leaves the reader just past the closing quote.
                    If curChar = ControlChars.Quote AndAlso
                                          escapeCount.Count Mod 2 = 0 Then
                        If inQuotes = True Then
                            _cursorState = CursorStates.AtValueEnd
                            Return True
                        End If
                        inQuotes = True
                    ElseIf curChar = "\"c Then
                        escapeCount.Add(curChar)
                    Else
                        escapeCount.Clear()
                    End If
                Loop
                Return False
            ' True and Null share a case because both literals are four letters; the reader simply
            ' jumps over them, since MoveToValueStart only peeked.
            Case ValueTypes.True, ValueTypes.Null
                json.CharPosition += "true".Length
                _cursorState = CursorStates.AtValueEnd
                Return True
            Case ValueTypes.False
                json.CharPosition += "false".Length
                _cursorState = CursorStates.AtValueEnd
                Return True
            Case ValueTypes.Obj
                Dim inQuotes As Boolean
                Dim curChar As Char
                ' Same depth counting as MoveToObjectEnd: the opening brace is still unread, so -1
                ' rises to 0 on it.
                Dim skipped As Int32 = -1
                Do While Not EOF()
                    Dim prevChar = curChar
                    curChar = json.ReadChar()
                    If curChar = ControlChars.Quote AndAlso prevChar <> "\"c Then
                        inQuotes = Not inQuotes
                    ElseIf curChar = "{"c AndAlso inQuotes = False Then
                        skipped += 1
                    ElseIf curChar = "}"c AndAlso inQuotes = False Then
                        If skipped <> 0 Then
                            skipped -= 1
                        Else
                            _cursorState = CursorStates.AtObjectEnd
                            Return True
                        End If
                    End If
                Loop
                Return False
            Case ValueTypes.Arr
                Dim curChar As Char
                Dim skipped As Int32 = -1
                Dim inQuotes As Boolean
                Do While Not EOF()
                    Dim prevChar = curChar
                    curChar = json.ReadChar()

                    If curChar = ControlChars.Quote AndAlso prevChar <> "\"c Then
                        inQuotes = Not inQuotes
                    ElseIf curChar = "["c AndAlso inQuotes = False Then
                        skipped += 1
                    ElseIf curChar = "]"c AndAlso inQuotes = False Then
                        If skipped <> 0 Then
                            skipped -= 1
                        Else
                            _cursorState = CursorStates.AtArrayEnd
                            Return True
                        End If
                    End If
                Loop
                Return False
        End Select
    End Function

    ''' <summary>
    ''' At '[' or ',' consumes it and locates the next element's start; at ']' consumes it and
    ''' reports ArrEnd.
    ''' </summary>
    Private Function MoveToNextArrayElement(ByRef elementType As ValueTypes) As Boolean
        ' PeekChar does not skip whitespace, so the reader must sit exactly on the delimiter, as
        ' it does after MoveToValueStart has peeked the '['.
        Dim pk = json.PeekChar()
        If pk = "["c Then
            json.Read()
            Return MoveToValueStart(elementType)
        ElseIf pk = ","c Then
            json.Read()
            Return MoveToValueStart(elementType)
        ElseIf pk = "]"c Then
            json.Read()
            elementType = ValueTypes.ArrEnd
            _cursorState = CursorStates.AtArrayEnd
        End If
    End Function

    ''' <summary>
    ''' Peeks one character at a time and consumes only whitespace, so the reader is left on the
    ''' value's first character. MoveToValueEnd and the quote trimming in FindValueBounds rely on
    ''' this.
    ''' </summary>
    Private Function MoveToValueStart(ByRef valueType As ValueTypes) As Boolean
        Dim curChar As Char
        Try
            Do While EOF() = False
                Dim prevChar = curChar
                curChar = json.PeekChar()
                If curChar = ControlChars.Quote AndAlso prevChar <> "\"c Then
                    valueType = ValueTypes.Str
                    _cursorState = CursorStates.AtStringValueStart
                    Return True
                ElseIf curChar = "["c Then
                    valueType = ValueTypes.Arr
                    _cursorState = CursorStates.AtArrayStart
                    Return True
                ElseIf curChar = "{"c Then
                    valueType = ValueTypes.Obj
                    _cursorState = CursorStates.AtObjectStart
                    Return True
                ElseIf Char.IsNumber(curChar) OrElse curChar = "-"c Then
                    valueType = ValueTypes.Num
                    _cursorState = CursorStates.AtNumberValueStart
                    Return True
                ElseIf curChar = "t"c OrElse Char.ToUpper(curChar) = "T"c Then
                    ' The literal check ignores case, so TRUE matches. When the letters do not
                    ' spell the literal, True is still returned and valueType is left as it was.
                    Dim testValue = json.PeekString("true".Length)
                    If testValue.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                        valueType = ValueTypes.True
                        _cursorState = CursorStates.AtTrueValueStart
                    End If

                    Return True
                ElseIf curChar = "n"c OrElse Char.ToUpper(curChar) = "N"c Then
                    Dim testValue = json.PeekString("null".Length)
                    If testValue.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                        valueType = ValueTypes.True
                        _cursorState = CursorStates.AtNullValueStart
                    End If
                    Return True
                ElseIf curChar = "f"c OrElse Char.ToUpper(curChar) = "F"c Then
                    Dim testValue = json.PeekString("false".Length)
                    If testValue.Equals("false", StringComparison.OrdinalIgnoreCase) Then
                        valueType = ValueTypes.False
                        _cursorState = CursorStates.AtFalseValueStart
                    End If
                    Return True
                ElseIf Char.IsWhiteSpace(curChar) = False Then
                    Return False
                End If

                ' Consumes only the whitespace character just peeked; every other branch has
                ' already returned.
                json.Read()
            Loop
        Finally
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Reads up to and through the closing quote and returns the unescaped content without quotes,
    ''' or Nothing if the text ends first. With AlreadyInString set, the first quote read is treated
    ''' as the closing one.
    ''' </summary>
    Private Function ReadString(Optional AlreadyInString As Boolean = False) As String
        strBuilder.Length = 0
        Dim curChar As Char
        Dim prevChar As Char
        Dim inQuotes As Boolean = AlreadyInString
        Do While Not EOF()
            prevChar = curChar
            curChar = json.ReadChar()
            If curChar = ControlChars.Quote Then
                If inQuotes = False Then
                    inQuotes = True
                Else
                    ' The pattern matches when the buffer ends in an even number of backslashes
                    ' (zero included), so the quote is unescaped and closes the string. For a
                    ' buffer ending in one backslash the match fails.
                    If Text.RegularExpressions.Regex.IsMatch(strBuilder.ToString(), "(?<!\\)(?:\\\\)*$") Then
                        UnEscapeJsonText(strBuilder)
                        Return strBuilder.ToString
                    Else
                        ' An escaped quote: the trailing backslash is removed and the quote is
                        ' kept, so ab\ followed by a quote becomes ab".
                        strBuilder.Length -= 1
                        strBuilder.Append(curChar)

                    End If
                End If
            Else
                strBuilder.Append(curChar)
            End If

        Loop
        Return Nothing
    End Function


    ''' <summary>
    ''' Decodes escapes in place: the backslash slot receives the decoded character and the rest of
    ''' the escape is removed. Because i moves past that slot, a decoded backslash is not read
    ''' again, so \\n becomes \n and not a newline. Unknown escapes such as \x are left as both
    ''' characters.
    ''' </summary>
    Public Shared Sub UnEscapeJsonText(textIn As StringBuilder)
        For i = 0 To textIn.Length - 1
            ' The For bound is fixed when the loop starts, but Remove shortens the builder, so
            ' this check stops the scan before it reads past the end. It also leaves a lone
            ' trailing backslash untouched.
            If i >= textIn.Length - 1 Then Exit For
            If textIn(i) = "\"c Then
                Select Case textIn(i + 1)
                    Case "u"c, "U"c
                        Dim unicodeChar = New String({textIn(i + 2), textIn(i + 3), textIn(i + 4), textIn(i + 5)})
                        Dim ucVal = Int32.Parse(unicodeChar, Globalization.NumberStyles.HexNumber)
                        textIn(i) = ChrW(ucVal)
                        textIn.Remove(i + 1, 5)
                    Case "\"c
                        textIn(i) = "\"c
                        textIn.Remove(i + 1, 1)
                    Case "/"c
                        textIn(i) = "/"c
                        textIn.Remove(i + 1, 1)
                    Case ControlChars.Quote
                        textIn(i) = ControlChars.Quote
                        textIn.Remove(i + 1, 1)
                    Case "b"c
                        textIn(i) = vbBack
                        textIn.Remove(i + 1, 1)
                    Case "f"c
                        textIn(i) = vbFormFeed
                        textIn.Remove(i + 1, 1)
                    Case "n"c
                        textIn(i) = vbLf
                        textIn.Remove(i + 1, 1)
                    Case "r"c
                        textIn(i) = vbCr
                        textIn.Remove(i + 1, 1)
                    Case "t"c
                        textIn(i) = vbTab
                        textIn.Remove(i + 1, 1)
                End Select
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns the input itself when it holds no backslash; otherwise builds a new string,
    ''' advancing i past each escape it decodes. Unlike the StringBuilder overload, an unknown
    ''' escape such as \x drops the backslash and keeps x. A trailing backslash makes textIn(i + 1)
    ''' throw.
    ''' </summary>
    Public Shared Function UnEscapeJsonText(textIn As String) As String
        If Not textIn.Contains("\") Then
            Return textIn
        Else
            Dim strBuilder As New StringBuilder
            For i = 0 To textIn.Length - 1
                If textIn(i) = "\"c Then
                    Select Case textIn(i + 1)
                        Case "u"c, "U"c
                            ' i moves to the u here, the four hex digits are read at i+1 to i+4,
                            ' and i += 4 plus the For step resume the loop after the last digit.
                            i += 1
                            Dim unicodeChar = New String({textIn(i + 1), textIn(i + 2), textIn(i + 3), textIn(i + 4)})
                            i += 4
                            Dim ucVal = Int32.Parse(unicodeChar, Globalization.NumberStyles.HexNumber)
                            strBuilder.Append(ChrW(ucVal))
                        Case "\"c
                            i += 1
                            strBuilder.Append("\"c)
                        Case "/"c
                            i += 1

                            strBuilder.Append("/"c)
                        Case ControlChars.Quote
                            i += 1
                            strBuilder.Append(ControlChars.Quote)
                        Case "b"c
                            i += 1
                            strBuilder.Append(vbBack)
                        Case "f"c
                            i += 1
                            strBuilder.Append(vbFormFeed)
                        Case "n"c
                            i += 1
                            strBuilder.Append(vbLf)
                        Case "r"c
                            i += 1
                            strBuilder.Append(vbCr)
                        Case "t"c
                            i += 1
                            strBuilder.Append(vbTab)
                    End Select

                Else
                    strBuilder.Append(textIn(i))
                End If
            Next
            Return strBuilder.ToString()
        End If

    End Function

    ''' <summary>
    ''' Returns the value's raw text, without quotes for strings, and puts the reader back where it
    ''' was; "" when nothing is found.
    ''' </summary>
    Public Function FindValue(valuePath As String) As String
        Dim bounds = FindValueBounds(valuePath, True)
        Dim curPos = json.CharPosition
        Dim retVal As String = ""

        ' Equal bounds give "": the (0,0) returned on failure, and also an empty string value,
        ' whose opening quote at p yields start and end both p+1.
        If bounds.Item1 <> bounds.Item2 Then
            json.CharPosition = bounds.Item1
            retVal = json.ReadString(bounds.Item2 - bounds.Item1)
            json.CharPosition = curPos
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Compares the reader's byte position and byte length, not CharPosition.
    ''' </summary>
    Private Function EOF() As Boolean
        Return json.BytePosition >= json.ByteLength
    End Function

    ''' <summary>
    ''' Walks successive key/value pairs from the reader's position. Keys are compared ignoring
    ''' case, and "*" matches any key. A value whose key does not match is skipped along with its
    ''' terminator. On a match the reader sits on the value's first character.
    ''' </summary>
    Private Function MoveToValueWithName(name As String, ByRef valueType As ValueTypes) As Boolean
        Dim foundValueType As ValueTypes
        While Not EOF()
            Dim objType As ObjTypes
            If MoveToObjStart(objType) = False Then Return False
            Select Case objType
                Case ObjTypes.KVP
                    Dim foundKey = ReadString()
                    If MoveToKeyValueDelimiter() = False Then Return False
                    If MoveToValueStart(foundValueType) = False Then Return False
                    ' For example, name "ID" matches key "id".
                    If name = "*" OrElse
                            name.Equals(foundKey, StringComparison.OrdinalIgnoreCase) Then
                        'found the value
                        valueType = foundValueType
                        Return True

                    Else
                        If MoveToValueEnd(foundValueType) = False Then Return False
                        Dim terminator As Terminators
                        If MoveToValueTerminator(terminator) = False Then Return False
                    End If
                Case ObjTypes.Arr

                Case ObjTypes.Obj

            End Select
        End While
    End Function
    ''' <summary>
    ''' Skips the value that the current cursor state points at and returns CharPosition after it.
    ''' AtArrayEnd returns at once, and states with no action return the position unchanged.
    ''' </summary>
    Public Function FindValueEnd() As Int32
        Select Case _cursorState
            Case CursorStates.AtArrayEnd
                Return json.CharPosition
            Case CursorStates.AtArrayStart
                MoveToValueEnd(ValueTypes.Arr)
            Case CursorStates.AtFalseValueStart
                MoveToValueEnd(ValueTypes.False)
            Case CursorStates.AtKeyStart
                Dim valueType As ValueTypes
                ReadString()
                MoveToKeyValueDelimiter()
                MoveToValueStart(valueType)
                MoveToValueEnd(valueType)
            Case CursorStates.AtKeyValueDelimiter
                Dim vt As ValueTypes
                MoveToValueStart(vt)
                MoveToValueEnd(vt)
            Case CursorStates.AtKeyValueEnd

            Case CursorStates.AtNextValueDelimiter

            Case CursorStates.AtNullValueStart
                MoveToValueEnd(ValueTypes.Null)
            Case CursorStates.AtNumberValueStart
                MoveToValueEnd(ValueTypes.Num)
            Case CursorStates.AtObjectEnd

            Case CursorStates.AtObjectStart
                MoveToObjectEnd(ObjTypes.Obj)
            Case CursorStates.AtStringValueStart
                MoveToValueEnd(ValueTypes.Str)
            Case CursorStates.AtTrueValueStart
                MoveToValueEnd(ValueTypes.True)
            Case CursorStates.AtValueEnd

        End Select
        Return json.CharPosition
    End Function

    ''' <summary>
    ''' Finds the start with the private FindValueStart without restoring, so the reader sits on the
    ''' value, then MoveToValueEnd reads to its end. For "name": "Bob" with the opening quote at 10,
    ''' the reader ends at 15 and the bounds are (11, 14), covering Bob.
    ''' </summary>
    Public Function FindValueBounds(valuePath As String,
                                    Optional RestoreCharPosition As Boolean = False) _
                                     As (Int32, Int32)
        Dim curPos = json.CharPosition
        Dim valueStart As Int32
        Dim valueType As ValueTypes
        valueStart = FindValueStart(valuePath, valueType, False)
        Dim valueEnd As Int32
        ' When the path is not found, valueType stays Unk, no Select case matches, and
        ' MoveToValueEnd returns False.
        If MoveToValueEnd(valueType) = False Then
            If RestoreCharPosition Then json.CharPosition = curPos
            ' Nothing for a tuple of two Int32 values gives (0, 0).
            Return Nothing
        End If
        If valueType = ValueTypes.Str Then
            valueEnd = json.CharPosition
            valueStart += 1
            valueEnd -= 1
        Else
            valueEnd = json.CharPosition
        End If

        If RestoreCharPosition Then json.CharPosition = curPos
        Return (valueStart, valueEnd)
    End Function


    ''' <summary>
    ''' Returns the position of the value's first character (the opening quote for strings), or 0 if
    ''' not found.
    ''' </summary>
    Public Function FindValueStart(valuePath As String, Optional RestoreCharPosition As Boolean = False) As Int32
        Dim curPos = json.CharPosition
        Dim found = FindValueStart(valuePath, ValueTypes.Unk, RestoreCharPosition)
        ' The private overload restores only on success, so a failed search is undone here.
        If found = 0 AndAlso RestoreCharPosition Then json.CharPosition = curPos
        Return found

    End Function

    ''' <summary>
    ''' A path is a list of key names separated by single backslashes; \\ stands for a literal
    ''' backslash inside a name. A segment may end with (n) to take the nth later match of that name
    ''' (0 first), then [n] to take an array element. Each segment searches forward from where the
    ''' previous one left the reader.
    ''' </summary>
    Private Function FindValueStart(valuePath As String,
                                    ByRef valueType As ValueTypes,
                                    Optional RestoreCharPosition As Boolean = False) As Int32
        If json.ByteLength = 0 Then Return 0

        Dim startPos As Int32 = json.CharPosition

        Dim nestedPoint As Int32
        Dim foundValueType As ValueTypes

        ' Escaped backslashes are hidden behind a placeholder control character, the remaining
        ' single backslashes become the separator, and the hidden ones are restored, so a\\b\c
        ' splits into a\b and c.
        valuePath = valuePath.Replace("\\", ChrW(2))
        valuePath = valuePath.Replace("\", ChrW(1))
        valuePath = valuePath.Replace(ChrW(2), "\")
        ' Reversed so that Pop yields the first segment first.
        Dim vpStack As New Stack(Of String)(valuePath.Split(ChrW(1)).Reverse)
        While vpStack.Count <> 0
            Dim valueName = vpStack.Pop

            Dim arrIndex As Int32 = 0
            Dim nestedLevel As Int32 = 0

            ' Matches [digits] at the end of the name that is not preceded by another [; for
            ' list[3], arrIndex becomes 3 and the name becomes list. Because [n] is stripped
            ' first, it must come after (n).
            Dim matchInfo = System.Text.RegularExpressions.Regex.Match(valueName,
                "(?<!\[)\[[0-9]+\]$")
            If matchInfo.Success Then
                arrIndex = CInt(Val(matchInfo.Value.Replace("[", "").Replace("]", "")))
                valueName = valueName.Substring(0, matchInfo.Index)
            End If
            Dim matchInfoNestLvl = System.Text.RegularExpressions.Regex.Match(valueName,
                "(?<!\()\([0-9]+\)$")
            If matchInfoNestLvl.Success Then
                nestedLevel = CInt(Val(matchInfoNestLvl.Value.Replace("(", "").Replace(")", "")))
                valueName = valueName.Substring(0, matchInfoNestLvl.Index)
            End If
            Dim currentIndex As Int32 = 0
            Dim currentNestedLevel As Int32 = 0
            ' At { or [ steps inside; at a quoted key, searches the pairs for the segment's name.
            Do While Not EOF()
                Dim objType As ObjTypes
                If MoveToObjStart(objType) = False Then Return 0
                Select Case objType
                    Case ObjTypes.Obj
                        ' Skips the bracket that MoveToObjStart left unread.
                        json.CharPosition += 1
                    Case ObjTypes.Arr
                        json.CharPosition += 1
                    Case ObjTypes.KVP
                        If MoveToValueWithName(valueName, foundValueType) = True Then
                            'if we reach here then we found the name
                            'check for which nested level
                            If currentNestedLevel = nestedLevel Then
                                ' For [10,20,30] and index 2: after the first element is found, 10
                                ' and its comma are skipped and the index becomes 1, then 20 and
                                ' its comma, and the index becomes 2, leaving the reader on 30.
                                ' Reaching ']' first returns 0.
                                If foundValueType = ValueTypes.Arr Then    'if the value is an array
                                    If MoveToNextArrayElement(foundValueType) = False Then Return 0
                                    While currentIndex < arrIndex
                                        If MoveToValueEnd(foundValueType) = False Then Return 0
                                        Dim terminatorType As Terminators
                                        If MoveToValueTerminator(terminatorType) = False Then Return 0
                                        If terminatorType = Terminators.NextValue Then
                                            currentIndex += 1
                                            If MoveToValueStart(foundValueType) = False Then Return 0
                                        ElseIf terminatorType = Terminators.ArrEnd Then
                                            Return 0
                                        End If
                                    End While
                                End If
                                ' The last segment returns the position; otherwise Exit Do leaves
                                ' the reader on this value, so the next segment searches from
                                ' inside it.
                                If vpStack.Count = 0 Then
                                    Dim vsp As Int32 = json.CharPosition
                                    valueType = foundValueType
                                    ' Restores the reader only when asked, and only on this
                                    ' success path.
                                    If RestoreCharPosition Then json.CharPosition = startPos
                                    Return vsp
                                Else
                                    Exit Do
                                End If
                            Else
                                ' Each earlier match raises the level by one, and the scan
                                ' continues from that match's value, or after it and its
                                ' delimiter when it is not an object or array. So "(1)" takes the
                                ' second match found scanning forward.
                                currentNestedLevel += 1
                                nestedPoint = json.CharPosition
                                If foundValueType <> ValueTypes.Obj AndAlso foundValueType <> ValueTypes.Arr Then
                                    Dim terminatorType As Terminators
                                    If MoveToValueEnd(foundValueType) = False OrElse MoveToValueTerminator(terminatorType) = False Then Return 0
                                End If
                            End If
                        End If
                End Select

            Loop
        End While
        ' Reached when the text runs out before the last segment is found: the reader returns to
        ' its start and the function returns the Int32 default 0.
        json.CharPosition = startPos

    End Function
End Class

' Represents a folder path as an ordered list of FolderPathToken parts, with parsing, searching,
' editing, comparison and rendering of that list. Strings come in through FromString, which picks
' a delimiter from the leading characters and splits with Store.SplitFolderPath. They go out
' through the ToString overloads, which join each token's rendering. Concat, SubPath,
' ChangeFolderName and ParentPath work on a clone and leave the instance unchanged, while Append,
' Insert and the Remove methods change the list in place, with Append and Insert returning the
' same instance for chaining. Equality, hashing and ordering all derive from the part list, and
' the shared DefaultDelimiter affects parsing and rendering for every instance.
Imports System.Text

Public Class TokenizedFolderPath
    Implements IComparable(Of TokenizedFolderPath)
    Implements ICloneable
    Implements IEnumerable(Of FolderPathToken)

    ''' <summary>
    ''' Ordered folder parts, root first and leaf last; every query, edit and rendering in the class
    ''' works on this list.
    ''' </summary>
    Private _parts As New List(Of FolderPathToken)

    ''' <summary>
    ''' Backing field for DefaultDelimiter; it is shared, so changing it changes how every instance
    ''' is parsed and rendered.
    ''' </summary>
    Private Shared _defaultDelimiter As String = "\"

    ''' <summary>
    ''' Case-insensitive set of brace-wrapped token names filled once by the shared constructor: the
    ''' root token names plus one entry per well-known folder type.
    ''' </summary>
    Private Shared _knownTokenNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Case-insensitive set holding only the root-level token names.
    ''' </summary>
    Private Shared _knownRootTokenNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Delimiter used when paths are rendered for hashing and for root-insensitive comparison;
    ''' FromString also recognizes it as a leading delimiter.
    ''' </summary>
    Public Const ExchangePathDelimiter As Char = ChrW(&HFFFE)

    Private _path As List(Of String)

    Sub New()

    End Sub
    ''' <summary>
    ''' Runs once before the class is first used, so both token sets are complete before any
    ''' instance exists.
    ''' </summary>
    Shared Sub New()
        For Each TokenString In {
            "{StoreRoot}",
            "{VisibleRoot}",
            "{NonVisibleRoot}",
            "{IPMSubtree}",
            "{Non_IPMSubtree}",
            "{PublicFolderRoot}",
            "{PublicFoldersRoot}",
            "{PublicFolders}"
            }
            ' Root token names go into both sets, so every root token is also a known token.
            _knownTokenNames.Add(TokenString)
            _knownRootTokenNames.Add(TokenString)
        Next
        ' Each enum member name X is added as "{X}" to the general set only, never to the root
        ' set.
        For Each WellKnownFolder As Store.WellKnownFolderTypes In [Enum].GetValues(GetType(Store.WellKnownFolderTypes))
            ' Unknown is skipped so it never becomes a known token.
            If WellKnownFolder = Store.WellKnownFolderTypes.Unknown Then
                Continue For
            End If
            _knownTokenNames.Add($"{{{WellKnownFolder.ToString}}}")
        Next
    End Sub
    Public Overrides Function GetHashCode() As Integer
        ' Token-only rendering is lowercased before hashing, so paths that differ only in letter
        ' case hash alike; parts are joined with ExchangePathDelimiter.
        Return Me.ToString(FolderPathToken.TokenStyle.TokenOnly, ExchangePathDelimiter).ToLower.GetHashCode
    End Function

    ''' <summary>
    ''' Used by the ToString overloads that take no delimiter, by ToString when given an empty
    ''' delimiter, and by FromString when no delimiter is given or recognized.
    ''' </summary>
    Public Shared Property DefaultDelimiter As String
        Get
            Return _defaultDelimiter
        End Get
        Set
            _defaultDelimiter = Value
        End Set
    End Property

    Public Function ChangeFolderName(ByVal newName As String) As TokenizedFolderPath
        ' The rename is applied to the clone's last token, so this instance keeps its name; on an
        ' empty path Last throws InvalidOperationException.
        Dim thisClone As TokenizedFolderPath = Me.Clone
        thisClone._parts.Last.DisplayName = newName

        Return thisClone
    End Function

    ''' <summary>
    ''' Returns a clone with the token added at the end; the token itself is added as given, not
    ''' cloned.
    ''' </summary>
    Public Function Concat(ByVal folder As FolderPathToken) As TokenizedFolderPath
        Dim thisClone As TokenizedFolderPath = Me.Clone
        thisClone._parts.Add(folder)
        Return thisClone
    End Function

    ''' <summary>
    ''' Returns a clone of this path followed by subPath's tokens; those tokens are subPath's own
    ''' instances, so the result shares them with subPath.
    ''' </summary>
    Public Function Concat(ByVal subPath As TokenizedFolderPath) As TokenizedFolderPath
        Dim thisCopy As TokenizedFolderPath = Me.Clone
        For Each folder As FolderPathToken In subPath._parts
            thisCopy._parts.Add(folder)
        Next

        Return thisCopy
    End Function

    ''' <summary>
    ''' Copies up to count cloned parts starting at startAt, stopping early at the last part. With
    ''' parts A, B, C, D, SubPath(1, 2) gives B, C and SubPath(2, 10) gives C, D.
    ''' </summary>
    Public Function SubPath(ByVal startAt As Integer, Optional count As UShort? = Nothing) As TokenizedFolderPath
        ' A startAt outside 0 to Count-1 throws, and this also covers an empty path.
        If startAt < 0 OrElse startAt >= Me.Count Then
            Throw New ArgumentException("Parameter 'startAt' must be between zero and Count-1.")
        End If
        Dim maxIndex As Integer = Me.Count - 1
        If Not count.HasValue Then
            ' Without count, the whole length is requested and the loop below stops at the end.
            count = CUShort(Me.Count)
        End If

        Dim newPath = New TokenizedFolderPath
        If maxIndex < 0 Then
            Throw New ArgumentException("The current instance is empty.  No path can be built.")
        End If

        If startAt < 0 Then
            startAt = maxIndex + startAt
        End If
        If startAt >= Me.Count Then
            Throw New ArgumentException("The 'startAt' value equate larger than or equal to the count of elements.")
        End If

        For tindex As Integer = 0 To count.Value - 1
            If tindex + startAt > maxIndex Then
                Exit For
            End If
            ' Tokens are cloned so the new path can be edited without touching this one.
            newPath._parts.Add(Me._parts(startAt + tindex).Clone)
        Next

        Return newPath
    End Function

    ''' <summary>
    ''' Selects which matching parts Remove deletes.
    ''' </summary>
    Public Enum RemoveFolderBehavior
        FirstOccurence
        LastOccurence
        AllOccurrences
    End Enum
    ''' <summary>
    ''' Removes the parts equal to folder as the behavior selects, and reports whether anything was
    ''' removed.
    ''' </summary>
    Public Function Remove(ByVal folder As FolderPathToken, ByVal behavior As RemoveFolderBehavior) As Boolean
        Select Case behavior
            Case RemoveFolderBehavior.AllOccurrences
                Dim CountRemoved As Integer = 0
                ' Walking from the end keeps the indexes still to be visited valid after each
                ' RemoveAt shifts later items down.
                For tindex As Integer = Me.Count - 1 To 0 Step -1
                    If Me._parts(tindex) = folder Then
                        Me._parts.RemoveAt(tindex)
                        CountRemoved += 1
                    End If
                Next
                ' True when at least one part was removed.
                Return CountRemoved <> 0

            Case RemoveFolderBehavior.FirstOccurence
                For tindex As Integer = 0 To Me.Count - 1
                    If Me._parts(tindex) = folder Then
                        Me._parts.RemoveAt(tindex)
                        Return True
                    End If
                Next
                Return False

            Case RemoveFolderBehavior.LastOccurence
                For tindex As Integer = Me.Count - 1 To 0 Step -1
                    If Me._parts(tindex) = folder Then
                        Me._parts.RemoveAt(tindex)
                        Return True
                    End If
                Next
                Return False

        End Select
        Return False
    End Function

    ''' <summary>
    ''' Removes only the first occurrence of the contiguous sequence subPath, located with IndexOf
    ''' and deleted with RemoveAt; an empty subPath or one longer than this path returns False
    ''' without searching.
    ''' </summary>
    Public Function Remove(ByVal subPath As TokenizedFolderPath) As Boolean
        If subPath.Count = 0 Then
            Return False
        End If

        If subPath.Count > Me.Count Then
            Return False
        End If
        Dim partIndex As Integer = Me.IndexOf(subPath)
        If partIndex >= 0 Then
            ' RemoveAt deletes subPath.Count parts starting at the match.
            Return Me.RemoveAt(partIndex, CUShort(subPath.Count))
        Else
            Return False
        End If
    End Function

    Public Function RemoveSubPath(ByVal subPath As String, ByVal delimiter As String) As Boolean
        ' The string is parsed with the given delimiter before matching, so splitting and backtick
        ' removal are the same as in FromString.
        Dim subPathFolder As TokenizedFolderPath = FromString(subPath, delimiter)
        Return Me.Remove(subPathFolder)
    End Function

    Public Function RemoveFolder(ByVal folderName As String, ByVal behavior As RemoveFolderBehavior) As Boolean
        ' The name becomes a single token, so it matches only a whole part equal to it.
        Dim folder As New FolderPathToken(folderName)
        Return Me.Remove(folder, behavior)
    End Function

    ''' <summary>
    ''' Linear scan from startAt; returns -1 when no part equals folder or when startAt is at or
    ''' past the end.
    ''' </summary>
    Public Function IndexOf(ByVal folder As FolderPathToken, Optional ByVal startAt As UShort = 0) As Integer
        For tindex As Integer = startAt To Me.Count - 1
            If Me._parts(tindex) = folder Then
                Return tindex
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Scans backwards and stops at the first hit, which is the highest matching index.
    ''' </summary>
    Public Function LastIndexOf(ByVal folder As FolderPathToken) As Integer
        Dim LastIndex As Integer = -1
        For tindex As Integer = Me.Count - 1 To 0 Step -1
            If Me._parts(tindex) = folder Then
                LastIndex = tindex
                Exit For
            End If
        Next
        Return LastIndex
    End Function

    ''' <summary>
    ''' For each part equal to subPath's first element, counts how many positions from there on
    ''' equal the corresponding subPath element, and returns that start when the count equals
    ''' subPath.Count. With parts A, B, C and subPath B, C, index 1 gives two matches, so the result
    ''' is 1.
    ''' </summary>
    Public Function IndexOf(ByVal subPath As TokenizedFolderPath, Optional ByVal startAt As UShort = 0) As Integer
        Dim partMatchCounter As Integer = 0
        For index As Integer = startAt To Me.Count - 1
            If Me._parts(index) = subPath(0) Then
                partMatchCounter = 0
                For newIndex As Integer = index To Me.Count - 1
                    If Me._parts(newIndex) = subPath(newIndex - index) Then
                        partMatchCounter += 1
                    End If
                Next
                If partMatchCounter = subPath.Count Then
                    Return index
                End If
            End If
        Next

        Return -1
    End Function

    Public Function LastIndexOf(ByVal subPath As TokenizedFolderPath) As Integer
        ' A subPath longer than this path cannot occur inside it.
        If (Me.Count - subPath.Count) < 0 Then
            Return -1
        End If
        Dim partMatchCounter As Integer = 0
        ' The first candidate is the last start where the whole subPath still fits, and the scan
        ' moves toward the front so the highest match wins.
        For index As Integer = Me.Count - subPath.Count To 0 Step -1
            If Me._parts(index) = subPath(0) Then
                partMatchCounter = 0
                For newIndex As Integer = index To Me.Count - 1
                    If Me._parts(newIndex) = subPath(newIndex - index) Then
                        partMatchCounter += 1
                    End If
                Next
                If partMatchCounter = subPath.Count Then
                    Return index
                End If
            End If
        Next

        Return -1
    End Function

    Public Function Contains(ByVal folder As FolderPathToken, Optional ByVal startAtIndex As UShort = 0) As Boolean
        ' Skips the first startAtIndex parts and tests the rest for an equal token; skipping past
        ' the end simply yields False.
        Return (From item In Me._parts.Skip(startAtIndex) Where item = folder).Any
    End Function

    Public Function Contains(ByVal subPath As TokenizedFolderPath, Optional ByVal startAt As UShort = 0) As Boolean
        ' Unlike IndexOf, an out-of-range start or a subPath that cannot fit after startAt throws
        ' instead of returning False. With 4 parts, startAt 2 and a 3-part subPath, 2 + 3 > 4
        ' throws.
        If startAt >= Me.Count Then
            Throw New ArgumentException("Parameter 'startAtIndex' cannot be larger than or equal to the number of elements in the current instance.")
        End If
        If startAt + subPath.Count > Me.Count Then
            Throw New ArgumentException("The sum of subPath.Count and startAtIndex exceeds the number of elemens in the current instance.")
        End If
        ' An empty subPath never counts as contained.
        If subPath.Count = 0 Then
            Return False
        End If

        If subPath.Count > Me.Count Then
            Return False
        End If
        Dim foundPartCounter As Integer = 0
        For index As Integer = startAt To Me.Count - 1
            If Me._parts(index) = subPath(0) Then
                foundPartCounter = 0
                For newIndex As Integer = index To Me.Count - 1
                    If Me._parts(newIndex) = subPath(newIndex - index) Then
                        foundPartCounter += 1
                    End If
                Next
                If foundPartCounter = subPath.Count Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Drops up to count trailing parts and stops quietly once the path is empty; a count of 0
    ''' removes nothing.
    ''' </summary>
    Public Sub RemoveLastFolder(Optional ByVal count As UShort = 1)
        For counter As Integer = 1 To count
            If Me._parts.Count = 0 Then
                Exit For
            End If
            Me._parts.RemoveAt(Me._parts.Count - 1)
        Next
    End Sub

    ''' <summary>
    ''' Removes the array of '_parts' (subPath) within the TokenizedFolderPath object starting with the
    ''' '_parts' index (index).
    ''' </summary>
    ''' <param name="index">The index to start removing '_parts'.</param>
    ''' <param name="count">The number of items to remove starting with the item at index index.</param>
    ''' <returns>
    ''' Returns True or False depending on whether '_parts' were actually removed.
    ''' </returns>
    Public Function RemoveAt(ByVal index As Integer, Optional ByVal count As UShort = 1) As Boolean

        ''Remove the items in the list '_parts' wthin the index and count indicated.
        If index < 0 OrElse index >= Me.Count Then
            ' An out-of-range index, including any index on an empty path, returns False instead
            ' of throwing.
            Return False
        End If
        Dim maxIndex As Integer = Me.Count - 1
        If maxIndex < 0 Then
            Return False
        End If

        If index < 0 Then
            ''Adjust negative index values to start from the end of the array.
            index = maxIndex + index
        End If
        If index >= Me.Count Then
            Return False
        End If

        ' Positions are collected highest first, so deleting them in order never shifts a position
        ' still to be deleted. With parts A, B, C, D, E, index 1 and count 3 give positions 3, 2,
        ' 1 and leave A, E; index 3 and count 5 stop at the end and remove only D and E.
        Dim positions As New List(Of Integer)
        ''Identify the items to remove in the list.
        For tindex As Integer = 0 To count - 1

            If tindex + index > maxIndex Then
                Exit For
            End If

            positions.Insert(0, tindex + index)
        Next
        If positions.Count Then
            For Each position In positions
                Me._parts.RemoveAt(position)
            Next
            Return True
        Else
            Return False
        End If

    End Function

    Public Function InsertFolder(ByVal folderName As String) As TokenizedFolderPath

        ' The name becomes one token placed at the front, so it is the new first part.
        Dim local_subfolder As New FolderPathToken(folderName)
        Return Me.Insert(local_subfolder)

    End Function

    Public Function InsertSubPath(ByVal subPath As String, ByVal delimiter As String) As TokenizedFolderPath

        ' The string is parsed with the given delimiter and all resulting parts go in front of the
        ' existing ones, keeping their order.
        Dim sub_path As TokenizedFolderPath = FromString(subPath, delimiter)
        Return Me.Insert(sub_path)

    End Function

    Public Function Insert(ByVal folder As FolderPathToken) As TokenizedFolderPath
        ' Inserts at the front of this instance and returns it, so every holder of the instance
        ' sees the change.
        Me._parts.Insert(0, folder)
        Return Me
    End Function

    Public Function Insert(ByVal subPath As TokenizedFolderPath) As TokenizedFolderPath
        ' Walking subPath backwards and inserting each token at index 0 keeps subPath's order at
        ' the front. With this path C and subPath A, B, B goes in first and then A, giving A, B,
        ' C.
        For Each folder As FolderPathToken In subPath._parts.AsEnumerable.Reverse
            Me._parts.Insert(0, folder)
        Next
        Return Me
    End Function

    Public Function AppendSubPath(subPath As String, delimiter As String) As TokenizedFolderPath
        ' Parses the string with the given delimiter and appends the resulting parts to the end of
        ' this instance.
        Dim subPathFolder As TokenizedFolderPath = FromString(subPath, delimiter)
        Return Me.Append(subPathFolder)
    End Function

    Public Function AppendFolder(ByVal folderName As String) As TokenizedFolderPath

        Dim foldrePathPart As New FolderPathToken(folderName)
        Return Me.Append(foldrePathPart)

    End Function

    Public Function Append(ByVal folder As FolderPathToken) As TokenizedFolderPath
        ' Changes this instance in place and returns it for chaining, unlike Concat, which returns
        ' a clone.
        Me._parts.Add(folder)
        Return Me
    End Function

    Public Function Append(ByVal subPath As TokenizedFolderPath) As TokenizedFolderPath

        For Each folder As FolderPathToken In subPath._parts
            Me._parts.Add(folder)
        Next
        Return Me

    End Function

    ''' <summary>
    ''' True when this path begins with every part of parentPath in order; an empty parentPath gives
    ''' True, and a path equal to parentPath also counts.
    ''' </summary>
    Public Function IsChildOf(ByVal parentPath As TokenizedFolderPath) As Boolean

        For tindex As Integer = 0 To parentPath._parts.Count - 1
            If parentPath._parts(tindex) <> Me._parts(tindex) Then
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns the number of '_parts' in the TokenizedFolderPath object.
    ''' </summary>
    ''' <returns></returns>

    Public ReadOnly Property Count As Integer
        Get
            Return Me._parts.Count
        End Get
    End Property

    ''' <summary>
    ''' Splits a raw path string into folder names. A backtick before the delimiter escapes it, and
    ''' a doubled delimiter is kept as text. With path "\Inbox\Sub`\x\y" and no delimiter, the
    ''' leading backslash is chosen and the result is Inbox, Sub\x, y.
    ''' </summary>
    Public Shared Function SplitPath(ByVal path As String, Optional ByVal delimiter As String = "") As String()
        If String.IsNullOrEmpty(path) Then
            Return {}
        End If

        ' Without a delimiter, the first character decides: a slash, a backslash or any control
        ' character below code 32 becomes the delimiter, and anything else leads to the exception
        ' below.
        If String.IsNullOrEmpty(delimiter) Then
            If path(0) = "/" Then
                delimiter = "/"
            ElseIf path(0) = "\" Then
                delimiter = "\"
            ElseIf Asc(path(0)) < 32 Then
                delimiter = path(0)
            End If
        End If

        If String.IsNullOrEmpty(delimiter) Then
            Throw New ArgumentException("The Delimiter argument cannot be null or empty when the folder path does not start with a common path separator like '/', '\', 0x0, 0x0a, or 0x0d")
        End If
        ' A one-character path, or a path that is only the delimiter, gives a single empty name.
        If path.Length = 1 OrElse path = delimiter Then
            Return {""}
        End If

        Dim CountDelimiters As Integer = 0
        ' Leading delimiters are stripped before splitting, so "\\A\B" and "\A\B" split alike.
        While path.Length >= delimiter.Length AndAlso path.Substring(0, delimiter.Length) = delimiter
            CountDelimiters += 1
            path = path.Substring(delimiter.Length)
        End While

        If Not path.Contains(delimiter) Then
            Return {path}
        End If

        Dim paths As New List(Of String)
        Dim index As Integer
        ' Finds the next full occurrence of the delimiter at or after start, checking its first
        ' character before comparing the whole delimiter; returns -1 when none fits.
        Dim returnIndex As Func(Of String, Integer, Integer) =
            Function(s As String, start As Integer) As Integer
                For tindex = start To (s.Length - delimiter.Length)
                    If s(tindex) = delimiter.Chars(0) Then
                        If s.Substring(tindex, delimiter.Length) = delimiter Then
                            Return tindex
                        End If
                    End If
                Next
                Return -1
            End Function

        Do
            index = returnIndex(path, 0)
            Dim Length As Integer = delimiter.Length
            Do
                If index = -1 Then
                    Exit Do
                End If
                ' A delimiter preceded by a backtick is escaped: the search resumes after it and
                ' Length becomes 1 for the cut that follows.
                If path(index - 1) = "`" Then
                    index = returnIndex(path, index + 1)
                    Length = 1
                    Continue Do
                End If
                ' A doubled delimiter is not a split point, and the search resumes after both
                ' copies, so "a\\b" with a backslash delimiter stays one name.
                If index + delimiter.Length * 2 <= path.Length AndAlso path.Substring(index + delimiter.Length, delimiter.Length) = delimiter Then
                    index = returnIndex(path, index + delimiter.Length + delimiter.Length)
                    Continue Do
                End If
                Exit Do
            Loop
            If index = -1 Then
                Exit Do
            End If
            ' The text before the split point becomes a name, with each escaped delimiter
            ' unescaped, and splitting continues on the rest.
            paths.Add(path.Substring(0, index).Replace("`" & delimiter, delimiter))
            path = path.Substring(index + Length)
        Loop
        ' Whatever follows the last split point is the final name; a trailing delimiter leaves
        ' nothing, so no empty name is added.
        If Not String.IsNullOrEmpty(path) Then
            paths.Add(path.Replace("`" & delimiter, delimiter))
        End If

        Return paths.ToArray()
    End Function

    ''' <summary>
    ''' Instantiates a new TokenizedFolderPath from a string.
    ''' </summary>
    ''' <param name="path">The string containing a path to use to instantiate the TokenizedFolderPath object.</param>
    ''' <returns>A TokenizedFolderPath object.</returns>

    Shared Function FromString(ByVal path As String) As TokenizedFolderPath

        'Get the delimiter
        If String.IsNullOrWhiteSpace(path) Then
            ' Null, empty or whitespace-only input gives an empty path.
            Return New TokenizedFolderPath
        End If
        Dim delimiter As String
        ' Two characters are read first, so a leading CR LF pair is taken as one delimiter before
        ' the single-character cases are tried.
        Dim checkDelimiter As String = If(path.Length = 1, path, path.Substring(0, 2))
        Select Case checkDelimiter
            Case vbCrLf
                delimiter = vbCrLf
            Case Else
                Select Case path(0)
                    Case vbNullChar
                        delimiter = vbNullChar
                    Case ExchangePathDelimiter
                        delimiter = ExchangePathDelimiter
                    Case vbCr
                        delimiter = vbCr
                    Case vbLf
                        delimiter = vbLf
                    Case "|"
                        delimiter = "|"
                    Case vbTab
                        delimiter = vbTab
                    Case "•"
                        delimiter = "•"
                    Case "§"
                        delimiter = "§"
                    Case "\"
                        delimiter = "\"
                    Case "/"
                        delimiter = "/"
                    Case Else
                        ' A path whose first character is not a recognized delimiter is split with
                        ' DefaultDelimiter.
                        delimiter = DefaultDelimiter
                End Select
        End Select

        Return FromString(path, delimiter)
    End Function

    ''' <summary>
    ''' Instantiates a new TokenizedFolderPath from a string using a 
    ''' defined delimiter to break up the string path into subfolders.
    ''' </summary>
    ''' <param name="path">The string containing the path to use to instantiate the TokenizedFolderPath object.</param>
    ''' <param name="delimiter">The string delimiter used to break up the path string into subfolders.</param>
    ''' <returns>A TokenizedFolderPath object.</returns>
    Shared Function FromString(ByVal path As String, ByVal delimiter As String) As TokenizedFolderPath
        Dim eLogPath As New TokenizedFolderPath
        If String.IsNullOrEmpty(path) Then
            Return eLogPath
        End If
        If String.IsNullOrEmpty(delimiter) Then
            delimiter = DefaultDelimiter
        End If
        ' Splitting is done by Store.SplitFolderPath, not by SplitPath above.
        Dim folderFolders As String() = Store.SplitFolderPath(path, delimiter)
        For Each part In folderFolders
            ' Every backtick is removed from each name, and the string is converted to a
            ' FolderPathToken implicitly as it is added.
            eLogPath._parts.Add(part.Replace("`", ""))
        Next

        Return eLogPath
    End Function

    ''' <summary>
    ''' Tests whether the input string is a known token.
    ''' </summary>
    ''' <param name="part">A string which represents a part of a TokenizedFolderPath object.</param>
    ''' <returns>True or False, depending on whether the existing imput string is a known token.</returns>

    Public Shared Function IsPartWellKnown(part As String) As Boolean
        ' Converts the string to a token and uses that token's own check.
        Dim Entry = CType(part, FolderPathToken)
        Return Entry.IsWellKnown
    End Function

    ''' <summary>
    ''' Tests whether the input string is a known root token.
    ''' </summary>
    ''' <param name="part">A string which represents a part of a TokenizedFolderPath object.</param>
    ''' <returns>True or False, depending on whether the existing imput string is a known root token.</returns>

    Public Shared Function IsPartWellKnownRoot(part As String) As Boolean
        Dim Entry = CType(part, FolderPathToken)
        Return Entry.IsRootLevel
    End Function

    Public ReadOnly Property IsRoot As Boolean
        Get
            ' Only a single-part path whose part is root-level counts; a root followed by folders
            ' does not.
            Return Me._parts.Count = 1 AndAlso Me._parts(0).IsRootLevel
        End Get
    End Property

    Public ReadOnly Property IsWellKnown As Boolean
        Get
            Return Me._parts.Count = 1 AndAlso Me._parts(0).IsWellKnown
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Me._parts.Count = 0
        End Get
    End Property

    Public ReadOnly Property ParentPath As TokenizedFolderPath
        Get
            ' Clones the path and drops the clone's last part, leaving this instance unchanged; on
            ' an empty path RemoveAt throws ArgumentOutOfRangeException.
            Dim cloneObject As TokenizedFolderPath = Me.Clone
            cloneObject._parts.RemoveAt(Me._parts.Count - 1)
            Return cloneObject
        End Get

    End Property

    Public ReadOnly Property Folder() As FolderPathToken
        Get
            If Me._parts.Count = 0 Then
                ' An empty path returns an empty string converted to a token instead of Nothing.
                Return ""
            Else
                Return Me._parts.Last


            End If
        End Get
    End Property
    Public ReadOnly Property FolderAt(ByVal index As Integer) As FolderPathToken
        Get
            ' Direct list access; an index outside 0 to Count-1 throws
            ' ArgumentOutOfRangeException.
            Return Me._parts(index)
        End Get
    End Property
    Public ReadOnly Property RootFolder As FolderPathToken
        Get
            If Me._parts.Count = 0 Then
                Return ""
            Else
                Return Me._parts(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Overrides the Equals method for TokenizedFolderPath.
    ''' </summary>
    ''' <returns>True or False depending on whether the existing TokenizedFolderPath path matches the input value.</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        ' A string is parsed with FromString, so a path can be compared with text that uses any
        ' delimiter FromString recognizes.
        If TypeOf obj Is String Then
            obj = TokenizedFolderPath.FromString(obj)
        End If

        If Not TypeOf obj Is TokenizedFolderPath Then
            Return False
        End If
        Dim other As TokenizedFolderPath = obj

        ' Paths are equal only if they have the same number of parts and each pair of parts at the
        ' same position is equal under the token's own operator.
        If other.Count <> Me.Count Then
            Return False
        End If

        For tindex As Integer = 0 To Me.Count - 1
            If Me._parts(tindex) <> other._parts(tindex) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Overloads the Equals method for TokenizedFolderPath.
    ''' </summary>
    ''' <param name="obj">The object to use to determin equality of the parts in the existing TokenizedFolderPath object.</param>
    ''' <param name="IgnoreRootFolders">A Boolean value which indicates whther RootFolders should be included in the equality test.</param>
    ''' <returns>True or False depending on whether the existing TokenizedFolderPath path matches the input value.</returns>
    Public Overloads Function [Equals](ByVal obj As Object, ByVal IgnoreRootFolders As Boolean) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        If TypeOf obj Is String Then
            obj = TokenizedFolderPath.FromString(obj)
        End If

        If Not TypeOf obj Is TokenizedFolderPath Then
            Return False
        End If
        Dim other As TokenizedFolderPath = obj

        ' Both paths are rendered in DisplayNameOnlyRootEmpty style with ExchangePathDelimiter and
        ' leading repeated delimiters collapsed, and the two strings are compared ordinally and
        ' case-sensitively.
        If IgnoreRootFolders Then

            Return other.ToString(FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, ExchangePathDelimiter, True).
                                          Equals(Me.ToString(FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, ExchangePathDelimiter, True))
        Else
            If other.Count <> Me.Count Then
                Return False
            End If
            For tindex As Integer = 0 To Me.Count - 1
                If Me._parts(tindex) <> other._parts(tindex) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Overrides the equals operator for TokenizedFolderPath.
    ''' </summary>
    ''' <param name="a">The TokenizedFolderPath object in which to compare under the equals operator.</param>
    ''' <param name="b">The TokenizedFolderPath object in which to compare under the equals operator.</param>
    ''' <returns>True or False depending on whether the existing TokenizedFolderPath path matches the input value.</returns>
    Public Shared Operator =(ByVal a As TokenizedFolderPath, ByVal b As TokenizedFolderPath) As Boolean
        ' Delegates to Equals; a string operand reaches this operator through the widening CType,
        ' which parses it.
        Return a.Equals(b)
    End Operator

    ''' <summary>
    ''' Overrides the not-equals operator for TokenizedFolderPath.
    ''' </summary>
    ''' <param name="a">The TokenizedFolderPath object in which to compare under the equals operator.</param>
    ''' <param name="b">The TokenizedFolderPath object in which to compare under the equals operator.</param>
    ''' <returns>True or False depending on whether the existing TokenizedFolderPath path unmatches the input value.</returns>
    Public Shared Operator <>(ByVal a As TokenizedFolderPath, ByVal b As TokenizedFolderPath) As Boolean
        Return Not a.Equals(b)
    End Operator

    ''' <summary>
    ''' Returns the current string TokenizedFolderPath string value using the current default delimiter.
    ''' </summary>
    ''' <returns>A String object.</returns>
    Public Overrides Function ToString() As String
        ' Default rendering uses DisplayNameOnlyRootEmpty style, the current DefaultDelimiter and
        ' collapsed leading delimiters.
        Return Me.ToString(FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, DefaultDelimiter, True)
    End Function

    ''' <summary>
    ''' Returns the current string TokenizedFolderPath string value using the given delimiter.
    ''' </summary>
    ''' <param name="delimiter">A string containing the delimiter to use to separate folders.</param>
    ''' <param name="RemoveEmptyRoots">A Boolean value which indicates whether empty roots should be removed from the 
    ''' resulting path.</param>
    ''' <returns>A String object.</returns> 
    Public Overloads Function ToString(ByVal delimiter As String, Optional ByVal RemoveEmptyRoots As Boolean = False) As String
        Return ToString(FolderPathToken.TokenStyle.DisplayNameOnlyRootEmpty, delimiter, RemoveEmptyRoots)
    End Function

    Public Overloads Function ToString(ByVal TokenStyle As FolderPathToken.TokenStyle, Optional ByVal RemoveEmptyRoots As Boolean = False) As String
        Return Me.ToString(TokenStyle, DefaultDelimiter, RemoveEmptyRoots)
    End Function

    Public Overloads Function ToString(ByVal TokenStyle As FolderPathToken.TokenStyle, ByVal delimiter As String, Optional ByVal RemoveEmptyRoots As Boolean = False) As String

        ' The builder starts with one delimiter, so the result begins with a delimiter, and the
        ' delimiter added after the last part is trimmed below. With parts A, B and a backslash,
        ' the builder holds "\A\B\" and the result is "\A\B"; an empty path gives an empty string.
        Dim strBuilder As New StringBuilder(delimiter)
        If String.IsNullOrEmpty(delimiter) Then
            delimiter = DefaultDelimiter
        End If
        For Each part In Me._parts
            strBuilder.
                Append(part.ToString(TokenStyle, delimiter)).
                Append(delimiter)
        Next
        strBuilder.Length -= delimiter.Length
        If RemoveEmptyRoots Then
            ' Leading delimiter pairs are reduced to one delimiter, which drops parts at the front
            ' that rendered as empty: "\\Inbox" becomes "\Inbox".
            While strBuilder.Length >= delimiter.Length * 2 AndAlso
              strBuilder.ToString(0, delimiter.Length * 2) = delimiter & delimiter
                strBuilder.Remove(0, delimiter.Length)
            End While
        End If

        Return strBuilder.ToString
    End Function

    Public Shared Widening Operator CType(ByVal var As String) As TokenizedFolderPath
        ' Lets a string be used wherever a path is expected, parsed by the single-argument
        ' FromString.
        Return FromString(var)
    End Operator

    Public Shared Narrowing Operator CType(ByVal var As TokenizedFolderPath) As String
        ' Nothing converts to Nothing; any other path gives its default ToString rendering.
        Return var?.ToString()
    End Operator

    ''' <summary>
    ''' Equal paths give 0, shorter paths sort before longer ones, and paths of the same length are
    ''' ordered by culture-sensitive comparison of their default renderings. For example, "\A\B" and
    ''' "\A\C" both have two parts, so the text comparison puts the first before the second.
    ''' </summary>
    Public Function CompareTo(ByVal other As TokenizedFolderPath) As Integer Implements IComparable(Of TokenizedFolderPath).CompareTo
        If Me = other Then
            Return 0
        End If

        If Me._parts.Count < other._parts.Count Then
            Return -1
        ElseIf Me._parts.Count > other._parts.Count Then
            Return 1
        Else
            Return String.Compare(Me.ToString(), other.ToString())
        End If
    End Function

    Public Function Clone() As TokenizedFolderPath
        ' Builds a new path from each token's Clone result, so list edits on the copy never affect
        ' this instance.
        Dim returnPath As New TokenizedFolderPath

        For Each pathPart In Me._parts
            returnPath._parts.Add(pathPart.Clone)
        Next

        Return returnPath
    End Function
    Public Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function

    Public Function GetEnumerator() As IEnumerator(Of FolderPathToken) Implements IEnumerable(Of FolderPathToken).GetEnumerator
        ' Returns the list's own enumerator, so changing the path during enumeration makes that
        ' enumerator throw.
        Return Me._parts.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function

End Class

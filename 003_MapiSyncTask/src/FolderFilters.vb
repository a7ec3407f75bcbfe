Imports System.IO
Imports System.Text.RegularExpressions

Public Class FolderFilter
  ''' <summary>
  ''' Indicates whether the Filter Value is a RegEx or Path Text
  ''' </summary>
  Public Property IsPattern As Boolean

  ''' <summary>
  ''' Holds the Filter Value, whether it's a RegEx or Path Text
  ''' </summary>
  Public Property Value As String

  ''' <summary>
  ''' Holds an unusual Path Delimiter for Path Text Value
  ''' </summary>
  Public Property PathDelimiter As String = "\"

  ''' <summary>
  ''' A leading "rx:" (case-sensitive) makes a pattern. A leading run of four identical non-word
  ''' characters plus a colon sets that character as the delimiter, e.g. "////:Inbox/Sub" gives
  ''' delimiter "/" and value "Inbox/Sub". Any other text is a path using "\".
  ''' </summary>
  Public Shared Widening Operator CType(var As String) As FolderFilter
    Dim result As New FolderFilter
    If var.StartsWith("rx:") Then
      result.IsPattern = True
      result.Value = var.Substring(3)
    ElseIf Regex.IsMatch(var, "^(\W)\1{3}:") Then
      result.PathDelimiter = var.Chars(0)
      result.Value = var.Substring(5)
    Else
      result.Value = var
    End If
    Return result
  End Operator

  Public Overrides Function ToString() As String
    Return $"{Me.Value}; IsPattern = {Me.IsPattern}"
  End Function

End Class

''' <summary>
''' Holds Folder Filters for Sync Task operations
''' </summary>
''' <remarks>The framework distinguishes between "Exact-Match" Folders and 'Folder Pattern' filters. "Exact-Match" folders' paths should be an exact match to
''' the path of the folder to be processed, while a 'Folder Pattern' serves as a filter to the folders to be included in the Sync Task operations. Folder Patterns
''' are represented as Regular Expressions (RegEx) and further info on these can be obtained on
''' <see cref="https://msdn.microsoft.com/en-us/library/hs600312(v=vs.110).aspx#Anchor_0">MSDN regular expressions in .NET</see></remarks>
Public Class FolderFilters
  Implements IEnumerable(Of String)
  ''' <summary>
  ''' Exact paths are stored with U+FFFE between segments, a noncharacter that ordinary folder names
  ''' do not contain.
  ''' </summary>
  Const PathnameDelimiter As Char = ChrW(65534)
  'An Exact Match Filter will have a False value. For a pattern filter, set the value to True.
  Private _filterStrings As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

  Public Sub AddFilter(filter As FolderFilter)
    If filter.IsPattern Then
      Me.AddPathPattern(filter.Value)
    Else
      Me.AddExactPath(filter.Value, filter.PathDelimiter)
    End If
  End Sub

  ''' <summary>
  ''' Indicates whether the Path And Pattern arguments are containing Tokens or Moniker Paths.
  ''' </summary>
  Public Property UseTokenizedPaths As Boolean


  ''' <summary>
  ''' Add an exact folder path to the Folder Path Filters list.
  ''' </summary>
  ''' <param name="path">The exact path of the Folder to include the Sync Task operations.</param>
  Public Sub AddExactPath(path As String, Optional PathDelimiter As String = "\")
    If PathDelimiter <> PathnameDelimiter Then
      ' Each delimiter becomes U+FFFE. A doubled delimiter then becomes one literal backslash
      ' inside a name, e.g. "Inbox\Sub" gives "Inbox"+U+FFFE+"Sub", while "A\\B" gives the single
      ' name "A\B".
      path = path.Replace(PathDelimiter, PathnameDelimiter).Replace($"{PathnameDelimiter}{PathnameDelimiter}", "\")
    End If
    ' Keys ignore case. Adding the same text again overwrites whether it counts as exact or
    ' pattern.
    Me._filterStrings(path) = False
  End Sub

  ''' <summary>
  ''' Add a folder path pattern (RegEx) to the Folder Path Filters list.
  ''' </summary>
  ''' <param name="pattern">The path pattern to match a Folder to include the Sync Task operations.</param>
  Public Sub AddPathPattern(pattern As String)
    Me._filterStrings(pattern) = True
  End Sub

  Public Sub Clear()
    Me._filterStrings.Clear()
  End Sub

  Public Function RemoveFilter(filter As FolderFilter) As Boolean
    If filter.IsPattern Then Return Me.RemovePattern(filter.Value)
    Return Me.RemovePath(filter.Value, filter.PathDelimiter)
  End Function

  ''' <summary>
  ''' Removes an exact path from the Folder Path Filters list.
  ''' </summary>
  ''' <param name="path">Exact Folder path.</param>
  ''' <returns>True if the path is removed successfully.</returns>
  Public Function RemovePath(path As String, Optional PathDelimiter As String = "\") As Boolean
    ' This uses the same conversion as AddExactPath so the key matches how the path was stored.
    If PathDelimiter <> PathnameDelimiter Then
      path = path.Replace(PathDelimiter, PathnameDelimiter).Replace($"{PathnameDelimiter}{PathnameDelimiter}", "\")
    End If
    Return Me._filterStrings.Remove(path)
  End Function

  ''' <summary>
  ''' Removes a pattern (RegEx) from the Folder Path Filters list.
  ''' </summary>
  ''' <param name="pattern">The path pattern to remove.</param>
  ''' <returns>True if the pattern is removed successfully.</returns>
  Public Function RemovePattern(pattern As String) As Boolean
    Return Me._filterStrings.Remove(pattern)
  End Function

  ''' <summary>
  ''' Matches a path against the folder filters. 
  '''
  ''' </summary>
  ''' <param name="folderPath">The Folder Path to check against the filters.</param>
  ''' <returns>True if the folder path is an exact match to one of the filters.</returns>
  Public Function PathMatchExact(folderPath As String, UseMapiPathDelimiter As Boolean) As Boolean
    ' True means folderPath already uses U+FFFE, so it is not converted.
    If UseMapiPathDelimiter Then
      Return Me.PathMatchExact(folderPath, PathnameDelimiter)
    Else
      Return Me.PathMatchExact(folderPath, "\")
    End If
  End Function

  Public Function PathMatchExact(folderPath As String, Optional PathDelimiter As String = "\") As Boolean
    If PathDelimiter <> PathnameDelimiter Then
      folderPath = folderPath.Replace(PathDelimiter, PathnameDelimiter).Replace($"{PathnameDelimiter}{PathnameDelimiter}", "\")
    End If

    ' An exact filter is checked before any pattern. Patterns are unanchored, so a match anywhere
    ' in the path counts unless the pattern anchors itself.
    If Me._filterStrings.ContainsKey(folderPath) AndAlso Not Me._filterStrings(folderPath) Then
      'Exact Match Filter
      Return True
    Else
      For Each kvp In From item In Me._filterStrings Where item.Value = True
        If Regex.IsMatch(folderPath, kvp.Key, RegexOptions.IgnoreCase) Then
          Return True
        End If
      Next
    End If
    Return False
  End Function

  ''' <summary>
  ''' Matches a path or its ancestors against the folder filters. 
  '''
  ''' </summary>
  ''' <param name="folderPath">The Folder Path to check against the filters.</param>
  ''' <returns>True if the folder path or one of its ancestors is an exact match to one of the filters.</returns>
  Public Function PathMatchSelfOrChildren(folderPath As String, UseMapiPathDelimiter As Boolean) As Boolean
    If UseMapiPathDelimiter Then
      Return Me.PathMatchSelfOrChildren(folderPath, CStr(PathnameDelimiter))
    Else
      Return Me.PathMatchSelfOrChildren(folderPath, "\")
    End If
  End Function

  Public Function PathMatchSelfOrChildren(folderPath As String, Optional PathDelimiter As String = "\") As Boolean
    If PathDelimiter <> PathnameDelimiter Then
      folderPath = folderPath.Replace(PathDelimiter, PathnameDelimiter).Replace($"{PathnameDelimiter}{PathnameDelimiter}", "\")
    End If
    ' The trailing U+FFFE lets a filter saved with a trailing separator, such as "Inbox\", match
    ' the folder "Inbox" itself.
    Dim folderPathWithDelimiter As String = folderPath & PathnameDelimiter

    ' An exact filter on any ancestor also matches, e.g. filter "Inbox" accepts "Inbox\Sub\Deep"
    ' but not the sibling "Inbox Old". The prefix test ignores case, like the dictionary keys.
    If Me._filterStrings.ContainsKey(folderPath) AndAlso Not Me._filterStrings(folderPath) Then
      'Exact Match Filter
      Return True
    ElseIf Me._filterStrings.Any(Function(item) Not item.Value AndAlso folderPathWithDelimiter.StartsWith(If(item.Key.EndsWith(PathnameDelimiter), item.Key, item.Key & PathnameDelimiter), StringComparison.OrdinalIgnoreCase)) Then
      'Found Child Folder Exact Match
      Return True

    Else
      For Each kvp In From item In Me._filterStrings Where item.Value = True
        If Regex.IsMatch(folderPath, kvp.Key, RegexOptions.IgnoreCase) Then
          Return True
        End If
      Next
    End If
    Return False
  End Function

  Public Function ToStream(ByVal stm As Stream) As Integer
    Using tempStm As MemoryStream = Me.ToStream()
      tempStm.CopyTo(stm)
      ' The filters are serialized into memory first, and the returned count is that buffer's
      ' length.
      Return tempStm.Length
    End Using
  End Function

  Public Function ToStream() As MemoryStream
    Dim result As New MemoryStream
    Dim writer As New BinaryWriter(result)

    ' The format is an Int32 count, then one length-prefixed string per entry with "RX:" for a
    ' pattern or "LP:" for an exact path. Exact paths are written in their U+FFFE form.
    writer.Write(Me._filterStrings.Count)
    For Each kvp As KeyValuePair(Of String, Boolean) In Me._filterStrings
      If kvp.Value Then
        writer.Write("RX:" & kvp.Key)
      Else
        writer.Write("LP:" & kvp.Key)
      End If
    Next

    ' The stream is rewound so the caller can read or copy it from the start.
    result.Position = 0
    Return result
  End Function

  Public Sub LoadFromStream(stm As Stream)
    ' Reading starts at the current position, and Length requires a seekable stream. A 4-byte
    ' stream, which is what zero filters produce, is skipped. Existing filters are not cleared, so
    ' loaded entries merge with them.
    If stm Is Nothing OrElse stm.Length <= 4 Then Return
    Dim reader As New BinaryReader(stm)
    Dim hdr As Int32 = reader.ReadInt32()
    For i As Integer = 1 To hdr
      Dim fs As String = reader.ReadString()
      ' Prefixes are compared case-sensitively, and entries with any other prefix are skipped.
      If fs.StartsWith("RX:") Then
        Me.AddPathPattern(fs.Substring(3))
      ElseIf fs.StartsWith("LP:") Then
        Me.AddExactPath(fs.Substring(3), PathnameDelimiter)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Only the filter text is yielded, without its exact or pattern kind.
  ''' </summary>
  Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
    Dim l = From fs In Me._filterStrings.Keys
    Return l.GetEnumerator
  End Function

  Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return Me.GetEnumerator()
  End Function

End Class

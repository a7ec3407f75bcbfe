' Holds per-folder sync permissions and looks them up by folder path. A SyncRights pairs an exact
' path or a regex pattern with optional folder rights and item rights. AllowedActionsCollection
' keys these entries by text, ignoring case, and answers lookups by first trying an exact,
' non-regex key and then each regex pattern. Every path given in another delimiter is normalized
' the same way before storing, removing or looking it up. The collection can be written to a
' binary stream and read back, with item rights stored as the bit-mask defined by
' AllowedItemActions.
Imports System.Text.RegularExpressions

''' <summary>
''' One rule binding a folder path or regex pattern to folder and item rights; identity depends only
''' on the path or pattern text.
''' </summary>
Public Class SyncRights
    ''' <summary>
    ''' Constructors that take rights assign them as given, so passing Nothing replaces this default
    ''' instance with Nothing; callers such as ToStream guard against that.
    ''' </summary>
    Public Property Folders As AllowedFolderActions = New AllowedFolderActions
    Public Property Items As AllowedItemActions = New AllowedItemActions
    Public Property FolderPathOrPattern As String = ""
    ''' <summary>
    ''' Not set by any constructor, so it keeps the MAPI delimiter unless assigned; ToStream writes
    ''' it for exact paths.
    ''' </summary>
    Public Property FolderPathDelimiter As String = SyncTask.MapiFolderPathDelimiter
    ''' <summary>
    ''' True means FolderPathOrPattern is matched as a case-insensitive regex, False means it is
    ''' compared as an exact path.
    ''' </summary>
    Public Property IsRegex As Boolean

    Public Sub New()
        ' Empty.
    End Sub

    Public Sub New(ByVal FolderPathOrPattern As String, IsRegex As Boolean)
        Me.FolderPathOrPattern = FolderPathOrPattern
        Me.IsRegex = IsRegex
    End Sub

    Public Sub New(ByVal FolderPathOrPattern As String, IsRegex As Boolean, FolderRights As AllowedFolderActions)
        Me.FolderPathOrPattern = FolderPathOrPattern
        Me.IsRegex = IsRegex
        Me.Folders = FolderRights
    End Sub

    Public Sub New(ByVal FolderPathOrPattern As String, IsRegex As Boolean, ItemRights As AllowedItemActions)
        Me.FolderPathOrPattern = FolderPathOrPattern
        Me.IsRegex = IsRegex
        Me.Items = ItemRights
    End Sub

    Public Sub New(ByVal FolderPathOrPattern As String, IsRegex As Boolean, FolderRights As AllowedFolderActions, ItemRights As AllowedItemActions)
        Me.FolderPathOrPattern = FolderPathOrPattern
        Me.IsRegex = IsRegex
        Me.Folders = FolderRights
        Me.Items = ItemRights
    End Sub

    ''' <summary>
    ''' Same as the overload above with the two rights arguments in the opposite order.
    ''' </summary>
    Public Sub New(ByVal FolderPathOrPattern As String, IsRegex As Boolean, ItemRights As AllowedItemActions, FolderRights As AllowedFolderActions)
        Me.FolderPathOrPattern = FolderPathOrPattern
        Me.IsRegex = IsRegex
        Me.Folders = FolderRights
        Me.Items = ItemRights
    End Sub

    ''' <summary>
    ''' Produces "FolderRights = ...; ItemRights = ..." when there is no path, otherwise prefixes
    ''' "Pattern = " or "Path = " depending on IsRegex.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ret As String
        If String.IsNullOrEmpty(Me.FolderPathOrPattern) Then
            ret = String.Format("FolderRights = {0}; ItemRights = {1}", Me.Folders, Me.Items)
        Else
            If Me.IsRegex Then
                ret = String.Format("Pattern = {0}; FolderRights = {1}; ItemRights = {2}", Me.FolderPathOrPattern, Me.Folders, Me.Items)
            Else
                ret = String.Format("Path = {0}; FolderRights = {1}; ItemRights = {2}", Me.FolderPathOrPattern, Me.Folders, Me.Items)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Compares only FolderPathOrPattern, ignoring case, so two rules with different rights or a
    ''' different IsRegex flag are still equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is SyncRights Then
            Return False
        End If
        With obj
            If DirectCast(obj, SyncRights).FolderPathOrPattern.Equals(Me.FolderPathOrPattern, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            Return False
        End With
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Lower-casing keeps the hash consistent with the case-insensitive comparison in Equals,
        ' e.g. "Inbox" and "INBOX" hash alike.
        Return Me.FolderPathOrPattern.ToLower.GetHashCode
    End Function

    Public Shared Operator =(ByVal a As SyncRights, ByVal b As SyncRights) As Boolean
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(ByVal a As SyncRights, ByVal b As SyncRights) As Boolean
        Return Not a.Equals(b)
    End Operator
End Class

''' <summary>
''' Set of SyncRights keyed by path or pattern text, queried for the rights that apply to a given
''' folder path.
''' </summary>
Public Class AllowedActionsCollection
    Const PathnameDelimiter = SyncTask.MapiFolderPathDelimiter

    ''' <summary>
    ''' Case-insensitive keys mean an exact path and a pattern with the same text share one slot,
    ''' and a later add overwrites the earlier entry.
    ''' </summary>
    Dim _folders As New Dictionary(Of String, SyncRights)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Includes the specified path - NOTE: The path is specified using the backslash path delimiter by default.
    ''' </summary>
    Public Sub AddExactPath(ByVal path As String, Optional PathDelimiter As String = "\", Optional ByVal folderRights As AllowedFolderActions = Nothing, Optional itemRights As AllowedItemActions = Nothing)
        ' Converts the caller's delimiter to the MAPI delimiter and then turns a doubled MAPI
        ' delimiter into a backslash; RemovePath and every lookup apply this same conversion so
        ' keys stay comparable.
        If PathDelimiter <> SyncTask.MapiFolderPathDelimiter Then
            path = path.Replace(PathDelimiter, SyncTask.MapiFolderPathDelimiter).Replace(SyncTask.MapiFolderPathDelimiter & SyncTask.MapiFolderPathDelimiter, "\")
        End If
        ' Re-adding the same path, in any letter case, replaces the stored rights instead of
        ' adding a second entry.
        _folders(path) = New SyncRights(path, False, folderRights, itemRights)
    End Sub

    ''' <summary>
    ''' The pattern is stored as given, with no delimiter conversion, and is later used unanchored
    ''' with Regex.IsMatch.
    ''' </summary>
    Public Sub AddPathPattern(ByVal pattern As String, Optional ByVal folderRights As AllowedFolderActions = Nothing, Optional ByVal itemRights As AllowedItemActions = Nothing)
        _folders(pattern) = New SyncRights(pattern, True, folderRights, itemRights)
    End Sub

    Public Sub Clear()
        _folders.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _folders.Count
        End Get
    End Property

    ''' <summary>
    ''' Layout per call: an Int32 entry count, then for each entry a flag byte, the length-prefixed
    ''' path or pattern, the delimiter string for exact paths only, the folder-rights mask and the
    ''' item-rights mask as a UInt16.
    ''' </summary>
    Public Function ToStream(ByVal stm As IO.Stream) As Integer
        Dim writer As New IO.BinaryWriter(stm)

        ' Write the number of entries.
        writer.Write(_folders.Count)

        ' Entries are written in dictionary enumeration order; LoadFromStream reads them back in
        ' that same order.
        For Each item As SyncRights In _folders.Values
            ' Write the prefix - non-zero = Regex; 0 = Exact path.
            writer.Write(CByte(item.IsRegex))
            ' Write the pattern / path.
            writer.Write(item.FolderPathOrPattern)
            ' Patterns carry no delimiter, so the reader must check the flag byte before deciding
            ' whether a second string follows.
            If Not item.IsRegex Then
                ' Write the path delimiter.
                writer.Write(item.FolderPathDelimiter)
            End If
            ' Write the folder rights.
            writer.Write(If(item.Folders, New AllowedFolderActions).ToBitMask)
            ' Write the item rights.
            writer.Write(If(item.Items, New AllowedItemActions).ToBitMask)
        Next
    End Function

    ''' <summary>
    ''' The returned stream's position is left after the last byte written, so a reader must rewind
    ''' it before calling LoadFromStream.
    ''' </summary>
    Public Function ToStream() As IO.MemoryStream
        Dim stm As New IO.MemoryStream
        Me.ToStream(stm)
        Return stm
    End Function

    ''' <summary>
    ''' Reads from the stream's current position and adds to the existing entries without clearing
    ''' them; entries with an already-present key overwrite it.
    ''' </summary>
    Public Sub LoadFromStream(ByVal stm As IO.Stream)
        ' A stream of four bytes or fewer holds at most the count, so it is treated as having no
        ' entries.
        If stm Is Nothing OrElse stm.Length <= 4 Then Exit Sub
        Dim reader As New IO.BinaryReader(stm)

        ' Read the count.
        Dim val = reader.ReadInt32

        ' Arguments below are evaluated left to right, which consumes the fields in the order
        ' ToStream wrote them.
        For idx = 1 To val
            ' Any non-zero flag byte counts as True and selects the regex branch.
            If reader.ReadByte Then
                ' Regex.
                AddPathPattern(reader.ReadString, reader.ReadUInt32, reader.ReadUInt16)
            Else
                ' Exact path.
                AddExactPath(reader.ReadString, reader.ReadString, reader.ReadUInt32, reader.ReadUInt16)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the same delimiter conversion as AddExactPath so the key matches the stored one;
    ''' returns False if no such key exists.
    ''' </summary>
    Public Function RemovePath(ByVal path As String, Optional PathDelimiter As String = "\") As Boolean
        If PathDelimiter <> SyncTask.MapiFolderPathDelimiter Then
            path = path.Replace(PathDelimiter, SyncTask.MapiFolderPathDelimiter).Replace(SyncTask.MapiFolderPathDelimiter & SyncTask.MapiFolderPathDelimiter, "\")
        End If
        Return _folders.Remove(path)
    End Function

    ''' <summary>
    ''' Removes by raw key, so it also removes an exact path whose stored text equals the pattern.
    ''' </summary>
    Public Function RemovePattern(ByVal pattern As String) As Boolean
        Return _folders.Remove(pattern)
    End Function

    ''' <summary>
    ''' True means the path already uses the MAPI delimiter and is not converted; False treats it as
    ''' backslash-delimited.
    ''' </summary>
    Public Function ContainsMatchingPath(ByVal folderPath As String, UseMapiPathDelimiter As Boolean) As Boolean
        If UseMapiPathDelimiter Then
            Return ContainsMatchingPath(folderPath, SyncTask.MapiFolderPathDelimiter)
        Else
            Return ContainsMatchingPath(folderPath, "\")
        End If
    End Function

    Public Function ContainsMatchingPath(ByVal folderPath As String, Optional PathDelimiter As String = "\") As Boolean
        If PathDelimiter <> SyncTask.MapiFolderPathDelimiter Then
            folderPath = folderPath.Replace(PathDelimiter, SyncTask.MapiFolderPathDelimiter).Replace(SyncTask.MapiFolderPathDelimiter & SyncTask.MapiFolderPathDelimiter, "\")
        End If

        ' An exact, non-regex entry wins first; a key that exists but is a pattern falls through
        ' and is tested as a regex below.
        If _folders.ContainsKey(folderPath) AndAlso _folders(folderPath).IsRegex = False Then Return True
        ' Patterns are tried in dictionary order and the first match wins, e.g. "^Inbox" matches
        ' "Inbox" and "Inbox\Sub" alike because IsMatch is unanchored unless the pattern anchors
        ' itself.
        For Each pattern In _folders.Where(Function(__) __.Value.IsRegex)
            If Regex.IsMatch(folderPath, pattern.Key, RegexOptions.IgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the item-actions that apply to the specified folder path, if any.
    ''' </summary>
    Public Function ItemRightsFromPath(ByVal folderPath As String, UseMapiDelimiter As Boolean) As AllowedItemActions
        ' Same boolean delimiter choice as ContainsMatchingPath.
        If UseMapiDelimiter Then
            Return ItemRightsFromPath(folderPath, SyncTask.MapiFolderPathDelimiter)
        Else
            Return ItemRightsFromPath(folderPath, "\")
        End If
    End Function

    Public Function ItemRightsFromPath(ByVal folderPath As String, Optional PathDelimiter As String = "\") As AllowedItemActions
        If PathDelimiter <> SyncTask.MapiFolderPathDelimiter Then
            folderPath = folderPath.Replace(PathDelimiter, SyncTask.MapiFolderPathDelimiter).Replace(SyncTask.MapiFolderPathDelimiter & SyncTask.MapiFolderPathDelimiter, "\")
        End If

        ' May return Nothing even on a match when the entry was added without item rights.
        If _folders.ContainsKey(folderPath) AndAlso _folders(folderPath).IsRegex = False Then Return _folders(folderPath).Items
        For Each pattern In _folders.Where(Function(__) __.Value.IsRegex)
            If Regex.IsMatch(folderPath, pattern.Key, RegexOptions.IgnoreCase) Then Return pattern.Value.Items
        Next
        ' Nothing here means no entry matched; callers cannot tell this apart from a matching
        ' entry with no item rights.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the folder-actions that apply to the specified folder path, if any.
    ''' </summary>
    Public Function FolderRightsFromPath(ByVal folderPath As String, UseMapiDelimiter As Boolean) As AllowedFolderActions
        ' Same boolean delimiter choice as ContainsMatchingPath.
        If UseMapiDelimiter Then
            Return FolderRightsFromPath(folderPath, SyncTask.MapiFolderPathDelimiter)
        Else
            Return FolderRightsFromPath(folderPath, "\")
        End If
    End Function

    Public Function FolderRightsFromPath(ByVal folderPath As String, Optional PathDelimiter As String = "\") As AllowedFolderActions
        If PathDelimiter <> SyncTask.MapiFolderPathDelimiter Then
            folderPath = folderPath.Replace(PathDelimiter, SyncTask.MapiFolderPathDelimiter).Replace(SyncTask.MapiFolderPathDelimiter & SyncTask.MapiFolderPathDelimiter, "\")
        End If

        ' Uses the same exact-then-pattern order as ItemRightsFromPath, so both lookups resolve a
        ' path to the same entry.
        If _folders.ContainsKey(folderPath) AndAlso _folders(folderPath).IsRegex = False Then Return _folders(folderPath).Folders
        For Each pattern In _folders.Where(Function(__) __.Value.IsRegex)
            If Regex.IsMatch(folderPath, pattern.Key, RegexOptions.IgnoreCase) Then Return pattern.Value.Folders
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' One line per entry; missing rights are shown as empty instances, e.g. "NONE" for item
    ''' rights.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        For Each item In _folders
            sb.AppendLine(item.Key & "; FolderRights = " & If(item.Value.Folders, New AllowedFolderActions).ToString & "; ItemRights = " & If(item.Value.Items, New AllowedItemActions).ToString)
        Next
        Return sb.ToString
    End Function
End Class

''' <summary>
''' Six permissions, each mapped to one bit of a UInt16 mask and to a three-letter code used by
''' ToString and the String conversion.
''' </summary>
Public Class AllowedItemActions
    Public AllowSourceCreate As Boolean
    Public AllowTargetCreate As Boolean
    Public AllowSourceDelete As Boolean
    Public AllowTargetDelete As Boolean
    Public AllowSourceModify As Boolean
    Public AllowTargetModify As Boolean

    ''' <summary>
    ''' Codes are emitted in fixed order ASC ASD ASM ATC ATD ATM, separated by single spaces, or
    ''' "NONE" when all are off.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ret As New Text.StringBuilder

        If Me.AllowSourceCreate Then ret.Append("ASC ")
        If Me.AllowSourceDelete Then ret.Append("ASD ")
        If Me.AllowSourceModify Then ret.Append("ASM ")
        If Me.AllowTargetCreate Then ret.Append("ATC ")
        If Me.AllowTargetDelete Then ret.Append("ATD ")
        If Me.AllowTargetModify Then ret.Append("ATM ")

        ' A non-zero length converts to True, so the trailing space left by the last appended code
        ' is trimmed.
        If ret.Length Then
            ' Remove the trailing space.
            ret.Length -= 1
        Else
            ret.Append("NONE")
        End If

        ' Done.
        Return ret.ToString
    End Function

    Public Shared Widening Operator CType(var As UShort) As AllowedItemActions
        Return FromBitMask(var)
    End Operator

    Public Shared Narrowing Operator CType(var As AllowedItemActions) As UShort
        Return var.ToBitMask
    End Operator

    ''' <summary>
    ''' Parses the codes ToString emits, so ToString output converts back; unknown words such as
    ''' "NONE" are ignored, so "NONE" yields all flags off.
    ''' </summary>
    Public Shared Widening Operator CType(var As String) As AllowedItemActions
        If String.IsNullOrWhiteSpace(var) Then Return New AllowedItemActions

        Dim ret As New AllowedItemActions
        ' Codes must stand as whole tokens bounded by non-word characters or string ends, ignoring
        ' case: "asc, ATM" sets two flags while "ASCX" sets none.
        Dim r As New Regex("(?<=^|\W)(?:ASC|ASD|ASM|ATC|ATD|ATM)(?=\W|$)", RegexOptions.IgnoreCase)
        ' Find all matches.
        For Each item As Match In r.Matches(var)
            Select Case item.Value.ToUpper
                Case "ASC"
                    ' Allow Source Create
                    ret.AllowSourceCreate = True
                Case "ASD"
                    ' Allow Source Delete
                    ret.AllowSourceDelete = True
                Case "ASM"
                    ' Allow Source Modify
                    ret.AllowSourceModify = True
                Case "ATC"
                    ' Allow Target Create
                    ret.AllowTargetCreate = True
                Case "ATD"
                    ' Allow Target Delete
                    ret.AllowTargetDelete = True
                Case "ATM"
                    ' Allow Target Modify
                    ret.AllowTargetModify = True
            End Select
        Next

        ' Done.
        Return ret
    End Operator

    ''' <summary>
    ''' Returns a bit-mask of the current item actions.
    ''' </summary>
    Public Function ToBitMask() As UShort
        ' Bits: 1 source create, 2 target create, 4 source delete, 8 target delete, 16 source
        ' modify, 32 target modify; e.g. FullSyncNoDeletes gives 1+2+16+32 = 51.
        Dim bitmask As UShort = 0

        If AllowSourceCreate Then bitmask = bitmask Or &B1
        If AllowTargetCreate Then bitmask = bitmask Or &B10
        If AllowSourceDelete Then bitmask = bitmask Or &B100
        If AllowTargetDelete Then bitmask = bitmask Or &B1000
        If AllowSourceModify Then bitmask = bitmask Or &B10000
        If AllowTargetModify Then bitmask = bitmask Or &B100000

        Return bitmask
    End Function

    ''' <summary>
    ''' Sets the actions from the specified bitmask.
    ''' </summary>
    Public Sub SetFromBitMask(ByVal mask As UShort)
        ' Each flag reads its own bit from the layout in ToBitMask; bits above 32 are ignored, so
        ' 64 yields no flags.
        Me.AllowSourceCreate = (mask And &B1) = &B1
        Me.AllowTargetCreate = (mask And &B10) = &B10
        Me.AllowSourceDelete = (mask And &B100) = &B100
        Me.AllowTargetDelete = (mask And &B1000) = &B1000
        Me.AllowSourceModify = (mask And &B10000) = &B10000
        Me.AllowTargetModify = (mask And &B100000) = &B100000
    End Sub

    ''' <summary>
    ''' Backs the widening UShort conversion used by LoadFromStream.
    ''' </summary>
    Public Shared Function FromBitMask(mask As UShort) As AllowedItemActions
        Dim allowedActions As New AllowedItemActions
        allowedActions.SetFromBitMask(mask)
        Return allowedActions
    End Function

    ''' <summary>
    ''' All six bits set, mask 63; each preset property returns a new instance, so callers may
    ''' change it freely.
    ''' </summary>
    Public Shared ReadOnly Property FullSync As AllowedItemActions
        Get
            Return New AllowedItemActions() With {.AllowSourceCreate = True, .AllowTargetCreate = True, .AllowSourceDelete = True, .AllowTargetDelete = True, .AllowSourceModify = True, .AllowTargetModify = True}
        End Get
    End Property

    Public Shared ReadOnly Property FullSyncNoDeletes As AllowedItemActions
        Get
            Return New AllowedItemActions() With {.AllowSourceCreate = True, .AllowTargetCreate = True, .AllowSourceDelete = False, .AllowTargetDelete = False, .AllowSourceModify = True, .AllowTargetModify = True}
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromTarget As AllowedItemActions
        Get
            ' Only the source side may change, mask 1+4+16 = 21.
            Return New AllowedItemActions() With {.AllowSourceCreate = True, .AllowTargetCreate = False, .AllowSourceDelete = True, .AllowTargetDelete = False, .AllowSourceModify = True, .AllowTargetModify = False}
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromSource As AllowedItemActions
        Get
            ' Only the target side may change, mask 2+8+32 = 42.
            Return New AllowedItemActions() With {.AllowSourceCreate = False, .AllowTargetCreate = True, .AllowSourceDelete = False, .AllowTargetDelete = True, .AllowSourceModify = False, .AllowTargetModify = True}
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromTargetNoDeletes As AllowedItemActions
        Get
            Return New AllowedItemActions() With {.AllowSourceCreate = True, .AllowTargetCreate = False, .AllowSourceDelete = False, .AllowTargetDelete = False, .AllowSourceModify = True, .AllowTargetModify = False}
        End Get
    End Property

    Public Shared ReadOnly Property OneWayFromSourceNoDeletes As AllowedItemActions
        Get
            Return New AllowedItemActions() With {.AllowSourceCreate = False, .AllowTargetCreate = True, .AllowSourceDelete = False, .AllowTargetDelete = False, .AllowSourceModify = False, .AllowTargetModify = True}
        End Get
    End Property
End Class

Imports Mapi.NET
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Wrappers

''' <summary>
''' A record for one message read from a store table: FromRow copies the row's entry ID (as a source
''' key), subject, message class, size, last-modified time and search-key bytes, and adds the
''' caller's parent folder and search-key tag.
''' </summary>
Friend Class ItemInfo

    Public Property ItemID As PR_SOURCE_KEY
    ''' <summary>
    ''' Holds the tag whose value FromRow copied into SearchKey.
    ''' </summary>
    Public Property SearchKeyProp As Tags
    Public Property CreateSearchKey As Boolean
    Public Property SearchKey As Byte()
    Public Property LinkedID As PR_SOURCE_KEY
    Public Property ParentID As PR_SOURCE_KEY
    Public Property Modified As DateTime
    Public Property Subject As String
    Public Property MsgClass As String
    Public Property Disposition As Dispositions
    Public Property DoCalendarFix As Boolean
    Public Property ItemSize As Integer

    ''' <summary>
    ''' LinkedID, Disposition, DoCalendarFix and CreateSearchKey are not set here. The row must also
    ''' carry the searchKeyProp column, not just the fixed ones read below.
    ''' </summary>
    Public Shared Function FromRow(ByVal row As TableRow, ByVal parentFolder As PR_SOURCE_KEY, ByVal searchKeyProp As Tags, ByVal store As Store) As ItemInfo
        ' ParentID comes from the caller, not from the row, so callers must pass the key of the
        ' folder whose contents table produced this row.
        Return New ItemInfo With {
            .ItemID = row.EntryID.AsSourceKey,
            .ParentID = parentFolder,
            .Subject = row.TextProp(TagTypes.Strings.PR_SUBJECT),
            .Modified = row.DateProp(Dates.PR_LAST_MODIFICATION_TIME).Value,
            .MsgClass = row.TextProp(TagTypes.Strings.PR_MESSAGE_CLASS),
            .SearchKey = row.Prop(searchKeyProp).Bytes,
            .ItemSize = row.Int32Prop(Ints.PR_MESSAGE_SIZE),
            .SearchKeyProp = searchKeyProp
        }
    End Function

End Class

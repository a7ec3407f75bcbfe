' Holds one mailbox sync record and converts it between three forms: a row read from a MAPI table,
' properties written onto a MAPI message, and a line-based text form. ToParseableString writes ten
' fields, one per line, in a fixed order. FromParseableString reads them back by position, so the
' two must change together. FromMapiRow and FromParseableString return Nothing for missing or
' too-short input, while ToMapiProps sets all ten properties and then saves the message.
Imports Mapi.NET
Imports Mapi.NET.Wrappers
Imports Mapi.NET.TagTypes

Public Class MailboxSyncInfo
    Public Property SyncHost As String
    Public Property LastSyncStartUTC As DateTime
    Public Property LastSyncEndUTC As DateTime
    Public Property TrackingDBName As String

    Public Property SourceMailboxID As Guid
    Public Property LastSourceMailboxName As String

    Public Property DestinationMailboxID As Guid
    Public Property LastDestinationMailboxName As String
    Public Property SyncRecordCreationDateUTC As DateTime
    ''' <summary>
    ''' Written in text form as 16 uppercase hex digits, so 255 becomes 00000000000000FF, and parsed
    ''' back from hex.
    ''' </summary>
    Public Property DBIdentityHash As UInt64

    ''' <summary>
    ''' The "o" format keeps full ticks and the DateTimeKind, so dates survive the round trip. The
    ''' "n" format writes each GUID as 32 digits without hyphens. AppendLine uses
    ''' Environment.NewLine, which on Windows is the CRLF that FromParseableString splits on, and it
    ''' also leaves a trailing line break after the last field.
    ''' </summary>
    Public Function ToParseableString() As String
        Dim r As New System.Text.StringBuilder
        r.AppendLine(SyncHost)
        r.AppendLine(LastSyncStartUTC.ToString("o"))
        r.AppendLine(LastSyncEndUTC.ToString("o"))
        r.AppendLine(TrackingDBName)
        r.AppendLine(SourceMailboxID.ToString("n"))
        r.AppendLine(LastSourceMailboxName)
        r.AppendLine(DestinationMailboxID.ToString("n"))
        r.AppendLine(LastDestinationMailboxName)
        r.AppendLine(SyncRecordCreationDateUTC.ToString("o"))
        r.AppendLine(DBIdentityHash.ToString("X16"))

        Return r.ToString
    End Function

    Public Shared Function FromMapiRow(ByVal row As TableRow) As MailboxSyncInfo
        If row Is Nothing Then
            Return Nothing
        End If


        ' Ok, do we have all the things we need ?
        If row.PropCount < 10 Then
            ' Ten properties are read below, so a row with fewer columns cannot fill the record.
            Return Nothing
        End If

        ' Any exception while reading a property, such as one absent from the row, yields Nothing
        ' instead of reaching the caller.
        Try
            Return New MailboxSyncInfo With {
                .DBIdentityHash = row.UInt64Prop(LargeInts.PR_IDENTITY_HASH),
                .DestinationMailboxID = row.Prop(Tags.PR_IDENTITY_DESTINATION).AsGuid,
                .LastDestinationMailboxName = row.TextProp(TagTypes.Strings.PR_IDENTITY_LAST_DESTINATION_DISPLAY_NAME),
                .LastSourceMailboxName = row.TextProp(TagTypes.Strings.PR_IDENTITY_LAST_SOURCE_DISPLAY_NAME),
                .LastSyncEndUTC = row.DateProp(Dates.PR_IDENTITY_LAST_SYNC_END).Value,
                .LastSyncStartUTC = row.DateProp(Dates.PR_IDENTITY_LAST_SYNC_BEGIN).Value,
                .SourceMailboxID = row.Prop(Tags.PR_IDENTITY_SOURCE).AsGuid,
                .SyncHost = row.TextProp(TagTypes.Strings.PR_IDENTITY_SYNC_HOST),
                .SyncRecordCreationDateUTC = row.DateProp(Dates.PR_IDENTITY_SYNC_CREATION).Value,
                .TrackingDBName = row.TextProp(TagTypes.Strings.PR_IDENTITY_TRACKING_DB)
            }
        Catch ex As Exception
            ' Not all the properties we need are present
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The GUIDs are stored as 16-byte binary properties, which FromMapiRow turns back into GUIDs
    ''' with AsGuid. The save runs only after every property is set.
    ''' </summary>
    Public Sub ToMapiProps(ByVal msg As Mapi.NET.Message)
        msg.UInt64Prop(LargeInts.PR_IDENTITY_HASH) = DBIdentityHash
        msg.BinaryProp(Binaries.PR_IDENTITY_DESTINATION) = DestinationMailboxID.ToByteArray
        msg.StringProp(UniStrings.PR_IDENTITY_LAST_DESTINATION_DISPLAY_NAME) = LastDestinationMailboxName
        msg.StringProp(UniStrings.PR_IDENTITY_LAST_SOURCE_DISPLAY_NAME) = LastSourceMailboxName
        msg.DateProp(Dates.PR_IDENTITY_LAST_SYNC_END) = LastSyncEndUTC
        msg.DateProp(Dates.PR_IDENTITY_LAST_SYNC_BEGIN) = LastSyncStartUTC
        msg.BinaryProp(Binaries.PR_IDENTITY_SOURCE) = SourceMailboxID.ToByteArray
        msg.StringProp(UniStrings.PR_IDENTITY_SYNC_HOST) = SyncHost
        msg.DateProp(Dates.PR_IDENTITY_SYNC_CREATION) = SyncRecordCreationDateUTC
        msg.StringProp(UniStrings.PR_IDENTITY_TRACKING_DB) = TrackingDBName
        msg.SaveChanges(False)
    End Sub

    Public Shared Function FromParseableString(ByVal value As String) As MailboxSyncInfo
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        ' Validate we have CR's in the incoming string
        If Not value.Contains(vbCr) Then Return Nothing
        If value.Length < 139 Then Return Nothing

        ' The split is on CRLF only, so text joined with bare LF stays as one piece and fails the
        ' count check below.
        Dim array = value.Split(New String() {vbCrLf}, StringSplitOptions.None)
        ' The trailing line break from ToParseableString adds an empty eleventh piece, which is
        ' ignored.
        If array.Length < 10 Then Return Nothing

        ' There is no Try block here, so a malformed date, GUID or hex field passes its parse
        ' exception to the caller. RoundtripKind restores the UTC kind written by the "o" format.
        Return New MailboxSyncInfo With {
            .SyncHost = array(0),
            .LastSyncStartUTC = DateTime.Parse(array(1), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind),
            .LastSyncEndUTC = DateTime.Parse(array(2), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind),
            .TrackingDBName = array(3),
            .SourceMailboxID = New Guid(array(4)),
            .LastSourceMailboxName = array(5),
            .DestinationMailboxID = New Guid(array(6)),
            .LastDestinationMailboxName = array(7),
            .SyncRecordCreationDateUTC = DateTime.Parse(array(8), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind),
            .DBIdentityHash = UInt64.Parse(array(9), Globalization.NumberStyles.HexNumber)
        }
    End Function
End Class

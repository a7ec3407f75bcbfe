Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports Mapi.NET

''' <summary>
''' Tracking record for one source and target folder pair (tables Folders and FolderQueue). Paths
''' are relative to the starting folders; the root paths are the starting folders' full paths.
''' </summary>
Public Class FolderTrackingItem

    ''' <summary>
    ''' Starting IDs mark the roots of the two trees. IsStartingFolder compares the folder IDs
    ''' against them.
    ''' </summary>
    Public srcStartingID As PR_SOURCE_KEY
    Public dstStartingID As PR_SOURCE_KEY
    Public srcFolderID As PR_SOURCE_KEY
    Public dstFolderID As PR_SOURCE_KEY
    Public srcParentID As PR_SOURCE_KEY
    Public dstParentID As PR_SOURCE_KEY
    ''' <summary>
    ''' Stored as ticks only, so the Date read back has an unspecified DateTimeKind.
    ''' </summary>
    Public srcLastModified As Date
    Public dstLastModified As Date
    Public srcFolderDisposition As FolderDisposition
    Public dstFolderDisposition As FolderDisposition
    ''' <summary>
    ''' A plain string, unlike WKPath and the root paths, which are stored in token form.
    ''' </summary>
    Public FolderPath As String
    Public WKPath As TokenizedFolderPath
    Public srcWKRootPath As TokenizedFolderPath
    Public dstWKRootPath As TokenizedFolderPath
    ''' <summary>
    ''' Stored as a four-byte integer, while State and Action take one byte each.
    ''' </summary>
    Public WellKnownType As Store.WellKnownFolderTypes
    Public State As WorkStates
    Public Action As FolderActions

    ''' <summary>
    ''' Stored as one byte.
    ''' </summary>
    Public Enum WorkStates
        Unknown = 0
        Analyzing = 1
        Processing = 2
        Completed = 3
    End Enum

    ''' <summary>
    ''' Stored as one byte. NoChanges is 0, the value an unset action holds, so it completes. Only
    ''' lane 1 takes action 1 (folder creation on the target, parents before children). The
    ''' DeniedBySettings actions are above 200: the folder processor completes them without work.
    ''' </summary>
    Public Enum FolderActions
        NoChanges = 0
        CreateTargetFolder = 1
        CreateSourceFolder = 2
        UpdateTargetFolder = 3
        UpdateSourceFolder = 4
        MoveTargetFolder = 5
        MoveSourceFolder = 6
        DeleteTargetFolder = 7
        DeleteSourceFolder = 8
        LogSourceFolderDeleted = 9
        LogTargetFolderDeleted = 10
        ''' <summary>
        ''' Values from 201 up keep the denied actions apart from the working actions 1 to 10.
        ''' </summary>
        TargetCreateDeniedBySettings = 201
        SourceCreateDeniedBySettings = 202
        TargetUpdateDeniedBySettings = 203
        SourceUpdateDeniedBySettings = 204
        TargetMoveDeniedBySettings = 205
        SourceMoveDeniedBySettings = 206
    End Enum

    ''' <summary>
    ''' Written with CByte, so any value added here must stay within a byte.
    ''' </summary>
    Public Enum FolderDisposition
        Unknown = 0
        [New] = 1
        Modified = 2
        Moved = 3
        Deleted = 4
        NoChange = 5
        SkippedNotSupported = 6
    End Enum

    ''' <summary>
    ''' The folder's full path on one side: that side's root path followed by WKPath.
    ''' </summary>
    Friend ReadOnly Property FullPath(side As Environment) As TokenizedFolderPath
        Get
            ' The side selects which stored root is prefixed; any side other than Source takes the
            ' target root.
            Dim root = If(side = Environment.Source, srcWKRootPath, dstWKRootPath)
            ' With no root, the relative WKPath itself is returned, which may also be Nothing.
            If root Is Nothing Then Return WKPath
            ' Append runs on the clone, not on srcWKRootPath or dstWKRootPath itself.
            Return CType(root.Clone(), TokenizedFolderPath).Append(WKPath)
        End Get
    End Property

    Public ReadOnly Property RootPathsAreEqual As Boolean
        Get
            ' Compares the string forms ordinally and ignoring case, so roots that differ only in
            ' letter case count as equal.
            Return String.Equals(CStr(srcWKRootPath), CStr(dstWKRootPath), StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsStartingFolder As Boolean
        Get
            ' An empty folder ID never counts as a match. A record is a starting folder when
            ' either side's folder is that side's starting folder.
            Return (Not srcFolderID.IsEmpty AndAlso srcFolderID = srcStartingID) OrElse (Not dstFolderID.IsEmpty AndAlso dstFolderID = dstStartingID)
        End Get
    End Property

    Public Shared ReadOnly Property Descriptor As ObjectDescriptor
        Get
            Return New ObjectDescriptor
        End Get
    End Property

    Public Class ObjectDescriptor
        Inherits ObjectDescriptor(Of FolderTrackingItem)
        Public Sub New()
            ' Names the member keys the base descriptor uses for this record: both folder IDs,
            ' State and Action.
            MyBase.New("srcFolderID", "dstFolderID", "State", "Action")
            MyBase.Serializer = New Serializer()
            MyBase.AddTypeConverter(New MessageTrackingItem.SourceKeyConverter())
            ' State shares the message records' converter, while Action uses ActionConverter
            ' below.
            MyBase.AddMemberConverter(New MessageTrackingItem.WorkStateConverter())
            MyBase.AddMemberConverter(New ActionConverter())
        End Sub
    End Class

    Public Class ActionConverter
        Inherits MemberValueConverter(Of FolderActions, Byte)
        Public Overrides ReadOnly Property MemberName As String
            Get
                Return "Action"
            End Get
        End Property
        Public Overrides Function ConvertTo(value As FolderActions) As Byte
            ' One byte per action. Every FolderActions value, up to 206, fits.
            Return CByte(value)
        End Function
        Protected Overrides Function ConvertFrom(value As Byte) As FolderActions
            ' Any stored byte is accepted, even one with no named action.
            Return CType(value, FolderActions)
        End Function
    End Class

    ''' <summary>
    ''' A source key as a flag byte (0 when empty, else 22) and its 22 bytes, as in the message
    ''' records.
    ''' </summary>
    Friend Shared Sub WriteKey(writer As BinaryWriter, sk As PR_SOURCE_KEY)
        ' Flag 0 marks an empty key, so nothing follows it.
        If sk.IsEmpty Then
            writer.Write(CByte(0))
        Else
            ' Flag 22 is followed by the key bytes. ReadKey takes a fixed 22 bytes after any
            ' nonzero flag, so a key must serialize to exactly 22.
            writer.Write(CByte(22))
            writer.Write(sk.ToArray())
        End If
    End Sub

    Friend Shared Function ReadKey(reader As BinaryReader) As PR_SOURCE_KEY
        If reader.ReadByte() <> 0 Then Return CType(reader.ReadBytes(22), PR_SOURCE_KEY)
        ' A zero flag gives back the default PR_SOURCE_KEY.
        Return Nothing
    End Function

    Public Class Serializer
        Inherits ObjectSerializer(Of FolderTrackingItem)

        Private Shared Sub WritePath(writer As BinaryWriter, path As TokenizedFolderPath)
            ' A Nothing path is compressed as Nothing. Other paths keep both token and display
            ' name, joined by the Exchange delimiter, so FromString can rebuild them.
            writer.Write(HUFFMAN.CompressWithLengthPrefix(If(path Is Nothing, Nothing, path.ToString(FolderPathToken.TokenStyle.TokenAndDisplayName, TokenizedFolderPath.ExchangePathDelimiter)), Nothing))
        End Sub

        Private Shared Function ReadPath(reader As BinaryReader) As TokenizedFolderPath
            Dim s = HUFFMAN.Decompress(reader.ReadBytes(HUFFMAN.ReadLengthPrefix(reader)), Nothing)
            ' An empty decompressed string is read as Nothing, so Nothing and empty paths both
            ' come back as Nothing.
            If s = "" Then Return Nothing
            Return TokenizedFolderPath.FromString(s, TokenizedFolderPath.ExchangePathDelimiter)
        End Function

        Public Overrides Function ToBytes(obj As FolderTrackingItem) As Byte()
            Using ms As New MemoryStream()
                Dim writer As New BinaryWriter(ms)
                ' The write order here is the record layout, and FromBytes reads it field by
                ' field. Reordering or inserting a field breaks both reading and every record
                ' already stored.
                WriteKey(writer, obj.srcStartingID)
                WriteKey(writer, obj.dstStartingID)
                WriteKey(writer, obj.srcFolderID)
                WriteKey(writer, obj.dstFolderID)
                WriteKey(writer, obj.srcParentID)
                WriteKey(writer, obj.dstParentID)
                writer.Write(obj.srcLastModified.Ticks)
                writer.Write(obj.dstLastModified.Ticks)
                writer.Write(CByte(obj.srcFolderDisposition))
                writer.Write(CByte(obj.dstFolderDisposition))
                writer.Write(HUFFMAN.CompressWithLengthPrefix(obj.FolderPath, Nothing))
                WritePath(writer, obj.WKPath)
                WritePath(writer, obj.srcWKRootPath)
                WritePath(writer, obj.dstWKRootPath)
                ' Written as Int32 and read back with ReadInt32.
                writer.Write(CInt(obj.WellKnownType))
                writer.Write(CByte(obj.State))
                writer.Write(CByte(obj.Action))
                Return ms.ToArray()
            End Using
        End Function

        Public Overrides Function FromBytes(bytes() As Byte) As FolderTrackingItem
            Using reader As New BinaryReader(New MemoryStream(bytes))
                Dim fti As New FolderTrackingItem
                fti.srcStartingID = ReadKey(reader)
                fti.dstStartingID = ReadKey(reader)
                fti.srcFolderID = ReadKey(reader)
                fti.dstFolderID = ReadKey(reader)
                fti.srcParentID = ReadKey(reader)
                fti.dstParentID = ReadKey(reader)
                ' Rebuilt from the stored ticks; see srcLastModified.
                fti.srcLastModified = New Date(reader.ReadInt64())
                fti.dstLastModified = New Date(reader.ReadInt64())
                fti.srcFolderDisposition = CType(reader.ReadByte(), FolderDisposition)
                fti.dstFolderDisposition = CType(reader.ReadByte(), FolderDisposition)
                fti.FolderPath = HUFFMAN.Decompress(reader.ReadBytes(HUFFMAN.ReadLengthPrefix(reader)), Nothing)
                fti.WKPath = ReadPath(reader)
                fti.srcWKRootPath = ReadPath(reader)
                fti.dstWKRootPath = ReadPath(reader)
                fti.WellKnownType = CType(reader.ReadInt32(), Store.WellKnownFolderTypes)
                fti.State = CType(reader.ReadByte(), WorkStates)
                fti.Action = CType(reader.ReadByte(), FolderActions)
                Return fti
            End Using
        End Function
    End Class
End Class

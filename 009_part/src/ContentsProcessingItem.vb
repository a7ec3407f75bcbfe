Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports Mapi.NET

''' <summary>
''' A folder pair whose contents wait for the contents analyzer (table ContentsQueue).
''' </summary>
Public Class ContentsProcessingItem
    ''' <summary>
    ''' Both folder keys are written with FolderTrackingItem.WriteKey, so they share the message
    ''' records' key layout.
    ''' </summary>
    Public srcFolder As PR_SOURCE_KEY
    Public dstFolder As PR_SOURCE_KEY
    Public srcIsNew As Boolean
    Public dstIsNew As Boolean
    Public Path As String

    Public Shared ReadOnly Property Descriptor As ObjectDescriptor
        Get
            Return New ObjectDescriptor
        End Get
    End Property

    Public Class ObjectDescriptor
        Inherits ObjectDescriptor(Of ContentsProcessingItem)
        Public Sub New()
            ' Names srcFolder and dstFolder to the base descriptor as this record's key members.
            MyBase.New("srcFolder", "dstFolder")
            MyBase.Serializer = New Serializer()
            ' Reuses the message records' source-key converter for the PR_SOURCE_KEY members.
            MyBase.AddTypeConverter(New MessageTrackingItem.SourceKeyConverter())
        End Sub
    End Class

    Public Class Serializer
        Inherits ObjectSerializer(Of ContentsProcessingItem)

        Public Overrides Function ToBytes(obj As ContentsProcessingItem) As Byte()
            ' The layout is the source key, the destination key, one byte per flag, and a
            ' length-prefixed compressed path. FromBytes must read the fields in exactly this
            ' order.
            Using ms As New MemoryStream()
                Dim writer As New BinaryWriter(ms)
                FolderTrackingItem.WriteKey(writer, obj.srcFolder)
                FolderTrackingItem.WriteKey(writer, obj.dstFolder)
                writer.Write(obj.srcIsNew)
                writer.Write(obj.dstIsNew)
                writer.Write(HUFFMAN.CompressWithLengthPrefix(obj.Path, Nothing))
                Return ms.ToArray()
            End Using
        End Function

        Public Overrides Function FromBytes(bytes() As Byte) As ContentsProcessingItem
            Using reader As New BinaryReader(New MemoryStream(bytes))
                Dim item As New ContentsProcessingItem
                item.srcFolder = FolderTrackingItem.ReadKey(reader)
                item.dstFolder = FolderTrackingItem.ReadKey(reader)
                item.srcIsNew = reader.ReadBoolean()
                item.dstIsNew = reader.ReadBoolean()
                ' Reads the length prefix first, then exactly that many compressed bytes, which
                ' are then decompressed into the path.
                item.Path = HUFFMAN.Decompress(reader.ReadBytes(HUFFMAN.ReadLengthPrefix(reader)), Nothing)
                Return item
            End Using
        End Function
    End Class
End Class

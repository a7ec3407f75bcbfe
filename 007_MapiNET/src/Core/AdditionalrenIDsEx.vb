''' <summary>
''' One PersistData block of PR_ADDITIONAL_REN_ENTRYIDS_EX: PersistID (the special folder, e.g. &amp;H8001
''' RSS feeds), DataElementsSize, then PersistElements (ElementID, ElementDataSize, data) up to the
''' element sentinel. All numbers are little-endian WORDs.
''' </summary>
Public Class AdditionalrenIDsEx
    Public Class Element
        Public Property ElementID As UShort
        Public Property Data As Byte()
        Public ReadOnly Property EntryID As EntryID
            Get
                Return EntryID.FromBytes(Data)
            End Get
        End Property
    End Class

    Public Property FolderID As UShort
    Public ReadOnly Property Elements As New List(Of Element)

    ''' <summary>Reads blocks until the PERSIST_SENTINEL (PersistID 0) or the end of the stream.</summary>
    Public Shared Function FromStream(stream As IO.Stream) As List(Of AdditionalrenIDsEx)
        Dim r As New List(Of AdditionalrenIDsEx)
        Dim br As New IO.BinaryReader(stream)
        Do While stream.Length - stream.Position >= 4
            Dim block As New AdditionalrenIDsEx With {.FolderID = br.ReadUInt16()}
            Dim size As Integer = br.ReadUInt16()
            If block.FolderID = 0 Then Exit Do
            Dim data As Byte() = br.ReadBytes(size)
            Dim pos As Integer = 0
            Do While pos + 4 <= data.Length
                Dim id As UShort = BitConverter.ToUInt16(data, pos)
                Dim len As Integer = BitConverter.ToUInt16(data, pos + 2)
                If id = 0 OrElse pos + 4 + len > data.Length Then Exit Do
                block.Elements.Add(New Element With {.ElementID = id, .Data = data.Skip(pos + 4).Take(len).ToArray()})
                pos += 4 + len
            Loop
            r.Add(block)
        Loop
        Return r
    End Function
End Class

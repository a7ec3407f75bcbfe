Imports System.IO
Imports SharpCompress.Compressors.LZMA

Namespace Ellerix.CommonClasses.Compression
    ''' <summary>
    ''' LZMA compression of streams and byte arrays, over SharpCompress's LzmaStream.
    ''' Layout: the 5 bytes of coder properties, the Int64 length of the plain data, then the packed data.
    ''' </summary>
    Public Class SevenZipHelper

        Public Shared Function Compress(input As Byte()) As Byte()
            Return DirectCast(Compress(New MemoryStream(input)), MemoryStream).ToArray()
        End Function

        Public Shared Function Decompress(input As Byte()) As Byte()
            Return DirectCast(Decompress(New MemoryStream(input)), MemoryStream).ToArray()
        End Function

        ''' <summary>Packs the whole input (from its start where it can seek) into a new MemoryStream positioned at 0.</summary>
        Public Shared Function Compress(input As Stream) As Stream
            Dim packed As New MemoryStream()
            Dim plain As New MemoryStream()
            If input.CanSeek Then input.Position = 0
            input.CopyTo(plain)
            Using lz As New LzmaStream(New LzmaEncoderProperties(), False, packed)
                packed.Write(lz.Properties, 0, lz.Properties.Length)
                packed.Write(BitConverter.GetBytes(plain.Length), 0, 8)
                plain.WriteTo(lz)
            End Using
            Return New MemoryStream(packed.ToArray())
        End Function

        ''' <summary>Unpacks the whole input (from its start where it can seek) into a new MemoryStream positioned at 0.</summary>
        Public Shared Function Decompress(input As Stream) As Stream
            Dim props(4) As Byte
            Dim size(7) As Byte
            If input.CanSeek Then input.Position = 0
            If input.Read(props, 0, 5) <> 5 OrElse input.Read(size, 0, 8) <> 8 Then Throw New InvalidDataException("The LZMA header is incomplete.")
            Dim plainLength As Long = BitConverter.ToInt64(size, 0)
            Dim plain As New MemoryStream()
            Using lz As New LzmaStream(props, input, -1, plainLength)
                lz.CopyTo(plain)
            End Using
            plain.Position = 0
            Return plain
        End Function
    End Class
End Namespace

' Stand-in for the Murmur package (not served): the members StoreRecordKey.vb calls
' (MurmurHash.Create32, Murmur32.ComputeHash). The hash is MurmurHash3 x86 32-bit from HashDepot.
Namespace Murmur
  Public Class Murmur32
    Public ReadOnly Property Seed As UInteger
    Friend Sub New(seed As UInteger)
      Me.Seed = seed
    End Sub
    ' The 4 hash bytes, low byte first.
    Public Function ComputeHash(buffer As Byte(), offset As Integer, count As Integer) As Byte()
      Dim part(count - 1) As Byte
      Array.Copy(buffer, offset, part, 0, count)
      Return BitConverter.GetBytes(HashDepot.MurmurHash3.Hash32(part, Seed))
    End Function
  End Class
  Public Module MurmurHash
    Public Function Create32(Optional seed As UInteger = 0UI, Optional managed As Boolean = True) As Murmur32
      Return New Murmur32(seed)
    End Function
  End Module
End Namespace

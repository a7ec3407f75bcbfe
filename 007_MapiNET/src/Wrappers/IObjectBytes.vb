' Contract for turning an object into a byte array and back.
Namespace Wrappers
    Public Interface IObjectBytes
        Function ToBytes() As Byte()
        Function FromBytes(bytes() As Byte) As Object
    End Interface
End Namespace

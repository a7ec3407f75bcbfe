''' <summary>
''' Contract for turning an object into a byte array and rebuilding an object from one.
''' </summary>
Public Interface IObjectSerializer
    Function ToBytes(obj As Object) As Byte()
    Function FromBytes(bytes As Byte()) As Object
End Interface

''' <summary>
''' An Exchange source key, 22 bytes: the 16-byte database (replica) GUID, then the 6-byte global
''' counter, high byte first. The default value is the empty key.
''' </summary>
Public Structure PR_SOURCE_KEY
    ''' <summary>
    ''' With both fields at their defaults (Guid.Empty and 0) the structure is the empty key that
    ''' IsEmpty reports and that FromBytes returns for bad input.
    ''' </summary>
    Private _databaseGuid As Guid
    Private _globalCounter As Long

    Public Sub New(databaseGuid As Guid, globalCounter As Long)
        _databaseGuid = databaseGuid
        _globalCounter = globalCounter
    End Sub

    Public ReadOnly Property DatabaseGuid As Guid
        Get
            Return _databaseGuid
        End Get
    End Property

    Public ReadOnly Property GlobalCounter As Long
        Get
            Return _globalCounter
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _databaseGuid = Guid.Empty AndAlso _globalCounter = 0
        End Get
    End Property

    ''' <summary>
    ''' Lays out 22 bytes: the 16 bytes from Guid.ToByteArray, then the counter's low six bytes,
    ''' high byte first. On a little-endian machine GetBytes puts the low byte first, so reversing
    ''' it and copying indexes 2 to 7 drops the top two bytes. For example, counter &amp;H0102030405
    ''' reverses to 00 00 00 01 02 03 04 05 and stores 00 01 02 03 04 05.
    ''' </summary>
    Public Function ToArray() As Byte()
        Dim b(21) As Byte
        Buffer.BlockCopy(_databaseGuid.ToByteArray, 0, b, 0, 16)
        Dim c = BitConverter.GetBytes(_globalCounter)
        Array.Reverse(c)
        Buffer.BlockCopy(c, 2, b, 16, 6)
        Return b
    End Function

    Public Shared Function FromBytes(b As Byte()) As PR_SOURCE_KEY
        ' Returning Nothing here yields the default structure, the empty key. Bytes past the first
        ' 22 are ignored.
        If b Is Nothing OrElse b.Length < 22 Then Return Nothing
        Dim g(15) As Byte
        Buffer.BlockCopy(b, 0, g, 0, 16)
        ' The six counter bytes land at indexes 2 to 7 of an 8-byte buffer, leaving the top two at
        ' zero. After the reverse, ToInt64 therefore reads a value between 0 and 2^48 - 1.
        Dim c(7) As Byte
        Buffer.BlockCopy(b, 16, c, 2, 6)
        Array.Reverse(c)
        Return New PR_SOURCE_KEY(New Guid(g), BitConverter.ToInt64(c, 0))
    End Function

    Public Function ToHex() As String
        Return BitConverter.ToString(ToArray).Replace("-", "")
    End Function

    Public Overrides Function ToString() As String
        Return ToHex()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is PR_SOURCE_KEY Then Return False
        Dim o = DirectCast(obj, PR_SOURCE_KEY)
        Return o._databaseGuid = _databaseGuid AndAlso o._globalCounter = _globalCounter
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _databaseGuid.GetHashCode Xor _globalCounter.GetHashCode
    End Function

    Public Shared Operator =(a As PR_SOURCE_KEY, b As PR_SOURCE_KEY) As Boolean
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(a As PR_SOURCE_KEY, b As PR_SOURCE_KEY) As Boolean
        Return Not a.Equals(b)
    End Operator

    Public Shared Widening Operator CType(b As Byte()) As PR_SOURCE_KEY
        Return FromBytes(b)
    End Operator

    Public Shared Widening Operator CType(k As PR_SOURCE_KEY) As Byte()
        Return k.ToArray
    End Operator

    ''' <summary>The global counter, which the engine uses as a folder's key.</summary>
    Public Shared Widening Operator CType(k As PR_SOURCE_KEY) As Long
        Return k._globalCounter
    End Operator
End Structure

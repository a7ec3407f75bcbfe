' Wraps a store record key's bytes and gives it value semantics. Equality and the 32-bit hash both
' use the key's Base64 text, so two instances match exactly when their bytes match. A separate
' 64-bit hash is built from two Murmur hashes of the key's halves and cached per instance. The
' nested explicit-layout structures reinterpret signed and unsigned integer bits.
Imports System.Runtime.InteropServices
Imports Murmur

Public Class StoreRecordKey
    Private Shared _murmur As Murmur.Murmur32 = MurmurHash.Create32(0UI, True)
    Public key() As Byte
    ''' <summary>
    ''' Empty until GetHash64 first runs; afterwards it holds the value that later calls return.
    ''' </summary>
    Private _hash64 As Long?
    <StructLayout(LayoutKind.Explicit)>
    Private Structure IntToUInt
        <FieldOffset(0)> Public I As Integer
        <FieldOffset(0)> Public U As UInteger
        Public Sub New(I As Integer)
            Me.I = I
        End Sub
        Public Sub New(U As UInteger)
            Me.U = U
        End Sub
        Public Shared Widening Operator CType(var As Integer) As IntToUInt
            Return New IntToUInt With {
                .I = var
            }
        End Operator
        Public Shared Widening Operator CType(var As UInteger) As IntToUInt
            Return New IntToUInt With {
                .U = var
            }
        End Operator
        Public Shared Narrowing Operator CType(var As IntToUInt) As Integer
            Return var.I
        End Operator
        Public Shared Narrowing Operator CType(var As IntToUInt) As UInteger
            Return var.U
        End Operator
    End Structure
    <StructLayout(LayoutKind.Explicit)>
    Private Structure LongToULong
        <FieldOffset(0)> Public L As Long
        <FieldOffset(0)> Public U As ULong
        Public Sub New(L As Long)
            Me.L = L
        End Sub
        Public Sub New(U As ULong)
            Me.U = U
        End Sub
        Public Shared Widening Operator CType(var As Long) As LongToULong
            Return New LongToULong With {
                .L = var
            }
        End Operator
        Public Shared Widening Operator CType(var As ULong) As LongToULong
            Return New LongToULong With {
                .U = var
            }
        End Operator
        Public Shared Narrowing Operator CType(var As LongToULong) As Long
            Return var.L
        End Operator
        Public Shared Narrowing Operator CType(var As LongToULong) As ULong
            Return var.U
        End Operator
    End Structure
    Public ReadOnly Property [Guid] As Guid
        Get
            ' Only a 16-byte key can form a Guid; any other length gives Guid.Empty rather than an
            ' exception.
            If key.Length = 16 Then
                Return New Guid(key)
            Else
                Return Guid.Empty
            End If
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Convert.ToBase64String(key)
    End Function
    Public Overloads Function ToString(Format As Char) As String
        Select Case Format
            ' A Char left at its default value matches Nothing, so it falls back to Base64.
            Case Nothing
                Return Me.ToString
            Case "L"c, "l"c
                Return GetHash64.ToString("X16")
            Case "I"c, "i"c
                Return GetHashCode.ToString("X8")
            Case "B"c, "b"c
                Return Me.ToString
            Case "X"c, "x"c
                ' Hex with the dashes removed, e.g. bytes {&H0A, &HFF} give "0AFF".
                Return BitConverter.ToString(key).Replace("-", "")
            Case Else
                Throw New FormatException("The format character is not supported.")
        End Select
    End Function
    Public Function GetHash64() As Long
        If Not _hash64.HasValue Then
            ' Splits the key at Length \ 2 and gives any odd byte to the second half, so a 5-byte
            ' key hashes bytes 0–1, then bytes 2–4. The first four bytes of hash1 become the high
            ' 32 bits and those of hash2 the low 32 bits.
            Dim hash1 = _murmur.ComputeHash(key, 0, key.Length \ 2)
            Dim hash2 = _murmur.ComputeHash(key, key.Length \ 2, key.Length \ 2 + key.Length Mod 2)
            Dim res As ULong
            res = BitConverter.ToUInt32(hash1, 0)
            res <<= 32
            res = res Or BitConverter.ToUInt32(hash2, 0)
            _hash64 = CType(CType(res, LongToULong), Long)
        End If
        Return _hash64.Value
    End Function
    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is StoreRecordKey AndAlso DirectCast(obj, StoreRecordKey) = Me
    End Function
    Public Shared Operator =(a As StoreRecordKey, b As StoreRecordKey) As Boolean
        Return a.ToString = b.ToString
    End Operator
    Public Shared Operator <>(a As StoreRecordKey, b As StoreRecordKey) As Boolean
        Return a.ToString <> b.ToString
    End Operator
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same Base64 string that = compares, so equal keys always get equal hash
        ' codes.
        Return Me.ToString.GetHashCode
    End Function
    Public Shared Widening Operator CType(var As Byte()) As StoreRecordKey
        Return New StoreRecordKey With {
            .key = var
        }
    End Operator
End Class

Imports System.Security.Cryptography
Imports System.Text

Namespace EncryptionHelper
    ''' <summary>Bytes to encrypt, or a key, made from text (UTF-8) or from bytes.</summary>
    Public Class Data
        ''' <summary>
        ''' Holds the array reference as given; ToBase64, ToString, Encrypt and Decrypt all read
        ''' from it.
        ''' </summary>
        Public ReadOnly Bytes As Byte()

        Public Sub New(text As String)
            ' A Nothing text becomes an empty byte array instead of throwing.
            Bytes = Encoding.UTF8.GetBytes(If(text, ""))
        End Sub

        Public Sub New(b As Byte())
            Bytes = b
        End Sub

        Public Function ToBase64() As String
            Return Convert.ToBase64String(Bytes)
        End Function

        Public Overrides Function ToString() As String
            ' Decodes as UTF-8, so ciphertext bytes do not round-trip through text; use ToBase64
            ' to carry them as text.
            Return Encoding.UTF8.GetString(Bytes)
        End Function
    End Class

    ''' <summary>Symmetric encryption with a key derived from a Data value (SHA-256 of it, cut to the key size).</summary>
    Public Class Symmetric
        Public Enum Provider
            DES
        End Enum

        Private ReadOnly _provider As Provider
        Private ReadOnly _useDefaultInitializationVector As Boolean

        Public Sub New(p As Provider, useDefaultInitializationVector As Boolean)
            _provider = p
            _useDefaultInitializationVector = useDefaultInitializationVector
        End Sub

        Public Function Encrypt(plain As Data, key As Data) As Data
            Using alg = CreateAlgorithm(key), enc = alg.CreateEncryptor()
                ' TransformFinalBlock handles the whole input in one call and applies the
                ' algorithm's padding.
                Return New Data(enc.TransformFinalBlock(plain.Bytes, 0, plain.Bytes.Length))
            End Using
        End Function

        Public Function Decrypt(encrypted As Data, key As Data) As Data
            Using alg = CreateAlgorithm(key), dec = alg.CreateDecryptor()
                ' Works only with the same key and the same vector setting used to encrypt,
                ' because CreateAlgorithm rebuilds both from them.
                Return New Data(dec.TransformFinalBlock(encrypted.Bytes, 0, encrypted.Bytes.Length))
            End Using
        End Function

        Private Function CreateAlgorithm(key As Data) As SymmetricAlgorithm
            Dim alg As SymmetricAlgorithm = DES.Create()
            Dim hash As Byte()
            Using sha = SHA256.Create()
                hash = sha.ComputeHash(key.Bytes)
            End Using
            ' DES KeySize is 64 bits, so the key is the first 8 of the 32 hash bytes; the
            ' non-default vector takes bytes 16 to 23.
            alg.Key = hash.Take(alg.KeySize \ 8).ToArray()
            ' The default vector is zero; otherwise it comes from the rest of the key's hash.
            alg.IV = If(_useDefaultInitializationVector, New Byte(alg.BlockSize \ 8 - 1) {}, hash.Skip(16).Take(alg.BlockSize \ 8).ToArray())
            ' The caller owns the returned algorithm; Encrypt and Decrypt dispose it through
            ' Using.
            Return alg
        End Function
    End Class

    Public Class Utils
        ''' <summary>
        ''' Throws FormatException for text that is not valid Base64.
        ''' </summary>
        Public Shared Function FromBase64(s As String) As Byte()
            Return Convert.FromBase64String(s)
        End Function
    End Class
End Namespace

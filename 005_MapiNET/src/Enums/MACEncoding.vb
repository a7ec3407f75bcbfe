' Byte-sized codes 0 to 3 that select a Macintosh attachment encoding.
Namespace Enums

    Public Enum MACEncoding As Byte
        BinHex = 0
        UUEncode = 1
        AppleSingle = 2
        AppleDouble = 3
    End Enum

End Namespace

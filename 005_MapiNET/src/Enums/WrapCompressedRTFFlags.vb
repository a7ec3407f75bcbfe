' Bit flags 1 and &H8000, which can be Or-ed together.
Namespace Enums

    <Flags()>
    Public Enum WrapCompressedRTFFlags As UInteger
        None = 0
        MAPI_MODIFY = &H1
        STORE_UNCOMPRESSED_RTF = &H8000
    End Enum

End Namespace

' Holds only the Unicode high bit, with None as zero.
Namespace Flags

    <Flags()>
    Public Enum GetProviderTableFlags As UInteger
        None = &H0
        Unicode = &H80000000UI
    End Enum

End Namespace

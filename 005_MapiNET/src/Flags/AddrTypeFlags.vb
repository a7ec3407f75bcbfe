' Holds only a Unicode high bit, plus None as zero.
Namespace Flags

    <Flags()>
    Public Enum AddrTypeFlags As UInteger
        None = 0
        Unicode = &H80000000UI
    End Enum

End Namespace

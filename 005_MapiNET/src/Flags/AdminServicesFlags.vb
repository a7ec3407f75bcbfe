' Holds only None, zero; no other bits are defined.
Namespace Flags

    <Flags()>
    Public Enum AdminServicesFlags As UInteger
        None = &H0
    End Enum

End Namespace

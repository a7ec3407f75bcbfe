' Holds only Create, bit 2, besides None.
Namespace Flags

    <Flags()>
    Public Enum GetIdsFromNamesFlags As UInteger
        None = &H0
        Create = &H2
    End Enum

End Namespace

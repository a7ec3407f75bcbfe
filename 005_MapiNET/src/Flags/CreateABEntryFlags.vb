' Duplicate-check and replace bits 1, 2 and 4; AllFlags is their union, 7.
Namespace Flags

    <Flags()>
    Public Enum CreateABEntryFlags As UInteger
        None = &H0
        CREATE_CHECK_DUP_STRICT = &H1
        CREATE_CHECK_DUP_LOOSE = &H2
        CREATE_REPLACE = &H4
        AllFlags = CREATE_CHECK_DUP_STRICT Or CREATE_CHECK_DUP_LOOSE Or CREATE_REPLACE
    End Enum

End Namespace

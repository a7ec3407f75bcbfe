' Holds only UseDialog, bit 1, besides None.
Namespace Flags

    <Flags()>
    Public Enum DeleteAttachFlags As UInteger
        None = &H0
        UseDialog = &H1
    End Enum

End Namespace

' Profile-creation bits 1 and 8, which can be combined with Or.
Namespace Flags

    <Flags()>
    Public Enum CreateProfileFlags As UInteger
        None = &H0
        DefaultServices = &H1
        UseDialog = &H8
    End Enum

End Namespace

' StringsOnly (2) and NumericOnly (1) are distinct bits.
Namespace Flags

    <Flags()>
    Public Enum GetNamesFromIDsFlags As UInteger
        None = &H0
        StringsOnly = &H2
        NumericOnly = &H1
    End Enum

End Namespace

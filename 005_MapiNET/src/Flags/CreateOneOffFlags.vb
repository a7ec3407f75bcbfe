' Bits &H10000 and the Unicode high bit, combined with Or.
Namespace Flags

    <Flags()>
    Public Enum CreateOneOffFlags As UInteger
        None = &H0
        PlainText = &H10000
        Unicode = &H80000000UI
    End Enum

End Namespace

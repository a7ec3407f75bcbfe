' Bits 2, 8, &H10 and a Unicode high bit, combined with Or.
Namespace Flags

    <Flags()>
    Public Enum ConfigureMsgServiceFlags As UInteger
        None = &H00
        Unicode = &H80000000UI
        ShowReadonlyUI = &H08
        AllowUI = &H10
        AlwaysShowUI = &H02
    End Enum

End Namespace

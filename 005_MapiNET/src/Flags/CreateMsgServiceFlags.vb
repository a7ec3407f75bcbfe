' Holds only AlwaysShowUI, bit 2, besides None as zero.
Namespace Flags

    <Flags()>
    Public Enum CreateMsgServiceFlags As UInteger
        None = &H00
        AlwaysShowUI = &H02
    End Enum

End Namespace

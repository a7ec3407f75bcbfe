' Holds only AlwaysShowUI, bit 2, besides None.
Namespace Flags

    <Flags()>
    Public Enum CopyMsgServiceFlags As UInteger
        None = &H00
        AlwaysShowUI = &H02
    End Enum

End Namespace

' Logoff bits 1 and 2; Shared is a VB keyword and so needs brackets.
Namespace Flags

    <Flags()>
    Public Enum LogoffFlags As UInteger
        None = &H0
        [Shared] = &H1
        ShowUI = &H2
    End Enum

End Namespace

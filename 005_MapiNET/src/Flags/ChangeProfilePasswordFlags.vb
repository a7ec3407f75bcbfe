' Holds only a Unicode high bit, with None for zero.
Namespace Flags

    <Flags()>
    Public Enum ChangeProfilePasswordFlags As UInteger
        None = 0
        Unicode = &H80000000UI
    End Enum

End Namespace

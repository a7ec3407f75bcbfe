' Holds only a Unicode high bit, and None for zero.
Namespace Flags

    <Flags()>
    Public Enum GetSearchPathFlags As UInteger
        None = &H0
        Unicode = &H80000000UI
    End Enum

End Namespace

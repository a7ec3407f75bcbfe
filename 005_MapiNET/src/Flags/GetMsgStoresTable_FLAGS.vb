' Holds only a Unicode high bit, with None for zero.
Namespace Flags

    <Flags()>
    Public Enum GetMsgStoresTable_FLAGS As UInteger
        None = &H0
        Unicode = &H80000000UI
    End Enum

End Namespace

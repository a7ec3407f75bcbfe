' DeferredErrors bit 8 and a Unicode high bit, which can be combined.
Namespace Flags

    <Flags()>
    Public Enum GetReceiveFolderTableFlags As UInteger
        None = &H00
        DeferredErrors = &H00000008
        Unicode = &H80000000UI
    End Enum

End Namespace

' DeferredErrors bit 8 plus the Unicode high bit, combinable with Or.
Namespace Flags

    <Flags()>
    Public Enum GetRecipientTableFlags As UInteger
        None = &H00
        DeferredErrors = &H00000008
        Unicode = &H80000000UI
    End Enum

End Namespace

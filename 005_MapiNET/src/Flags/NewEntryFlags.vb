Namespace Flags

    <Flags()>
    Public Enum NewEntryFlags As UInteger
        None = &H0
        ''' <summary>
        ''' Unicode is the top bit, so the base type stays UInteger.
        ''' </summary>
        Unicode = &H80000000UI
    End Enum
End Namespace

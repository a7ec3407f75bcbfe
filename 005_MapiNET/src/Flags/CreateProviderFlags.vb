Namespace Flags

    <Flags()>
    Public Enum CreateProviderFlags As UInteger
        None = &H0
        ''' <summary>
        ''' ShowDialog Or Unicode gives &amp;H80000008, so the base type stays UInteger.
        ''' </summary>
        ShowDialog = &H8
        Unicode = &H80000000UI
    End Enum

End Namespace

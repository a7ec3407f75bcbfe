Namespace Flags

    <Flags()>
    Public Enum CreateProviderFlags As UInteger
        None = &H0
        ''' <summary>
        ''' ShowDialog Or Unicode gives &amp;H80000008, so the base type stays UInteger.
        ''' </summary>
        ShowDialog = &H8
        Unicode = &H80000000UI
        ' Names the callers use for the members above (aliases).
        MAPI_UNICODE = Unicode
    End Enum

End Namespace

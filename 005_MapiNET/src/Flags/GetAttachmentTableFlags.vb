Namespace Flags

    <Flags()>
    Public Enum GetAttachmentTableFlags As UInteger
        None = &H0
        Unicode = &H80000000UI
        ''' <summary>
        ''' DeferredErrors Or Unicode gives &amp;H80000008.
        ''' </summary>
        DeferredErrors = &H8
        ' Names the callers use for the members above (aliases).
        USE_UNICODE = Unicode
    End Enum

End Namespace

Namespace Flags

    <Flags()>
    Public Enum CreateAttachFlags As UInteger
        ''' <summary>
        ''' None is &amp;H00, and DeferredErrors &amp;H8 is the only option.
        ''' </summary>
        None = &H00
        'Prevents errors from being returned until an IUnknown::Release is called on the attachment. 
        DeferredErrors = &H00000008
    End Enum

End Namespace

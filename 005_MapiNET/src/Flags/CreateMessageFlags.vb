Namespace Flags

    <Flags()>
    Public Enum CreateMessageFlags As UInteger
        None = &H0
        ''' <summary>
        ''' The bits combine; AssociatedItem Or DeferredErrors gives &amp;H48.
        ''' </summary>
        AssociatedItem = &H40
        DeferredErrors = &H8
    End Enum

End Namespace

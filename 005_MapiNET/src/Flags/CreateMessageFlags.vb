Namespace Flags

    <Flags()>
    Public Enum CreateMessageFlags As UInteger
        None = &H0
        ''' <summary>
        ''' The bits combine; AssociatedItem Or DeferredErrors gives &amp;H48.
        ''' </summary>
        AssociatedItem = &H40
        DeferredErrors = &H8
        ' Names the callers use for the members above (aliases).
        Associated = AssociatedItem
    End Enum

End Namespace

Namespace Enums

    ''' <summary>
    ''' Values start at 2, and no member uses bit &amp;H1.
    ''' </summary>
    Public Enum ModifyRecipientsFlags As UInteger
        None = 0
        Add = 2
        Modify = 4
        Remove = 8
        ' Names the callers use for the members above (aliases).
        MODRECIP_ADD = Add
        MODRECIP_MODIFY = Modify
        MODRECIP_REMOVE = Remove
    End Enum

End Namespace

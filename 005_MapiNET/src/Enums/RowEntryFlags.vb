Namespace Enums

    Public Enum RowEntryFlags As UInteger
        None = &H0
        Add = &H1
        Modify = &H2
        Remove = &H4
        ''' <summary>
        ''' Empty is 5, which is Add Or Remove, not zero.
        ''' </summary>
        [Empty] = Add Or Remove
        ' Names the callers use for the members above (aliases).
        ROW_ADD = Add
        ROW_MODIFY = Modify
        ROW_REMOVE = Remove
    End Enum

End Namespace

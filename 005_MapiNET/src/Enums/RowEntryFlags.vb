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
    End Enum

End Namespace

Namespace Enums

    ''' <summary>
    ''' These are codes, not flags; And is 0, so an unset type reads as And.
    ''' </summary>
    Public Enum RestrictionTypes As UInteger
        [And] = &H0
        Bitmask = &H6
        Comment = &HA
        CompareProps = &H5
        Content = &H3
        [Exist] = &H8
        [Not] = &H2
        [Or] = &H1
        [Property] = &H4
        Size = &H7
        SubRestriction = &H9
        Annotation = &HC
        Count = &HB
    End Enum

End Namespace

' Restriction kinds &H0 to &HC. Each is also reachable under a RES_ name and a second set of short
' names, so all the spellings compare equal.
Namespace Enums

    Public Enum RestrictionTypes As UInteger
        ''' <summary>
        ''' [And] is 0, so an uninitialized RestrictionTypes field reads as And.
        ''' </summary>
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
        ' Names the callers use for the members above (aliases).
        RES_AND = [And]
        RES_OR = [Or]
        RES_NOT = [Not]
        RES_CONTENT = Content
        RES_PROPERTY = [Property]
        RES_COMPAREPROPS = CompareProps
        RES_BITMASK = Bitmask
        RES_SIZE = Size
        RES_EXIST = [Exist]
        RES_SUBRESTRICTION = SubRestriction
        RES_COMMENT = Comment
        RES_COUNT = Count
        RES_ANNOTATION = Annotation
        ANDOP = [And]
        OROP = [Or]
        NOTOP = [Not]
        CONTENTCOMPARE = Content
        VALUECOMPARE = [Property]
        PROPCOMPARE = CompareProps
        ''' <summary>
        ''' ATTACHMENT is another name for SubRestriction (9), not a separate kind.
        ''' </summary>
        ATTACHMENT = SubRestriction
    End Enum

End Namespace

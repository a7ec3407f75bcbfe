Namespace Enums

    ''' <summary>
    ''' Only 7 and 9 are named; check other cast values with Enum.IsDefined.
    ''' </summary>
    Public Enum ExchangeMessageTypeFromEntryID As Short
        Unknown = 0
        PrivateMessage = 7
        PublicMessage = 9
        ' Names the callers use for the members above (aliases).
        MessagePrivateTypeID = PrivateMessage
        MessagePublicTypeID = PublicMessage
    End Enum

End Namespace

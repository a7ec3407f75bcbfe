Namespace Enums

    ''' <summary>
    ''' Implicit values give EqualToZero 0 and NotEqualToZero 1, so keep this order.
    ''' </summary>
    Public Enum BitmaskOperators As UInteger
        EqualToZero
        NotEqualToZero
        ' Names the callers use for the members above (aliases).
        BMR_EQZ = EqualToZero
        BMR_NEZ = NotEqualToZero
    End Enum

End Namespace

Namespace Enums

    ''' <summary>
    ''' Comparison codes, not flags; LessThan is 0 and is the default.
    ''' </summary>
    Public Enum Operators As UInteger
        GreaterOrEqual = &H3
        GreaterThan = &H2
        LessOrEqual = &H1
        LessThan = &H0
        NotEqual = &H5
        [Like] = &H6
        [Equal] = &H4
        ' Names the callers use for the members above (aliases).
        EQ = [Equal]
    End Enum

End Namespace

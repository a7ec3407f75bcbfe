Namespace Enums

    ''' <summary>
    ''' Implicit values make Numeric 0, which is the default, and Text 1.
    ''' </summary>
    Public Enum NamedPropKind As UInteger
        Numeric
        Text
        ' Names the callers use for the members above (aliases).
        MNID_ID = Numeric
        MNID_STRING = Text
        kindName = Text
    End Enum

End Namespace

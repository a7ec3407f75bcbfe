Namespace Enums

    ''' <summary>
    ''' Implicit values make Numeric 0, which is the default, and Text 1.
    ''' </summary>
    Public Enum NamedPropKind As UInteger
        Numeric
        Text
    End Enum

End Namespace

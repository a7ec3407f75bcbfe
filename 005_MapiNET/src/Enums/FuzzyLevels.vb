' Match modes 0 to 2 in the low word, with case and spacing option bits above.
Namespace Enums

    <Flags>
    Public Enum FuzzyLevels As UInteger
        FullString = 0
        Prefix = 2
        Substring = 1
        IgnoreCase = &H10000
        IgnoreNonSpace = &H20000
        Loose = &H40000
    End Enum

End Namespace

' Table bookmark positions, implicitly numbered 0, 1 and 2 in declaration order.
Namespace Enums

    Public Enum Bookmarks As UInteger
        Beginning
        Current
        [End]
    End Enum

End Namespace

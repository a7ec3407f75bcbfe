' Table kinds 0 to 2, with Snapshot as the zero default.
Namespace Enums

    Public Enum TableType As Integer
        Dynamic = 2
        KeySet = 1
        Snapshot = 0
    End Enum

End Namespace

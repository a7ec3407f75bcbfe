' Table status codes, sparse between 0 and 15 and declared out of numeric order.
Namespace Enums

    Public Enum TableStatus As Integer
        Complete = 0
        Changed = 7
        RestrictError = 15
        Restricting = 14
        SetColError = 13
        SettingColumns = 11
        SortError = 10
        Sorting = 9
    End Enum

End Namespace

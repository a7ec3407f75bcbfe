' Sort direction codes; Ascending is 0 and therefore the default.
Namespace Enums

    Public Enum SortOrders As UInteger
        [Ascending] = &H0
        Combined = &H2
        Descending = &H1
    End Enum

End Namespace

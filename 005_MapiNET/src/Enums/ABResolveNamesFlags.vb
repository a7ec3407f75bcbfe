' Flag values for resolving address-book names and the result codes reported for each name, both
' typed UInteger so high-bit constants fit.
Namespace Enums

    Public Enum ABResolveNamesFlags As UInteger
        Lookup = &H1
        CacheOnly = &H4000
        Unicode = &H80000000UI
    End Enum

    Public Enum ABResolveResults As UInteger
        Unresolved = 0
        Ambiguous = 1
        Resolved = 2
        WrongType = 2290649224UI
    End Enum


End Namespace

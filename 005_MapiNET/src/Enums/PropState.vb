' Property state values matching the Clean and Dirty bits of ObjectAndPropertyState.
Namespace Enums

    Public Enum PropState As UInteger
        Unknown = 0
        Clean = &H10000
        Dirty = &H20000
    End Enum

End Namespace

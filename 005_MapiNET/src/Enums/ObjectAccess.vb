' Access levels, and a variant that adds Clean and Dirty bits above the access values so the two
' combine with Or.
Namespace Enums

    Public Enum ObjectAccess As UInteger
        Unknown = 0
        [ReadOnly] = 1
        ReadWrite = 2
    End Enum

    Public Enum ObjectAndPropertyState As UInteger
        Unknown = 0
        [ReadOnly] = 1
        ReadWrite = 2
        Clean = &H10000
        Dirty = &H20000
    End Enum

End Namespace

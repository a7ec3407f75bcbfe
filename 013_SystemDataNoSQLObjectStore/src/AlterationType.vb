''' <summary>
''' Lists four kinds of change: none, rename, remove and add.
''' </summary>
Public Enum AlterationType
    None
    Rename
    Remove
    Add
End Enum

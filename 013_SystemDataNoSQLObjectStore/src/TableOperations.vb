''' <summary>
''' Operation codes for table changes; Update's value equals Add Or Delete.
''' </summary>
Public Enum TableOperations As Long
    Unknown = 0
    Add = &H1L
    Delete = &H2L
    Update = &H3L
End Enum

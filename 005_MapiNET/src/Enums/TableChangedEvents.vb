Namespace Enums

    Public Enum TableChangedEvents As UInteger
        ''' <summary>
        ''' NONE 0 is the default; the other values are codes, not flags.
        ''' </summary>
        NONE = 0
        'Server has asynchronous table changes
        TABLE_CHANGED = 1
        TABLE_ERROR = 2
        TABLE_ROW_ADDED = 3
        TABLE_ROW_DELETED = 4
        TABLE_ROW_MODIFIED = 5
        TABLE_SORT_DONE = 6
        TABLE_RESTRICT_DONE = 7
        TABLE_SETCOL_DONE = 8
        'Table is reloaded
        TABLE_RELOAD = 9
    End Enum

End Namespace

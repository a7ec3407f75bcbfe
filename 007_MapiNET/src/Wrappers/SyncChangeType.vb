Namespace Wrappers
    'This is a representation of SYNC_CHANGE_TYPE.NOTIFY
    Public Enum SyncChangeType
        ''' <summary>
        ''' Numbered 0 to 5 in declared order; reordering members changes their values.
        ''' </summary>
        NewItem
        Modification
        Deletion
        Move
        StateRead
        StateUnread
    End Enum
End Namespace

' Callback for one sync change with its entry, source key and properties, returning whether to
' continue or to cancel while keeping or discarding state.
Namespace Wrappers
    Public Delegate Function ItemChangeProcessor(type As SyncChangeType,
                                                 item As EntryID,
                                                 sourceKey As PR_SOURCE_KEY,
                                                 props As PropValue()) As SyncChangeContinuation

    Public Enum SyncChangeContinuation
        [Continue] = 0
        CancelDiscardState
        CancelKeepState
    End Enum
End Namespace

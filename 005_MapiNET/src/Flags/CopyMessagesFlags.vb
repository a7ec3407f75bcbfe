Namespace Flags
    <Flags()>
    Public Enum CopyMessagesFlags As UInteger
        ''' <summary>
        ''' Same bit values as the CopyFolderFlags members DoMove, ShowCopyDialog and DeclineOK:
        ''' &amp;H1, &amp;H2 and &amp;H4.
        ''' </summary>
        None = 0
        'The copy operation should fail fast if any errors are returned by IMessage::CopyTo.
        DeclineOK = &H4
        'A dialog box that the user can cancel from should be shown. 
        ShowDialog = &H2
        'A move operation should be performed instead of a copy. 
        MoveItem = &H1
        ' Names the callers use for the members above (aliases).
        MOVE = MoveItem
        ASYNC_COPY = ShowDialog
    End Enum
End Namespace

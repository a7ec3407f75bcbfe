Namespace Flags

    <Flags()>
    Public Enum DeleteMsgFlags As UInteger
        None = &H0
        ''' <summary>
        ''' Same bit values as DeleteFolderFlags HardDelete and ShowDialog.
        ''' </summary>
        HardDelete = &H10
        ShowDialog = &H2
        ' Names the callers use for the members above (aliases).
        ASYNC_DELETE = ShowDialog
    End Enum

End Namespace

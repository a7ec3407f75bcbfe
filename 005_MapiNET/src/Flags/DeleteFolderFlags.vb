Namespace Flags

    <Flags()>
    Public Enum DeleteFolderFlags As UInteger
        ''' <summary>
        ''' EntireSubTree is &amp;H5, which is AllSubfolders Or AllItems. It leaves out ShowDialog
        ''' and HardDelete, so Or those in when needed; EntireSubTree Or HardDelete is &amp;H15.
        ''' </summary>
        None = &H0
        ''' <summary>
        ''' Deletes subfolders of the folder to be deleted.
        ''' </summary>
        AllSubfolders = &H4
        ''' <summary>
        ''' Deletes messages in the folder to be deleted.
        ''' </summary>
        AllItems = &H1
        ''' <summary>
        ''' Recursively deletes all objects contained in the folder to be deleted, including other folders, subfolders, messages, all other objects, and the folder itself.
        ''' </summary>
        EntireSubTree = (AllSubfolders Or AllItems)
        ''' <summary>
        ''' Display a dialog box that can be canceled. 
        ''' </summary>
        ShowDialog = &H2
        ''' <summary>
        ''' The deletion should not be a soft delete--the object will not be moved to the Deleted Items folder but will instead be immediately deleted. 
        ''' </summary>
        HardDelete = &H10
        ' Names the callers use for the members above (aliases).
        DELETE_HARD_DELETE = HardDelete
        Recursive = AllSubfolders
        FolderPartial = AllItems
    End Enum

End Namespace

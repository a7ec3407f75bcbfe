Namespace Flags

    ''' <summary>
    ''' Folder Copy Flags used by IMAPIFolder::CopyFolder and IMAPIFolder::CopyMessages 
    ''' </summary>
    <Flags()>
    Public Enum CopyFolderFlags As UInteger
        None = &H0
        ''' <summary>
        ''' Copy subfolders recursively.
        ''' </summary>
        DoSubfolders = &H10
        ShowCopyDialog = &H2
        ''' <summary>
        ''' DoMove Or DoSubfolders gives &amp;H11; Unicode needs the UInteger base type.
        ''' </summary>
        DoMove = &H1
        DeclineOK = &H4
        Unicode = &H80000000UI
    End Enum

End Namespace

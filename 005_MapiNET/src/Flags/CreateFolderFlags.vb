' Folder-creation bits; OpenIfExistsAndUnicode is OpenIfExists Or Unicode, which is &H80000001.
Namespace Flags

    <Flags()>
    Public Enum CreateFolderFlags As UInteger
        None = &H0
        DeferredErrors = &H8
        Unicode = &H80000000UI
        OpenIfExists = &H1
        OpenIfExistsAndUnicode = OpenIfExists Or Unicode
    End Enum

End Namespace

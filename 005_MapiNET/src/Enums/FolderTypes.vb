' Folder kinds numbered from 1, so a zero value matches no member.
Namespace Enums
    Public Enum FolderTypes As UInteger
        Generic = 1
        [Search] = 2
    End Enum
End Namespace

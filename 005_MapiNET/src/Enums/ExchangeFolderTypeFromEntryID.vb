' Folder-type codes held as Short, 0 through 5, with two reserved slots.
Namespace Enums

    Public Enum ExchangeFolderTypeFromEntryID As Short
        Unknown = 0
        PrivateFolder = 1
        Reserved2 = 2
        PublicFolder = 3
        Reserved4 = 4
        WackyFolder = 5
    End Enum

End Namespace

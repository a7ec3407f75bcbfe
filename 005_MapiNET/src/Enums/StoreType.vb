Namespace Enums

    ''' <summary>
    ''' Unknown 0 is the default; values are codes, not flags.
    ''' </summary>
    Public Enum StoreType As Integer
        Unknown = 0
        DelegateMailbox = 1
        PrimaryMailbox = 2
        PublicFolders = 3
        PersonalStore = 4
        Iris = 5
        Local = 6
        PersistedStore = 7
        ArchiveMailbox = 8
    End Enum

End Namespace

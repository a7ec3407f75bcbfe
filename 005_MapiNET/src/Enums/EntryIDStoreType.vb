Namespace Enums

    ''' <summary>
    ''' Unknown is 0, so an unassigned value reads as Unknown.
    ''' </summary>
    Public Enum EntryIDStoreType As Integer
        Unknown = 0
        PersonalStore = 1
        PrivateStore = 2
        PublicFolderStore = 3
        ' Names the callers use for the members above (aliases).
        PublicStore = PublicFolderStore
    End Enum

End Namespace

' Store kinds 0 to 9, with many alias names so the callers' different spellings compare equal; the
' numeric value, not the name, decides the kind.
Namespace Enums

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
        ' The engine's name for a Zarafa/Kopano store; StoreType never reports it.
        Zarafa = 9
        ' Names the callers use for the members above (aliases).
        StoreTypeUnknown = Unknown
        UnknownStoreType = Unknown
        [Delegate] = DelegateMailbox
        ''' <summary>
        ''' StoreTypePrivateMailbox maps to DelegateMailbox (1), not to PrimaryMailbox.
        ''' </summary>
        StoreTypePrivateMailbox = DelegateMailbox
        ExchangeMailbox = PrimaryMailbox
        Primary = PrimaryMailbox
        PrimaryUser = PrimaryMailbox
        ''' <summary>
        ''' MSP and ExchangeMailbox are aliases for PrimaryMailbox (2).
        ''' </summary>
        MSP = PrimaryMailbox
        StoreTypePrimaryMailbox = PrimaryMailbox
        [Public] = PublicFolders
        PublicFolder = PublicFolders
        StoreTypePublic = PublicFolders
        Personal = PersonalStore
        IrisStore = Iris
        StoreTypeIris = Iris
        LocalStore = Local
        ''' <summary>
        ''' PST, LocalStore, ESTStore and the other local names all equal Local (6), while OST and
        ''' the persist names equal PersistedStore (7), so PST and OST never compare equal.
        ''' </summary>
        PST = Local
        PSTStore = Local
        ESTStore = Local
        StoreTypePst = Local
        StoreTypeLocalStore = Local
        PersistStore = PersistedStore
        Persistant = PersistedStore
        OST = PersistedStore
        StoreTypeSharedPersistStore = PersistedStore
        Archive = ArchiveMailbox
        ArchiveStore = ArchiveMailbox
        StoreTypeArchive = ArchiveMailbox
    End Enum

End Namespace

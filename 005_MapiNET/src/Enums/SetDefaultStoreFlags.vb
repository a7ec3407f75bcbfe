' Store-role codes 1 through 5, declared in a different order from their numeric order.
Namespace Enums

    Public Enum SetDefaultStoreFlags As UInteger
        DefaultStore = 1
        PrimaryStore = 4
        SecondaryStore = 5
        SimplePermanentStore = 3
        SimpleTemporaryStore = 2
    End Enum

End Namespace

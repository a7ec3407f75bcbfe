' Lock state where 1 locks and 0, the default value, unlocks.
Namespace Enums

    Public Enum SetLockState As UInteger
        Locked = 1
        Unlocked = 0
    End Enum

End Namespace

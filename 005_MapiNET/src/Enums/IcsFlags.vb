' Read-state and deletion codes used with ICS, both starting at zero.
Namespace Enums

    Public Enum ICS_ReadState As UInteger
        Unread = 0
        Read = 1
    End Enum

    Public Enum ICS_DeletionFlags As UInteger
        None = 0
        SoftDelete = 1
        Expired = 2
    End Enum

End Namespace

' Task state, ownership and acceptance codes, each starting at 0. TaskState.Declined is 4 and
' TaskAcceptanceState.Declined is 3, so the two are never interchangeable.
Namespace Enums

    Public Enum TaskState As Integer
        NotFound = 0
        NewNotAssigned = 1
        AssigneeCopy = 2
        OwnerCopy = 3
        Declined = 4
    End Enum

    Public Enum TaskOwnership As Integer
        [New] = 0
        [Delegate] = 1
        [Me] = 2
    End Enum

    Public Enum TaskAcceptanceState As Integer
        None = 0
        Unknown = 1
        Accepted = 2
        Declined = 3
    End Enum

End Namespace

Namespace Enums

    ''' <summary>
    ''' These are sequential codes, not flags, so never combine them with Or.
    ''' </summary>
    Public Enum ActionType As UInteger
        None = 0
        Move = 1
        Copy = 2
        Reply = 3
        OOF_Reply = 4
        DeferedAction = 5
        Bounce = 6
        Forward = 7
        [Delegate] = 8
        Tag = 9
        Delete = 10
        MarkAsRead = 11
    End Enum

End Namespace

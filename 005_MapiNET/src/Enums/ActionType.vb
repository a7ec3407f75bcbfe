' Rule action kinds numbered 0 to 11, with OP_ names that equal the descriptive members, so either
' spelling compares equal.
Namespace Enums

    Public Enum ActionType As UInteger
        None = 0
        Move = 1
        Copy = 2
        Reply = 3
        OOF_Reply = 4
        DeferedAction = 5
        Bounce = 6
        Forward = 7
        ''' <summary>
        ''' Delegate is a VB keyword, so the declaration needs brackets, but callers can still write
        ''' ActionType.Delegate after the dot.
        ''' </summary>
        [Delegate] = 8
        Tag = 9
        Delete = 10
        MarkAsRead = 11
        ' Names the callers use for the members above (aliases).
        OP_MOVE = Move
        OP_COPY = Copy
        OP_REPLY = Reply
        OP_OOF_REPLY = OOF_Reply
        OP_DEFER_ACTION = DeferedAction
        OP_BOUNCE = Bounce
        OP_FORWARD = Forward
        OP_DELEGATE = [Delegate]
        OP_TAG = Tag
        OP_DELETE = Delete
        OP_MARKREAD = MarkAsRead
    End Enum

End Namespace

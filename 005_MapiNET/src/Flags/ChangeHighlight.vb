' Each member is a single bit from 1 to 1024, so several changes combine with Or into one Integer.
Namespace Flags

    <Flags()>
    Public Enum ChangeHighlight As Integer
        None = 0
        StartWhole = 1
        EndWhole = 2
        Recurrence = 4
        Location = 8
        Subject = 16
        RequiredAttendees = 32
        OptionalAttendees = 64
        Body = 128
        Custom = 256
        ReplyOrResponse = 512
        NotAllowPropose = 1024
    End Enum

End Namespace

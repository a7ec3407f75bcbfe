Namespace Flags

    <Flags()>
    Public Enum AppointmentState
        ''' <summary>
        ''' NotSet is 0, so HasFlag(NotSet) is always true; test bits instead.
        ''' </summary>
        NotSet = 0
        Meeting = 1
        ReceivedOrForwarded = 2
        Canceled = 4
        ' Names the callers use for the members above (aliases).
        MeetingFlag = Meeting
    End Enum

End Namespace

Namespace Flags

    Public Enum MeetingType As Integer
        Unspecified = 0
        Request = 1
        ''' <summary>
        ''' These are decimal bit values; 65536 is &amp;H10000 and 131072 is &amp;H20000.
        ''' </summary>
        FullUpdate = 65536
        InformationalUpdate = 131072
        OutOfDate = 524288
        DelegatorCopy = 1048576
        ' Names the callers use for the members above (aliases).
        Info = InformationalUpdate
    End Enum

End Namespace

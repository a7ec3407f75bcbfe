' Appointment busy status with NotSet at -1 below the real values, plus auxiliary appointment
' flags combined bitwise.
Namespace Enums

    Public Enum BusyStatus As Integer
        NotSet = -1
        Free = 0
        Tenative = 1
        Busy = 2
        OutOfOffice = 3
        WorkingElseWhere = 4
    End Enum

    ''' <summary>
    ''' Each member is a distinct power of two, so any set combines with Or and is tested with And.
    ''' </summary>
    <Flags>
    Public Enum AppointmentAuxiliaryFlags As Integer
        None = 0
        Copied = 1
        ForceMeetingResponse = 2
        Forwarded = 4
        Reserved1 = 8
        Reserved2 = 16
        RepairUpdateFromServer = 32
        Reserved3 = 64
    End Enum

End Namespace

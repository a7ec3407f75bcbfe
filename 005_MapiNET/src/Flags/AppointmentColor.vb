' Color indexes 0 to 10 with None at 0, typed as the default Integer.
Namespace Flags

    Public Enum AppointmentColor
        None = 0
        Red = 1
        Blue = 2
        Green = 3
        Grey = 4
        Orange = 5
        Cyan = 6
        Olive = 7
        Purple = 8
        Teal = 9
        Yellow = 10
    End Enum

End Namespace

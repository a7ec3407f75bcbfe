' Plain codes 0 to 2 that each select one conferencing kind.
Namespace Flags

    Public Enum ConferencingType As Integer
        Netmeeting = 0
        WindowsMedia = 1
        ExchangeConferencing = 2
    End Enum

End Namespace

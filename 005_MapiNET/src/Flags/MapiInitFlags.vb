Namespace Flags
    ''' <summary>
    ''' Flags used in MAPIInitialize function to configure MAPI environment
    ''' </summary>
    <Flags>
    Public Enum MapiInitFlags As UInteger
        ''' <summary>
        ''' set if MAPI32.DLL is initializing MAPISVC.INF
        ''' </summary>
        ReservedForMapi = &H40000000
        ''' <summary>
        ''' set if being used in an NT Service.
        ''' </summary>
        NTService = &H10000
        ''' <summary>
        ''' set if caller handles OLE initialization.
        ''' </summary>
        NoCoInit = &H8
        ''' <summary>
        ''' on if we use the memory mapped version of the profile.
        ''' </summary>
        UseMemoryMappedProfile = &H4
        ''' <summary>
        ''' set if lpProfileName points to a specific profile
        ''' </summary>
        UseGivenProfile = &H2
        ''' <summary>
        ''' on if OK to call WaitMessage()
        ''' </summary>
        MultithreadNotifications = &H1

        ''' <summary>
        ''' Default sets no bit, so HasFlag(Default) is always true. Combine others with Or;
        ''' MultithreadNotifications Or NoCoInit gives &amp;H9. NTService matches
        ''' MapiLogonFlags.NTService at &amp;H10000.
        ''' </summary>
        [Default] = 0
    End Enum

End Namespace

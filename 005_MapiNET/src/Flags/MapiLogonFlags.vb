' Logon bits with named combinations; VB constant expressions may refer to members declared
' further down, as the first two members do.
Namespace Flags

    ''' <summary>
    ''' Flags used when logging on to MAPI
    ''' </summary>
    <Flags()>
    Public Enum MapiLogonFlags As UInteger
        ''' <summary>
        ''' SimpleExplicit is &amp;H1000 Or &amp;H10 Or &amp;H2, which gives &amp;H1012.
        ''' </summary>
        SimpleExplicit = ForceDownload Or ExplicitProfile Or NewSession
        ''' <summary>
        ''' SimpleDefault is &amp;H1000 Or &amp;H8 Or &amp;H1, which gives &amp;H1009.
        ''' </summary>
        SimpleDefault = ForceDownload Or AllowOthers Or LogonUI ' Default simple MAPI logon flags
        UseDefaultProfile = &H40
        Unicode = &H80000000UI
        TimeoutShort = &H100000
        PasswordUI = &H20000
        NoMail = &H8000
        ServiceUIAlways = &H2000
        ForceDownload = &H1000
        ExplicitProfile = &H10
        AllowOthers = &H8
        NewSession = &H2
        LogonUI = &H1
        NTService = &H10000
        Extended = &H20

        [Default] = 0

        'Common combinations 
        Combo_SharedSession = Extended Or AllowOthers
        ''' <summary>
        ''' &amp;H10 Or &amp;H8000 Or &amp;H2 Or &amp;H20 gives &amp;H8032, and the Shared variant
        ''' adds &amp;H8 for &amp;H803A.
        ''' </summary>
        Combo_ExplicitNoMailNewSession = ExplicitProfile Or NoMail Or NewSession Or Extended
        Combo_ExplicitNoMailNewSessionShared = Combo_ExplicitNoMailNewSession Or AllowOthers
    End Enum

End Namespace

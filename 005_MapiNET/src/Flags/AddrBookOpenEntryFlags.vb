' Open-entry bits; BestModify is Modify Or BestAccess, which is &H11, and the &H8000000 bit sits
' well above the others.
Namespace Flags

    <Flags()>
    Public Enum AddrBookOpenEntryFlags As UInteger
        None = &H0
        BestAccess = &H10
        DeferredErrors = &H8
        Modify = &H1
        GalOnly = &H80
        CacheOnly = &H4000
        NoCache = &H200
        DontThrowIfEntryIsMissing = &H8000000
        BestModify = Modify Or BestAccess
    End Enum

End Namespace

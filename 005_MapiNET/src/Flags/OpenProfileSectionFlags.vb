Namespace Flags

    <Flags()>
    Public Enum OpenProfileSectionFlags As UInteger
        None = &H0
        DeferredErrors = &H8
        ''' <summary>
        ''' ForceAccess Or Modify gives &amp;H80001.
        ''' </summary>
        ForceAccess = &H80000
        Modify = &H1
        ' Names the callers use for the members above (aliases).
        MAPI_MODIFY = Modify
        fModify = Modify
        MAPI_FORCE_ACCESS = ForceAccess
        fMapPublic = ForceAccess
        FullWrite = ForceAccess
        NoCache = &H200
    End Enum

End Namespace

Namespace Flags

    <Flags()>
    Public Enum OpenMsgStoreFlags As UInteger
        None = &H0
        BestAccess = &H10
        DeferredErrors = &H8
        NoDialog = &H1
        NoMail = &H80
        ''' <summary>
        ''' Online mode - default return cached supported, uses non-cached tables although not OS. So if use cached and OS, return cached ones. Also, concurrency is always set
        ''' </summary>
        Online = &H100
        Temporary = &H20
        Write = &H4

        '  Common combinations 
        '----------------------------
        CommonWrite = NoDialog Or NoMail Or Online Or Temporary Or Write
        ''' <summary>
        ''' CommonWrite is &amp;H1A5 and CommonRead is &amp;H1B1; they differ only in Write versus
        ''' BestAccess.
        ''' </summary>
        CommonRead = NoDialog Or BestAccess Or NoMail Or Online Or Temporary
        ' Names the callers use for the members above (aliases).
        MAPI_BEST_ACCESS = BestAccess
        ReadWrite = Write
    End Enum

End Namespace

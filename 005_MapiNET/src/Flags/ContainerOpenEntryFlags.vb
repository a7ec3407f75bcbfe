Namespace Flags

    <Flags()>
    Public Enum ContainerOpenEntryFlags As UInteger
        None = 0
        BestAccess = &H10
        DeferredErrors = &H8
        Modify = &H1
        ShowSoftDeletes = &H2

        ''' <summary>
        ''' 0 is requirement for a default store object, but we can pass any other value and get an error
        ''' </summary>
        DontThrowIfEntryIsMissing = &H8000000

        ''' <summary>
        ''' AllFlags is &amp;H1B and leaves out DontThrowIfEntryIsMissing, so add that bit
        ''' separately when it is needed.
        ''' </summary>
        AllFlags = Modify Or ShowSoftDeletes Or BestAccess Or DeferredErrors

        'Helper using the older flag from AB
        BestModify = Modify Or BestAccess
        ' Names the callers use for the members above (aliases).
        MAPI_BEST_ACCESS = BestAccess
        Write = Modify
        MapiModify = Modify
        OpenEntryAsMessage = None
    End Enum

End Namespace

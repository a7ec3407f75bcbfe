' Contents-table bits. FreeBusyACL and ShowSoftDeletes are both 2, so setting one sets the other,
' and AllFlags works out to &H8000004A.
Namespace Flags

    <Flags()>
    Public Enum GetContentsTableFlags As UInteger
        None = &H0
        AssociatedItems = &H40
        FreeBusyACL = &H2 'Support for client-side delegate
        DeferredErrors = &H8
        Unicode = &H80000000UI
        ShowSoftDeletes = &H2
        AllFlags = AssociatedItems Or FreeBusyACL Or DeferredErrors Or Unicode Or ShowSoftDeletes
    End Enum

End Namespace

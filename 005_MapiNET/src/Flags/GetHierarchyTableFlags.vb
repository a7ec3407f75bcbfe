Namespace Flags

    <Flags()>
    Public Enum GetHierarchyTableFlags As UInteger
        None = &H0
        ''' <summary>
        ''' Subtree Or ShowSoftDeletes gives &amp;H3.
        ''' </summary>
        Subtree = &H1
        DeferredErrors = &H8
        Unicode = &H80000000UI
        ShowSoftDeletes = &H2
        ' Names the callers use for the members above (aliases).
        Depth = Subtree
    End Enum

End Namespace

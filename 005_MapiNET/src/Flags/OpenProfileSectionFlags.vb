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
    End Enum

End Namespace

Namespace Flags
    <Flags()>
    Public Enum OpenAddressBookFlags As UInteger
        None = &H0
        ''' <summary>
        ''' NoDialog &amp;H1 is the only option; None passes 0.
        ''' </summary>
        NoDialog = &H1
        ' Names the callers use for the members above (aliases).
        AB_NO_DIALOG = NoDialog
        NoMAPIDefaultSession = NoDialog
    End Enum
End Namespace

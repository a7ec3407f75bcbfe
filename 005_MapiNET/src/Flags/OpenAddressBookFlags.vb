Namespace Flags
    <Flags()>
    Public Enum OpenAddressBookFlags As UInteger
        None = &H0
        ''' <summary>
        ''' NoDialog &amp;H1 is the only option; None passes 0.
        ''' </summary>
        NoDialog = &H1
    End Enum
End Namespace

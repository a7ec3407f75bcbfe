Namespace Flags

    <Flags()>
    Public Enum CopyABEntryFlags As UInteger
        ''' <summary>
        ''' AB_NO_DIALOG and CREATE_CHECK_DUP_STRICT share &amp;H1, so the bit alone cannot tell
        ''' them apart, and ToString may print either name.
        ''' </summary>
        None = &H0

        'No dialogs should be shown
        AB_NO_DIALOG = &H1

        'This flag is not used when calling IMAPIProp::CopyTo, but this value is reserved in the event that the same flag values will be used for an ABCopyEntries function.
        CREATE_CHECK_DUP_STRICT = &H1

        'Checks for a duplicate entry using common name. If a duplicate is found and the display name is different, the function returns MAPI_E_COLLISION; if the display name is the same, the function succeeds.
        CREATE_CHECK_DUP_LOOSE = &H2

        'Replaces the contents of the destination object with the contents of the source object.
        CREATE_REPLACE = &H4

    End Enum

End Namespace

Namespace Enums

    ''' <summary>
    ''' Item 3 with PT_BINARY set to the one-off EntryID
    ''' </summary>
    <Flags()>
    Public Enum OneOffFlagBits As UShort
        ''' <summary>
        ''' Shares &amp;H1 with SendAsMIME, so both names mean the same bit.
        ''' </summary>
        SendWithoutTNEF = &H1US
        SendAsMIME = &H1US
        EncodingPreference = &H2
        EncodingAsMime = &H4
        EncodingBodyHtml = &H8
        EncodingBodyTextAndHtml = &H10
        MacAttachmentAsUUEncoded = &H20
        MacAttachmentAsAppleSingle = &H40
        ''' <summary>
        ''' &amp;H60 is &amp;H20 Or &amp;H40, so compare (value And &amp;H60) against each Mac
        ''' option rather than testing single bits.
        ''' </summary>
        MacAttachmentAsAppleDouble = &H60
        DoNotAllowAddressBookLookups = &H1000
        UnicodeAddressAndDisplayName = &H8000
        ' Names the callers use for the members above (aliases).
        MAC_ENCODING_MASK = &H60
        MESSAGE_FORMAT_MASK = &H1E
    End Enum

    ''' <summary>
    ''' Item 4 with PT_BINARY set to the one-off EntryID
    ''' </summary>
    Public Enum OneOffMessageFormat As Byte
        TextOnly = &H3
        HtmlOnly = &H7
        TextAndHtml = &HB
    End Enum

End Namespace

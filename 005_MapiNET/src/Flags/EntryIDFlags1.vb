Namespace Flags

    <Flags()>
    Public Enum EntryIDFlags1 As Byte
        ''' <summary>
        ''' All named bits fit in &amp;HF8, and the low three bits have no members; MAPI_SHORTTERM
        ''' Or MAPI_NOTRECIP is &amp;HC0.
        ''' </summary>
        NONE = 0
        ''' <summary>
        ''' The entry is a short-term EntryID
        ''' </summary>
        MAPI_SHORTTERM = &H80
        ''' <summary>
        ''' The entry is for a non-recipient object
        ''' </summary>
        MAPI_NOTRECIP = &H40
        ''' <summary>
        ''' The entry is only valid for the calling session
        ''' </summary>
        MAPI_THISSESSION = &H20
        ''' <summary>
        ''' The open was attempted using the short-term EntryID
        ''' </summary>
        MAPI_NOW = &H10
        ''' <summary>
        ''' Reserved for future use
        ''' </summary>
        MAPI_NOTRESERVED = &H8

    End Enum

End Namespace

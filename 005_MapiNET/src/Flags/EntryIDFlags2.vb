Namespace Flags

    <Flags()>
    Public Enum EntryIDFlags2 As Byte
        ''' <summary>
        ''' Only the top bit, &amp;H80, is named in this byte.
        ''' </summary>
        NONE = 0
        ''' <summary>
        ''' The EntryID represents a Compound EntryID
        ''' </summary>
        MAPI_COMPOUND = &H80

    End Enum

End Namespace

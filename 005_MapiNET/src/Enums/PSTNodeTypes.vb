' Node-type codes as UShort, running from &H0 to &H1F with gaps at &H9 and from &H14 to &H1E.
' Casting an arbitrary number can therefore give a value that has no name.
Namespace Enums

    ''' <summary>
    ''' PSTNODETYPE PST Node Types
    ''' </summary>
    Public Enum PSTNodeTypes As UShort
        HID = &H0
        INTERNAL = &H1
        NORMAL_FOLDER = &H2
        SEARCH_FOLDER = &H3
        NORMAL_MESSAGE = &H4
        ATTACHMENT = &H5
        SEARCH_UPDATE_QUEUE = &H6
        SEARCH_CRITERIA_OBJECT = &H7
        ASSOC_MESSAGE = &H8
        CONTENTS_TABLE_INDEX = &HA
        RECEIVE_FOLDER_TABLE = &HB
        OUTGOING_QUEUE_TABLE = &HC
        HIERARCHY_TABLE = &HD
        CONTENTS_TABLE = &HE
        ASSOC_CONTENTS_TABLE = &HF
        SEARCH_CONTENTS_TABLE = &H10
        ATTACHMENT_TABLE = &H11
        RECIPIENT_TABLE = &H12
        SEARCH_TABLE_INDEX = &H13
        LTP = &H1F
    End Enum

End Namespace

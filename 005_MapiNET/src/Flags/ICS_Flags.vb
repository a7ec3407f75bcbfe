' Sync option bits, one for each power of two from 1 to &H1000, so any subset combines with Or.
' Here Unicode is bit 1, not the high bit that the other Unicode flags use.
Namespace Flags

    <Flags()>
    Public Enum ICS_Flags As UInteger
        NONE = &H00
        Unicode = &H00000001
        NoDeletions = &H00000002
        NoSoftDeletions = &H00000004
        ReadState = &H00000008
        Assocaited = &H00000010
        Normal = &H00000020
        NoConflicts = &H00000040
        OnlySpecifiedProps = &H00000080
        NoForeignKeys = &H00000100
        LimitedIMessage = &H00000200
        Catchup = &H00000400
        NewMessage = &H00000800
        MsgSelective = &H00001000
    End Enum

End Namespace

' Rule flavor values split into one enum each for reply, forward and bounce, with the same numbers
' as RuleActionFlavor; the bounce codes share bits, so treat them as whole values.
Namespace Enums

    <Flags()>
    Public Enum RuleType_Reply As UInteger
        None = 0
        DoNotSendToOriginator = &H1
        StockReplyTempate = &H2
    End Enum

    <Flags()>
    Public Enum RuleType_Forward As UInteger
        None = 0
        PreserveSender = &H1
        DoNotMunge = &H2
        AsAttachment = &H4
    End Enum

    <Flags()>
    Public Enum RuleType_Bounce As UInteger
        None = 0
        MessageTooLarge = &HD
        FormsMismatch = &H1F
        AccessDenied = &H26
    End Enum

End Namespace

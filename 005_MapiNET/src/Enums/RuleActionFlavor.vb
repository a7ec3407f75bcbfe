' Flavor values are read per action. The REPLY_ and FORWARD_ members reuse 1 and 2, and the
' BOUNCE_ values are not single bits.
Namespace Enums

    <Flags()>
    Public Enum RuleActionFlavor As UInteger
        None = 0
        REPLY_DoNotSendToOriginator = &H1
        REPLY_StockReplyTemplate = &H2
        FORWARD_PreserveSender = &H1
        FORWARD_DoNotMunge = &H2
        FORWARD_AsAttachment = &H4
        BOUNCE_MessageTooLarge = &HD
        BOUNCE_FormsMismatch = &H1F
        BOUNCE_AccessDenied = &H26
    End Enum

End Namespace

' Recipient kinds 0 to 3, plus two high bits that can be Or-ed onto them.
Namespace Enums

    Public Enum RecipTypes As UInteger
        None = &H0
        [To] = &H1
        CC = &H2
        BCC = &H3
        P1 = &H10000000
        Submitted = &H80000000UI
    End Enum

End Namespace

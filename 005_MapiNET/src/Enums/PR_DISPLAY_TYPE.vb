' The same display-type values as AddrEntryDisplayType, without the DT_ aliases. The two enums are
' separate types, so moving a value between them needs a cast.
Namespace Enums
    Public Enum PR_DISPLAY_TYPE As UInteger
        MailUser = &H0
        DistributionList = &H1
        Forum = &H2
        Agent = &H3
        Organization = &H4
        PrivateDistributionList = &H5
        RemoteMailUser = &H6
        Room = &H7
        Equipment = &H8
        SecurityDistributionList = &H9
        O365Group = &H11
        Container = &H100
        Template = &H101
        AddressTemplate = &H102
        Search = &H200
        UnknownType = &HF0000000UI
    End Enum
End Namespace

' Display-type codes for address entries; the DT_ aliases share their values with MailUser,
' DistributionList and Template, so they compare equal.
Namespace Enums

    Public Enum AddrEntryDisplayType As UInteger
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
        ''' <summary>
        ''' &amp;H11 is 17 decimal, not 11, so the numbering jumps after SecurityDistributionList at
        ''' 9.
        ''' </summary>
        O365Group = &H11
        Container = &H100
        Template = &H101
        AddressTemplate = &H102
        Search = &H200
        ''' <summary>
        ''' The UI suffix keeps this literal unsigned; a bare high-bit hex literal is a negative
        ''' Integer in VB and would not fit the UInteger base.
        ''' </summary>
        UnknownType = &HF0000000UI
        ' Names the callers use for the members above (aliases).
        DT_MAILUSER = MailUser
        DT_DISTLIST = DistributionList
        DT_ACL_TEMPLATE = Template
    End Enum

End Namespace

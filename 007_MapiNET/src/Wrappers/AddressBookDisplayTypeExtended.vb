' Splits a 32-bit extended display type into two flags and two byte-sized types, and packs them
' back: bit 31 is HasRemoteType, bit 30 is IsAclEnabled, bits 8–15 are RemoteType and bits 0–7 are
' LocalType.
Imports Mapi.NET.Enums
Namespace Wrappers
Public Structure AddressBookDisplayTypeExtended
    Public IsAclEnabled As Boolean
    Public HasRemoteType As Boolean
    Public RemoteType As AddrEntryDisplayType
    Public LocalType As AddrEntryDisplayType
    ''' <summary>LocalType of a mail-enabled security group (DT_SEC_DISTLIST).</summary>
    Public Const DTE_MAIL_SECURITY_GROUP As UInteger = 9

    Public Shared Widening Operator CType(var As UInt32) As AddressBookDisplayTypeExtended
        Dim r As New AddressBookDisplayTypeExtended
        ' Example: &H80000106 decodes to HasRemoteType True, IsAclEnabled False, RemoteType 1 and
        ' LocalType 6, and bits 16–29 are ignored.
        r.IsAclEnabled = var And &H40000000
        r.HasRemoteType = var And &H80000000UI
        r.RemoteType = CType((var And &HFF00) >> 8, AddrEntryDisplayType)
        r.LocalType = CType(var And &HFF, AddrEntryDisplayType)
        Return r
    End Operator

    Public Shared Narrowing Operator CType(var As AddressBookDisplayTypeExtended) As UInt32
        Dim r As UInt32 = 0

        If var.IsAclEnabled Then r = r Or &H40000000
        If var.HasRemoteType Then r = r Or &H80000000UI
        ' Encoding leaves bits 16–29 zero, so a round trip through the structure clears them.
        r = r Or (var.RemoteType << 8)
        r = r Or var.LocalType


        Return r
    End Operator
End Structure

End Namespace

' Zero-based slots for a contact's three email and three fax entries, and entry-type codes that
' start at 1.
Namespace Enums

    Public Enum ContactAddressBookEntryIDEmailIndex As Integer
        EMAIL_1 = 0
        EMAIL_2 = 1
        EMAIL_3 = 2
        FAX_1 = 3
        FAX_2 = 4
        FAX_3 = 5
    End Enum

    Public Enum ContactAddressBookEntryIDTypes As Integer
        Root = 1
        SubRoot = 2
        Container = 3
        User = 4
        DistList = 5
    End Enum

End Namespace

' A contact address book service in a named profile, built from the profile name and a TableRow of
' its properties, with no members beyond Service.
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags.Utils

Namespace Profiles

    Public Class ContactAddressBookService
        Inherits Service

        Public Sub New(profileName As String, props As TableRow)
            MyBase.New(profileName, props)
        End Sub

    End Class

End Namespace

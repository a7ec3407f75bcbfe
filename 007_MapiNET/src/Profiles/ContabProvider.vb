Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags.Utils

Namespace Profiles

    ''' <summary>
    ''' This is the address book provider. Its two ID lists and the mask list are read and written
    ''' as whole multi-valued properties.
    ''' </summary>
    Public Class ContabProvider
        Inherits Provider

        Public Sub New(profileName As String, props As TableRow)
            MyBase.New(profileName, props)
        End Sub


        ''' <summary>
        ''' Entry identifiers of folders containing address lists in the address book.Each entry identifier is in the form of a FolderEntryID structure. For more details about the structure of entry identifiers in the address book, see address book entry identifier (Contab)(Contab-Globally-Unique-Identifiers-(GUIDs).docx) or anchor in [MS-OXABREF] MS-OXABREF Address Book Entry Identifier Overview.When this property appears in the address book configuration object, all folders containing address lists (usually just one folder) are listed. Because the property type is PT_MV_BINARY, each list entry is preceded by a value in the range 0x00000000 to 0x0000FFFF that gives the length of the next entry identifier. This value does not form part of any entry identifier structure. The entry identifiers MUST NOT occur in any specific order.
        ''' </summary>
        Public Property AddrBookFolderIDs As EntryID()
            Get
                ' A fresh array is returned on each call. An absent property gives an empty array,
                ' never Nothing.
                If HasProp(PR_ADDRBOOK_FOLDER_EIDS) Then
                    Dim lst As New List(Of EntryID)

                    ' Each binary value converts to an EntryID as it is added.
                    For Each EID In BinaryArrayProp(PR_ADDRBOOK_FOLDER_EIDS)
                        lst.Add(EID)
                    Next

                    Return lst.ToArray

                Else
                    Return {}
                End If
            End Get
            Set(value As EntryID())
                ' The value must not be Nothing, or For Each throws. The stored list is replaced
                ' as a whole, not merged, and an empty array stores an empty list.
                Dim lst As List(Of Byte()) = New List(Of Byte())

                For Each EID In value
                    lst.Add(EID)
                Next

                BinaryArrayProp(PR_ADDRBOOK_FOLDER_EIDS) = lst.ToArray
            End Set
        End Property

        ''' <summary>
        ''' Entry identifiers of the address book message stores, contained in this profile. Each entry identifier is in the form of a ObjectEntryID structure defined in section 2.2.4. When the entry identifier is opened in the address provider, a management interface is returned. This management interface can be a minimal interface containing management methods, or a full store object.
        ''' </summary>
        ''' <remarks>The property type is PT_MV_BINARY. Each list entry is preceded by a value in the range 0x00000000 to 0x0000FFFF that gives the length of the next entry identifier. This value does not form part of any entry identifier structure. The entry identifiers MUST NOT occur in any specific order.</remarks>
        Public Property AddrBookStoreIDs As EntryID()
            Get
                ' This works the same as AddrBookFolderIDs: a new array per call, and empty when
                ' the property is absent.
                If HasProp(PR_ADDRBOOK_MDB_EIDS) Then
                    Dim lst As New List(Of EntryID)

                    For Each EID In BinaryArrayProp(PR_ADDRBOOK_MDB_EIDS)
                        lst.Add(EID)
                    Next

                    Return lst.ToArray
                Else
                    Return {}
                End If
            End Get
            Set(value As EntryID())
                ' The value must not be Nothing. The whole multi-valued property is replaced.
                Dim lst As List(Of Byte()) = New List(Of Byte())

                For Each EID In value
                    lst.Add(EID)
                Next

                BinaryArrayProp(PR_ADDRBOOK_MDB_EIDS) = lst.ToArray
            End Set
        End Property

        ''' <summary>
        ''' Capabilities of the address book message stores, as listed in the PR_ADDRBOOK_MDB_EIDS property.When this property appears in the address book configuration object, the support masks for all message stores (usually just one message store) are listed. Because the property type is PT_MV_LONG, each value is preceded by a value in the range 0x00000000 to 0x0000FFFF that gives the length of the next value. This value does not form part of the mask value.
        ''' </summary>
        Public ReadOnly Property StoreSupportMasks As PR_STORE_SUPPORT_MASK()
            Get
                ' There is no presence check here, unlike the ID lists. Each integer is cast to
                ' the mask enum in stored order.
                Return Prop(Tags.PR_STORE_SUPPORT_MASK).IntegerArray().Cast(Of PR_STORE_SUPPORT_MASK).ToArray
            End Get
        End Property


    End Class

End Namespace

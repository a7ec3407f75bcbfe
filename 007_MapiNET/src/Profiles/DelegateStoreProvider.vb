' Exposes a profile provider row's MAPI properties as typed members: the entry ID, the store-type
' GUID and the store kind mapped from it, the open flags, the profile type, and the mailbox and
' server address strings. Each getter first checks that its property is present and otherwise
' returns its type's default value. Each setter writes through the base class's typed property
' accessors without any presence check.
Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids.Guids
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Wrappers
Namespace Profiles
Public Class DelegateStoreProvider
    Inherits Provider
    Sub New(profileName As String, props As TableRow)
        MyBase.New(profileName, props)
    End Sub
    Public Shadows ReadOnly Property EntryID As PersonalStoreEntryID
        Get
            ' Shadows the base EntryID so it returns the store-specific entry ID type; when the
            ' property is absent the getter returns Nothing.
            If HasProp(Tags.PR_ENTRYID, False) Then
                Return EntryIDProp(EntryIDs.PR_ENTRYID)
            End If
        End Get
    End Property
    Public ReadOnly Property MDBTypeGuid As Guid
        Get
            If HasProp(Tags.PR_MDB_PROVIDER, False) Then
                ' bits(15) declares indices 0 to 15, which is the 16 bytes a Guid constructor
                ' needs.
                Dim bits(15) As Byte
                ' Only the first 16 bytes of the property value are copied, so any extra bytes are
                ' ignored, and a value shorter than 16 bytes makes BlockCopy throw.
                Buffer.BlockCopy(Prop(Tags.PR_MDB_PROVIDER).Bytes, 0, bits, 0, 16)
                Return New Guid(bits)
            End If
        End Get
    End Property
    Public ReadOnly Property MDBType As StoreType
        Get
            ' Compares the GUID read above against the known store GUID constants, and any GUID
            ' not listed maps to StoreType.Unknown.
            Select Case MDBTypeGuid
                Case MDB_Delegate : Return StoreType.Delegate
                Case MDB_Iris : Return StoreType.Iris
                Case MDB_LocalStore : Return StoreType.LocalStore
                Case MDB_PersistStore : Return StoreType.PersistStore
                Case MDB_Personal : Return StoreType.Personal
                Case MDB_PrimaryUser : Return StoreType.PrimaryUser
                Case MDB_Public : Return StoreType.Public
                Case Else : Return StoreType.Unknown
            End Select
        End Get
    End Property
    Public Property ProfileOpenFlags As PR_PROFILE_OPEN_FLAGS
        Get
            ' When the flags property is missing, the getter returns the enum's zero default
            ' instead of throwing.
            If HasProp(Tags.PR_PROFILE_OPEN_FLAGS, False) Then
                Return Uint32Prop(UIntegers.PR_PROFILE_OPEN_FLAGS)
            End If
        End Get
        Set
            Me.Uint32Prop(UIntegers.PR_PROFILE_OPEN_FLAGS) = Value
        End Set
    End Property

    Public ReadOnly Property ProfileType As PR_PROFILE_TYPE
        Get
            If HasProp(Tags.PR_PROFILE_TYPE, False) Then
                Return Uint32Prop(UIntegers.PR_PROFILE_TYPE)
            End If
        End Get
    End Property
    Public Property MailboxX500 As String
        Get
            ' Presence is tested by property ID, and the value is read as an ANSI string; a
            ' missing DN yields Nothing.
            If HasPropID(Tags.PR_MAILBOX_DN) Then
                Return AnsiProp(TagTypes.Strings.PR_MAILBOX_DN)
            End If
        End Get
        Set
            ' Writes through AnsiProp with no presence check, unlike the getter.
            Me.AnsiProp(TagTypes.Strings.PR_MAILBOX_DN) = Value
        End Set
    End Property
    Public Property MailboxServer As String
        Get
            If HasPropID(Tags.PR_HOME_SERVER_ADDRS_A) Then
                Return AnsiProp(TagTypes.Strings.PR_HOME_SERVER_ADDRS_A)
            End If
        End Get
        Set
            Me.AnsiProp(TagTypes.Strings.PR_HOME_SERVER_ADDRS_A) = Value
        End Set
    End Property
    Public Property ServerX500 As String
        Get
            If HasPropID(Tags.PR_HOME_SERVICE_ADDRS_A) Then
                Return AnsiProp(TagTypes.Strings.PR_HOME_SERVICE_ADDRS_A)
            End If
        End Get
        Set
            Me.AnsiProp(TagTypes.Strings.PR_HOME_SERVICE_ADDRS_A) = Value
        End Set
    End Property

End Class
End Namespace

' Exposes a provider's property row as typed store-provider values: the entry ID, the store
' provider GUID and the store kind mapped from it, the profile open flags and type, and the
' mailbox and server strings. Each getter checks the row with HasProp or HasPropID first and only
' then reads through the typed accessors inherited from Provider. When the check fails, the Else
' branch is empty, so the getter falls through and returns its type's default value.
' PublicFolderStoreProvider repeats the same members with the same bodies, including the
' PersonalStoreEntryID type of its EntryID.
Namespace Profiles

  Public Class PrimaryStoreProvider
    Inherits Provider

    ''' <summary>
    ''' The profile name and the single table row go unchanged to the Provider constructor, and
    ''' every property below reads from that row.
    ''' </summary>
    Public Sub New(profileName As String, props As Wrappers.TableRow)
      MyBase.New(profileName, props)
    End Sub

    ''' <summary>
    ''' Shadows hides the base EntryID only when the object is reached through a
    ''' PrimaryStoreProvider reference; through a Provider reference, the base member runs instead.
    ''' </summary>
    Public Shadows ReadOnly Property EntryID As EIDs.PersonalStoreEntryID
      Get
        If HasProp(Tags.PR_ENTRYID) Then
          Return entryIDProp(TagTypes.EntryIDs.PR_ENTRYID)
        Else

        End If
      End Get
    End Property

    Public ReadOnly Property MDBTypeGuid As Guid
      Get
        If HasProp(Tags.PR_MDB_PROVIDER) Then
          ' Only the first 16 bytes of PR_MDB_PROVIDER are copied, because the Guid byte-array
          ' constructor needs exactly 16. Any extra bytes are ignored, and a value shorter than 16
          ' bytes makes BlockCopy throw ArgumentException.
          Dim b(15) As Byte
          Buffer.BlockCopy(Prop(Tags.PR_MDB_PROVIDER).Bytes, 0, b, 0, 16)
          Return New Guid(b)
        Else

        End If
      End Get
    End Property

    Public ReadOnly Property MDBType As Enums.StoreType
      Get
        ' The GUID is read from the row again on each call. Any value other than the seven listed
        ' GUIDs maps to Unknown; MDB_LocalStore yields PST, and MDB_PersistStore yields OST.
        Dim g = MDBTypeGuid
        Select Case g
          Case MapiGuids.Guids.MDB_Delegate
            Return Enums.StoreType.Delegate
          Case MapiGuids.Guids.MDB_Iris
            Return Enums.StoreType.Iris
          Case MapiGuids.Guids.MDB_LocalStore
            Return Enums.StoreType.PST
          Case MapiGuids.Guids.MDB_PersistStore
            Return Enums.StoreType.OST
          Case MapiGuids.Guids.MDB_Personal
            Return Enums.StoreType.Personal
          Case MapiGuids.Guids.MDB_PrimaryUser
            Return Enums.StoreType.MSP
          Case MapiGuids.Guids.MDB_Public
            Return Enums.StoreType.Public
          Case Else
            Return Enums.StoreType.Unknown
        End Select

      End Get
    End Property

    Public Property ProfileOpenFlags As Flags.PR_PROFILE_OPEN_FLAGS
      Get
        If HasProp(Tags.PR_PROFILE_OPEN_FLAGS) Then
          ' The stored 32-bit value is converted straight to the flag enum, so bits outside the
          ' named flags are kept as they are.
          Return uint32Prop(TagTypes.UIntegers.PR_PROFILE_OPEN_FLAGS)
        Else

        End If
      End Get
      Set(value As Flags.PR_PROFILE_OPEN_FLAGS)
        uint32Prop(TagTypes.UIntegers.PR_PROFILE_OPEN_FLAGS) = value
      End Set
    End Property

    Public ReadOnly Property ProfileType As Flags.PR_PROFILE_TYPE
      Get
        If HasProp(Tags.PR_PROFILE_TYPE) Then
          Return uint32Prop(TagTypes.UIntegers.PR_PROFILE_TYPE)
        Else

        End If
      End Get
    End Property

    Public Property MailboxX500 As String
      Get
        ' The string properties are tested with HasPropID rather than HasProp before being read
        ' through ansiProp with their _A tags; the numeric and binary getters use HasProp.
        If HasPropID(Tags.PR_PROFILE_MAILBOX) Then
          Return ansiProp(TagTypes.Strings.PR_PROFILE_MAILBOX_A)
        Else

        End If
      End Get
      Set(value As String)
        ansiProp(TagTypes.Strings.PR_PROFILE_MAILBOX_A) = value
      End Set
    End Property

    Public Property MailboxServer As String
      Get
        If HasPropID(Tags.PR_PROFILE_HOME_SERVER) Then
          Return ansiProp(TagTypes.Strings.PR_PROFILE_HOME_SERVER_A)
        Else

        End If
      End Get
      Set(value As String)
        ansiProp(TagTypes.Strings.PR_PROFILE_HOME_SERVER_A) = value
      End Set
    End Property

    Public Property ServerX500 As String
      Get
        If HasPropID(Tags.PR_PROFILE_SERVER_DN) Then
          Return ansiProp(TagTypes.Strings.PR_PROFILE_SERVER_DN_A)
        Else

        End If
      End Get
      Set(value As String)
        ansiProp(TagTypes.Strings.PR_PROFILE_SERVER_DN_A) = value
      End Set
    End Property

  End Class

  ''' <summary>
  ''' Member for member, this class is the same as PrimaryStoreProvider, so the notes on that class
  ''' hold here as well.
  ''' </summary>
  Public Class PublicFolderStoreProvider
    Inherits Provider

    Public Sub New(profileName As String, props As Wrappers.TableRow)
      MyBase.New(profileName, props)
    End Sub

    Public Shadows ReadOnly Property EntryID As EIDs.PersonalStoreEntryID
      Get
        If HasProp(Tags.PR_ENTRYID) Then
          Return entryIDProp(TagTypes.EntryIDs.PR_ENTRYID)
        Else

        End If
      End Get
    End Property

    Public ReadOnly Property MDBTypeGuid As Guid
      Get
        If HasProp(Tags.PR_MDB_PROVIDER) Then
          Dim b(15) As Byte
          ' This is the same 16-byte copy as in PrimaryStoreProvider, so a PR_MDB_PROVIDER value
          ' shorter than 16 bytes throws here too.
          Buffer.BlockCopy(Prop(Tags.PR_MDB_PROVIDER).Bytes, 0, b, 0, 16)
          Return New Guid(b)
        Else

        End If
      End Get
    End Property

    Public ReadOnly Property MDBType As Enums.StoreType
      Get
        ' This uses the same seven-GUID mapping as PrimaryStoreProvider.MDBType, so any GUID that
        ' matches none of them gives Unknown.
        Dim g = MDBTypeGuid
        Select Case g
          Case MapiGuids.Guids.MDB_Delegate
            Return Enums.StoreType.Delegate
          Case MapiGuids.Guids.MDB_Iris
            Return Enums.StoreType.Iris
          Case MapiGuids.Guids.MDB_LocalStore
            Return Enums.StoreType.PST
          Case MapiGuids.Guids.MDB_PersistStore
            Return Enums.StoreType.OST
          Case MapiGuids.Guids.MDB_Personal
            Return Enums.StoreType.Personal
          Case MapiGuids.Guids.MDB_PrimaryUser
            Return Enums.StoreType.MSP
          Case MapiGuids.Guids.MDB_Public
            Return Enums.StoreType.Public
          Case Else
            Return Enums.StoreType.Unknown
        End Select
      End Get
    End Property

    Public Property ProfileOpenFlags As Flags.PR_PROFILE_OPEN_FLAGS
      Get
        If HasProp(Tags.PR_PROFILE_OPEN_FLAGS) Then
          Return uint32Prop(TagTypes.UIntegers.PR_PROFILE_OPEN_FLAGS)
        Else

        End If
      End Get
      Set(value As Flags.PR_PROFILE_OPEN_FLAGS)
        uint32Prop(TagTypes.UIntegers.PR_PROFILE_OPEN_FLAGS) = value
      End Set
    End Property

    Public ReadOnly Property ProfileType As Flags.PR_PROFILE_TYPE
      Get
        If HasProp(Tags.PR_PROFILE_TYPE) Then
          Return uint32Prop(TagTypes.UIntegers.PR_PROFILE_TYPE)
        Else

        End If
      End Get
    End Property

    Public Property MailboxX500 As String
      Get
        If HasPropID(Tags.PR_PROFILE_MAILBOX) Then
          Return ansiProp(TagTypes.Strings.PR_PROFILE_MAILBOX_A)
        Else

        End If
      End Get
      Set(value As String)
        ansiProp(TagTypes.Strings.PR_PROFILE_MAILBOX_A) = value
      End Set
    End Property

    Public Property MailboxServer As String
      Get
        If HasPropID(Tags.PR_PROFILE_HOME_SERVER) Then
          Return ansiProp(TagTypes.Strings.PR_PROFILE_HOME_SERVER_A)
        Else

        End If
      End Get
      Set(value As String)
        ansiProp(TagTypes.Strings.PR_PROFILE_HOME_SERVER_A) = value
      End Set
    End Property

    Public Property ServerX500 As String
      Get
        If HasPropID(Tags.PR_PROFILE_SERVER_DN) Then
          Return ansiProp(TagTypes.Strings.PR_PROFILE_SERVER_DN_A)
        Else

        End If
      End Get
      Set(value As String)
        ansiProp(TagTypes.Strings.PR_PROFILE_SERVER_DN_A) = value
      End Set
    End Property

  End Class

End Namespace

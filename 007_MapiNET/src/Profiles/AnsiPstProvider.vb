' Reads and writes the settings of a PST store provider from the property row it is built with.
' Each getter first checks HasProp or HasPropID, so a missing property yields Nothing instead of a
' lookup. MDBType builds on MDBTypeGuid, which turns the first 16 bytes of PR_PST_MAILBOX_GUID
' into a Guid. That Guid is then matched against the known store guids.
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Flags
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags.Utils
Imports Mapi.NET.Flags.DefinedPropTags

Namespace Profiles

    Public Class AnsiPstProvider
        Inherits Provider

        Public Sub New(profileName As String, props As TableRow)
            MyBase.New(profileName, props)
        End Sub

        ''' <summary>
        ''' Hides the inherited EntryID with a value read from PR_PST_PATH through EntryIDProp, and
        ''' returns Nothing when that property is absent.
        ''' </summary>
        Public Shadows ReadOnly Property EntryID As EIDs.PersonalStoreEntryID
            Get

                If HasProp(PR_PST_PATH) Then
                    Return EntryIDProp(PR_PST_PATH)
                Else
                    Return Nothing
                End If

            End Get
        End Property


        Public ReadOnly Property MDBTypeGuid As Guid
            Get

                ' Without the property, Nothing becomes Guid.Empty here because Guid is a
                ' structure. A value shorter than 16 bytes makes BlockCopy throw.
                If HasProp(PR_PST_MAILBOX_GUID) Then
                    Dim guidBytes(15) As Byte
                    Buffer.BlockCopy(Prop(PR_PST_MAILBOX_GUID).Bytes, 0, guidBytes, 0, 16)
                    Return New Guid(guidBytes)
                Else
                    Return Nothing
                End If

            End Get
        End Property

        Public ReadOnly Property MDBType As StoreType
            Get

                ' Each listed store guid maps to its StoreType, and any other guid returns
                ' Unknown.
                Select Case MDBTypeGuid

                    Case MapiGuids.Guids.MDB_Delegate
                        Return StoreType.Delegate
                    Case MapiGuids.Guids.MDB_Iris
                        Return StoreType.Iris
                    Case MapiGuids.Guids.MDB_LocalStore
                        Return StoreType.Local
                    Case MapiGuids.Guids.MDB_PersistStore
                        Return StoreType.Persistant
                    Case MapiGuids.Guids.MDB_Personal
                        Return StoreType.Personal
                    Case MapiGuids.Guids.MDB_PrimaryUser
                        Return StoreType.Primary
                    Case MapiGuids.Guids.MDB_Public
                        Return StoreType.Public
                    Case Else
                        Return StoreType.Unknown

                End Select

            End Get
        End Property

        Public Property EncryptionFlags As Integer
            Get

                ' A missing property returns Nothing, which is 0 for an Integer, so callers cannot
                ' tell an absent value from a stored zero.
                If HasProp(PR_PST_ENCRYPTION) Then
                    Return Int32Prop(PR_PST_ENCRYPTION)
                Else
                    Return Nothing
                End If

            End Get
            Set(value As Integer)
                Int32Prop(PR_PST_ENCRYPTION) = value
            End Set
        End Property

        Public ReadOnly Property ConfigFlags As PR_PST_CONFIG_FLAGS
            Get

                ' Same pattern: an absent value comes back as the enum's zero value.
                If HasProp(Tags.PR_PST_CONFIG_FLAGS) Then
                    Return Int32Prop(Tags.PR_PST_CONFIG_FLAGS)
                Else
                    Return Nothing
                End If

            End Get
        End Property

        ''' <summary>
        ''' UNICODE version: PR_PST_PATH_W
        ''' ANSI version:    PR_PST_PATH_A
        ''' 0x6700001E PT_STRING8 (ANSI PST resource), PT_UNICODE (Unicode PST resource)     Yes String that represents the full path to the .pst file on disk.
        ''' </summary>
        Public Property PstFilePath As String
            Get
                ' The getter and setter use only the PR_PST_PATH_A tag. The setter writes through
                ' Prop with no presence check.
                If HasPropID(PR_PST_PATH_A) Then
                    Return AnsiProp(PR_PST_PATH_A)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                Prop(PR_PST_PATH_A).String = value
            End Set
        End Property

    End Class

End Namespace

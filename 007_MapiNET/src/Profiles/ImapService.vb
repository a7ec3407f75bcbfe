' Represents an IMAP service entry in a profile and exposes the GUID of its message-store provider
' along with the store providers listed on the service. StoreProviders resolves the GUIDs in
' PR_STORE_PROVIDERS against Providers the same way the Exchange service does, dropping GUIDs with
' no matching provider and returning an empty array when the property is absent.
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers
Namespace Profiles
Public Class ImapService
    Inherits Service

    Public Sub New(ByVal profileName As String, ByVal props As Wrappers.TableRow)
        MyBase.New(profileName, props)
    End Sub

    Public ReadOnly Property MDBProviderID As Guid
        Get
            If HasProp(CType(Mapi.NET.PropIDs.PR_MDB_PROVIDER, Tags), False) Then
                ' Guid's byte-array constructor needs exactly 16 bytes and throws
                ' ArgumentException for any other length.
                Return New Guid(BinaryProp(Mapi.NET.PropIDs.PR_MDB_PROVIDER))
            Else

            End If
        End Get
    End Property

#Region "folders"


    Public ReadOnly Property StoreProviders As Provider()
        Get
            Dim hooks As Guid() = {}
            Dim mailboxHooks As New List(Of Provider)
            If HasProp(CType(Mapi.NET.PropIDs.PR_STORE_PROVIDERS, Tags), False) Then
                hooks = Me(Mapi.NET.PropIDs.PR_STORE_PROVIDERS).BytesAsGuidArray


                For Each providerGuid In hooks
                    Dim provider As Provider = Providers.GetProvider(providerGuid)
                    If provider IsNot Nothing Then
                        mailboxHooks.Add(provider)
                    End If
                Next

            End If
            Return mailboxHooks.ToArray()
        End Get
    End Property


#End Region

End Class
End Namespace

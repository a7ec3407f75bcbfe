' Wraps an Exchange mailbox service entry in a profile and exposes views built from its properties
' and its provider list. The four provider-list properties read a binary property of GUIDs and map
' each GUID to an entry in Providers. The mailbox-kind properties work the other way: they scan
' Providers and pick entries by their PR_MDB_PROVIDER value. Nothing is cached, so every getter
' recomputes its result on each access.
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers
Imports MSExchangeSync.Profiles

Namespace Profiles
Public Class ExchangeMailboxService
    Inherits Service

    Public Sub New(ByVal profileName As String, ByVal props As Wrappers.TableRow)
        MyBase.New(profileName, props)
    End Sub
    ''' <summary>
    ''' Rewraps an existing Service as an Exchange service, reusing its profile name and service UID
    ''' and passing the original object along to the base constructor.
    ''' </summary>
    Friend Sub New(ByVal baseService As Service)
        MyBase.New(baseService.ProfileName, baseService.ServiceUID, baseService)
    End Sub

#Region "folders"

    ''' <summary>
    ''' Reads PR_FILTERING_HOOKS as an array of GUIDs and resolves each one through
    ''' Providers.GetProvider, skipping GUIDs that resolve to Nothing. If the property is missing,
    ''' the result is an empty array rather than Nothing. For example, three GUIDs of which one has
    ''' no matching provider yield a two-element array in the original order.
    ''' </summary>
    Public ReadOnly Property FilteringHooks As Provider()
        Get
            Dim hooks As Guid() = {}
            Dim mailboxHooks As New List(Of Provider)
            If HasProp(CType(Mapi.NET.PropIDs.PR_FILTERING_HOOKS, Tags), False) Then
                hooks = Me(Mapi.NET.PropIDs.PR_FILTERING_HOOKS).BytesAsGuidArray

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

    ''' <summary>
    ''' Uses the same resolution as FilteringHooks, applied to PR_AB_PROVIDERS.
    ''' </summary>
    Public ReadOnly Property AddressBookProviders As Provider()
        Get
            Dim hooks As Guid() = {}
            Dim mailboxHooks As New List(Of Provider)
            If HasProp(CType(Mapi.NET.PropIDs.PR_AB_PROVIDERS, Tags), False) Then
                hooks = Me(Mapi.NET.PropIDs.PR_AB_PROVIDERS).BytesAsGuidArray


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

    ''' <summary>
    ''' Uses the same resolution for PR_STORE_PROVIDERS; TransportProviders below does the same for
    ''' PR_TRANSPORT_PROVIDERS.
    ''' </summary>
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

    Public ReadOnly Property TransportProviders As Provider()
        Get
            Dim hooks As Guid() = {}
            Dim mailboxHooks As New List(Of Provider)
            If HasProp(CType(Mapi.NET.PropIDs.PR_TRANSPORT_PROVIDERS, Tags), False) Then
                hooks = Me(Mapi.NET.PropIDs.PR_TRANSPORT_PROVIDERS).BytesAsGuidArray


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

    ''' <summary>
    ''' Looked up again on every read by profile name and well-known section ID; OutlookSection
    ''' works the same way.
    ''' </summary>
    Public ReadOnly Property LegacyGlobalSection As ProfileSection
        Get
            Return ProfileSection.GetWellknownSection(ProfileName, Flags.WellknownProfileSections.PSETID_LEGACY_GLOBAL)
        End Get
    End Property
    Public ReadOnly Property OutlookSection As ProfileSection
        Get
            Return ProfileSection.GetWellknownSection(ProfileName, Flags.WellknownProfileSections.PSETID_OUTLOOK_9)
        End Get
    End Property

#End Region

    Public ReadOnly Property Details As ExchangeServiceDetails
        Get
            Return ExchangeServiceDetails.FromExchangeService(Me)
        End Get
    End Property
    Public ReadOnly Property PrimaryMailboxProvider As PrimaryStoreProvider
        Get
            ' Takes the first provider whose PR_MDB_PROVIDER GUID equals the primary-user GUID. A
            ' provider lacking that property makes the null-conditional yield Nothing, which If
            ' coalesces to False, so that provider is simply skipped. Returns Nothing when no
            ' provider matches, and CType throws InvalidCastException if the match is not a
            ' PrimaryStoreProvider.
            Return CType(Providers.FirstOrDefault(Function(__) If(__.Prop(Mapi.NET.PropIDs.PR_MDB_PROVIDER)?.AsGuid = Guids.MDB_PrimaryUser, False)), PrimaryStoreProvider)
        End Get
    End Property
    Public ReadOnly Property DelegateMailboxProviders As DelegateStoreProvider()
        Get
            ' Collects every provider tagged with the delegate GUID, in Providers order. Cast
            ' throws InvalidCastException if any of them is not a DelegateStoreProvider, and no
            ' match gives an empty array.
            Return Providers.Where(Function(__) If(__.Prop(Mapi.NET.PropIDs.PR_MDB_PROVIDER)?.AsGuid = Guids.MDB_Delegate, False)).Cast(Of DelegateStoreProvider)().ToArray()
        End Get
    End Property
    Public ReadOnly Property PublicFolderProvider As PublicFolderStoreProvider
        Get
            ' Uses the same matching as PrimaryMailboxProvider, but for the public-folder GUID.
            Return CType(Providers.FirstOrDefault(Function(__) If(__.Prop(Mapi.NET.PropIDs.PR_MDB_PROVIDER)?.AsGuid = Guids.MDB_Public, False)), PublicFolderStoreProvider)
        End Get
    End Property
End Class
End Namespace

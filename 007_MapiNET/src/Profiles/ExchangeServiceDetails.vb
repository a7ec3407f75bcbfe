' Opens the profile section that holds an Exchange mailbox service's details, locating it by the
' service's section UID property or falling back to the global section.
Imports Mapi.NET.MapiGuids.Guids

Namespace Profiles
Public Class ExchangeServiceDetails
    Inherits ProfileSection
    Private Sub New(profileName As String, ProfSectUID As Guid)
        MyBase.New(profileName, ProfSectUID)
    End Sub
    ''' <summary>
    ''' Declared without a return type, so callers get Object. When PR_EMSMDB_SECTION_UID is absent,
    ''' PS_Global is used as the section UID instead.
    ''' </summary>
    Public Shared Function FromExchangeService(svc As ExchangeMailboxService)
        If svc.HasProp(Tags.PR_EMSMDB_SECTION_UID, False) Then
            Return New ExchangeServiceDetails(svc.ProfileName, svc.Prop(Tags.PR_EMSMDB_SECTION_UID)?.AsGuid)
        Else
            Return New ExchangeServiceDetails(svc.ProfileName, PS_Global)
        End If

    End Function


End Class
End Namespace

Imports System.IO
Imports Mapi.NET
Imports ServiceSettings

''' <summary>
''' One side of a sync: the MAPI logon through Mapi.NET's Session to the profile that serves the
''' store (a mailbox, its archive, the public folders or a PST), and the store it opens.
''' </summary>
Public Class MapiConnection
    Implements IDisposable

    Public Enum ConnectionTypes
        ExchangeMailbox
        ExchangePublicFolders
        PST
    End Enum

    Public Enum SyncStates
        Unknown
        Complete
        Incomplete
    End Enum

    Private ReadOnly _mailbox As String
    Private ReadOnly _creds As System.Security.FormattedCredential
    Private ReadOnly _autoDiscoverHost As String
    Private ReadOnly _tracer As TraceSource
    Private ReadOnly _settings As SyncServiceSettings
    Private ReadOnly _profileTemplate As String
    Private _session As Session
    Private _store As Store
    Private _mailboxX500 As String

    Public ReadOnly Property ConnectionType As ConnectionTypes
    Public ReadOnly Property IsArchive As Boolean
    Public ReadOnly Property PstFile As FileInfo
    Public ReadOnly Property CreatePstIfMissing As Boolean
    Public Property PreviousSyncStatus As SyncStates
    Public Property UseMapiHTTPIfAvailable As Boolean = True
    Public Property OpenExchangeStoresWithAdminPrivileges As Boolean

    ''' <summary>
    ''' An archive mailbox (isArchive True) or the primary mailbox.
    ''' </summary>
    Public Sub New(mailbox As String, isArchive As Boolean, creds As System.Security.FormattedCredential, autoDiscoverHost As String, tracer As TraceSource, settings As SyncServiceSettings, profileTemplate As String)
        Me.New(mailbox, creds, autoDiscoverHost, tracer, settings, profileTemplate)
        Me.IsArchive = isArchive
    End Sub

    Public Sub New(mailbox As String, creds As System.Security.FormattedCredential, autoDiscoverHost As String, tracer As TraceSource, settings As SyncServiceSettings, profileTemplate As String)
        _mailbox = mailbox
        _creds = creds
        _autoDiscoverHost = autoDiscoverHost
        _tracer = tracer
        _settings = settings
        _profileTemplate = profileTemplate
        ConnectionType = ConnectionTypes.ExchangeMailbox
    End Sub

    ''' <summary>
    ''' The public folders reached through a mailbox's logon.
    ''' </summary>
    Public Sub New(mailbox As String, creds As System.Security.FormattedCredential, autoDiscoverHost As String, publicFolders As Boolean, tracer As TraceSource, settings As SyncServiceSettings, profileTemplate As String)
        Me.New(mailbox, creds, autoDiscoverHost, tracer, settings, profileTemplate)
        If publicFolders Then ConnectionType = ConnectionTypes.ExchangePublicFolders
    End Sub

    Public Sub New(pstFile As FileInfo, tracer As TraceSource, settings As SyncServiceSettings, createIfMissing As Boolean, creds As System.Security.FormattedCredential)
        Me.PstFile = pstFile
        CreatePstIfMissing = createIfMissing
        _creds = creds
        _tracer = tracer
        _settings = settings
        ConnectionType = ConnectionTypes.PST
    End Sub

    ''' <summary>
    ''' The mailbox's X500 address (legacyExchangeDN), from the autodiscover answer; Nothing for a
    ''' PST.
    ''' </summary>
    Public ReadOnly Property MailboxX500 As String
        Get
            Return _mailboxX500
        End Get
    End Property

    ''' <summary>
    ''' The MAPI profile that Connect builds and logs on to: one per mailbox address or PST file
    ''' name and connection type.
    ''' </summary>
    Public ReadOnly Property ProfileName As String
        Get
            Return $"{If(ConnectionType = ConnectionTypes.PST, PstFile?.Name, _mailbox)} ({ConnectionType}{If(IsArchive, " archive", "")})"
        End Get
    End Property

    Public ReadOnly Property Session As Session
        Get
            Return _session
        End Get
    End Property

    Public ReadOnly Property Store As Store
        Get
            Return _store
        End Get
    End Property

    ''' <summary>
    ''' Builds the connection's profile anew (a stale one is deleted first), logs on and opens the
    ''' store: the PST, the public folders, the archive or the mailbox. A failed step comes back as
    ''' the exception it gives (a MapiException where MAPI refuses).
    ''' </summary>
    Public Function Connect() As Store
        _tracer?.TraceEvent(TraceEventType.Information, 0, $"Building the MAPI profile '{ProfileName}'...")
        Dim creds = If(_creds Is Nothing, Nothing, New System.Net.NetworkCredential(_creds.Username, _creds.Password))
        Mapi.NET.Utils.Utils.Initialize()
        Try
            If Profiles.Profiles.ProfileNames.Contains(ProfileName, StringComparer.OrdinalIgnoreCase) Then Profiles.RegistryProfile.Profiles.DeleteProfile(ProfileName)
            If ConnectionType = ConnectionTypes.PST Then
                AddPstService(creds)
            Else
                AddExchangeService(creds)
            End If
            _tracer?.TraceEvent(TraceEventType.Information, 0, $"Logging on to the MAPI profile '{ProfileName}'...")
            _session = New Session(ProfileName, credentials:=creds)
        Finally
            Mapi.NET.Utils.Utils.Uninitialize(False)
        End Try
        If ConnectionType = ConnectionTypes.ExchangePublicFolders Then
            _store = _session.MessageStores.GetPublicFolderStore()
        ElseIf IsArchive Then
            _store = _session.MessageStores.FirstOrDefault(Function(s) s.IsArchiveMailbox)
            If _store Is Nothing Then Throw New MapiException($"The mailbox {_mailbox} has no archive store.", Enums.Mapi_Error.NOT_FOUND)
        Else
            _store = _session.MessageStores.GetDefaultStore()
        End If
        _tracer?.TraceEvent(TraceEventType.Information, 0, $"Opened the store '{_store.DisplayName}'.")
        Return _store
    End Function

    ''' <summary>
    ''' A profile with the PST service on PstFile; a missing file is created when CreatePstIfMissing
    ''' is set, else AddPST refuses it.
    ''' </summary>
    Private Sub AddPstService(creds As System.Net.NetworkCredential)
        Dim profile = New Profiles.RegistryProfile.Profiles().CreateProfile(ProfileName)
        If PstFile.Exists OrElse Not CreatePstIfMissing Then
            profile.AddPST(PstFile.FullName)
        Else
            Dim svc = CType(CType(ProfileName, Profiles.Profile), Profiles.Services).AddService("MSUPST MS", PstFile.Name)
            If svc Is Nothing Then Throw New MapiException($"The PST service could not be added to the MAPI profile '{ProfileName}'.", Enums.Mapi_Error.NOT_FOUND)
            svc.ConfigureService(Flags.ConfigureMsgServiceFlags.None, creds, Wrappers.PropValue.Factory(Tags.PR_PST_PATH_W, PstFile.FullName),
                                 Wrappers.PropValue.Factory(Tags.PR_PST_CONFIG_FLAGS, CUInt(Flags.PR_PST_CONFIG_FLAGS.Unicode Or Flags.PR_PST_CONFIG_FLAGS.CreateWithoutWarning)))
        End If
    End Sub

    ''' <summary>
    ''' A profile with the Exchange service for the mailbox: a copy of the template profile where one
    ''' is given, else a new profile. The autodiscover answer (over MAPI/HTTP where the option and
    ''' Outlook allow it) gives the mailbox's X500 address, its server and, for IsArchive, its archive.
    ''' </summary>
    Private Sub AddExchangeService(creds As System.Net.NetworkCredential)
        Dim useMapiHttp = UseMapiHTTPIfAvailable AndAlso AutoDiscoverUtils.OutlookSupportsMapiHttp() AndAlso Not AutoDiscoverUtils.MapiHttpDisabled()
        Dim answer = AutoDiscoverUtils.GetAutoDiscoverInfo(_mailbox, _autoDiscoverHost, creds, useMapiHttp, "", IsArchive)
        Dim elements = answer.Xml.Descendants().ToArray()
        _mailboxX500 = elements.FirstOrDefault(Function(e) e.Name.LocalName = "LegacyDN")?.Value
        Dim exch = elements.FirstOrDefault(Function(e) e.Name.LocalName = "Protocol" AndAlso e.Elements().Any(Function(t) t.Name.LocalName = "Type" AndAlso t.Value = "EXCH"))
        Dim server = If(exch?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Server")?.Value, _autoDiscoverHost)
        Dim svc As Profiles.Service
        If String.IsNullOrEmpty(_profileTemplate) Then
            Call New Profiles.RegistryProfile.Profiles().CreateProfile(ProfileName)
            svc = CType(CType(ProfileName, Profiles.Profile), Profiles.Services).AddService("MSEMS", _mailbox)
        Else
            Call New Profiles.RegistryProfile.Profile(_profileTemplate).Copy(ProfileName, True)
            svc = CType(CType(ProfileName, Profiles.Profile), Profiles.Services).FirstOrDefault(Function(s) "MSEMS".Equals(s.ServiceName, StringComparison.OrdinalIgnoreCase))
        End If
        If svc Is Nothing Then Throw New MapiException($"The MAPI profile '{ProfileName}' has no Exchange service.", Enums.Mapi_Error.NOT_FOUND)
        svc.ConfigureService(Flags.ConfigureMsgServiceFlags.None, creds,
                             Wrappers.PropValue.Factory(Tags.PR_PROFILE_UNRESOLVED_NAME, _mailbox),
                             Wrappers.PropValue.Factory(Tags.PR_PROFILE_UNRESOLVED_SERVER, server),
                             Wrappers.PropValue.Factory(Tags.PR_PROFILE_CONNECT_FLAGS, CUInt(If(OpenExchangeStoresWithAdminPrivileges, Flags.PR_PROFILE_CONNECT_FLAGS.UseAdminPrivilege, Flags.PR_PROFILE_CONNECT_FLAGS.None))))
        ' The archive, an alternative mailbox of the answer, is added to the service as a delegate store.
        Dim archive = elements.FirstOrDefault(Function(e) e.Name.LocalName = "AlternativeMailbox" AndAlso e.Elements().Any(Function(t) t.Name.LocalName = "Type" AndAlso t.Value = "Archive"))
        If IsArchive AndAlso archive IsNot Nothing Then
            Dim value = Function(name As String) archive.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
            CType(svc, Profiles.Providers).AddProvider("EMSDelegate", {Wrappers.PropValue.Factory(Tags.PR_DISPLAY_NAME, If(value("DisplayName"), _mailbox)),
                Wrappers.PropValue.Factory(Tags.PR_PROFILE_MAILBOX, value("LegacyDN")), Wrappers.PropValue.Factory(Tags.PR_PROFILE_SERVER, If(value("Server"), server))})
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _store?.Dispose()
            _session?.Dispose()
        Catch ex As Exception
        End Try
        _store = Nothing
        _session = Nothing
    End Sub
End Class

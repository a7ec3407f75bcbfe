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

    Public ReadOnly Property MailboxX500 As String
        Get
            Return _mailbox
        End Get
    End Property

    ''' <summary>
    ''' The MAPI profile logged on to: the task's profile template, else the mailbox address or the
    ''' PST file's name.
    ''' </summary>
    Public ReadOnly Property ProfileName As String
        Get
            If Not String.IsNullOrEmpty(_profileTemplate) Then Return _profileTemplate
            If ConnectionType = ConnectionTypes.PST Then Return PstFile?.Name
            Return _mailbox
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
    ''' Logs on and opens the store. A failed logon comes back as the MapiException MAPI gives.
    ''' </summary>
    Public Function Connect() As Store
        _tracer?.TraceEvent(TraceEventType.Information, 0, $"Logging on to the MAPI profile '{ProfileName}' ({ConnectionType})...")
        _session = New Session(ProfileName)
        If ConnectionType = ConnectionTypes.ExchangePublicFolders Then
            _store = _session.MessageStores.GetPublicFolderStore()
        Else
            _store = _session.MessageStores.GetDefaultStore()
        End If
        _tracer?.TraceEvent(TraceEventType.Information, 0, $"Opened the store '{_store.DisplayName}'.")
        Return _store
    End Function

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

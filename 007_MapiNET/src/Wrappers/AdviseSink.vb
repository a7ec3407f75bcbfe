' Receives MAPI advise notifications through IMAPIAdviseSink.OnNotify and reads each entry from
' the native notification array. Each entry becomes a .NET event chosen by its event type and
' tagged with ConnectionID. An optional in-memory list records every notification received while
' UseNotificationList is True. The constructor or the property setter creates that list before any
' Add. Events are raised synchronously inside OnNotify, so handlers run on the thread that calls
' OnNotify.
Imports System.Runtime.InteropServices
Imports Mapi.NET.COM
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Flags
Imports Mapi.NET.Enums

Namespace Wrappers
Public Class AdviseSink
    Implements IMAPIAdviseSink

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the list when True is passed; otherwise Notifications stays Nothing until
    ''' UseNotificationList is set to True.
    ''' </summary>
    Public Sub New(ByVal useNotificationList As Boolean)
        If useNotificationList Then
            _useNotificationList = True
            _notifications = New List(Of NOTIFICATION)
        End If
    End Sub

    ''' <summary>
    ''' Checked once per notification in OnNotify. Turning it off stops recording but keeps the
    ''' entries already in the list.
    ''' </summary>
    Private _useNotificationList As Boolean
    ''' <summary>
    ''' Stays Nothing until the constructor or the setter sets the flag to True. It is never
    ''' cleared, so it grows for as long as the sink receives notifications.
    ''' </summary>
    Private _notifications As List(Of NOTIFICATION)

    ''' <summary>
    ''' Returns the live list itself, so readers see entries that later OnNotify calls add.
    ''' </summary>
    Public ReadOnly Property Notifications As List(Of NOTIFICATION)
        Get
            Return _notifications
        End Get
    End Property

    Public Property UseNotificationList As Boolean
        Get
            Return _useNotificationList
        End Get
        Set(ByVal value As Boolean)
            _useNotificationList = value
            ' Creates the list only when it is missing, so switching the flag off and back on
            ' keeps earlier entries.
            If value AndAlso _notifications Is Nothing Then
                _notifications = New List(Of NOTIFICATION)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged into every event, so one handler attached to several sinks can tell them
    ''' apart.
    ''' </summary>
    <ComVisible(False)>
    Public ConnectionID As Integer

    Public Function OnNotify(ByVal NotificationCount As Integer, ByVal Notifications As IntPtr) As HResult Implements IMAPIAdviseSink.OnNotify
        Dim arraySize As Integer = Marshal.SizeOf(GetType(IntPtr))

        ' Wraps the unmanaged pointer and count so each entry can be read by index. With a count
        ' of zero the loop below does nothing.
        Dim NotificationsArr As New NotificationArray(NotificationCount, Notifications)

        For n As Integer = 0 To NotificationCount - 1
            Dim currentNotification As NOTIFICATION = NotificationsArr(n)
            ' The list exists here because every path that sets the flag to True also creates it.
            If _useNotificationList Then
                _notifications.Add(currentNotification)
            End If

            Select Case currentNotification.EventType
                Case AdviseFlags.fnevCriticalError
                    RaiseEvent CriticalError(currentNotification, ConnectionID)
                Case AdviseFlags.fnevNewMail
                    RaiseEvent MailSubmitted(currentNotification, ConnectionID)
                Case AdviseFlags.fnevObjectCopied
                    RaiseEvent ObjectCopied(currentNotification, ConnectionID)
                Case AdviseFlags.fnevObjectCreated
                    RaiseEvent ObjectCreated(currentNotification, ConnectionID)
                Case AdviseFlags.fnevObjectDeleted
                    RaiseEvent ObjectDeleted(currentNotification, ConnectionID)
                Case AdviseFlags.fnevObjectModified
                    RaiseEvent ObjectModified(currentNotification, ConnectionID)
                Case AdviseFlags.fnevObjectMoved
                    RaiseEvent ObjectMoved(currentNotification, ConnectionID)
                Case AdviseFlags.fnevSearchComplete
                    RaiseEvent SearchCompleted(currentNotification, ConnectionID)
                Case AdviseFlags.fnevStatusObjectModified
                    RaiseEvent StatusNotification(currentNotification, ConnectionID)
                Case AdviseFlags.fnevTableModified
                    ' Only table notifications are converted, with AsTable, before raising. The
                    ' other cases pass the NOTIFICATION to events typed by their specific
                    ' structures.
                    RaiseEvent TableNotification(currentNotification.AsTable, ConnectionID)
                Case AdviseFlags.fnevConnectionDropped
                    RaiseEvent ConnectionDropped(currentNotification, ConnectionID)
                ' Reserved and extended notifications, like any unlisted event type, are recorded
                ' in the list when enabled but raise no event.
                Case AdviseFlags.fnevReserved
                Case AdviseFlags.fnevExtended
            End Select
        Next

        ' Zero is returned once all entries are handled. An exception thrown by a handler leaves
        ' OnNotify before reaching this line.
        Return 0
    End Function

    Public Event CriticalError(ByVal n As NOTIFICATION_ERROR, ByVal connectionID As Integer)

    Public Event ConnectionDropped(ByVal n As NOTIFICATION_CONNECTION_DROPPED, ByVal connectionID As Integer)

    Public Event MailSubmitted(ByVal n As NOTIFICATION_NEWMAIL, ByVal connectionID As Integer)

    Public Event ObjectCopied(ByVal n As NOTIFICATION_OBJECT, ByVal connectionID As Integer)

    Public Event ObjectCreated(ByVal n As NOTIFICATION_OBJECT, ByVal connectionID As Integer)

    Public Event ObjectDeleted(ByVal n As NOTIFICATION_OBJECT, ByVal connectionID As Integer)

    Public Event ObjectModified(ByVal n As NOTIFICATION_OBJECT, ByVal connectionID As Integer)

    Public Event ObjectMoved(ByVal n As NOTIFICATION_OBJECT, ByVal connectionID As Integer)

    Public Event SearchCompleted(ByVal n As NOTIFICATION_OBJECT, ByVal connectionID As Integer)

    Public Event StatusNotification(ByVal n As NOTIFICATION_STATUS_OBJECT, ByVal connectionID As Integer)

    Public Event TableNotification(ByVal n As NOTIFICATION_TABLE, ByVal connectionID As Integer)

End Class
End Namespace

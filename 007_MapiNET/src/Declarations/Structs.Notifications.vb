Imports System.Runtime.InteropServices

Namespace Structs
''' <summary>
''' One NOTIFICATION (ULONG ulEventType; pad; union), copied out of native memory when read, so it
''' stays valid after OnNotify returns. The typed forms are reached by conversion.
''' </summary>
Public Class NOTIFICATION
    Public Property EventType As Flags.AdviseFlags
    ''' <summary>
    ''' Only the field matching EventType is filled by the pointer constructor; the other four stay
    ''' Nothing, and for connection-dropped, extended and reserved events all five stay Nothing.
    ''' </summary>
    Friend _table As NOTIFICATION_TABLE
    Friend _object As NOTIFICATION_OBJECT
    Friend _newMail As NOTIFICATION_NEWMAIL
    Friend _error As NOTIFICATION_ERROR
    Friend _status As NOTIFICATION_STATUS_OBJECT

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The event type is read as a 32-bit value at offset 0. The Select Case then picks which
    ''' single union form to parse from the same native address.
    ''' </summary>
    Public Sub New(p As IntPtr)
        EventType = CType(Marshal.ReadInt32(p), Flags.AdviseFlags)
        ' The union begins 8 bytes in: 4 bytes for the ULONG event type, then 4 bytes of padding.
        Dim u = p + 8
        Select Case EventType
            Case Flags.AdviseFlags.fnevTableModified : _table = New NOTIFICATION_TABLE(u)
            Case Flags.AdviseFlags.fnevNewMail : _newMail = New NOTIFICATION_NEWMAIL(u)
            Case Flags.AdviseFlags.fnevCriticalError : _error = New NOTIFICATION_ERROR(u)
            Case Flags.AdviseFlags.fnevStatusObjectModified : _status = New NOTIFICATION_STATUS_OBJECT(u)
            ' These three event types read nothing from the union, so only EventType carries
            ' information for them.
            Case Flags.AdviseFlags.fnevConnectionDropped, Flags.AdviseFlags.fnevExtended, Flags.AdviseFlags.fnevReserved
            ' Every event type not named above is parsed as the object form.
            Case Else : _object = New NOTIFICATION_OBJECT(u)
        End Select
    End Sub

    Public ReadOnly Property AsTable As NOTIFICATION_TABLE
        Get
            Return _table
        End Get
    End Property

    ''' <summary>Native size: the event type, pad and the largest union member (the table form).</summary>
    Public Shared ReadOnly Property SizeOf As Integer
        Get
            ' This is the stride NotificationArray uses between entries. It is 8 for the event
            ' type and pad, plus the table form: 8 for the table event and HRESULT, two
            ' SPropValues and one SRow.
            Return 8 + 8 + 2 * SPropValue.SizeOf + SRow.SizeOf
        End Get
    End Property

    ''' <summary>
    ''' This and the next four conversions return Nothing when n is Nothing or when the event was
    ''' parsed into a different form.
    ''' </summary>
    Public Shared Widening Operator CType(n As NOTIFICATION) As NOTIFICATION_TABLE
        Return n?._table
    End Operator
    Public Shared Widening Operator CType(n As NOTIFICATION) As NOTIFICATION_OBJECT
        Return n?._object
    End Operator
    Public Shared Widening Operator CType(n As NOTIFICATION) As NOTIFICATION_NEWMAIL
        Return n?._newMail
    End Operator
    Public Shared Widening Operator CType(n As NOTIFICATION) As NOTIFICATION_ERROR
        Return n?._error
    End Operator
    Public Shared Widening Operator CType(n As NOTIFICATION) As NOTIFICATION_STATUS_OBJECT
        Return n?._status
    End Operator
    ''' <summary>
    ''' Unlike the other conversions, this one reads no union data. It builds a new object from
    ''' EventType whatever the event was.
    ''' </summary>
    Public Shared Widening Operator CType(n As NOTIFICATION) As NOTIFICATION_CONNECTION_DROPPED
        Return New NOTIFICATION_CONNECTION_DROPPED With {.EventType = n.EventType}
    End Operator
End Class

''' <summary>The count of notifications handed to OnNotify and their array.</summary>
Public Class NotificationArray
    Private ReadOnly _items As NOTIFICATION()
    ''' <summary>
    ''' Entries are read back to back at NOTIFICATION.SizeOf strides, so entry 2 starts at p + 2 *
    ''' SizeOf. A count of 0 gives an empty array.
    ''' </summary>
    Public Sub New(count As Integer, p As IntPtr)
        Dim l As New List(Of NOTIFICATION)
        For i = 0 To count - 1
            l.Add(New NOTIFICATION(p + i * NOTIFICATION.SizeOf))
        Next
        _items = l.ToArray
    End Sub
    ''' <summary>
    ''' An index outside 0 to Count - 1 throws, as for any array access.
    ''' </summary>
    Default Public ReadOnly Property Item(i As Integer) As NOTIFICATION
        Get
            Return _items(i)
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return _items.Length
        End Get
    End Property
End Class

''' <summary>TABLE_NOTIFICATION: ULONG ulTableEvent; HRESULT; SPropValue propIndex, propPrior; SRow row.</summary>
Public Class NOTIFICATION_TABLE
    Public Property TableEvent As Enums.TableChangedEvents
    Public Property HResult As HResult
    Public Property PropIndex As Wrappers.PropValue
    Public Property PropPrior As Wrappers.PropValue
    Public Property Row As Wrappers.MessageRow
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The fields sit at fixed offsets: the event at 0, the HRESULT at 4, propIndex at 8, then
    ''' propPrior one SPropValue later, then the row.
    ''' </summary>
    Public Sub New(p As IntPtr)
        TableEvent = CType(Marshal.ReadInt32(p), Enums.TableChangedEvents)
        HResult = Marshal.ReadInt32(p, 4)
        PropIndex = CType(p + 8, SPropValue)
        PropPrior = CType(p + 8 + SPropValue.SizeOf, SPropValue)
        Dim r = CType(p + 8 + 2 * SPropValue.SizeOf, SRow)
        ' Row is left Nothing when the native row holds no values, so callers must check it.
        If r.Values.ValueCount > 0 Then Row = New Wrappers.MessageRow(r)
    End Sub
End Class

''' <summary>OBJECT_NOTIFICATION: entry ID, object type, parent, old ID, old parent, changed tags.</summary>
Public Class NOTIFICATION_OBJECT
    Public Property EntryID As EntryID
    Public Property ObjectType As Integer
    Public Property ParentID As EntryID
    Public Property OldID As EntryID
    Public Property OldParentID As EntryID
    Public Property PropTags As Tags()
    Public Sub New()
    End Sub
    Public Sub New(p As IntPtr)
        ' NativeReader advances through the struct as each value is read. The calls must stay in
        ' native field order, or every later field shifts.
        Dim r As New NativeReader(p)
        EntryID = r.EntryID()
        ObjectType = r.Int32()
        ParentID = r.EntryID()
        OldID = r.EntryID()
        OldParentID = r.EntryID()
        PropTags = CType(r.Ptr(), LPSPropTagArray).TagIDs
    End Sub
End Class

''' <summary>NEWMAIL_NOTIFICATION: entry ID, parent, flags, message class, message flags.</summary>
Public Class NOTIFICATION_NEWMAIL
    Public Property EntryID As EntryID
    Public Property ParentID As EntryID
    Public Property Flags As Integer
    Public Property MessageClass As String
    Public Property MessageFlags As Integer
    Public Sub New()
    End Sub
    Public Sub New(p As IntPtr)
        Dim r As New NativeReader(p)
        EntryID = r.EntryID()
        ParentID = r.EntryID()
        Flags = r.Int32()
        ' The pointer is read here to keep the reader's position for MessageFlags; the string is
        ' decoded only afterwards.
        Dim cls = r.Ptr()
        MessageFlags = r.Int32()
        ' The top bit of Flags (MAPI_UNICODE in MAPI) chooses UTF-16 over ANSI decoding. A null
        ' pointer leaves MessageClass Nothing.
        If cls <> IntPtr.Zero Then MessageClass = If((Flags And &H80000000) <> 0, Marshal.PtrToStringUni(cls), Marshal.PtrToStringAnsi(cls))
    End Sub
End Class

''' <summary>ERROR_NOTIFICATION: entry ID, SCODE, flags (the MAPIERROR pointer is not kept).</summary>
Public Class NOTIFICATION_ERROR
    Public Property EntryID As EntryID
    Public Property SCode As Enums.Mapi_Error
    Public Property Flags As Integer
    Public Sub New()
    End Sub
    Public Sub New(p As IntPtr)
        Dim r As New NativeReader(p)
        EntryID = r.EntryID()
        ' Masking with a Long widens the signed value to its unsigned 32-bit range before CUInt,
        ' so -1 becomes 4294967295 rather than overflowing.
        SCode = CType(CUInt(r.Int32() And &HFFFFFFFFL), Enums.Mapi_Error)
        Flags = r.Int32()
    End Sub
End Class

''' <summary>STATUS_OBJECT_NOTIFICATION: entry ID and the changed values.</summary>
Public Class NOTIFICATION_STATUS_OBJECT
    Public Property EntryID As EntryID
    Public Property Props As Wrappers.PropValue()
    Public Sub New()
    End Sub
    Public Sub New(p As IntPtr)
        Dim r As New NativeReader(p)
        EntryID = r.EntryID()
        ' The count comes before the array pointer in native order. Both are wrapped in an
        ' SPropValues so the existing conversion turns them into wrappers.
        Dim n = r.Int32()
        Props = New SPropValues With {.ValueCount = n, ._props = r.Ptr()}.ToPropValues
    End Sub
End Class

''' <summary>A dropped connection; only the event type is kept.</summary>
Public Class NOTIFICATION_CONNECTION_DROPPED
    Public Property EventType As Flags.AdviseFlags
End Class
End Namespace

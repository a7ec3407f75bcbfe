Imports System.Reflection
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Wrappers
Imports Mapi.NET.Wrappers.Restrictions

''' <summary>
''' A message (IMessage) with its property cache, recipients and attachments. It is the base of
''' the typed message classes; FromIMessage picks the class from PR_MESSAGE_CLASS.
''' </summary>
Public Class Message
    Inherits MapiProps
    Implements IDisposable

    ''' <summary>
    ''' The IMessage is set once in Init and released in Dispose(Boolean).
    ''' </summary>
    Private _msg As COM.IMessage
    Private _store As Store
    ''' <summary>
    ''' True only when the caller asked for it and a store was supplied; Dispose then removes this
    ''' message from the store's _connectedItems.
    ''' </summary>
    Private _disposeWithStore As Boolean

    Friend Sub New(iMsg As COM.IMessage, store As Store, disposeWithStore As Boolean)
        MyBase.New(iMsg)
        Init(iMsg, store, disposeWithStore)
    End Sub

    Friend Sub New(messageID As EntryID, parentFolder As Folder, flags As ContainerOpenEntryFlags)
        MyBase.New(True)
        Dim msg As COM.IMessage = Nothing
        Dim hr = parentFolder.IMapiFolder.OpenEntry(messageID, Nothing, flags, Nothing, msg)
        ' A failed OpenEntry throws an error built from the folder's last error, with the failing
        ' entry ID in the message.
        If Not hr.Success Then Throw hr(AddressOf parentFolder.IMapiFolder.GETLASTERROR, $"Failing message ID is: {messageID}")
        Init(msg, parentFolder.Store, True)
    End Sub

    Friend Sub New(messageID As EntryID, store As Store, flags As StoreOpenEntryFlags)
        MyBase.New(True)
        Dim msg As COM.IMessage = Nothing
        Dim hr = store.IMsgStore.OpenEntry(messageID, Nothing, flags, Nothing, msg)
        If Not hr.Success Then Throw hr(AddressOf store.IMsgStore.GETLASTERROR, $"Failing message ID is: {messageID}")
        Init(msg, store, True)
    End Sub

    ''' <summary>Opens the message through the session; its store is the session's store that holds it.</summary>
    Friend Sub New(messageID As EntryID, sess As Session, flags As SessionOpenEntryFlags)
        MyBase.New(True)
        Dim msg As COM.IMessage = Nothing
        Dim hr = sess.IMapiSession.OpenEntry(messageID, Nothing, flags, Nothing, msg)
        If Not hr.Success Then Throw hr(AddressOf sess.IMapiSession.GETLASTERROR, $"Failing message ID is: {messageID}")
        ' No store is passed, so the message is not registered with any store's _connectedItems
        ' and Dispose has nothing to remove.
        Init(msg, Nothing, False)
        ' The cache is loaded by Init at this point, so PR_STORE_RECORD_KEY can be read from it.
        Dim storeKey = BinaryProp(Binaries.PR_STORE_RECORD_KEY)
        ' The store is found among the session's connected stores by matching record key; if none
        ' matches, Store stays Nothing.
        _store = sess._connectedStores.FirstOrDefault(Function(s) s.RecordKey IsNot Nothing AndAlso s.RecordKey = CType(storeKey, StoreRecordKey))
    End Sub

    Private Sub Init(msg As COM.IMessage, store As Store, disposeWithStore As Boolean)
        _msg = msg
        _store = store
        ' The property interface must be set before RefreshProps, which reads through it.
        SetIMapiPropInterface(msg)
        Try
            ' If the first cache load fails, the freshly opened IMessage is released before
            ' rethrowing, so a failed construction leaves no open COM object behind.
            RefreshProps()
        Catch
            msg.Dispose()
            Throw
        End Try
        ' Registration happens only after the cache loads, so the store's list never holds a
        ' message whose construction failed.
        _disposeWithStore = disposeWithStore AndAlso store IsNot Nothing
        If _disposeWithStore Then
            ' _connectedItems is shared with other messages of the store; every add and remove
            ' takes this lock.
            SyncLock store._connectedItems
                store._connectedItems.Add(Me)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Maps message-class prefixes to wrapper types. Because FromIMessage picks the longest match,
    ''' more specific entries such as "IPM.Schedule.Meeting.Request" win over "IPM.Schedule.Meeting"
    ''' whatever their order here.
    ''' </summary>
    Private Shared ReadOnly _classes As (Prefix As String, Type As Type)() = {
        ("IPM.Activity", GetType(MessageClasses.Activity)), ("IPM.Appointment", GetType(MessageClasses.Appointment)),
        ("IPM.Conflict.Resolution.Message", GetType(MessageClasses.ConflictResolutionMessage)), ("IPM.Contact", GetType(MessageClasses.Contact)),
        ("IPM.DistList", GetType(MessageClasses.DistList)), ("IPM.Document", GetType(MessageClasses.Document)),
        ("IPM.Schedule.Meeting", GetType(MessageClasses.Meeting)), ("IPM.Schedule.Meeting.Canceled", GetType(MessageClasses.MeetingCanceled)),
        ("IPM.Schedule.Meeting.Request", GetType(MessageClasses.MeetingRequest)), ("IPM.Schedule.Meeting.Resp.Neg", GetType(MessageClasses.MeetingRequestNegative)),
        ("IPM.Schedule.Meeting.Resp.Pos", GetType(MessageClasses.MeetingRequestPositive)), ("IPM.Schedule.Meeting.Resp.Tent", GetType(MessageClasses.MeetingRequestTenative)),
        ("IPM.Microsoft.ScheduleData.FreeBusy", GetType(MessageClasses.MicrosoftFreeBusy)), ("IPM.Note", GetType(MessageClasses.Note)),
        ("IPM.Outlook.Recall", GetType(MessageClasses.OutlookRecall)), ("IPM.Post", GetType(MessageClasses.Post)),
        ("REPORT.IPM.Outlook.Recall", GetType(MessageClasses.RecallReport)), ("IPM.Remote", GetType(MessageClasses.Remote)),
        ("REPORT", GetType(MessageClasses.Report)), ("IPM.Resend", GetType(MessageClasses.Resend)),
        ("IPM.Note.Rules.OofTemplate.Microsoft", GetType(MessageClasses.RuleOOFTemplate)), ("IPM.Note.Rules.ReplyTemplate.Microsoft", GetType(MessageClasses.RuleReplyTemplate)),
        ("IPM.Note.SMIME", GetType(MessageClasses.SecureNote)), ("IPM.Note.SMIME.MultipartSigned", GetType(MessageClasses.SignedSecureNote)),
        ("IPM.StickyNote", GetType(MessageClasses.StickyNote)), ("IPM.Task", GetType(MessageClasses.Task)),
        ("IPM.TaskRequest", GetType(MessageClasses.TaskRequest)), ("IPM.TaskRequest.Accept", GetType(MessageClasses.TaskRequestAccepted)),
        ("IPM.TaskRequest.Decline", GetType(MessageClasses.TaskRequestDeclined)), ("IPM.TaskRequest.Update", GetType(MessageClasses.TaskRequestUpdate))}

    ''' <summary>
    ''' Wraps an open IMessage in the class of its PR_MESSAGE_CLASS (the longest known class that
    ''' the message class equals or begins with followed by a dot), or in Message.
    ''' </summary>
    Public Shared Function FromIMessage(iMsg As COM.IMessage, store As Store, disposeWithStore As Boolean) As Message
        Dim msgClass As String = ""
        Dim pv As PropValue = Nothing
        ' If the property can't be read, msgClass stays "", which matches no prefix, so a plain
        ' Message is returned.
        If Unmanaged.__.HrGetOneProp(iMsg, Tags.PR_MESSAGE_CLASS, pv).Success AndAlso pv IsNot Nothing Then msgClass = pv.String
        ' A prefix matches only as a whole dot-separated segment. For example,
        ' "IPM.Schedule.Meeting.Request.X" matches "IPM.Schedule.Meeting" and
        ' "IPM.Schedule.Meeting.Request", and the longer one wins. "IPM.NoteX" does not match
        ' "IPM.Note", and the comparison ignores case.
        Dim match = _classes.Where(Function(c) msgClass.Equals(c.Prefix, StringComparison.OrdinalIgnoreCase) OrElse msgClass.StartsWith(c.Prefix & ".", StringComparison.OrdinalIgnoreCase)).
                             OrderByDescending(Function(c) c.Prefix.Length).FirstOrDefault
        ' With no match, FirstOrDefault gives a default tuple whose Type is Nothing.
        If match.Type Is Nothing Then Return New Message(iMsg, store, disposeWithStore)
        ' NonPublic is included so Activator can reach the typed classes' Friend (IMessage, Store,
        ' Boolean) constructors; the arguments are passed through unchanged.
        Return CType(Activator.CreateInstance(match.Type, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, New Object() {iMsg, store, disposeWithStore}, Nothing), Message)
    End Function

    Public ReadOnly Property IMessage As COM.IMessage
        Get
            Return _msg
        End Get
    End Property

    Public ReadOnly Property Store As Store
        Get
            Return _store
        End Get
    End Property

    Public ReadOnly Property ParentFolderID As EntryID
        Get
            ' Read from the property cache, so it reflects the last refresh.
            Return EntryIDProp(EntryIDs.PR_PARENT_ENTRYID)
        End Get
    End Property

    Public Property Subject As String
        Get
            ' Returns "" when the message has no subject property in the cache.
            If HasPropID(Tags.PR_SUBJECT) Then Return TextProp(Strings.PR_SUBJECT)
            Return ""
        End Get
        Set(value As String)
            ' Writes the Unicode tag whatever form the subject was read in.
            Prop(Tags.PR_SUBJECT_W) = PropValue.Factory(Tags.PR_SUBJECT_W, value)
        End Set
    End Property

    ''' <summary>The message body as RTF, decompressed from PR_RTF_COMPRESSED; "" when there is none.</summary>
    Public ReadOnly Property RTF As String
        Get
            Dim value As Object = Nothing
            ' Returns "" when the property is missing or its value is not a byte array; the bytes
            ' are turned into text with the system default encoding.
            If TryGetValue(Tags.PR_RTF_COMPRESSED, value) AndAlso TypeOf value Is Byte() Then Return Text.Encoding.Default.GetString(CType(value, Byte()))
            Return ""
        End Get
    End Property

    Public ReadOnly Property Attachments As Attachments
        Get
            ' Each access builds a new Attachments wrapper over this message.
            Return New Attachments(Me)
        End Get
    End Property

    Public Function GetRecipients() As Recipients
        ' Each call builds a new Recipients wrapper.
        Return New Recipients(Me)
    End Function

    ''' <summary>
    ''' True when the message carries a copy marker (PidTagMessageTrackingIdentifier) for the
    ''' folder whose global counter is given, from an earlier copy that was not confirmed.
    ''' </summary>
    Public Function IsUnverifiedCopy(destinationGlobalCounter As Long) As Boolean
        ' Without the marker this returns False at once, so BinaryProp is never asked for a
        ' missing property.
        If Not HasProp(Tags.PidTagMessageTrackingIdentifier) Then Return False
        Dim id As ItemTrackingID = BinaryProp(Binaries.PidTagMessageTrackingIdentifier)
        ' Both conditions are needed: an empty marker is not a copy, and a marker left for a
        ' different destination counter does not count.
        Return Not id.IsEmtpy AndAlso id.DestinationCounter = destinationGlobalCounter
    End Function

    ''' <summary>
    ''' Looks in the destination for the copy that carries this message's marker. Found, the
    ''' marker is removed from this message and the copy, and the copy's entry ID returned; else
    ''' Nothing.
    ''' </summary>
    Public Function FinalizeUnverifiedCopyAction(destination As Folder) As EntryID
        ' The marker is read before the search; its bytes are the value the restriction compares
        ' against.
        Dim marker As ItemTrackingID = BinaryProp(Binaries.PidTagMessageTrackingIdentifier)
        ' The contents table is asked only for the long-term entry ID and the marker, which is all
        ' Find and the result need; Using closes the table on every return path.
        Using tbl As FolderTable(Of MessageRow) = destination.GetTable(Of MessageRow)(FolderTableTypes.Contents, {Tags.PR_LONGTERM_ENTRYID_FROM_TABLE, Tags.PidTagMessageTrackingIdentifier})
            Dim objRestriction As New RestrictionBuilder
            objRestriction.AddValueCompare(Tags.PidTagMessageTrackingIdentifier, marker.GetBytes(), Operators.EQ)
            ' Rewinds the table so Find searches from the first row rather than from a position
            ' left by earlier use.
            tbl.SetPositionStart()
            Dim result As MessageRow = tbl.Find(objRestriction, {Tags.PidTagMessageTrackingIdentifier}).FirstOrDefault()
            ' Not found: nothing is changed on either message.
            If result Is Nothing Then Return Nothing
            ' The marker is removed and saved on this message first, then on the copy, so a copy
            ' is only cleared once the source no longer carries the marker.
            DeleteProps({Tags.PidTagMessageTrackingIdentifier})
            SaveChanges()
            destination.DeleteCopyMarker(result.EntryID)
            Return result.EntryID
        End Using
    End Function

#Region "Named property sets"
    ''' <summary>The tag of a named property (property set and numeric ID), created where missing.</summary>
    Friend Function NamedTag(propSet As Guid, id As Integer, type As PROP_TYPE) As Tags
        ' Passing True creates the name-to-ID mapping when it is missing, so a valid ID always
        ' comes back for a single name; the lookup runs on every call.
        Dim t = GetIDsFromNames(True, New NamedProp(propSet, id))(0)
        ' A property tag is the ID in the high 16 bits and the type in the low 16. For example, ID
        ' &H8001 with PT_LONG (3) gives &H80010003.
        Return CType((CUInt(t.ID) << 16) Or CUInt(type), Tags)
    End Function

    Friend Function NamedValue(propSet As Guid, id As Integer, type As PROP_TYPE) As PropValue
        ' Resolves the tag, then reads through Prop; the typed getters below treat a Nothing
        ' result as absent.
        Return Prop(NamedTag(propSet, id, type))
    End Function

    Friend Sub SetNamedValue(propSet As Guid, id As Integer, type As PROP_TYPE, value As Object)
        Dim tag = NamedTag(propSet, id, type)
        ' PropValue.Factory builds the value for the resolved tag; like other property writes, it
        ' persists only after SaveChanges.
        Prop(tag) = PropValue.Factory(tag, value)
    End Sub

    Public ReadOnly Property MapiAppointmentProperties As AppointmentProperties
        Get
            ' Each access builds a new wrapper; it holds no state except the message.
            Return New AppointmentProperties(Me)
        End Get
    End Property

    Public ReadOnly Property MapiCommonProperties As CommonProperties
        Get
            Return New CommonProperties(Me)
        End Get
    End Property

    Public ReadOnly Property MapiMeetingProperties As MeetingProperties
        Get
            Return New MeetingProperties(Me)
        End Get
    End Property

    ''' <summary>Named properties of the appointment property set (PSETID_Appointment).</summary>
    Public Class AppointmentProperties
        ''' <summary>
        ''' All properties below read and write through this message, resolving their named IDs on
        ''' each access.
        ''' </summary>
        Private ReadOnly _m As Message
        Private Shared ReadOnly PropSet As New Guid("00062002-0000-0000-C000-000000000046")
        Friend Sub New(m As Message)
            _m = m
        End Sub
        Public Property BusyStatus As Integer
            Get
                ' When the property is absent, NamedValue gives Nothing and the null-conditional
                ' falls back to 0; the other getters in these classes fall back the same way, to
                ' 0, Date.MinValue or False.
                Return If(_m.NamedValue(PropSet, &H8205, PROP_TYPE.PT_LONG)?.Integer, 0)
            End Get
            Set(value As Integer)
                _m.SetNamedValue(PropSet, &H8205, PROP_TYPE.PT_LONG, value)
            End Set
        End Property
        Public Property IntendedBusyStatus As Integer
            Get
                Return If(_m.NamedValue(PropSet, &H8224, PROP_TYPE.PT_LONG)?.Integer, 0)
            End Get
            Set(value As Integer)
                _m.SetNamedValue(PropSet, &H8224, PROP_TYPE.PT_LONG, value)
            End Set
        End Property
        Public Property AppointmentStartWhole As Date
            Get
                Return If(_m.NamedValue(PropSet, &H820D, PROP_TYPE.PT_SYSTIME)?.Date, Date.MinValue)
            End Get
            Set(value As Date)
                _m.SetNamedValue(PropSet, &H820D, PROP_TYPE.PT_SYSTIME, value)
            End Set
        End Property
        Public Property AppointmentSequence As Integer
            Get
                Return If(_m.NamedValue(PropSet, &H8201, PROP_TYPE.PT_LONG)?.Integer, 0)
            End Get
            Set(value As Integer)
                _m.SetNamedValue(PropSet, &H8201, PROP_TYPE.PT_LONG, value)
            End Set
        End Property
        Public Property AppointmentLastSequence As Integer
            Get
                Return If(_m.NamedValue(PropSet, &H8203, PROP_TYPE.PT_LONG)?.Integer, 0)
            End Get
            Set(value As Integer)
                _m.SetNamedValue(PropSet, &H8203, PROP_TYPE.PT_LONG, value)
            End Set
        End Property
        Public Property AppointmentSequenceTime As Date
            Get
                Return If(_m.NamedValue(PropSet, &H8202, PROP_TYPE.PT_SYSTIME)?.Date, Date.MinValue)
            End Get
            Set(value As Date)
                _m.SetNamedValue(PropSet, &H8202, PROP_TYPE.PT_SYSTIME, value)
            End Set
        End Property
        Public Property AppointmentStateFlags As AppointmentState
            Get
                ' The stored integer is cast to the enum unchecked, so values outside the enum's
                ' members pass through unchanged.
                Return CType(If(_m.NamedValue(PropSet, &H8217, PROP_TYPE.PT_LONG)?.Integer, 0), AppointmentState)
            End Get
            Set(value As AppointmentState)
                ' Stored as PT_LONG, so the enum is written as its integer value.
                _m.SetNamedValue(PropSet, &H8217, PROP_TYPE.PT_LONG, CInt(value))
            End Set
        End Property
        Public Property ResponseStatus As ResponseStatus
            Get
                Return CType(If(_m.NamedValue(PropSet, &H8218, PROP_TYPE.PT_LONG)?.Integer, 0), ResponseStatus)
            End Get
            Set(value As ResponseStatus)
                _m.SetNamedValue(PropSet, &H8218, PROP_TYPE.PT_LONG, CInt(value))
            End Set
        End Property
        Public Property AutoFillLocation As Boolean
            Get
                Return If(_m.NamedValue(PropSet, &H823A, PROP_TYPE.PT_BOOLEAN)?.Boolean, False)
            End Get
            Set(value As Boolean)
                _m.SetNamedValue(PropSet, &H823A, PROP_TYPE.PT_BOOLEAN, value)
            End Set
        End Property
    End Class

    ''' <summary>Named properties of the common property set (PSETID_Common).</summary>
    Public Class CommonProperties
        Private ReadOnly _m As Message
        Private Shared ReadOnly PropSet As New Guid("00062008-0000-0000-C000-000000000046")
        Friend Sub New(m As Message)
            _m = m
        End Sub
        Public Property SideEffects As SideEffects
            Get
                ' Absent means 0 cast to SideEffects.
                Return CType(If(_m.NamedValue(PropSet, &H8510, PROP_TYPE.PT_LONG)?.Integer, 0), SideEffects)
            End Get
            Set(value As SideEffects)
                _m.SetNamedValue(PropSet, &H8510, PROP_TYPE.PT_LONG, CInt(value))
            End Set
        End Property
        Public Property ReminderDelta As Integer
            Get
                Return If(_m.NamedValue(PropSet, &H8501, PROP_TYPE.PT_LONG)?.Integer, 0)
            End Get
            Set(value As Integer)
                _m.SetNamedValue(PropSet, &H8501, PROP_TYPE.PT_LONG, value)
            End Set
        End Property
        Public Property ReminderSignalTime As Date
            Get
                Return If(_m.NamedValue(PropSet, &H8560, PROP_TYPE.PT_SYSTIME)?.Date, Date.MinValue)
            End Get
            Set(value As Date)
                _m.SetNamedValue(PropSet, &H8560, PROP_TYPE.PT_SYSTIME, value)
            End Set
        End Property
    End Class

    ''' <summary>Named properties of the meeting property set (PSETID_Meeting).</summary>
    Public Class MeetingProperties
        Private ReadOnly _m As Message
        Private Shared ReadOnly PropSet As New Guid("6ED8DA90-450B-101B-98DA-00AA003F1305")
        Friend Sub New(m As Message)
            _m = m
        End Sub
        Public Property MeetingType As MeetingType
            Get
                ' Absent means 0 cast to MeetingType.
                Return CType(If(_m.NamedValue(PropSet, &H26, PROP_TYPE.PT_LONG)?.Integer, 0), MeetingType)
            End Get
            Set(value As MeetingType)
                _m.SetNamedValue(PropSet, &H26, PROP_TYPE.PT_LONG, CInt(value))
            End Set
        End Property
        Public Property IsSingleInvite As Boolean
            Get
                Return If(_m.NamedValue(PropSet, &HB, PROP_TYPE.PT_BOOLEAN)?.Boolean, False)
            End Get
            Set(value As Boolean)
                _m.SetNamedValue(PropSet, &HB, PROP_TYPE.PT_BOOLEAN, value)
            End Set
        End Property
        Public Property CalendarType As Integer
            Get
                Return If(_m.NamedValue(PropSet, &H1C, PROP_TYPE.PT_LONG)?.Integer, 0)
            End Get
            Set(value As Integer)
                _m.SetNamedValue(PropSet, &H1C, PROP_TYPE.PT_LONG, value)
            End Set
        End Property
        Public Property DayInterval As Short
            Get
                ' 0S keeps the fallback a Short, matching the PT_SHORT value.
                Return If(_m.NamedValue(PropSet, &H11, PROP_TYPE.PT_SHORT)?.Short, 0S)
            End Get
            Set(value As Short)
                _m.SetNamedValue(PropSet, &H11, PROP_TYPE.PT_SHORT, value)
            End Set
        End Property
    End Class
#End Region

    Public Overrides Sub RefreshProps()
        ' Nothing asks for every property rather than a chosen set.
        RefreshPropsInternal(CType(Nothing, IEnumerable(Of Tags)))
    End Sub

    Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
        RefreshPropsInternal(PropsToGet)
    End Sub

    Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
        ' KeepOpenReadWrite keeps the message open for more edits after the save; the cache is
        ' reloaded only when RefreshCache is True.
        SaveChangesInternal(SaveChangesFlags.KeepOpenReadWrite Or SaveChangesFlags.ForceSave)
        If RefreshCache Then RefreshProps()
    End Sub

    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
        DeletePropsInternal(PropsToRemove)
    End Sub

    Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
        ' Passes IID_IMessage as the interface of toObject, so the target must be a message;
        ' OverwriteExisting False keeps the target's existing properties.
        CopyPropsInternal(toObject, MapiGuids.Guids.IID_IMessage, If(OverwriteExisting, CopyToFlags.None, CopyToFlags.DontOverwriteProps), propsToCopy, Nothing)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Guards against running the cleanup twice.
    ''' </summary>
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            ' Removes this message from the store's list under the same lock Init used to add it.
            If _disposeWithStore Then
                SyncLock _store._connectedItems
                    _store._connectedItems.Remove(Me)
                End SyncLock
            End If
            ' Errors while releasing the COM message are swallowed, so Dispose doesn't throw
            ' during cleanup.
            Try
                _msg?.Dispose()
            Catch
            End Try
        End If
        ' Set even when nothing was done, so later calls are no-ops.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Nothing remains for the finalizer once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

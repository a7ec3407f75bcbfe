' Turns the loaded message into an appointment, in place, through ConvertFromMeetingRequest. The
' method writes new values straight through the Message property accessors and the Mapi*Properties
' groups, but it only queues each tag to be removed in a list. That queue is filtered and passed
' to DeleteProps in one call at the end, so every deletion runs after all the writes.
Imports System.Text
Imports Mapi.NET.Enums
Imports Mapi.NET.EIDs
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Tags
Imports Tags = Mapi.NET.Tags

Namespace MessageClasses
Public Class Appointment : Inherits Message
    Friend Sub New(iMsg As COM.IMessage, store As Store, disposeWithStore As Boolean)
        MyBase.New(iMsg, store, disposeWithStore)
    End Sub

    Friend Sub New(messageID As EntryID, parentFolder As Folder, Flags As Flags.ContainerOpenEntryFlags)
        MyBase.New(messageID, parentFolder, Flags)
    End Sub

    Friend Sub New(messageID As EntryID, store As Store, Flags As Flags.StoreOpenEntryFlags)
        MyBase.New(messageID, store, Flags)
    End Sub

    Friend Sub New(messageID As EntryID, sess As Session, Flags As Flags.SessionOpenEntryFlags)
        MyBase.New(messageID, sess, Flags)
    End Sub

    ''' <summary>
    ''' ReminderMinutes sets both the reminder delta and the reminder signal time, and defaults to
    ''' 15 when omitted.
    ''' </summary>
    Public Sub ConvertFromMeetingRequest(Optional ReminderMinutes As Integer = 15)
        Dim tagstoDelete As New List(Of Tags)

        '' Modify the Message Class to IPM.Appointment
        AnsiProp(Tags.PR_MESSAGE_CLASS_A) = "IPM.Appointment"

        tagstoDelete.Add(Tags.PR_RECIPIENT_REASSIGNMENT_PROHIBITED)
        tagstoDelete.Add(Tags.PR_ORIGINAL_SENSITIVITY)
        tagstoDelete.Add(Tags.PR_ORIGINAL_AUTHOR_NAME_A)
        tagstoDelete.Add(Tags.PR_START_DATE)
        tagstoDelete.Add(Tags.PR_END_DATE)

        ' Reads the current conversation index, replaces only its GUID with a fresh one and writes
        ' the whole index back, so the rest of the index data is kept.
        Dim convIndex As ConversationIndex = Prop(Tags.PR_CONVERSATION_INDEX)
        convIndex.ConversationGUID = Guid.NewGuid
        BinaryProp(Tags.PR_CONVERSATION_INDEX) = convIndex

        '' Set PR_MESSAGE_TO_ME to true
        BooleanProp(Tags.PR_MESSAGE_TO_ME) = True
        ' The sender fields are rebuilt from the session's identity: a OneOffAddressEntryID
        ' supplies its address type and address, an AddressBookEntryID supplies its X500 string
        ' with type EX, and any other EntryID type sets only PR_SENDER_ENTRYID.
        Dim id As EntryID = Store.Session.QueryIdentity
        EntryIDProp(PR_SENDER_ENTRYID) = id

        If TypeOf id Is OneOffAddressEntryID Then
            With CType(id, OneOffAddressEntryID)
                AnsiProp(PR_SENDER_NAME_A) = .Address
                ' The search key is the ANSI bytes (Encoding.Default) of TYPE:ADDRESS in upper
                ' case, built the same way in both branches.
                BinaryProp(PR_SEARCH_KEY) =
                    Encoding.Default.GetBytes(String.Concat(.AddressType.ToUpper, ":", .Address.ToUpper))
                AnsiProp(PR_SENDER_ADDRTYPE_A) = .AddressType.ToUpper
                AnsiProp(PR_SENDER_EMAIL_ADDRESS_A) = .Address
            End With
        ElseIf TypeOf id Is AddressBookEntryID Then
            With CType(id, AddressBookEntryID)
                AnsiProp(PR_SENDER_NAME_A) = .X500
                BinaryProp(PR_SEARCH_KEY) =
                    Encoding.Default.GetBytes(String.Concat("EX:", .X500.ToUpper))
                AnsiProp(PR_SENDER_ADDRTYPE_A) = "EX"
                AnsiProp(PR_SENDER_EMAIL_ADDRESS_A) = .X500
            End With
        End If

        tagstoDelete.Add(Tags.PR_SENTMAIL_ENTRYID)
        tagstoDelete.Add(Tags.PR_SUBMIT_FLAGS)
        tagstoDelete.Add(Tags.PR_PRIMARY_SEND_ACCT_A)
        tagstoDelete.Add(Tags.PR_NEXT_SEND_ACCT_A)

        Int32Prop(Tags.PR_ICON_INDEX) = 1026
        Int32Prop(Tags.PR_LAST_VERB_EXECUTED) = 517
        DateProp(Tags.PR_LAST_VERB_EXECUTION_TIME) = Date.UtcNow

        tagstoDelete.Add(Tags.PR_INETMAIL_OVERRIDE_FORMAT)
        tagstoDelete.Add(Tags.PR_MSG_EDITOR_FORMAT)

        MapiAppointmentProperties.BusyStatus = Enums.BusyStatus.Busy

        ' Named properties are turned into tags through GetIDFromName from the property-set GUID,
        ' numeric ID and type, and the resulting tags are queued like the fixed ones.
        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Common, &H8580, PROP_TYPE.PT_STRING8, False))
        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Common, &H8581, PROP_TYPE.PT_STRING8, False))
        MapiCommonProperties.SideEffects = Flags.SideEffects.OpenToDelete Or Flags.SideEffects.CoerceToInbox Or
                      Flags.SideEffects.OpenToCopy Or Flags.SideEffects.OpenToMove Or Flags.SideEffects.OpenForCtxMenu

        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Common, &H8586, PROP_TYPE.PT_STRING8, False))

        MapiCommonProperties.ReminderDelta = ReminderMinutes
        ' Example: with a start of 10:00 and the default 15 minutes the signal time is 09:45, so
        ' AppointmentStartWhole must already hold the start.
        MapiCommonProperties.ReminderSignalTime = MapiAppointmentProperties.AppointmentStartWhole.AddMinutes(-(ReminderMinutes))

        MapiMeetingProperties.MeetingType = Flags.MeetingType.Info
        MapiAppointmentProperties.AppointmentSequence = 1
        MapiAppointmentProperties.AppointmentStateFlags = Flags.AppointmentState.MeetingFlag
        MapiAppointmentProperties.ResponseStatus = Flags.ResponseStatus.Organized
        MapiAppointmentProperties.AppointmentLastSequence = 1
        MapiAppointmentProperties.AutoFillLocation = False

        '' remove the named props
        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Meeting, &H2, PROP_TYPE.PT_STRING8, False))
        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Appointment, &H8244, PROP_TYPE.PT_BOOLEAN, False))
        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Appointment, &H8238, PROP_TYPE.PT_BOOLEAN, False))

        ' This replaces the Busy value set earlier with the intended status, so the intended
        ' status must be read here, before IntendedBusyStatus is reset to -1 on the next line.
        MapiAppointmentProperties.BusyStatus = MapiAppointmentProperties.IntendedBusyStatus
        MapiAppointmentProperties.IntendedBusyStatus = -1
        MapiMeetingProperties.IsSingleInvite = False

        MapiAppointmentProperties.AppointmentSequenceTime = Date.UtcNow
        MapiMeetingProperties.CalendarType = 0
        MapiMeetingProperties.DayInterval = 0

        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Appointment, &H823E, PROP_TYPE.PT_BOOLEAN, False))
        tagstoDelete.Add(GetIDFromName(MapiGuids.Guids.PropSet_Common, &H8582, PROP_TYPE.PT_BOOLEAN, False))


        '' delete the tags gathered above
        tagstoDelete.RemoveAll(Function(x) CUInt(x) < &HFFFF)
        ' The RemoveAll just above drops any tag whose value is below &HFFFF, meaning its property
        ' ID (the upper 16 bits) is zero; for example, ID 0 with type PT_STRING8 gives &H1E, which
        ' is skipped rather than sent to DeleteProps.
        DeleteProps(tagstoDelete.ToArray)
    End Sub

End Class
End Namespace

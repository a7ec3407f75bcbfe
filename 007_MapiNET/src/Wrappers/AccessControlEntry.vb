' Models one entry of a folder's access-control list: who it applies to (a member ID, an
' address-book entry ID and a name) and the rights granted. Entries are built directly, through
' the anonymous and default factories, or by conversion from a property-value array, a table row
' or a loosely typed object array, and every path fills the same public fields. MemberID together
' with a missing EntryID decides whether an entry counts as anonymous (-1) or default (0), and
' that in turn decides EntryType.
Imports Mapi.NET.EIDs
Imports Mapi.NET.Flags

Namespace Wrappers
    Public Class AccessControlEntry

        Public Property Role As FolderRoles
            Get
                ' Returns the rights as a role only when the exact bit pattern matches a defined
                ' FolderRoles member; any other combination reads as ROLE_NONE, although Rights
                ' itself keeps the full value.
                If [Enum].IsDefined(GetType(FolderRoles), CUInt(Rights)) Then
                    Return Rights
                Else
                    Return FolderRoles.ROLE_NONE
                End If

            End Get
            Set(value As FolderRoles)

                ' Stores the role's value directly as the rights bits, so a role is simply a named
                ' set of rights.
                Rights = value
            End Set
        End Property

        ''' <summary>
        ''' Used by the conversion operators below, which fill the fields afterwards; MemberName and
        ''' EntryID stay Nothing unless the source supplies them.
        ''' </summary>
        Private Sub New()

        End Sub

        Public ReadOnly Property IsAnonymous As Boolean
            Get

                ' Anonymous needs both MemberID -1 and no entry ID; an entry with -1 but an
                ' EntryID is neither anonymous nor default.
                Return MemberID = -1 AndAlso EntryID Is Nothing

            End Get
        End Property

        Public ReadOnly Property IsDefault As Boolean
            Get

                Return MemberID = 0 AndAlso EntryID Is Nothing

            End Get
        End Property


        Public ReadOnly Property X500 As String
            Get
                If EntryID Is Nothing Then Return ""
                Return EntryID.X500
            End Get
        End Property
        Public Shared Function CreateAnonymous(rights As FolderRights) As AccessControlEntry
            Return New AccessControlEntry(-1, Nothing, "Anonymous", rights)
        End Function
        Public Shared Function CreateDefault(rights As FolderRights) As AccessControlEntry
            ' Differs from CreateAnonymous only in the member ID of 0, which is what makes
            ' IsDefault true; the name passed is the same.
            Return New AccessControlEntry(0, Nothing, "Anonymous", rights)
        End Function

        ''' <summary>
        ''' Constructors that take an entry ID or DN set MemberID to 0 and leave InstanceKey empty,
        ''' so passing Nothing for the entry ID yields an entry that reads as default.
        ''' </summary>
        Public Sub New(entryID As EntryID, memberName As String, rights As FolderRights)
            Me.EntryID = entryID
            Me.MemberName = memberName
            Me.Rights = rights
            MemberID = 0
            InstanceKey = Nothing
        End Sub


        Public Sub New(entryID As EntryID, rights As FolderRights)

            Me.EntryID = entryID
            Me.Rights = rights
            MemberID = 0
            InstanceKey = Nothing
            MemberName = String.Empty

        End Sub

        Public Sub New(UserDN As String, ObjectType As Enums.AddrEntryDisplayType, memberName As String, rights As FolderRights)
            Me.EntryID = AddressBookEntryID.Create(UserDN, ObjectType)
            Me.MemberName = memberName
            Me.Rights = rights
            MemberID = 0
            InstanceKey = Nothing
        End Sub


        Public Sub New(UserDN As String, ObjectType As Enums.AddrEntryDisplayType, rights As FolderRights)
            Me.EntryID = AddressBookEntryID.Create(UserDN, ObjectType)
            Me.Rights = rights
            MemberID = 0
            InstanceKey = Nothing
            MemberName = String.Empty

        End Sub

        Public Sub New(UserDN As String, ObjectType As Enums.AddrEntryDisplayType, memberName As String, rights As UInteger)
            Me.New(UserDN, ObjectType, memberName, CType(rights, FolderRights))
        End Sub


        Public Sub New(UserDN As String, ObjectType As Enums.AddrEntryDisplayType, rights As UInteger)
            Me.New(UserDN, ObjectType, CType(rights, FolderRights))
        End Sub

        Public Sub New(UserDN As String, ObjectType As Enums.AddrEntryDisplayType, memberName As String, rights As Integer)
            Me.New(UserDN, ObjectType, memberName, CType(rights, FolderRights))
        End Sub


        Public Sub New(UserDN As String, ObjectType As Enums.AddrEntryDisplayType, rights As Integer)
            Me.New(UserDN, ObjectType, CType(rights, FolderRights))
        End Sub


        Public Sub New(ByVal memberID As Long, entryID As EntryID, memberName As String, rights As FolderRights)
            Me.MemberID = memberID
            Me.EntryID = entryID
            Me.MemberName = memberName
            Me.Rights = rights
            InstanceKey = Nothing
        End Sub

        Public ReadOnly Property EntryType As Enums.AddrEntryDisplayType
            Get
                ' Anonymous and default entries report DT_MAILUSER; any other entry without an
                ' entry ID reports DT_ACL_TEMPLATE, and the rest take the display type stored in
                ' the entry ID.
                If IsAnonymous OrElse IsDefault Then
                    Return Enums.AddrEntryDisplayType.DT_MAILUSER
                ElseIf EntryID Is Nothing Then
                    Return Enums.AddrEntryDisplayType.DT_ACL_TEMPLATE
                Else
                    Return EntryID.DisplayType
                End If

            End Get
        End Property

        ''' <summary>True when this entry's entry ID has the same bytes as other.</summary>
        Public Function EqualsRawEntryID(other As EntryID) As Boolean
            ' Returns False when either side has no entry ID, so two entries without IDs never
            ' compare equal.
            If EntryID Is Nothing OrElse other Is Nothing Then Return False
            Return EntryID.ToArray().SequenceEqual(other.ToArray())
        End Function

        ''' <summary>
        ''' With EntryID Nothing, -1 marks the anonymous entry and 0 the default one; other values
        ''' come from PR_MEMBER_ID.
        ''' </summary>
        Public MemberID As Long
        Public InstanceKey As Byte()
        Public EntryID As AddressBookEntryID
        Public MemberName As String
        Public Rights As FolderRights
        Public Modification As Enums.ModifyRecipientsFlags

        ''' <summary>
        ''' Fills fields by property tag and ignores unknown tags; if both member-name tags appear,
        ''' the later one wins. A value set lacking PR_MEMBER_ID and PR_ENTRYID leaves MemberID 0
        ''' and EntryID Nothing, so the result reads as the default entry.
        ''' </summary>
        Public Shared Widening Operator CType(value As PropValue()) As AccessControlEntry
            Dim ret = New AccessControlEntry
            For Each p In value
                Select Case p.PropTag.Prop
                    Case Tags.PR_ENTRYID
                        ret.EntryID = p.AsEntryID
                    Case Tags.PR_MEMBER_ID
                        ret.MemberID = p.Long
                    Case Tags.PR_MEMBER_NAME_W, Tags.PR_MEMBER_NAME
                        ret.MemberName = p.String
                    Case Tags.PR_INSTANCE_KEY
                        ret.InstanceKey = p.Bytes
                    Case Tags.PR_MEMBER_RIGHTS
                        ret.Rights = p.Integer
                End Select
            Next
            Return ret
        End Operator

        ''' <summary>
        ''' Same tag-to-field mapping as the PropValue() conversion, applied to the values of one
        ''' table row.
        ''' </summary>
        Public Shared Widening Operator CType(value As TableRow) As AccessControlEntry
            Dim ret = New AccessControlEntry
            For Each p In value
                Select Case p.PropTag.Prop
                    Case Tags.PR_ENTRYID
                        ret.EntryID = p.AsEntryID
                    Case Tags.PR_MEMBER_ID
                        ret.MemberID = p.Long
                    Case Tags.PR_MEMBER_NAME_W, Tags.PR_MEMBER_NAME
                        ret.MemberName = p.String
                    Case Tags.PR_INSTANCE_KEY
                        ret.InstanceKey = p.Bytes
                    Case Tags.PR_MEMBER_RIGHTS
                        ret.Rights = p.Integer
                End Select
            Next
            Return ret
        End Operator


        ''' <summary>
        ''' Accepts {entryID, rights} or {entryID, rights, name}; returns Nothing for a null array,
        ''' fewer than two elements, or a first element that is not an EntryID, and ignores elements
        ''' past the third. MemberID stays 0, so {eid, rights} gives a non-default entry whose type
        ''' comes from eid.
        ''' </summary>
        Public Shared Widening Operator CType(value As Object()) As AccessControlEntry
            If value Is Nothing Then Return Nothing
            If value.Length < 2 Then Return Nothing
            Dim ace = New AccessControlEntry

            If Not TypeOf (value(0)) Is EntryID Then Return Nothing
            ace.EntryID = value(0)


            If value.Length >= 2 Then
                'Entry ID, Rights
                ace.Rights = value(1)
            End If
            If value.Length >= 3 Then
                'Entry ID, Rights, Member name
                ace.MemberName = value(2)
            End If

            Return ace
        End Operator

    End Class

End Namespace

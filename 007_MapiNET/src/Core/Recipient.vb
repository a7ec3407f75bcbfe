Imports Mapi.NET.Flags
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Wrappers

''' <summary>
''' One recipient of a message: the properties of one recipient-table row or ADRENTRY, held in
''' memory. Changes go back to the message through Recipients.
''' </summary>
Public Class Recipient
    Inherits MapiProps
    Implements IDisposable

    ''' <summary>
    ''' Only the given values are loaded, and Nothing entries are skipped. Initializing stays set
    ''' while they are stored, as DeleteProps also does around its removals.
    ''' </summary>
    Public Sub New(props As IEnumerable(Of PropValue))
        MyBase.New(True)
        Initializing = True
        For Each p In props
            If p IsNot Nothing Then Prop(p.PropTag) = p
        Next
        Initializing = False
    End Sub

    Public Shared Widening Operator CType(props As PropValue()) As Recipient
        Return New Recipient(props)
    End Operator

    Public Shared Widening Operator CType(row As TableRow) As Recipient
        Return New Recipient(row.ToArray)
    End Operator

    Public ReadOnly Property DisplayName As String
        Get
            ' Each text property here gives an empty string, not Nothing, when the recipient lacks
            ' it.
            If HasPropID(Tags.PR_DISPLAY_NAME) Then Return TextProp(Strings.PR_DISPLAY_NAME)
            Return ""
        End Get
    End Property

    Public ReadOnly Property EmailAddress As String
        Get
            If HasPropID(Tags.PR_EMAIL_ADDRESS) Then Return TextProp(Strings.PR_EMAIL_ADDRESS)
            Return ""
        End Get
    End Property

    Public ReadOnly Property AddressType As String
        Get
            If HasPropID(Tags.PR_ADDRTYPE) Then Return TextProp(Strings.PR_ADDRTYPE)
            Return ""
        End Get
    End Property

    Public ReadOnly Property ObjectType As PR_OBJECT_TYPE
        Get
            If HasPropID(Tags.PR_OBJECT_TYPE) Then Return CType(Int32Prop(Ints.PR_OBJECT_TYPE), PR_OBJECT_TYPE)
            ' A recipient without PR_OBJECT_TYPE is taken as a mail user.
            Return PR_OBJECT_TYPE.MAPI_MAILUSER
        End Get
    End Property

    ''' <summary>The recipient's row number in the message (PR_ROWID); -1 for a new recipient.</summary>
    Public Property RowID As Integer
        Get
            If HasPropID(Tags.PR_ROWID) Then Return Int32Prop(Ints.PR_ROWID)
            ' No PR_ROWID means the recipient has no row in the message yet. Setting RowID writes
            ' the property into the in-memory set.
            Return -1
        End Get
        Set(value As Integer)
            Int32Prop(Ints.PR_ROWID) = value
        End Set
    End Property

    ''' <summary>Opens the recipient's entry in the session's address book.</summary>
    Public Function OpenFromAddressBook(sess As Session) As AddressBookRecipient
        ' The address book is opened without UI and disposed when the method returns. The entry is
        ' looked up by this recipient's EntryID and opened without write access.
        Using ab = sess.GetAddrBook(OpenAddressBookFlags.NoDialog, IntPtr.Zero)
            Return sess.GetAddressBookEntry(ab, False, EntryID)
        End Using
    End Function

    ''' <summary>
    ''' This and the two RefreshProps overloads do nothing, because the values exist only in memory
    ''' with no MAPI object to save to or reread from.
    ''' </summary>
    Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
    End Sub

    Public Overrides Sub RefreshProps()
    End Sub

    Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
    End Sub

    ''' <summary>
    ''' Removes each tag from both the value store and the tag list so the two stay in step, under
    ''' the same Initializing bracket as the constructor.
    ''' </summary>
    Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
        Initializing = True
        For Each t In PropsToRemove
            _props.TryRemove(t, Nothing)
            _propTags.Remove(t)
        Next
        Initializing = False
    End Sub

    Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
        Throw New NotSupportedException("A recipient has no MAPI object to copy properties from.")
    End Sub

    ''' <summary>
    ''' Dispose has no work of its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

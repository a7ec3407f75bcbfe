' Wraps MAPI address-book entries as cached property bags. The base class either opens an entry by
' ID through the session's address book or adopts an open mail-user or distribution-list
' interface, and registers itself in the session's _connectedRecipients list until Dispose removes
' it. Getters read the cache that RefreshProps fills, so they return Nothing or a default until a
' refresh has run. OrphanedRecipient derives a Windows identity from the text after the colon in
' its e-mail address, and AddressBookDistList resolves its members through the list's contents
' table.
Imports Mapi.NET.Structs
Imports Mapi.NET.Delegates
Imports System.Runtime.InteropServices
Imports Mapi.NET.EIDs
Imports Mapi.NET.Web.RecipientView
Imports System.Xml.Linq
Imports Mapi.NET.COM
Imports Mapi.NET.Enums

Namespace Wrappers
    Public Class OneOffRecipient
        Inherits AddressBookRecipient

        Private _iMailUser As COM.IMailUser
        Public Sub New(orphan As COM.IMailUser, sess As Session)
            ' The base constructor already registers this wrapper with the session and reads its
            ' properties; _iMailUser keeps the typed interface alongside.
            MyBase.New(sess, orphan)
            _iMailUser = orphan
            RefreshProps()
        End Sub

        Public Overrides Function ToString() As String
            Return $"{Me.EmailAddress} [{Me.EntryID.ToString}]"
        End Function
    End Class

    Public Class OrphanedRecipient
        Inherits AddressBookRecipient

        Private _iMailUser As COM.IMailUser
        Public Sub New(orphan As COM.IMailUser, sess As Session)
            MyBase.New(sess, orphan)
            _iMailUser = orphan
            RefreshProps()
        End Sub

        Public ReadOnly Property Identity As Security.Principal.IdentityReference
            Get
                ' Chooses a SID when the address contains ':S-1-5-' and an account name otherwise;
                ' both use the second colon-separated part, e.g. 'X:S-1-5-21-1-2-3' gives SID
                ' S-1-5-21-1-2-3. An address with no colon has no second part and throws
                ' IndexOutOfRangeException.
                If IsSidOnlyReference Then
                    Return New Security.Principal.SecurityIdentifier(Me.EmailAddress.Split(":")(1))
                Else
                    Return New Security.Principal.NTAccount(Me.EmailAddress.Split(":")(1))
                End If
            End Get
        End Property

        Public ReadOnly Property IdentityText As String
            Get
                Return Me.EmailAddress.Split(":")(1)
            End Get
        End Property

        Public ReadOnly Property IsSidOnlyReference As Boolean
            Get
                ' The match is case-insensitive and may occur anywhere in the address, so only
                ' SIDs with the S-1-5 prefix count as SID references.
                Return Text.RegularExpressions.Regex.IsMatch(Me.EmailAddress, ":S-1-5-", Text.RegularExpressions.RegexOptions.IgnoreCase)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{IdentityText} [{Me.EntryID.ToString}]"
        End Function
    End Class

    Public Class AddressBookDistList
        Inherits AddressBookRecipient
        Private _imapiContainer As COM.IMAPIContainer
        Public Sub New(list As COM.IDistList, sess As Session)
            MyBase.New(sess, list)
            _imapiContainer = list
            RefreshProps()
        End Sub

        Public Function GetMembers(ab As COM.IAddrBook) As Recipient()

            Dim tbl As COM.IMAPITable
            ' When the contents table cannot be opened the result is an empty array, not an
            ' exception; the Using block releases the table after every row has been resolved.
            If _imapiContainer.GetContentsTable(Flags.GetContentsTableFlags.Unicode, tbl).Success Then
                Using tbl
                    Dim tblMembers = MapiTable(Of RecipientRow).FromIMAPITable(tbl, Tags.PR_ENTRYID)

                    Dim s = New List(Of Recipient)
                    For Each mem In tblMembers
                        Dim eid = mem.EntryID

                        ' Each row's PR_ENTRYID is handed to the session to open a full Recipient,
                        ' in table order.
                        s.Add(_sess.GetRecipient(ab, eid))
                    Next
                    Return s.ToArray
                End Using
            Else
                Return {}
            End If
        End Function

        Public Function GetMemberEntries(ab As COM.IAddrBook) As AddressBookRecipient()
            Dim tbl As COM.IMAPITable
            If _imapiContainer.GetContentsTable(Flags.GetContentsTableFlags.Unicode, tbl).Success Then
                Using tbl
                    Dim tblMembers = MapiTable(Of RecipientRow).FromIMAPITable(tbl, Tags.PR_ENTRYID)

                    Dim s = New List(Of AddressBookRecipient)
                    For Each mem In tblMembers
                        Dim eid = mem.EntryID

                        ' Same table walk as GetMembers, but each member is opened through the
                        ' session as an AddressBookRecipient instead of a Recipient.
                        s.Add(_sess.GetAddressBookEntry(ab, eid, True, True, False))
                    Next
                    Return s.ToArray
                End Using
            Else
                Return {}
            End If
        End Function

    End Class

    Public Class AddressBookRecipient
        Inherits MapiProps
        Implements IDisposable
        ''' <summary>
        ''' Needed by Dispose to unregister, and by member and manager lookups that go through the
        ''' session.
        ''' </summary>
        Protected _sess As Session

        Public Sub New(sess As Session, AddrBookEntryID As EntryID)
            MyBase.New(True)
            _sess = sess
            ' Each construction opens its own address book without the MAPI default session, and
            ' the entry is opened with deferred errors, so failures can surface only at the first
            ' property read, which is why that read sits inside the Try.
            Dim abnk As COM.IAddrBook = sess.GetAddrBook(Flags.OpenAddressBookFlags.NoMAPIDefaultSession, IntPtr.Zero)
            Dim obj As COM.IUnknown
            Dim entType As Flags.PR_OBJECT_TYPE
            Dim hr = abnk.OpenEntry(AddrBookEntryID, Nothing, Flags.AddrBookOpenEntryFlags.DeferredErrors, entType, obj)
            If hr.Success Then

                Me.SetIMapiPropInterface(obj)
                sess._connectedRecipients.Add(Me)
                Try
                    RefreshProps()
                Catch ex As Exception
                    ' Releases the COM object and unregisters when the first read fails, because
                    ' a constructor that throws leaves nothing for callers to dispose.
                    sess._connectedRecipients.Remove(Me)
                    obj.Dispose()
                    Throw
                End Try

            Else

                ' A failed open throws an error built from the HRESULT, with the address book's
                ' GETLASTERROR method supplied, before any registration happens.
                Throw hr(AddressOf abnk.GETLASTERROR, "")

            End If
        End Sub

        Public Sub New(sess As Session, recip As Recipient)
            ' Opens the recipient's entry ID through the constructor above, which has already
            ' filled the cache; the refresh here reloads it once more.
            MyClass.New(sess, recip.EntryID)

            RefreshProps()

        End Sub

        Public Sub New(sess As Session, entry As COM.IMailUser)
            MyBase.New(entry)
            _sess = sess
            sess._connectedRecipients.Add(Me)

            RefreshProps()
        End Sub
        ''' <summary>
        ''' Unlike the IMailUser overload this neither reads properties nor sets anything else, so a
        ''' subclass must call RefreshProps before its getters return data.
        ''' </summary>
        Protected Sub New(sess As Session, entry As COM.IDistList)
            MyBase.New(entry)
            sess._connectedRecipients.Add(Me)
            _sess = sess
        End Sub

        Public ReadOnly Property ABResolveResult As ABResolveResults?

        Public Overrides Function ToString() As String
            Return $"Name={Me.DisplayName}; Type={Me.DisplayType}; Addr={Me.EmailAddress}"
        End Function
        Public ReadOnly Property Manager(ab As COM.IAddrBook) As Recipient
            Get
                ' Without an open MAPI interface there is nothing to open a property table from.
                If _mapiProp Is Nothing Then
                    Return Nothing
                End If

                ' PR_MANAGER_ENTRYID is opened as a table and only the first row's entry ID is
                ' resolved; a missing or empty table lets the getter end without Return, which
                ' yields Nothing.
                Dim mgr = OpenPropTable(TagTypes.Objects.PR_MANAGER_ENTRYID, False)
                If mgr IsNot Nothing AndAlso mgr.Count Then
                    Return _sess.GetRecipient(ab, mgr(0).EntryID)
                End If

            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                ' These string getters match the property ID whatever its type, and end without
                ' Return, giving Nothing, when the property is not cached.
                If HasPropID(Tags.PR_DISPLAY_NAME) Then
                    Return Me.AnsiProp(Tags.PR_DISPLAY_NAME)
                End If
            End Get
        End Property
        Public ReadOnly Property EmailAddress As String
            Get
                If HasPropID(Tags.PR_EMAIL_ADDRESS) Then
                    Return Me.AnsiProp(Tags.PR_EMAIL_ADDRESS)
                End If
            End Get
        End Property
        Public ReadOnly Property AddressType As String
            Get
                If HasPropID(Tags.PR_ADDRTYPE) Then
                    Return Me.AnsiProp(Tags.PR_ADDRTYPE)
                End If
            End Get
        End Property
        Public Property RowID As Integer
            Get
                ' -1 signals that PR_ROWID is not in the cache.
                If _props.ContainsKey(Tags.PR_ROWID) Then
                    Return Me.Int32Prop(TagTypes.Ints.PR_ROWID)
                End If
                Return -1
            End Get
            Set(value As Integer)
                Me.Int32Prop(TagTypes.Ints.PR_ROWID) = value
            End Set
        End Property

        Public ReadOnly Property ObjectType As Flags.PR_OBJECT_TYPE
            Get
                If _props.ContainsKey(Tags.PR_OBJECT_TYPE) Then
                    Return Me.Int32Prop(TagTypes.Ints.PR_OBJECT_TYPE)
                End If
                ' When PR_OBJECT_TYPE is absent, this reads as zero.
                Return 0
            End Get
        End Property

        Public ReadOnly Property DisplayType As Enums.AddrEntryDisplayType
            Get
                If _props.ContainsKey(Tags.PR_DISPLAY_TYPE) Then
                    Return Me.Int32Prop(TagTypes.Ints.PR_DISPLAY_TYPE)
                End If
                Return 0
            End Get
        End Property

        Public ReadOnly Property DisplayTypeExtended As AddressBookDisplayTypeExtended
            Get
                ' Ends without Return when PR_DISPLAY_TYPE_EX is missing, so the value is 0.
                If _props.ContainsKey(Tags.PR_DISPLAY_TYPE_EX) Then
                    Return Me.Int32Prop(TagTypes.Ints.PR_DISPLAY_TYPE_EX)
                End If
            End Get
        End Property

        ''' <summary>The cached value with the tag's ID, whatever its type (as HasPropID matches).</summary>
        Protected Function CacheProp(propTag As Tags) As PropValue
            ' The ID is the tag's high 16 bits, e.g. tag &H3001001F gives &H3001; when nothing
            ' matches, FirstOrDefault yields an empty pair whose Value is Nothing.
            Return _props.FirstOrDefault(Function(__) __.Key.ID = propTag >> 16 AndAlso __.Value IsNot Nothing).Value
        End Function

        Public ReadOnly Property TransmittableDisplayName As String
            Get
                If HasPropID(Tags.PR_TRANSMITABLE_DISPLAY_NAME) Then
                    Return Me.CacheProp(Tags.PR_TRANSMITABLE_DISPLAY_NAME).String
                End If
            End Get
        End Property

        Public Property RecipientType As Enums.RecipTypes
            Get
                ' A missing recipient type or flags reads as 0, the enum's default, because the
                ' getter ends without Return.
                If HasProp(Tags.PR_RECIPIENT_TYPE, False) Then
                    Return Me.Int32Prop(TagTypes.Ints.PR_RECIPIENT_TYPE)
                End If
            End Get
            Set(value As Enums.RecipTypes)
                Me.Int32Prop(TagTypes.Ints.PR_RECIPIENT_TYPE) = value
            End Set
        End Property

        Public Property RecipientFlags As Flags.RecipientFlags
            Get
                If HasProp(Tags.PR_RECIPIENT_FLAGS, False) Then
                    Return Me.Int32Prop(TagTypes.Ints.PR_RECIPIENT_FLAGS)
                End If
            End Get
            Set(value As Flags.RecipientFlags)
                Me.Int32Prop(TagTypes.Ints.PR_RECIPIENT_FLAGS) = value
            End Set
        End Property

        Public Function ToHtml() As XElement
            ' Copies the cached property values into a new Recipient and renders that through
            ' RecipientView with this session.
            Dim r As New Recipient(Me.ToArray)
            Return RecipientView.GetRecipient(r, _sess)
        End Function

        Public Overrides Sub CopyProps(toObject As COM.IMAPIProp, OverwriteExisting As Boolean, ParamArray propsToCopy() As Tags)
            Dim problems As Dictionary(Of Tags, HResult) = Nothing
            ' OverwriteExisting False maps to NOREPLACE, so properties already on the target are
            ' kept; per-property problems are collected into a local and not passed back.
            CopyPropsInternal(toObject, Nothing, If(OverwriteExisting, Flags.CopyToFlags._NONE, Flags.CopyToFlags.NOREPLACE), propsToCopy, problems)

        End Sub

        Public Overrides Sub DeleteProps(ParamArray PropsToRemove() As Tags)
            DeletePropsInternal(PropsToRemove)
        End Sub

        Public Overrides Sub RefreshProps()
            MyBase.RefreshPropsInternal(Nothing)

        End Sub

        Public Overrides Sub RefreshProps(PropsToGet As IEnumerable(Of Tags))
            RefreshPropsInternal(PropsToGet)
        End Sub

        Public Overrides Sub SaveChanges(Optional RefreshCache As Boolean = False)
            ' KEEP_OPEN_READWRITE leaves the object writable for further changes after the save;
            ' the cache is reloaded only when RefreshCache is set.
            SaveChangesInternal(Flags.SaveChangesFlags.KEEP_OPEN_READWRITE)

            If RefreshCache Then
                RefreshProps()
            End If
        End Sub


        Private _isMailbox As Boolean?
        Public ReadOnly Property IsMailbox As Boolean
            Get
                ' Once decided the answer is cached in _isMailbox, but it stays undecided for
                ' entries that are not DT_MAILUSER and when the e-mail address table is
                ' unavailable, so those cases are evaluated again on each read and report False.
                If Not _isMailbox.HasValue Then
                    If Me.DisplayType = AddrEntryDisplayType.DT_MAILUSER Then
                        If HasProp(Tags.PR_DISPLAY_TYPE_EX, False) Then
                            Dim displayTypeExtended = Me.Int32Prop(TagTypes.Ints.PR_DISPLAY_TYPE_EX)
                            ' Only the low byte of the extended display type is checked:
                            ' &H40000000 has low byte 0 and counts as a mailbox, while &H40000006
                            ' does not.
                            If (displayTypeExtended And &HFF) = 0 Then
                                _isMailbox = True
                            Else
                                _isMailbox = False
                            End If
                        Else
                            ' Without the extended type, an entry counts as a mailbox when its
                            ' e-mail address opens as a table with at least one row.
                            Dim pT As MapiTable(Of TableRow) = OpenPropTable(TagTypes.Objects.PR_EMAIL_ADDRESS)

                            If pT IsNot Nothing Then
                                _isMailbox = pT.Count > 0
                            Else
                                Return False
                            End If
                        End If

                    End If
                End If
                Return _isMailbox.GetValueOrDefault
            End Get
        End Property


        Private _isSecGroup As Boolean?
        Public ReadOnly Property IsMailSecurityGroup As Boolean
            Get
                If Not _isSecGroup.HasValue Then
                    ' Only distribution lists whose extended type has a low byte equal to
                    ' DTE_MAIL_SECURITY_GROUP qualify; lists without PR_DISPLAY_TYPE_EX stay
                    ' undecided and read False.
                    If Me.DisplayType = AddrEntryDisplayType.DT_DISTLIST Then
                        If HasProp(Tags.PR_DISPLAY_TYPE_EX, False) Then
                            Dim displayTypeExtended = Me.Int32Prop(TagTypes.Ints.PR_DISPLAY_TYPE_EX)
                            If (displayTypeExtended And &HFF) = AddressBookDisplayTypeExtended.DTE_MAIL_SECURITY_GROUP Then
                                _isSecGroup = True
                            Else
                                _isSecGroup = False
                            End If
                        End If
                    End If
                End If
                Return _isSecGroup.GetValueOrDefault
            End Get
        End Property


#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If

                ' Unregisters from the session and releases the MAPI interface on the first call
                ' only; later calls find disposedValue set and do nothing.
                _sess._connectedRecipients.Remove(Me)

                If _mapiProp IsNot Nothing Then
                    _mapiProp.Dispose()
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace

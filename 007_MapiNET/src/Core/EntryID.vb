Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums

''' <summary>
''' A MAPI entry ID: 4 flag bytes, the 16-byte provider UID, then provider data. Parsing picks
''' the typed class from the provider UID (and, for stores, from the DLL name, the MDB type and
''' the v2/v3 blocks); equality compares the bytes.
''' </summary>
Public Class EntryID
    Implements ICloneable

    ''' <summary>
    ''' Holds the raw entry ID. FromBytes, Create and the converter views store the caller's array
    ''' here without copying it. ToArray, Clone and Equals work on copies.
    ''' </summary>
    Protected Friend Bytes As Byte()
    ''' <summary>
    ''' The 4 flag bytes plus the 16-byte provider UID add up to 20. ProviderGUID and EntryIDType
    ''' both require at least this many bytes.
    ''' </summary>
    Protected ReadOnly EndOfBaseOffset As Integer = 20
    ''' <summary>
    ''' The MAPI buffer this instance owns and ReleasePtr frees. Only ToMapiBuffer without a parent,
    ''' or FromPointer with takeOwnership, sets it.
    ''' </summary>
    Private _ptr As IntPtr

    ''' <summary>
    ''' FromBytes and EntryIDType compare these provider UIDs with ProviderGUID. StoreType compares
    ''' PublicMdbType with a store's MDB type to split public stores from mailbox stores.
    ''' </summary>
    Private Shared ReadOnly OneOffProvider As New Guid("A41F2B81-A3BE-1910-9D6E-00DD010F5402")
    Private Shared ReadOnly ContabProvider As New Guid("0AAA42FE-C718-101A-E885-0B651C240000")
    Private Shared ReadOnly AddrBookProvider As New Guid("C840A7DC-42C0-1A10-B4B9-08002B2FE182")
    Private Shared ReadOnly WrappedStoreProvider As New Guid("10BBA138-E505-1A10-A1BB-08002B2A56C2")
    Private Shared ReadOnly PublicMdbType As New Guid("1002831C-66AA-CD11-9BC8-00AA002FC45A")

    Public Sub New()
        Bytes = New Byte() {}
    End Sub

    Public Shared ReadOnly Property Null As EntryID
        Get
            ' Each call returns a new empty instance, so changing one never affects another.
            ' Equals treats it as equal to any other zero-length entry ID.
            Return New EntryID
        End Get
    End Property

    Public Property ProviderGUID As Guid
        Get
            ' An array too short to hold flags and UID reads as Guid.Empty rather than throwing.
            If Bytes Is Nothing OrElse Bytes.Length < 20 Then Return Guid.Empty
            Dim g(15) As Byte
            Buffer.BlockCopy(Bytes, 4, g, 0, 16)
            Return New Guid(g)
        End Get
        Set(value As Guid)
            ' Grows the array to the 20-byte header and keeps the existing bytes. It then
            ' overwrites bytes 4 to 19 with the UID.
            If Bytes.Length < 20 Then ReDim Preserve Bytes(19)
            Buffer.BlockCopy(value.ToByteArray, 0, Bytes, 4, 16)
        End Set
    End Property

    Public Function Length() As Integer
        Return If(Bytes Is Nothing, 0, Bytes.Length)
    End Function

    Public Function ToArray() As Byte()
        Return If(Bytes Is Nothing, New Byte() {}, CType(Bytes.Clone, Byte()))
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone would share the byte array and the owned pointer. The copy gets its own
        ' bytes, and _ptr is cleared so that releasing the clone cannot free the original's
        ' buffer.
        Dim c = CType(MemberwiseClone(), EntryID)
        c.Bytes = ToArray()
        c._ptr = IntPtr.Zero
        Return c
    End Function

    ''' <summary>
    ''' Copies the bytes into a MAPI buffer: a new one (freed with MapiFreeBuffer or ReleasePtr)
    ''' or, given a parent, one chained to it with MAPIAllocateMore.
    ''' </summary>
    Public Function ToMapiBuffer(Optional parentBuffer As IntPtr = Nothing) As IntPtr
        Dim ptr As IntPtr
        ' Allocating at least 1 byte gives an empty entry ID a valid buffer.
        Dim size = Math.Max(Length(), 1)
        If parentBuffer = IntPtr.Zero Then
            Dim rtn = Unmanaged.__.MapiAllocateBuffer(size, ptr)
            If rtn <> Mapi_Error.Success Then Throw New MapiException(rtn, "MAPIAllocateBuffer failed for an entry ID")
            ' Only a standalone buffer is recorded for ReleasePtr. A buffer chained to a parent
            ' with MAPIAllocateMore is left to whoever frees the parent.
            _ptr = ptr
        Else
            ptr = Unmanaged.__.GetMoreBuffer(parentBuffer, size)
        End If
        If Length() > 0 Then Runtime.InteropServices.Marshal.Copy(Bytes, 0, ptr, Bytes.Length)
        Return ptr
    End Function

    ''' <summary>Frees the buffer this entry ID owns (from ToMapiBuffer or FromPointer), if any.</summary>
    Public Sub ReleasePtr()
        ' Errors from the free are swallowed and _ptr is reset, so a second call does nothing.
        If _ptr = IntPtr.Zero Then Return
        Try
            Unmanaged.__.MapiFreeBuffer(_ptr)
        Catch
        End Try
        _ptr = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Copies len bytes from ptr. With takeOwnership the MAPI buffer is recorded with the
    ''' buffer manager and belongs to the new entry ID (ReleasePtr frees it).
    ''' </summary>
    Public Shared Function FromPointer(ptr As IntPtr, len As Integer, Optional takeOwnership As Boolean = False) As EntryID
        ' A zero pointer or a length of zero or less gives Nothing, not an empty entry ID. The
        ' bytes are copied, so the entry ID does not depend on the buffer staying alive.
        If ptr = IntPtr.Zero OrElse len <= 0 Then Return Nothing
        Dim b(len - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(ptr, b, 0, len)
        Dim eid = FromBytes(b)
        If takeOwnership Then
            Utils.Utils.MapiBuffers.Add(ptr)
            eid._ptr = ptr
        End If
        Return eid
    End Function

    Public Shared Function HexToBytes(hex As String) As Byte()
        If hex Is Nothing Then Return Nothing
        ' Dashes and spaces are stripped, so BitConverter.ToString output and ToString output both
        ' parse. For example, "0A-1B" becomes "0A1B", giving {&H0A, &H1B}.
        hex = hex.Replace("-", "").Replace(" ", "")
        ' Integer division ignores a trailing odd digit. An empty string gives a zero-length
        ' array. A non-hex pair makes Convert.ToByte throw.
        Dim b(hex.Length \ 2 - 1) As Byte
        For i = 0 To b.Length - 1
            b(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function

    Public Shared Function FromHexString(hex As String) As EntryID
        Return FromBytes(HexToBytes(hex))
    End Function

    ''' <summary>Builds the typed entry ID that the bytes describe.</summary>
    Public Shared Function FromBytes(b As Byte()) As EntryID
        If b Is Nothing Then Return Nothing
        ' A plain EntryID over the same array is used only to classify the bytes. The typed result
        ' then wraps the same array.
        Dim raw As New EntryID With {.Bytes = b}
        Dim t As Type = GetType(EntryID)
        Select Case raw.EntryIDType
            Case EntryIDTypes.Store
                t = StoreType(b)
            Case EntryIDTypes.ExchangeFolder
                t = GetType(ExchangeFolderEntryID)
            Case EntryIDTypes.ExchangeMessage
                t = GetType(ExchangeMessageEntryID)
            Case EntryIDTypes.AddrEntry
                t = GetType(AddressBookEntryID)
            ' Short-term IDs and everything EntryIDType left Unknown land here. One-off and
            ' contact IDs are told apart by provider UID, because EntryIDType returns Unknown for
            ' both, and any other 24-byte ID is taken as a PST object.
            Case Else
                If raw.ProviderGUID = OneOffProvider Then
                    t = GetType(OneOffAddressEntryID)
                ElseIf raw.ProviderGUID = ContabProvider Then
                    t = GetType(ContactAddressbookEntryID)
                ElseIf b.Length = 24 Then
                    t = GetType(PSTObjectEntryID)
                End If
        End Select
        Return Create(t, b)
    End Function

    Private Shared Function Create(t As Type, b As Byte()) As EntryID
        ' The true argument lets Activator use a non-public parameterless constructor. Whatever
        ' bytes that constructor set are replaced right after.
        Dim eid = CType(Activator.CreateInstance(t, True), EntryID)
        eid.Bytes = b
        Return eid
    End Function

    Private Shared Function StoreType(b As Byte()) As Type
        ' A temporary StoreEntryID over the same bytes reads the DLL name and MDB type. An
        ' mspst.dll store is decided before any Exchange variant.
        Dim s = CType(Create(GetType(StoreEntryID), b), StoreEntryID)
        If s.DLLFileName.Equals("mspst.dll", StringComparison.OrdinalIgnoreCase) Then Return GetType(PersonalStoreEntryID)
        Dim hex = BitConverter.ToString(b).Replace("-", "")
        Dim isPublic = s.MDBTypeGuid = PublicMdbType
        ' The v3 token is searched for in the uppercase hex form before the v2 token, so a v3 ID
        ' is never classified as v2. Each version is then split into public or mailbox by the MDB
        ' type.
        If hex.Contains(MailboxStoreEntryIDv3.V3MagicTokenString) Then
            Return If(isPublic, GetType(PublicStoreEntryIDv3), GetType(MailboxStoreEntryIDv3))
        ElseIf hex.Contains(PublicStoreEntryIDv2.V2MagicTokenString) Then
            Return If(isPublic, GetType(PublicStoreEntryIDv2), GetType(MailboxStoreEntryIDv2))
        End If
        Return If(isPublic, GetType(PublicStoreEntryID), GetType(MailboxStoreEntryID))
    End Function

    ''' <summary>The kind of object the entry ID names, read from its flags, provider and size.</summary>
    Public ReadOnly Property EntryIDType As EntryIDTypes
        Get
            If Length() < 20 Then Return EntryIDTypes.Unknown
            ' Any non-zero first flag byte marks a short-term ID before the provider is looked at.
            If Bytes(0) <> 0 Then Return EntryIDTypes.ShortTermEntryID
            Dim p = ProviderGUID
            If p = WrappedStoreProvider Then Return EntryIDTypes.Store
            If p = AddrBookProvider Then Return EntryIDTypes.AddrEntry
            If p = OneOffProvider OrElse p = ContabProvider Then Return EntryIDTypes.Unknown
            ' Lengths decide Exchange objects only after the known providers are ruled out. A
            ' 46-byte ID is a folder and a 70-byte ID is a message.
            If Length() = 46 Then Return EntryIDTypes.ExchangeFolder
            If Length() = 70 Then Return EntryIDTypes.ExchangeMessage
            Return EntryIDTypes.Unknown
        End Get
    End Property

    ''' <summary>The address-book display type, for address book entry IDs.</summary>
    Public Overridable ReadOnly Property DisplayType As AddrEntryDisplayType
        Get
            ' The display type is the little-endian Int32 at bytes 24 to 27. Shorter or
            ' non-address-book IDs give 0.
            If EntryIDType = EntryIDTypes.AddrEntry AndAlso Length() >= 28 Then Return CType(BitConverter.ToInt32(Bytes, 24), AddrEntryDisplayType)
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The source key of a folder or message: database GUID and global counter of the object.
    ''' Entry IDs of 24 bytes (PST) give the provider GUID and the 4-byte node ID.
    ''' </summary>
    Public Property AsSourceKey As PR_SOURCE_KEY
        Get
            ' The 70-byte case is tested first because a 70-byte ID also passes the 46-byte test.
            ' Message IDs keep their own GUID and counter at 46 and 62, folder IDs at 22 and 38.
            ' Any other length returns Nothing.
            If Length() >= 70 Then
                Return New PR_SOURCE_KEY(New Guid(Bytes.Skip(46).Take(16).ToArray), ReadCounter(62))
            ElseIf Length() >= 46 Then
                Return New PR_SOURCE_KEY(New Guid(Bytes.Skip(22).Take(16).ToArray), ReadCounter(38))
            ElseIf Length() = 24 Then
                Return New PR_SOURCE_KEY(ProviderGUID, BitConverter.ToUInt32(Bytes, 20))
            End If
            Return Nothing
        End Get
        Set(value As PR_SOURCE_KEY)
            If Length() >= 70 Then
                Buffer.BlockCopy(value.DatabaseGuid.ToByteArray, 0, Bytes, 46, 16)
                WriteCounter(62, value.GlobalCounter)
            ElseIf Length() >= 46 Then
                Buffer.BlockCopy(value.DatabaseGuid.ToByteArray, 0, Bytes, 22, 16)
                WriteCounter(38, value.GlobalCounter)
            ElseIf Length() = 24 Then
                ProviderGUID = value.DatabaseGuid
                ' A 24-byte PST ID holds only 4 counter bytes, so only the low 32 bits of the
                ' counter are kept. Lengths outside the three cases are left unchanged.
                Buffer.BlockCopy(BitConverter.GetBytes(CUInt(value.GlobalCounter And UInteger.MaxValue)), 0, Bytes, 20, 4)
            End If
        End Set
    End Property

    Private Function ReadCounter(offset As Integer) As Long
        Dim c(7) As Byte
        ' The counter is 6 big-endian bytes. They are placed at the end of an 8-byte buffer and
        ' reversed into little-endian order. For example, 00 00 00 00 00 05 reads as 5 on a
        ' little-endian machine.
        Buffer.BlockCopy(Bytes, offset, c, 2, 6)
        Array.Reverse(c)
        Return BitConverter.ToInt64(c, 0)
    End Function

    Private Sub WriteCounter(offset As Integer, value As Long)
        Dim c = BitConverter.GetBytes(value)
        ' This does the reverse of ReadCounter and keeps the low 6 bytes. For example, 5 is
        ' written as 00 00 00 00 00 05, and the top 2 bytes of larger values are dropped.
        Array.Reverse(c)
        Buffer.BlockCopy(c, 2, Bytes, offset, 6)
    End Sub

    ''' <summary>Builds a message entry ID in the folder that this (folder) entry ID names.</summary>
    Public Function CreateMessageID(messageDatabaseGuid As Byte(), messageGlobalCounter As Long, Optional isPublicFolderMessage As Boolean = False) As ExchangeMessageEntryID
        ' Only the first 46 bytes are used, so a longer entry ID is cut to the folder-sized prefix
        ' before the message ID is built.
        Dim folderId = Create(GetType(ExchangeFolderEntryID), Bytes.Take(46).ToArray)
        Return CType(folderId, ExchangeFolderEntryID).CreateMessageID(messageDatabaseGuid, messageGlobalCounter, isPublicFolderMessage)
    End Function

    Public ReadOnly Property Converters As EntryIDConverters
        Get
            Return New EntryIDConverters(Me)
        End Get
    End Property

    ''' <summary>Views of the same bytes as one typed entry ID class.</summary>
    Public Class EntryIDConverters
        Private ReadOnly _eid As EntryID
        Friend Sub New(eid As EntryID)
            _eid = eid
        End Sub
        Private Function [As](t As Type) As Object
            ' If the instance already has the requested type, it is returned as is. Otherwise a
            ' new object is built over the same byte array, so writes through one view, such as
            ' AsSourceKey, show up in the other.
            If t.IsInstanceOfType(_eid) Then Return _eid
            Return Create(t, _eid.Bytes)
        End Function
        Public ReadOnly Property AsMailboxStoreEntryID As MailboxStoreEntryID
            Get
                Return [As](GetType(MailboxStoreEntryID))
            End Get
        End Property
        Public ReadOnly Property AsMailboxStoreEntryIDv2 As MailboxStoreEntryIDv2
            Get
                Return [As](GetType(MailboxStoreEntryIDv2))
            End Get
        End Property
        Public ReadOnly Property AsMailboxStoreEntryIDv3 As MailboxStoreEntryIDv3
            Get
                Return [As](GetType(MailboxStoreEntryIDv3))
            End Get
        End Property
        Public ReadOnly Property AsPublicStoreID As PublicStoreEntryID
            Get
                Return [As](GetType(PublicStoreEntryID))
            End Get
        End Property
        Public ReadOnly Property AsPublicStoreIDv2 As PublicStoreEntryIDv2
            Get
                Return [As](GetType(PublicStoreEntryIDv2))
            End Get
        End Property
        Public ReadOnly Property AsFolderEntryID As ExchangeFolderEntryID
            Get
                Return [As](GetType(ExchangeFolderEntryID))
            End Get
        End Property
        Public ReadOnly Property AsAddressBookEntryID As AddressBookEntryID
            Get
                Return [As](GetType(AddressBookEntryID))
            End Get
        End Property
    End Class

    Public Overrides Function ToString() As String
        ' Uppercase hex without dashes, which FromHexString accepts back.
        Return If(Bytes Is Nothing, "", BitConverter.ToString(Bytes).Replace("-", ""))
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, EntryID)
        If other Is Nothing Then Return False
        ' Compares copies of the bytes, so an entry ID whose Bytes is Nothing equals an empty one.
        ' The typed class is ignored.
        Return ToArray().SequenceEqual(other.ToArray())
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim h As Long = 17
        If Bytes IsNot Nothing Then
            For Each b In Bytes
                ' Masking to 31 bits keeps h non-negative and inside Int32, so CInt cannot
                ' overflow. Since h is below 2^31, h*31+b stays well within Long. Equal byte
                ' sequences always give equal hashes, as Equals requires.
                h = (h * 31 + b) And &H7FFFFFFFL
            Next
        End If
        Return CInt(h)
    End Function

    Public Shared Operator =(a As EntryID, b As EntryID) As Boolean
        ' Two Nothing values are equal. Nothing is never equal to an instance.
        If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(a As EntryID, b As EntryID) As Boolean
        Return Not a = b
    End Operator

    Public Shared Widening Operator CType(b As Byte()) As EntryID
        ' FromBytes keeps the caller's array, so later changes to that array change the entry ID.
        Return FromBytes(b)
    End Operator

    Public Shared Widening Operator CType(hex As String) As EntryID
        Return FromHexString(hex)
    End Operator

    Public Shared Widening Operator CType(eid As EntryID) As Byte()
        ' Returns a copy, or Nothing for a Nothing entry ID.
        Return eid?.ToArray
    End Operator
End Class

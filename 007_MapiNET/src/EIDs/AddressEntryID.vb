' Reads and rewrites typed fields inside the raw Bytes array of several MAPI entry identifier
' kinds, each class mapping properties onto offsets counted from the inherited EndOfBaseOffset.
' Fixed-size fields such as GUIDs, counters, flags and type codes are patched in place with
' Buffer.BlockCopy. Variable-length strings are changed by splitting Bytes into a head, the new
' null-terminated text and a kept tail, then replacing the whole array. Because each string's
' offset is derived from the lengths of the strings before it, later fields are only found
' correctly when the earlier ones are well formed and terminated. An Exchange message ID here is a
' folder ID of FolderEntryIDLength bytes followed by a 16-byte database GUID and a 6-byte counter.
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports System.Runtime.InteropServices
Namespace EIDs
	''' <summary>
	''' Layout past the base: two flag bytes at FlagBitsOffset, then display name, address type and
	''' address as consecutive null-terminated strings, each encoded as ANSI or UTF-16 depending on
	''' the AddressAndDisplayNameAreUnicode bit.
	''' </summary>
	Public Class OneOffAddressEntryID
		Inherits EntryID
        ''' <summary>
        ''' Offset (in bytes between the start of the EntryID and the two bytes containing flags)
        ''' </summary>
        Protected ReadOnly FlagBitsOffset = EndOfBaseOffset + 2
        ''' <summary>
        ''' If the MAPIUID of a One-Off address entry ID does not reference a service provider then the four bytes following the block of flags must be ignored.
        ''' </summary>
        Protected ReadOnly DisplayNameOffset = EndOfBaseOffset + 4
        ''' <summary>
        ''' Starts from a fixed template so the flag bytes and all three terminated strings already
        ''' exist; the string setters depend on the old terminators to find where each old value
        ''' ends.
        ''' </summary>
        Public Sub New()
            Me.Bytes = HexToBytes("00000000812B1FA4BEA310199D6E00DD010F5402000000004449535000534D5450004144445200")
        End Sub

        ''' <summary>
        ''' Each setter locates its slot from the current lengths of the strings stored before it,
        ''' so the values are written into a layout the template already holds.
        ''' </summary>
        Public Sub New(DisplayName As String, EmailAddress As String, AddressType As String)
            Me.New()
            Me.DisplayName = DisplayName
            Me.Address = EmailAddress
            Me.AddressType = AddressType
        End Sub
        Public Property DisplayName As String
            Get
                Return ReadTerminatedString(DisplayNameOffset)
            End Get
            Set(value As String)
                ' A null or empty value is replaced by the current Address, so this slot is not
                ' left empty.
                If String.IsNullOrEmpty(value) Then
                    value = [Address]
                End If

                ' Take is lazy but has already captured the old array, so the concatenation below
                ' still reads the original head before Me.Bytes is replaced.
                Dim Beginning = Bytes.Take(DisplayNameOffset)
                Dim newDisplayName As Byte()
                Dim After As Byte()
                If AddressAndDisplayNameAreUnicode Then
                    newDisplayName = System.Text.Encoding.Unicode.GetBytes(value & vbNullChar)
                    ' DisplayName still returns the old value here; its span is the UTF-16 length
                    ' plus a two-byte terminator, e.g. "Bob" takes 3*2+2 = 8 bytes, so the kept
                    ' tail (address type and address) starts 8 bytes past DisplayNameOffset.
                    After = Bytes.Skip(DisplayNameOffset + DisplayName.Length * 2 + 2).ToArray
                Else
                    newDisplayName = System.Text.Encoding.Default.GetBytes(value & vbNullChar)
                    ' In ANSI mode a character counts as one byte and the terminator as one, so
                    ' "Bob" spans 3+1 = 4 bytes.
                    After = Bytes.Skip(DisplayNameOffset + DisplayName.Length + 1).ToArray
                End If
                Me.Bytes = Beginning.Concat(newDisplayName).Concat(After).ToArray
            End Set
        End Property

        ''' <summary>
        ''' The address type starts right after the display name's terminator, so its position moves
        ''' whenever the display name changes length.
        ''' </summary>
        Public Property AddressType As String
            Get
                If AddressAndDisplayNameAreUnicode Then
                    Return ReadTerminatedString(DisplayNameOffset + (DisplayName.Length * 2) + 2)
                Else
                    Return ReadTerminatedString(DisplayNameOffset + DisplayName.Length + 1)
                End If
            End Get
            Set(value As String)
                Dim Beginning As Byte()
                Dim newAddressType As Byte()
                Dim After As Byte()
                If AddressAndDisplayNameAreUnicode Then
                    Beginning = Bytes.Take(DisplayNameOffset + (DisplayName.Length * 2) + 2).ToArray
                    newAddressType = System.Text.Encoding.Unicode.GetBytes(value & vbNullChar)
                    ' The tail skips both the old display name and the old address type, so only
                    ' the address is kept after the new type.
                    After = Bytes.Skip(DisplayNameOffset + DisplayName.Length * 2 + 2 + AddressType.Length * 2 + 2).ToArray
                Else
                    Beginning = Bytes.Take(DisplayNameOffset + DisplayName.Length + 1).ToArray
                    newAddressType = System.Text.Encoding.Default.GetBytes(value & vbNullChar)
                    After = Bytes.Skip(DisplayNameOffset + DisplayName.Length + 1 + AddressType.Length + 1).ToArray
                End If

                Me.Bytes = Beginning.Concat(newAddressType).Concat(After).ToArray
            End Set
        End Property

        ''' <summary>
        ''' The address is the last string; it is located by adding the spans of the display name
        ''' and address type.
        ''' </summary>
        Public Property [Address] As String
            Get
                If AddressAndDisplayNameAreUnicode Then
                    Return ReadTerminatedString(DisplayNameOffset + DisplayName.Length * 2 + 2 + AddressType.Length * 2 + 2)
                Else
                    Return ReadTerminatedString(DisplayNameOffset + DisplayName.Length + 1 + AddressType.Length + 1)
                End If
            End Get
            Set(value As String)
                Dim Beginning As Byte()
                Dim newAddress As Byte()
                If AddressAndDisplayNameAreUnicode Then
                    Beginning = Bytes.Take(DisplayNameOffset + DisplayName.Length * 2 + 2 + AddressType.Length * 2 + 2).ToArray
                    newAddress = System.Text.Encoding.Unicode.GetBytes(value & vbNullChar)
                Else
                    Beginning = Bytes.Take(DisplayNameOffset + DisplayName.Length + 1 + AddressType.Length + 1).ToArray
                    newAddress = System.Text.Encoding.Default.GetBytes(value & vbNullChar)
                End If
                ' No tail is kept: any bytes after the old address are discarded and the array
                ' ends at the new terminator.
                Me.Bytes = Beginning.Concat(newAddress).ToArray
            End Set
        End Property

        ''' <summary>
        ''' Returns an empty string for an offset outside the array; otherwise decodes up to the
        ''' terminator, or to the end of the array when no terminator is found.
        ''' </summary>
        Private Function ReadTerminatedString(offset As Integer) As String
            If offset < 0 OrElse offset >= Bytes.Length Then Return String.Empty
            Dim endIndex As Integer
            If AddressAndDisplayNameAreUnicode Then
                endIndex = offset
                ' Steps two bytes at a time from offset, so only a zero pair aligned to a
                ' character ends the string; the zero high byte of a character such as 'A' (41 00)
                ' does not.
                While endIndex + 1 < Bytes.Length AndAlso (Bytes(endIndex) <> 0 OrElse Bytes(endIndex + 1) <> 0)
                    endIndex += 2
                End While
                If endIndex > Bytes.Length Then endIndex = Bytes.Length
                Return System.Text.Encoding.Unicode.GetString(Bytes, offset, endIndex - offset)
            Else
                ' ANSI strings end at the first zero byte at or after offset.
                endIndex = Array.IndexOf(Bytes, CByte(0), offset)
                If endIndex < 0 Then endIndex = Bytes.Length
                Return System.Text.Encoding.Default.GetString(Bytes, offset, endIndex - offset)
            End If
        End Function

        ''' <summary>
        ''' The two flag bytes are read big-endian: BitConverter reads little-endian and the
        ''' reversal swaps them, e.g. stored 01 90 gives 0x0190 = 400 = 256 + 128 + 16, which sets
        ''' SendAsMIME, AddressAndDisplayNameAreUnicode and DoNotAllowAddressBookLookups; a
        ''' too-short array reads as 0.
        ''' </summary>
        Private Property FlagBits As OneOffFlagBits
            Get
                If CType(Bytes.Length, Integer) < FlagBitsOffset Then
                    Return 0
                End If

                Dim FlagBytes = BitConverter.GetBytes(BitConverter.ToInt16(Bytes, FlagBitsOffset))
                Array.Reverse(FlagBytes)
                Return BitConverter.ToInt16(FlagBytes, 0)
            End Get
            Set(value As OneOffFlagBits)
                ' Written in place at FlagBitsOffset without resizing Bytes; every flag property
                ' below is a read-modify-write through this property.
                Dim FlagBytes = BitConverter.GetBytes(value)
                Array.Reverse(FlagBytes)
                Buffer.BlockCopy(FlagBytes, 0, Bytes, FlagBitsOffset, 2)
            End Set
        End Property

        Public Property MACEncoding As MACEncoding
            Get
                ' Keeps only the bits under MAC_ENCODING_MASK and shifts them down by 10 to form
                ' the enum value.
                Return (FlagBits And OneOffFlagBits.MAC_ENCODING_MASK) >> 10
            End Get
            Set(value As MACEncoding)
                ' Shift binds tighter than Not, And and Or, so this clears the mask bits first and
                ' then ORs in value shifted up by 10, leaving all other flags intact.
                FlagBits = FlagBits And Not OneOffFlagBits.MAC_ENCODING_MASK Or [value] << 10
            End Set
        End Property
        Public Property Format As OneOffMessageFormat
            Get
                Return (FlagBits And 30720) >> 10
            End Get
            Set(value As OneOffMessageFormat)
                ' Same clear-then-OR pattern as MACEncoding, using MESSAGE_FORMAT_MASK and a shift
                ' of 10.
                FlagBits = FlagBits And Not OneOffFlagBits.MESSAGE_FORMAT_MASK Or [value] << 10
            End Set
        End Property

        Public Property SendAsMIME As Boolean
            Get
                ' Bit 256 is tested alone; the setter below sets or clears only that bit.
                Return (FlagBits And 256) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    FlagBits = FlagBits Or 256
                Else
                    FlagBits = FlagBits And Not 256
                End If
            End Set
        End Property

        ''' <summary>
        ''' Has no bit of its own: it is the inverse of SendAsMIME, so setting either one changes
        ''' the other.
        ''' </summary>
        Public Property SendAsTNEF As Boolean
            Get
                Return Not SendAsMIME
            End Get
            Set(value As Boolean)
                SendAsMIME = Not value
            End Set
        End Property

        ''' <summary>
        ''' Only flips the bit; strings already stored are not re-encoded, while every string getter
        ''' and setter picks encoding and terminator width from this bit, so existing text is then
        ''' read with the other width.
        ''' </summary>
        Public Property AddressAndDisplayNameAreUnicode As Boolean
            Get
                Return (FlagBits And 128) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    FlagBits = FlagBits Or 128
                Else
                    FlagBits = FlagBits And Not 128
                End If
            End Set
        End Property
        ''' <summary>
        ''' Bit 16, set or cleared alone like the other flag properties.
        ''' </summary>
        Public Property DoNotAllowAddressBookLookups As Boolean
            Get
                Return (FlagBits And 16) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    FlagBits = FlagBits Or 16
                Else
                    FlagBits = FlagBits And Not 16
                End If
            End Set
        End Property
	End Class
    ''' <summary>
    ''' Layout past the base: a 4-byte Version, a 4-byte DisplayType, then an ANSI X500 DN with a
    ''' trailing null running to the end of the array.
    ''' </summary>
    Public Class AddressBookEntryID
        Inherits EntryID
        ''' <summary>
        ''' Starts from a fixed template; the X500 setter keeps the first EndOfBaseOffset + 8 bytes,
        ''' so the display type written just before it survives.
        ''' </summary>
        Public Shared Function Create(userDN As String, displayType As AddrEntryDisplayType) As AddressBookEntryID
            Create = CType(CType("00000000DCA740C8C042101AB4B908002B2FE18201000000000000002F", EntryID), AddressBookEntryID)
            Create.DisplayType = displayType
            Create.X500 = userDN
        End Function
        Public Property Version As Integer
            Get
                Version = BitConverter.ToInt32(Bytes, EndOfBaseOffset)
            End Get
            Set(value As Integer)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, EndOfBaseOffset, 4)
            End Set
        End Property
        Public Property DisplayType As AddrEntryDisplayType
            Get
                DisplayType = BitConverter.ToInt32(Bytes, EndOfBaseOffset + 4)
            End Get
            Set(value As AddrEntryDisplayType)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, EndOfBaseOffset + 4, 4)
            End Set
        End Property
        Public Property X500 As String
            Get
                ' Decodes everything from EndOfBaseOffset + 8 to Length() and trims trailing
                ' nulls, so any padding is dropped.
                X500 = System.Text.Encoding.Default.GetString(Bytes, EndOfBaseOffset + 8, Length() - EndOfBaseOffset - 8).TrimEnd(vbNullChar)
            End Get
            Set(value As String)
                ' A VB upper bound of EndOfBaseOffset + 7 gives EndOfBaseOffset + 8 elements: the
                ' header through DisplayType.
                Dim NewContentBytes1(EndOfBaseOffset + 7) As Byte
                Array.Copy(Bytes, NewContentBytes1, NewContentBytes1.Length)
                ' One element more than the characters; copying one fewer leaves the last byte
                ' zero as the terminator, e.g. "/o=A" becomes 5 bytes.
                Dim NewContentBytes2(value.Length) As Byte
                Array.Copy(System.Text.Encoding.Default.GetBytes(value), NewContentBytes2, NewContentBytes2.Length - 1)
                Bytes = NewContentBytes1.Concat(NewContentBytes2).ToArray()
            End Set
        End Property
    End Class
    ''' <summary>
    ''' A folder ID prefix of FolderEntryIDLength bytes, then a 16-byte message database GUID and a
    ''' 6-byte message counter; MessageType uses the same two bytes as the inherited FolderType.
    ''' </summary>
    Public Class ExchangeMessageEntryID
        Inherits ExchangeFolderEntryID
        Public Property MessageDatabaseGuid As System.Guid
            Get
                Dim g As Guid
                Dim guidBits = CType(Array.CreateInstance(GetType(Byte), 16), Byte())
                ' The message GUID starts right after the folder prefix, at FolderEntryIDLength.
                Buffer.BlockCopy(Bytes, FolderEntryIDLength, guidBits, 0, 16)
                g = New Guid(guidBits)

                MessageDatabaseGuid = g
            End Get
            Set(value As System.Guid)
                Buffer.BlockCopy(value.ToByteArray, 0, Bytes, FolderEntryIDLength, 16)
            End Set
        End Property
        Public Property MessageGlobalCounter As Long
            Get
                Dim globalCounterBytes = CType(Array.CreateInstance(GetType(Byte), 8), Byte())
                ' The 6-byte counter is big-endian: stored 00 00 00 00 01 02 lands in slots 2 to
                ' 7, reversal gives 02 01 00 ..., and ToInt64 reads 0x0102 = 258.
                Buffer.BlockCopy(Bytes, FolderEntryIDLength + 16, globalCounterBytes, 2, 6)
                Array.Reverse(globalCounterBytes)

                Dim i = BitConverter.ToInt64(globalCounterBytes, 0)
                Return i
            End Get
            Set(value As Long)

                Dim c As Byte() = BitConverter.GetBytes(value)
                Array.Reverse(c)
                ' Mirrors the getter: for 258 the reversed bytes are 00 00 00 00 00 00 01 02 and
                ' copying from index 2 writes 00 00 00 00 01 02; the top two bytes of value are
                ' dropped.
                Buffer.BlockCopy(c, 2, Bytes, FolderEntryIDLength + 16, 6)
            End Set
        End Property
        Public Property MessageType As ExchangeMessageTypeFromEntryID
            Get
                ' Same offset as FolderType in the base class, so changing one changes the other.
                MessageType = BitConverter.ToInt16(Bytes, EndOfBaseOffset)
            End Get
            Set(value As ExchangeMessageTypeFromEntryID)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, EndOfBaseOffset, 2)
            End Set
        End Property
        Public ReadOnly Property FolderEntryID As ExchangeFolderEntryID
            Get
                ' Works on a clone so this instance keeps its message fields; truncating to
                ' FolderEntryIDLength removes the message GUID and counter.
                Dim fid = CType(Me.Clone, ExchangeMessageEntryID)
                fid.FolderType = 3 'Change folder type to one of the valid values
                fid.Bytes = fid.Bytes.Take(FolderEntryIDLength).ToArray
                Return fid.Bytes
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Layout past the base: a 2-byte FolderType, a 16-byte folder database GUID at +2 and a 6-byte
    ''' big-endian counter at +18; FolderEntryIDLength is the prefix length the message subclass
    ''' builds on.
    ''' </summary>
    Public Class ExchangeFolderEntryID
        Inherits EntryID
        Protected ReadOnly FolderEntryIDLength As Integer = 46
        Public Property StoreRecordKey As System.Guid
            Get
                ' Has no bytes of its own; it reads and writes the inherited ProviderGUID.
                Return Me.ProviderGUID
            End Get
            Set(value As System.Guid)
                Me.ProviderGUID = value
            End Set
        End Property
        Public Property FolderDatabaseGuid As System.Guid
            Get
                Dim g As Guid
                Dim guidBits = CType(Array.CreateInstance(GetType(Byte), 16), Byte())

                Buffer.BlockCopy(Bytes, EndOfBaseOffset + 2, guidBits, 0, 16)
                g = New Guid(guidBits)
                FolderDatabaseGuid = g
            End Get
            Set(value As System.Guid)
                Buffer.BlockCopy(value.ToByteArray, 0, Bytes, EndOfBaseOffset + 2, 16)
            End Set
        End Property
        Public Property FolderGlobalCounter As Long
            Get
                Dim globalCounterBytes = CType(Array.CreateInstance(GetType(Byte), 8), Byte())
                ' Same big-endian 48-bit decoding as MessageGlobalCounter, offset by 18 from the
                ' end of the base.
                Buffer.BlockCopy(Bytes, EndOfBaseOffset + 18, globalCounterBytes, 2, 6)
                Array.Reverse(globalCounterBytes)

                Dim i = BitConverter.ToInt64(globalCounterBytes, 0)
                Return i
            End Get
            Set(value As Long)

                Dim c As Byte() = BitConverter.GetBytes(value)
                Array.Reverse(c)
                Buffer.BlockCopy(c, 2, Bytes, EndOfBaseOffset + 18, 6)
            End Set
        End Property
        Public Property FolderType As ExchangeFolderTypeFromEntryID
            Get
                Return BitConverter.ToInt16(Bytes, EndOfBaseOffset)
            End Get
            Set(value As ExchangeFolderTypeFromEntryID)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, EndOfBaseOffset, 2)
            End Set
        End Property

        Public Shared Function FromMessageID(messageID As ExchangeMessageEntryID) As ExchangeFolderEntryID
            ' The input is cloned so the caller's message ID keeps its own type; FolderEntryID
            ' then clones and truncates again.
            Dim fid = CType(messageID.Clone, ExchangeMessageEntryID)
            fid.FolderType = 3 'Change folder type to one of the valid values
            Return fid.FolderEntryID
        End Function
        Public Function CreateMessageID(MessageID As PR_SOURCE_KEY, Optional IsPublicfolderMessage As Boolean = False) As ExchangeMessageEntryID
            ' Overloads narrow down PR_SOURCE_KEY to a Guid and then to raw bytes before the ID is
            ' built.
            Return CreateMessageID(MessageID.DatabaseGuid, MessageID.GlobalCounter, IsPublicfolderMessage)
        End Function
        Public Function CreateMessageID(MessageDatabaseGuid As Guid, MessageGlobalCounter As Int64, Optional IsPublicfolderMessage As Boolean = False) As ExchangeMessageEntryID
            Return CreateMessageID(MessageDatabaseGuid.ToByteArray, MessageGlobalCounter, IsPublicfolderMessage)
        End Function
        Public Function CreateMessageID(MessageDatabaseGuid As Byte(), MessageGlobalCounter As Int64, Optional IsPublicFolderMessage As Boolean = False) As ExchangeMessageEntryID
            ' The new array is 24 bytes longer; the GUID and 6-byte counter fill 22 of them and
            ' the last two stay zero. Fields are appended at Bytes.Length while the message
            ' getters read at FolderEntryIDLength, so they line up only when this folder ID has
            ' exactly that length.
            Dim MessageEntryID(Bytes.Length - 1 + 24) As Byte
            Buffer.BlockCopy(Bytes, 0, MessageEntryID, 0, Bytes.Length)
            Buffer.BlockCopy(MessageDatabaseGuid, 0, MessageEntryID, Bytes.Length, 16)
            Dim globalCounterBytes = BitConverter.GetBytes(MessageGlobalCounter)
            Array.Reverse(globalCounterBytes)
            ' Same reversal and skip of two bytes as the MessageGlobalCounter setter, so only the
            ' low 48 bits are stored, big-endian.
            Buffer.BlockCopy(globalCounterBytes, 2, MessageEntryID, Bytes.Length + 16, 6)
            ' The copied folder type bytes are overwritten here by the message type, since both
            ' use the same slot.
            Dim FolderEntryID = New ExchangeMessageEntryID With {.Bytes = MessageEntryID}
            If IsPublicFolderMessage Then
                FolderEntryID.MessageType = ExchangeMessageTypeFromEntryID.MessagePublicTypeID
            Else
                FolderEntryID.MessageType = ExchangeMessageTypeFromEntryID.MessagePrivateTypeID
            End If

            Return FolderEntryID
        End Function
    End Class
    ''' <summary>
    ''' A 32-bit value at EndOfBaseOffset; GlobalCounter is the whole value and NodeType is its low
    ''' five bits, so the two properties overlap.
    ''' </summary>
    Public Class PSTObjectEntryID
        Inherits EntryID
        Public Property NodeType As PSTNodeTypes
            Get
                Dim ByteBuffer(3) As Byte
                Buffer.BlockCopy(Bytes, EndOfBaseOffset, ByteBuffer, 0, 4)
                ' Only the low five bits count, e.g. a stored value of 0x61 gives node type 1.
                Return BitConverter.ToInt32(ByteBuffer, 0) And &H1F
            End Get
            Set(value As PSTNodeTypes)
                Dim PSTGlobalCounter As UInt32 = GlobalCounter
                ' Clears the low five bits and ORs in value, keeping the rest of the counter; a
                ' value above 31 would also set counter bits.
                PSTGlobalCounter = PSTGlobalCounter And &HFFFFFFFFFFFFFFE0UL
                PSTGlobalCounter = PSTGlobalCounter Or value
                GlobalCounter = PSTGlobalCounter
            End Set
        End Property
        Public Property GlobalCounter As UInt32
            Get
                Dim ByteBuffer(3) As Byte
                Buffer.BlockCopy(Bytes, EndOfBaseOffset, ByteBuffer, 0, 4)
                Return BitConverter.ToUInt32(ByteBuffer, 0)
            End Get
            Set(value As UInt32)
                Dim AsBytes = BitConverter.GetBytes(value)
                Buffer.BlockCopy(AsBytes, 0, Bytes, EndOfBaseOffset, 4)
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Reads a 4-byte version at EndOfBaseOffset and a 4-byte type after it.
    ''' </summary>
    Public Class ContabFolderEntryID
        Inherits EntryID
        Public Property ContabVersion As Integer
            Get
                ContabVersion = BitConverter.ToInt32(Bytes, EndOfBaseOffset)
            End Get
            Set(value As Integer)

            End Set
        End Property
        Public Property ContabType As Integer
            Get
                ContabType = BitConverter.ToInt32(Bytes, EndOfBaseOffset + 4)
            End Get
            Set(value As Integer)

            End Set
        End Property

    End Class
    ''' <summary>
    ''' Offsets chain in 4-byte steps from EndOfBaseOffset: version, type, e-mail index, embedded ID
    ''' length, then the embedded entry ID bytes.
    ''' </summary>
    Public Class ContactAddressbookEntryID
        Inherits EntryID
        Const __baseValue As String = "00000000FE42AA0A18C71A10E8850B651C24000003000000040000000000000046000000"
        Protected ReadOnly Property VersionOffset As Integer
            Get
                Return EndOfBaseOffset
            End Get
        End Property
        Protected ReadOnly Property ContabTypeOffset As Integer
            Get
                Return EndOfBaseOffset + 4
            End Get
        End Property
        Protected ReadOnly Property EmailIndexOffset As Integer
            Get
                Return ContabTypeOffset + 4
            End Get
        End Property
        Protected ReadOnly Property ContactObjectEIDLengthOffset As Integer
            Get
                Return EmailIndexOffset + 4
            End Get
        End Property
        Protected ReadOnly Property ContactObjectEIDOffset As Integer
            Get
                Return ContactObjectEIDLengthOffset + 4
            End Get
        End Property
        Public Sub New()
            ' Starts from a fixed template that already fills the header fields.
            Me.Bytes = HexToBytes(__baseValue)
        End Sub
        Public Property Version As UInteger
            Get
                Version = BitConverter.ToUInt32(Bytes, VersionOffset)
            End Get
            Set(value As UInteger)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, VersionOffset, 4)
            End Set
        End Property
        Public Property Type As ContactAddressBookEntryIDTypes
            Get
                Type = BitConverter.ToUInt32(Bytes, ContabTypeOffset)
            End Get
            Set(value As ContactAddressBookEntryIDTypes)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, ContabTypeOffset, 4)
            End Set
        End Property
        Public Property EmailAddressIndex As ContactAddressBookEntryIDEmailIndex
            Get
                EmailAddressIndex = BitConverter.ToUInt32(Bytes, EmailIndexOffset)
            End Get
            Set(value As ContactAddressBookEntryIDEmailIndex)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, EmailIndexOffset, 4)
            End Set
        End Property

        Public Property ContactObjectEntryIDLength As Integer
            Get
                ' Stored as UInt32 and converted to Integer on return.
                ContactObjectEntryIDLength = BitConverter.ToUInt32(Bytes, ContactObjectEIDLengthOffset)
            End Get
            Set(value As Integer)
                Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, ContactObjectEIDLengthOffset, 4)
            End Set
        End Property
        Public Property ContactObjectEntryID As EntryID
            Get
                ' The length field decides how many bytes are copied; a length of 0 gives an empty
                ' array, which is passed to EntryID.FromBytes as is.
                Dim entryIDBytes(ContactObjectEntryIDLength - 1) As Byte
                Buffer.BlockCopy(Bytes, ContactObjectEIDOffset, entryIDBytes, 0, entryIDBytes.Length)
                Return EntryID.FromBytes(entryIDBytes)
            End Get
            Set(value As EntryID)
                ' This setter leaves ContactObjectEntryIDLength unchanged, while the getter reads
                ' that field to know how many bytes to take.
                Dim buffer1(ContactObjectEIDOffset - 1) As Byte
                Buffer.BlockCopy(Bytes, 0, buffer1, 0, buffer1.Length)
                ' ReDim without Preserve clears the array, which is why the header is saved in
                ' buffer1 first.
                ReDim Bytes(buffer1.Length + value.Length - 1)
                Buffer.BlockCopy(buffer1, 0, Bytes, 0, buffer1.Length)
                Buffer.BlockCopy(value.ToArray, 0, Bytes, ContactObjectEIDOffset, value.Length)
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Adds an ANSI server short name with a trailing null at MdbTypeGuidOffset + 20.
    ''' </summary>
    Public Class PublicStoreEntryID
        Inherits StoreEntryID
        Public Sub New()

        End Sub
        Protected ReadOnly ServerShortNameOffset As Integer = MdbTypeGuidOffset + 20

        Public Property ServerShortName As String
            Get
                Dim serverShortName1 As List(Of Byte) = New List(Of Byte)
                Dim offset As Integer = 0
                ' An array that ends before the name offset reads as an empty name.
                If ServerShortNameOffset < Bytes.Length Then
                    While bytes(ServerShortNameOffset + offset) <> 0
                        serverShortName1.Add(bytes(ServerShortNameOffset + offset))
                        offset += 1
                    End While

                    Return System.Text.Encoding.Default.GetString(serverShortName1.ToArray())
                Else
                    Return ""
                End If
            End Get
            Set(value As String)
                ' The head is copied out before Bytes is replaced, since both branches rebuild the
                ' array from it.
                Dim beginning(ServerShortNameOffset - 1) As Byte
                Buffer.BlockCopy(Bytes, 0, beginning, 0, beginning.Length)
                Dim serverShortName1 As Byte() = System.Text.Encoding.Default.GetBytes(value & ControlChars.NullChar)
                ' When the current array ends at the header, the array is rebuilt from header and
                ' name only; otherwise anything after the old name is kept.
                If beginning.Length >= Bytes.Length Then
                    'Expand bytes
                    Bytes = Array.CreateInstance(GetType(Byte), beginning.Length + serverShortName1.Length)
                    Buffer.BlockCopy(beginning, 0, Bytes, 0, beginning.Length)
                    Buffer.BlockCopy(serverShortName1, 0, Bytes, beginning.Length, serverShortName1.Length)
                Else
                    ' The ending is whatever follows the old name and its terminator, e.g. length
                    ' 100, offset 60 and name "SRV" give 100-60-3-1 = 36 bytes taken from index
                    ' 64.
                    Dim ending(Length() - ((Me.ServerShortNameOffset + 1) + Me.ServerShortName.Length + 1)) As Byte
                    Buffer.BlockCopy(Bytes, Bytes.Length - ending.Length, ending, 0, ending.Length)
                    ReDim Bytes(beginning.Length + serverShortName1.Length + ending.Length - 1)
                    Buffer.BlockCopy(beginning, 0, Bytes, 0, beginning.Length)
                    Buffer.BlockCopy(serverShortName1, 0, Bytes, beginning.Length, serverShortName1.Length)
                    Buffer.BlockCopy(ending, 0, Bytes, beginning.Length + serverShortName1.Length, ending.Length)
                End If

            End Set
        End Property
    End Class
    ''' <summary>
    ''' Extends the public store layout with a mailbox X500 DN stored after the server short name's
    ''' terminator.
    ''' </summary>
    Public Class MailboxStoreEntryID
        Inherits PublicStoreEntryID
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(mailboxX500 As String, serverShortName As String, Optional OpenTypeFlags As PR_PROFILE_OPEN_FLAGS = PR_PROFILE_OPEN_FLAGS.OPENSTORE_TAKE_OWNERSHIP)
            ' MailboxX500 is set first, right after the template's server name; the
            ' ServerShortName setter then keeps everything after the old name, so the DN moves
            ' along with the new name.
            Me.Bytes = EntryID.FromHexString("0000000038A1BB1005E5101AA1BB08002B2A56C20000454D534D44422E444C4C00000000000000001B55FA20AA6611CD9BC800AA002FC45A0C0000005345525645524E414D45005835303000").ToArray()
            Me.MailboxX500 = mailboxX500
            Me.ServerShortName = serverShortName
            Me.MDBOpenFlags = OpenTypeFlags
        End Sub
        Public Sub New(bytes As Byte())
            ' The array is used as given, without any check.
            Me.Bytes = bytes
        End Sub

        Public Property MailboxX500 As String
            Get
                Dim buffer2(255) As Byte
                Dim ServerShortName = Me.ServerShortName
                ' The terminator is counted only for a non-empty name, so with no name the DN is
                ' read from ServerShortNameOffset itself.
                If Not String.IsNullOrEmpty(ServerShortName) Then ServerShortName &= vbNullChar
                'Too much links in the chain... but I ned to find out if there is AUX info attached
                Dim mailbox_DN_v_offset As Integer = Me.ServerShortNameOffset + ServerShortName.Length
                If mailbox_DN_v_offset >= Bytes.Length Then Return ""

                'Handle AUX details - aftre the server short name is the AUX bytes
                'There is no length anywhere... so try and find the mailbox X500 fron the AUX
                Dim MagicBytes = New Byte(3) {}
                ' When the four bytes after the name equal PublicStoreEntryIDv2.V2MagicTokenConst,
                ' the data there is taken as not being a DN and an empty string is returned.
                If Bytes.Length >= mailbox_DN_v_offset + 4 Then
                    For v As Integer = 0 To 3
                        MagicBytes(v) = Bytes(mailbox_DN_v_offset + v)
                    Next
                    If BitConverter.ToInt32(MagicBytes, 0) = PublicStoreEntryIDv2.V2MagicTokenConst Then
                        Return ""
                    End If
                End If

                ' Copies at most 256 bytes, stopping at the first zero; Trim then strips the
                ' unused zero tail of buffer2.
                For i As Integer = 0 To 255
                    If Bytes(mailbox_DN_v_offset + i) = 0 Then
                        Exit For
                    Else
                        buffer2(i) = Bytes(mailbox_DN_v_offset + i)
                    End If
                Next

                MailboxX500 = System.Text.Encoding.Default.GetString(buffer2).Trim(vbNullChar)
            End Get
            Set(value As String)
                ' ServerShortNameOffset + length as an upper bound gives one extra element, so the
                ' head covers the name and its terminator.
                Dim beginning(Me.ServerShortNameOffset + Me.ServerShortName.Length) As Byte
                Dim newMailbox_DN = System.Text.Encoding.Default.GetBytes(If(String.IsNullOrEmpty(value), "", value & vbNullChar))
                ' ending is never filled from Bytes: it is a zero block sized so the total keeps
                ' the old length, e.g. old length 120, head 70, new DN 30 gives 20 zero bytes;
                ' when the DN does not fit, ending is empty and the array grows.
                Dim ending_Length As Integer = Me.Bytes.Length - beginning.Length - newMailbox_DN.Length - 1
                If ending_Length < 0 Then ending_Length = -1
                Dim ending As Byte() = New Byte(ending_Length) {}
                Buffer.BlockCopy(Bytes, 0, beginning, 0, beginning.Length)
                ReDim Me.Bytes(beginning.Length + newMailbox_DN.Length + ending.Length - 1)
                Buffer.BlockCopy(beginning, 0, Bytes, 0, beginning.Length)
                ' The lengths are used as Booleans, true when nonzero, so an empty value writes no
                ' DN bytes and an empty ending writes nothing.
                If newMailbox_DN.Length Then
                    Buffer.BlockCopy(newMailbox_DN, 0, Bytes, beginning.Length, newMailbox_DN.Length)
                End If
                If ending.Length Then
                    Buffer.BlockCopy(ending, 0, Bytes, beginning.Length + newMailbox_DN.Length, ending.Length)
                End If
            End Set
        End Property
    End Class
End Namespace

' Reads and writes the version-2 block of a store entry ID, which sits at V2Offset after the
' server short name and mailbox DN. The block holds a 20-byte header (magic token, size, version,
' server-DN offset, FQDN offset), then the server DN in the ANSI code page and the FQDN in UTF-16.
' The header offsets are relative to V2Offset. The ServerDN and ServerFQDN setters each rebuild
' the array past the header and re-encode the other string so that both stay in place.
Imports System.Text

Namespace EIDs
Public Class PublicStoreEntryIDv2
	Inherits MailboxStoreEntryID

	Friend Shared V2MagicTokenConst As Integer = -215927336
	Friend Shared V2MagicTokenString As String = "D83521F3"

	Public Sub New()
	End Sub

	''' <summary>
	''' Bytes whose open flags lack OPENSTORE_PUBLIC are rejected with a FormatException.
	''' </summary>
	Public Sub New(entryBytes As Byte())
		Bytes = entryBytes
		If (MDBOpenFlags And Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC) = 0 Then
			Throw New FormatException("The EntryID bytes provided do not represent a public folder EntryID")
		End If
	End Sub

	Public Sub New(ServerDN As String, ExchangeServerName As String, ServerFQDN As String, StoreFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS)
		ReDim Bytes(46)
		' The template bytes supply the fixed layout, and the assignments below overwrite the type
		' GUID, flags, names and V2 fields.
		Bytes = EntryID.HexToBytes("0000000038A1BB1005E5101AA1BB08002B2A56C20000454D534D44422E444C4C00000000000000001002831C66AACD119BC800AA002FC45A0600000053455256455253484F52544E414D4500D83521F3160000000100000060000000630000002F2F002F002F0000000000")
		MDBTypeGuid = Mapi.NET.MapiGuids.Guids.UID_StorePublic
		If (StoreFlags And Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC) = 0 Then
			StoreFlags = StoreFlags Or Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC
		End If
		MDBOpenFlags = StoreFlags
		ServerShortName = ExchangeServerName
		' ServerDN is set before ServerFQDN because the FQDN setter copies the 20-byte header
		' without padding, and the DN setter has already padded it.
		Me.ServerDN = ServerDN
		Me.ServerFQDN = ServerFQDN
		V2MagicToken = V2MagicTokenConst
	End Sub

	Protected ReadOnly Property V2Offset As Integer
		Get
			Dim mailbox As String = MailboxX500
			If Not String.IsNullOrEmpty(mailbox) Then mailbox &= vbNullChar
			' The derivation matches the V3 block: short-name offset, the name and its terminator,
			' then the mailbox DN plus a null only when the DN is non-empty.
			Return ServerShortNameOffset + ServerShortName.Length + 1 + mailbox.Length
		End Get
	End Property

	Public Property V2MagicToken As Integer
		Get
			Return BitConverter.ToInt32(Bytes, V2Offset)
		End Get
		Set(value As Integer)
			' Grows by four bytes only, which is enough only when the array already reaches
			' V2Offset.
			If V2Offset + 4 > Bytes.Length Then
				Dim grown(Bytes.Length + 3) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V2Offset, 4)
		End Set
	End Property

	Protected Property V2Size As Integer
		Get
			Return BitConverter.ToInt32(Bytes, V2Offset + 4)
		End Get
		Set(value As Integer)
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V2Offset + 4, 4)
		End Set
	End Property

	Protected Property V2Version As Integer
		Get
			Return BitConverter.ToInt32(Bytes, V2Offset + 8)
		End Get
		Set(value As Integer)
			If V2Offset + 12 > Bytes.Length Then
				Dim grown(Bytes.Length + 11) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V2Offset + 8, 4)
		End Set
	End Property

	Protected Property ServerDNOffset As Integer
		Get
			Return BitConverter.ToInt32(Bytes, V2Offset + 12)
		End Get
		Set(value As Integer)
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V2Offset + 12, 4)
		End Set
	End Property

	Protected Property ServerFQDNOffset As Integer
		Get
			' Reads as 0 when the 20-byte header is incomplete.
			If V2Offset + 20 > Bytes.Length Then
				Return 0
			Else
				Return BitConverter.ToInt32(Bytes, V2Offset + 16)
			End If
		End Get
		Set(value As Integer)
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V2Offset + 16, 4)
		End Set
	End Property

	Public Property ServerDN As String
		Get
			' The DN slice runs from its own offset up to the FQDN offset, decoded with the ANSI
			' code page and stripped of nulls.
			Dim data As Byte() = Bytes.Skip(V2Offset + ServerDNOffset).Take(V2Size - ServerDNOffset).ToArray()
			Return Encoding.Default.GetString(data.Take(ServerFQDNOffset - ServerDNOffset).ToArray()).Trim(vbNullChar.ToCharArray())
		End Get
		Set(value As String)
			Dim header(V2Offset + 19) As Byte
			Dim dnBytes As Byte() = Encoding.Default.GetBytes(value & vbNullChar)
			If header.Length > Bytes.Length Then
				Buffer.BlockCopy(Bytes, 0, header, 0, Bytes.Length)
			Else
				Buffer.BlockCopy(Bytes, 0, header, 0, header.Length)
			End If
			' The FQDN is read back before Bytes is replaced so that it survives the rebuild. For
			' example, DN "/o=A" (5 bytes with its null) and FQDN "x.y" (8 bytes) give V2Size 33
			' and an FQDN offset of 25.
			Dim fqdnBytes As Byte() = Encoding.Unicode.GetBytes(ServerFQDN & vbNullChar)
			Bytes = New Byte(header.Length + dnBytes.Length + fqdnBytes.Length - 1) {}
			Buffer.BlockCopy(header, 0, Bytes, 0, header.Length)
			Buffer.BlockCopy(dnBytes, 0, Bytes, header.Length, dnBytes.Length)
			Buffer.BlockCopy(fqdnBytes, 0, Bytes, header.Length + dnBytes.Length, fqdnBytes.Length)
			' V2Size counts the V2 block only: the 20-byte V2 header plus the two strings.
			V2Size = 20 + dnBytes.Length + fqdnBytes.Length
			ServerDNOffset = 20
			ServerFQDNOffset = 20 + dnBytes.Length
		End Set
	End Property

	Public Property ServerFQDN As String
		Get
			' Returns an empty string unless more than four bytes lie beyond the FQDN start;
			' otherwise the rest of the block is decoded as UTF-16.
			If Not (V2Offset + ServerFQDNOffset + 4 < Bytes.Length) Then
				Return ""
			Else
				Dim data As Byte() = Bytes.Skip(V2Offset + ServerFQDNOffset).Take(V2Size - ServerFQDNOffset).ToArray()
				If data.Length = 0 Then
					Return ""
				Else
					Return Encoding.Unicode.GetString(data).Trim(vbNullChar.ToCharArray())
				End If
			End If
		End Get
		Set(value As String)
			Dim header(V2Offset + 19) As Byte
			Dim dnBytes As Byte() = Encoding.Default.GetBytes(ServerDN & vbNullChar)
			Buffer.BlockCopy(Bytes, 0, header, 0, header.Length)
			' Two nulls are appended, so the stored FQDN takes (length + 2) * 2 bytes; the size
			' and offsets are then rewritten as in the ServerDN setter.
			Dim fqdnBytes As Byte() = Encoding.Unicode.GetBytes(value & vbNullChar & vbNullChar)
			Bytes = New Byte(header.Length + dnBytes.Length + fqdnBytes.Length - 1) {}
			Buffer.BlockCopy(header, 0, Bytes, 0, header.Length)
			Buffer.BlockCopy(dnBytes, 0, Bytes, header.Length, dnBytes.Length)
			Buffer.BlockCopy(fqdnBytes, 0, Bytes, header.Length + dnBytes.Length, fqdnBytes.Length)
			V2Size = 20 + dnBytes.Length + fqdnBytes.Length
			ServerDNOffset = 20
			ServerFQDNOffset = 20 + dnBytes.Length
		End Set
	End Property

End Class
End Namespace

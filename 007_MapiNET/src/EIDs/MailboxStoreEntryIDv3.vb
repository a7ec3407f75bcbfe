' Handles a version-3 mailbox store entry ID, where a block at V3Offset follows the base store
' fields: a 16-byte header (magic token, size, version, SMTP offset), then the SMTP address.
' V3Offset is recomputed on every access from the server short name and mailbox DN, so those must
' be set before any V3 field. The setters grow Bytes as needed, and the SmtpAddress setter
' rebuilds everything past the header.
Imports System.Text

Namespace EIDs
Public Class MailboxStoreEntryIDv3
	Inherits MailboxStoreEntryID

	Friend Shared V3MagicTokenConst As Integer = -198031639
	Friend Shared V3MagicTokenString As String = "E94632F4"

	Public Sub New()
	End Sub

	Public Sub New(entryBytes As Byte())
		Bytes = entryBytes
	End Sub

	Public Sub New(SmtpAddress As String, MailboxDN As String, StoreFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS, Optional PublicFolders As Boolean = False)
		Me.New(SmtpAddress, SmtpAddress, MailboxDN, StoreFlags, PublicFolders)
	End Sub

	''' <summary>
	''' DLLFileName is set first because the GUID and flag offsets depend on it. SmtpAddress is set
	''' last because its setter drops the bytes after the header and rewrites V3Size and SmtpOffset.
	''' </summary>
	Public Sub New(SmtpAddress As String, ExchangeServerName As String, MailboxDN As String, StoreFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS, Optional PublicFolders As Boolean = False)
		DLLFileName = "EMSMDB.DLL"
		ProviderGUID = New Guid("10BBA138-E505-1A10-A1BB-08002B2A56C2")
		If PublicFolders Then
			MDBTypeGuid = New Guid("1002831C-66AA-CD11-9BC8-00AA002FC45A")
			If (StoreFlags And Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC) = 0 Then
				StoreFlags = StoreFlags Or Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC
			End If
		Else
			MDBTypeGuid = New Guid("20FA551B-66AA-CD11-9BC8-00AA002FC45A")
		End If
		If MailboxDN.EndsWith("Microsoft Private MDB") Then
			MailboxDN = MailboxDN.Substring(0, MailboxDN.LastIndexOf("/"))
		End If
		If MailboxDN.EndsWith("Microsoft Public MDB") Then
			MailboxDN = MailboxDN.Substring(0, MailboxDN.LastIndexOf("/"))
		End If
		MDBOpenFlags = StoreFlags
		ServerShortName = ExchangeServerName
		MailboxX500 = MailboxDN
		V3MagicToken = V3MagicTokenConst
		V3Version = 2
		Me.SmtpAddress = SmtpAddress
	End Sub

	''' <summary>
	''' Example: a short-name offset of 60, short name "EX1" and mailbox "/o=A" give 60 + 3 + 1 + 5
	''' = 69; an empty mailbox adds nothing, not even a terminator.
	''' </summary>
	Protected ReadOnly Property V3Offset As Integer
		Get
			Dim mailbox As String = MailboxX500
			If Not String.IsNullOrEmpty(mailbox) Then mailbox &= vbNullChar
			Return ServerShortNameOffset + ServerShortName.Length + 1 + mailbox.Length
		End Get
	End Property

	''' <summary>
	''' The value is relative to V3Offset, not to the array start, and reads as 0 when the header is
	''' incomplete, as V3MagicToken does.
	''' </summary>
	Protected Property SmtpOffset As Integer
		Get
			If V3Offset + 16 > Bytes.Length Then
				Return 0
			Else
				Return BitConverter.ToInt32(Bytes, V3Offset + 12)
			End If
		End Get
		Set(value As Integer)
			If Not (V3Offset + 16 < Bytes.Length) Then
				Dim grown(V3Offset + 16) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V3Offset + 12, 4)
		End Set
	End Property

	Public Property V3MagicToken As Integer
		Get
			If V3Offset + 4 > Bytes.Length Then
				Return 0
			Else
				Return BitConverter.ToInt32(Bytes, V3Offset)
			End If
		End Get
		Set(value As Integer)
			If Not (V3Offset + 4 < Bytes.Length) Then
				Dim grown(V3Offset + 4) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V3Offset, 4)
		End Set
	End Property

	Protected Property V3Version As Integer
		Get
			Return BitConverter.ToInt32(Bytes, V3Offset + 8)
		End Get
		Set(value As Integer)
			If Not (V3Offset + 8 + 4 < Bytes.Length) Then
				Dim grown(V3Offset + 12) As Byte
				Buffer.BlockCopy(Bytes, 0, grown, 0, Bytes.Length)
				Bytes = grown
			End If
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V3Offset + 8, 4)
		End Set
	End Property

	''' <summary>
	''' Counts from V3Offset: 16 header bytes plus the SMTP bytes. The setter never grows the array,
	''' so the SmtpAddress setter allocates first.
	''' </summary>
	Protected Property V3Size As Integer
		Get
			Return BitConverter.ToInt32(Bytes, V3Offset + 4)
		End Get
		Set(value As Integer)
			Buffer.BlockCopy(BitConverter.GetBytes(value), 0, Bytes, V3Offset + 4, 4)
		End Set
	End Property

	Public Property SmtpAddress As String
		Get
			Dim data As Byte() = Bytes.Skip(V3Offset + SmtpOffset).Take(V3Size - SmtpOffset).ToArray()
			' Two trailing zero bytes mean UTF-16; otherwise the default ANSI code page is used.
			If data(data.Length - 1) = 0 AndAlso data(data.Length - 2) = 0 Then
				Return Encoding.Unicode.GetString(Bytes, V3Offset + SmtpOffset, V3Size - SmtpOffset).Trim(vbNullChar.ToCharArray())
			Else
				Return Encoding.Default.GetString(Bytes, V3Offset + SmtpOffset, V3Size - SmtpOffset).Trim(vbNullChar.ToCharArray())
			End If
		End Get
		Set(value As String)
			Dim header(V3Offset + 15) As Byte
			Dim smtpBytes As Byte() = Encoding.Unicode.GetBytes(value & vbNullChar & vbNullChar)
			If header.Length > Bytes.Length Then
				Buffer.BlockCopy(Bytes, 0, header, 0, Bytes.Length)
			Else
				Buffer.BlockCopy(Bytes, 0, header, 0, header.Length)
			End If
			Bytes = New Byte(header.Length + smtpBytes.Length - 1) {}
			Buffer.BlockCopy(header, 0, Bytes, 0, header.Length)
			Buffer.BlockCopy(smtpBytes, 0, Bytes, header.Length, smtpBytes.Length)
			V3Size = 16 + (value.Length + 2) * 2
			SmtpOffset = 16
		End Set
	End Property

End Class
End Namespace

' Version-3 store entry ID for public folders: each constructor either sets OPENSTORE_PUBLIC or
' requires it, and the byte constructor throws FormatException when it is absent.
Namespace EIDs
Public Class PublicStoreEntryIDv3
	Inherits MailboxStoreEntryIDv3

	Public Sub New()
		MDBOpenFlags = Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC
	End Sub

	Public Sub New(entryBytes As Byte())
		Bytes = entryBytes
		If (MDBOpenFlags And Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC) = 0 Then
			Throw New FormatException("The EntryID bytes provided do not represent a public folder EntryID")
		End If
	End Sub

	Public Sub New(SmtpAddress As String, MailboxDN As String, StoreFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS)
		' The SMTP address doubles as the server short name.
		Me.New(SmtpAddress, SmtpAddress, MailboxDN, StoreFlags)
	End Sub

	''' <summary>
	''' Works like the mailbox V3 constructor but with a fixed type GUID. It trims a trailing store
	''' name from the DN and writes SmtpAddress last, so that its rebuild of the V3 block happens
	''' after the names that V3Offset depends on are in place.
	''' </summary>
	Public Sub New(SmtpAddress As String, ExchangeServerName As String, MailboxDN As String, StoreFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS)
		DLLFileName = "EMSMDB.DLL"
		ProviderGUID = New Guid("10BBA138-E505-1A10-A1BB-08002B2A56C2")
		MDBTypeGuid = New Guid("1002831C-66AA-CD11-9BC8-00AA002FC45A")
		If (StoreFlags And Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC) = 0 Then
			StoreFlags = StoreFlags Or Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC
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
		V3MagicToken = MailboxStoreEntryIDv3.V3MagicTokenConst
		V3Version = 2
		Me.SmtpAddress = SmtpAddress
	End Sub

End Class
End Namespace

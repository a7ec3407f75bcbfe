' Builds a version-2 mailbox store entry ID from server and mailbox names. It picks the private or
' public store type from PublicFolders and writes each field through the inherited setters.
Namespace EIDs
Public Class MailboxStoreEntryIDv2
	Inherits PublicStoreEntryIDv2

	Friend Sub New()
	End Sub

	Public Sub New(ServerDN As String, ExchangeServerName As String, ServerFQDN As String, MailboxDN As String, StoreFlags As Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS, Optional PublicFolders As Boolean = False)
		ReDim Bytes(46)
		ProviderGUID = Mapi.NET.MapiGuids.Guids.UID_WrappedStoreProvider
		DLLFileName = "EMSMDB.DLL"
		If PublicFolders Then
			MDBTypeGuid = Mapi.NET.MapiGuids.Guids.UID_StorePublic
			If (StoreFlags And Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC) = 0 Then
				StoreFlags = StoreFlags Or Mapi.NET.Flags.PR_PROFILE_OPEN_FLAGS.OPENSTORE_PUBLIC
			End If
		Else
			MDBTypeGuid = Mapi.NET.MapiGuids.Guids.UID_StorePrivate
		End If
		' A DN ending in the store's own name is cut back to its parent, so
		' "/o=A/cn=S/cn=Microsoft Private MDB" becomes "/o=A/cn=S".
		If MailboxDN.EndsWith("Microsoft Private MDB") Then
			MailboxDN = MailboxDN.Substring(0, MailboxDN.LastIndexOf("/"))
		End If
		If MailboxDN.EndsWith("Microsoft Public MDB") Then
			MailboxDN = MailboxDN.Substring(0, MailboxDN.LastIndexOf("/"))
		End If
		MDBOpenFlags = StoreFlags
		ServerShortName = ExchangeServerName
		' ServerShortName and MailboxX500 are written before the V2 fields because V2Offset is
		' computed from their lengths.
		MailboxX500 = MailboxDN
		V2MagicToken = PublicStoreEntryIDv2.V2MagicTokenConst
		V2Version = 1
		Me.ServerDN = ServerDN
		Me.ServerFQDN = ServerFQDN
	End Sub

End Class
End Namespace

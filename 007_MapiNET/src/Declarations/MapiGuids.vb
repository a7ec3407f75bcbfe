Namespace MapiGuids
''' <summary>
''' Interface IDs and provider/profile-section UIDs. Every public field must be a Guid: IUnknown's
''' shared constructor reads all of them to name interfaces. MAPI UIDs (MAPIUID, 16 raw bytes) are
''' built from their byte string, so that the Guid's memory layout equals those bytes.
''' </summary>
Public NotInheritable Class Guids
    Private Sub New()
    End Sub

    Private Shared Function Uid(hex As String) As Guid
        Dim b(15) As Byte
        For i = 0 To 15
            b(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return New Guid(b)
    End Function

    Private Shared Function Ole(data1 As Integer) As Guid
        Return New Guid(data1, 0, 0, &HC0, 0, 0, 0, 0, 0, 0, &H46)
    End Function

    Public Shared ReadOnly IID_IUnknown As Guid = Ole(&H0)
    Public Shared ReadOnly IID_IMalloc As Guid = Ole(&H2)
    Public Shared ReadOnly IID_ILockbytes As Guid = Ole(&HA)
    Public Shared ReadOnly IID_IStorage As Guid = Ole(&HB)
    Public Shared ReadOnly IID_IStream As Guid = Ole(&HC)
    Public Shared ReadOnly IID_IEnumSTATSTG As Guid = Ole(&HD)
    Public Shared ReadOnly IID_IMAPISession As Guid = Ole(&H20300)
    Public Shared ReadOnly IID_IMAPITable As Guid = Ole(&H20301)
    Public Shared ReadOnly IID_IMAPIAdviseSink As Guid = Ole(&H20302)
    Public Shared ReadOnly IID_IMAPIProp As Guid = Ole(&H20303)
    Public Shared ReadOnly IID_IProfSect As Guid = Ole(&H20304)
    Public Shared ReadOnly IID_IMsgStore As Guid = Ole(&H20306)
    Public Shared ReadOnly IID_IMessage As Guid = Ole(&H20307)
    Public Shared ReadOnly IID_IAttachment As Guid = Ole(&H20308)
    Public Shared ReadOnly IID_IAddrBook As Guid = Ole(&H20309)
    Public Shared ReadOnly IID_IMailUser As Guid = Ole(&H2030A)
    Public Shared ReadOnly IID_IMAPIContainer As Guid = Ole(&H2030B)
    Public Shared ReadOnly IID_IMAPIFolder As Guid = Ole(&H2030C)
    Public Shared ReadOnly IID_IABContainer As Guid = Ole(&H2030D)
    Public Shared ReadOnly IID_IDistList As Guid = Ole(&H2030E)
    Public Shared ReadOnly IID_IMAPIPropData As Guid = Ole(&H2031A)
    Public Shared ReadOnly IID_IProfAdmin As Guid = Ole(&H2031C)
    Public Shared ReadOnly IID_IMsgServiceAdmin As Guid = Ole(&H2031D)
    Public Shared ReadOnly IID_IMAPIProgress As Guid = Ole(&H2031F)
    Public Shared ReadOnly IID_IProviderAdmin As Guid = Ole(&H20325)
    Public Shared ReadOnly IID_IStreamDocfile As Guid = Ole(&H2032A)
    Public Shared ReadOnly IID_MailMessage As Guid = Ole(&H20D0B)
    Public Shared ReadOnly PropSet_Appointment As Guid = Ole(&H62002)
    Public Shared ReadOnly PropSet_Common As Guid = Ole(&H62008)
    Public Shared ReadOnly PropSet_Meeting As Guid = New Guid("6ED8DA90-450B-101B-98DA-00AA003F1305")
    Public Shared ReadOnly IID_IMsgServiceAdmin2 As Guid = New Guid("53BC2EC0-D953-11CD-9752-00AA004AE40E")
    Public Shared ReadOnly IID_IExchangeModifyTable As Guid = New Guid("2D734CB0-53FD-101B-B19D-08002B3056E3")
    Public Shared ReadOnly IID_IExchangeExportChanges As Guid = New Guid("A3EA9CC0-D1B2-11CD-80FC-00AA004BBA0B")
    Public Shared ReadOnly IID_IExchangeImportContentsChanges As Guid = New Guid("F75ABFA0-D0E0-11CD-80FC-00AA004BBA0B")
    ' The next four IIDs are written from memory, not checked against a header.
    Public Shared ReadOnly IID_IExchangeExportChanges2 As Guid = New Guid("387CCAA4-0EE9-4F09-A2C4-5A8F7F4D2B6B")
    Public Shared ReadOnly IID_IExchangeExportChanges3 As Guid = New Guid("A0B4D56F-21E7-4AE5-B2AB-A0A0B1A0D7C5")
    Public Shared ReadOnly IID_IExchangeFastTransfer As Guid = New Guid("FF7DB070-0F5E-11CE-A0A1-00AA006BC1F7")
    Public Shared ReadOnly IID_IExchangeFavorites As Guid = New Guid("CE6B1440-A6B1-11CE-9E57-00AA006D9FF3")
    ''' <summary>The Exchange global profile section (same UID as PS_Global).</summary>
    Public Shared ReadOnly IID_Capone_Prof As Guid = Uid("13DBB0C8AA05101A9BB000AA002FC45A")
    Public Shared ReadOnly PS_Global As Guid = Uid("13DBB0C8AA05101A9BB000AA002FC45A")
    Public Shared ReadOnly PS_Accounts As Guid = Uid("9375CFF0413111D3B88A00104B2A6676")
    ''' <summary>PR_MDB_PROVIDER values by store kind.</summary>
    Public Shared ReadOnly MDB_PrimaryUser As Guid = Uid("5494A1C0297F101BA58708002B2A2517")
    Public Shared ReadOnly MDB_Delegate As Guid = Uid("9EB4770074E411CE8C5E00AA004254E2")
    Public Shared ReadOnly MDB_Public As Guid = Uid("78B2FA70AFF711CD9BC800AA002FC45A")
    Public Shared ReadOnly MDB_Personal As Guid = Uid("4E495441F9BFB80100AA0037D96E0000")
    ' Not known here: distinct stand-in values, so that no real store is taken for these kinds.
    Public Shared ReadOnly MDB_LocalStore As Guid = Uid("00000000000000000000000000000001")
    Public Shared ReadOnly MDB_PersistStore As Guid = Uid("00000000000000000000000000000002")
    Public Shared ReadOnly MDB_Iris As Guid = Uid("00000000000000000000000000000003")
    ''' <summary>Store kind inside a wrapped store entry ID, as the EIDs classes write it.</summary>
    Public Shared ReadOnly UID_StorePrivate As Guid = Uid("1B55FA20AA6611CD9BC800AA002FC45A")
    Public Shared ReadOnly UID_StorePublic As Guid = Uid("1C830210AA6611CD9BC800AA002FC45A")
    Public Shared ReadOnly UID_StorePersonal As Guid = Uid("4E495441F9BFB80100AA0037D96E0000")
    Public Shared ReadOnly UID_WrappedStoreProvider As Guid = Uid("38A1BB1005E5101AA1BB08002B2A56C2")
    Public Shared ReadOnly UID_AddrBookProvider As Guid = Uid("DCA740C8C042101AB4B908002B2FE182")
End Class
End Namespace

' Lists 32-bit MAPI property tags whose property type is a Unicode string, giving each tag a name
' that can be used wherever a raw tag number is expected. Each value packs a property id in the
' high 16 bits and the property type in the low 16 bits, and every member here ends in &H001F, the
' Unicode string type. The first block uses readable names. The second uses the PR_..._W style of
' the MAPI headers, some members set by naming a readable member and some by repeating the
' literal. Several names share one value, which an enum allows, so a tag turned back into text
' yields only one of its names.
Namespace TagTypes
''' <summary>
''' With UInteger as the base type, tags with the top bit set, such as &amp;H8004001F, are held as
''' large positive numbers rather than negative ones. Casting a member with CUInt gives the raw tag
''' unchanged, and (tag &gt;&gt; 16) and (tag And &amp;HFFFF) recover the id and the type.
''' </summary>
Public Enum UniStrings As UInteger
    ''' <summary>
    ''' Worked split: &amp;H3A00001F &gt;&gt; 16 gives &amp;H3A00 as the property id, and
    ''' &amp;H3A00001F And &amp;HFFFF gives &amp;H001F as the type.
    ''' </summary>
    Account = &H3A00001F
    AddressBookDisplayNamePrintable = &H39FF001F
    ''' <summary>
    ''' Any literal of &amp;H80000000 or above needs the UI suffix. Without it VB reads the hex as
    ''' an Integer, so &amp;H802D001F would be -2144534497, which cannot be stored in a UInteger
    ''' enum and fails at compile time.
    ''' </summary>
    AddressBookExtensionAttribute1 = &H802D001FUI
    AddressBookExtensionAttribute15 = &H8C61001FUI
    AddressBookFolderPathname = &H8004001FUI
    AddressBookManagerDistinguishedName = &H8005001FUI
    AddressBookObjectDistinguishedName = &H803C001FUI
    AddressBookOrganizationalUnitRootDistinguishedName = &H8CA8001FUI
    AddressBookOrganizationalUnitRootLegacyDN = &H8CA7001FUI
    AddressBookPhoneticCompanyName = &H8C91001FUI
    AddressBookPhoneticDepartmentName = &H8C90001FUI
    AddressBookPhoneticDisplayName = &H8C92001FUI
    AddressBookPhoneticGivenName = &H8C8E001FUI
    AddressBookPhoneticSurname = &H8C8F001FUI
    ''' <summary>
    ''' A leading zero changes nothing: &amp;H0809001F and &amp;H809001F are the same value, with id
    ''' &amp;H0809. No suffix is needed because the value is below &amp;H80000000.
    ''' </summary>
    AddressBookRoomDescription = &H0809001F
    AddressBookTargetAddress = &H8011001FUI
    AddressType = &H3002001F
    Anr = &H360C001F
    Assistant = &H3A30001F
    AssistantTelephoneNumber = &H3A2E001F
    AttachContentBase = &H3711001F
    AttachContentId = &H3712001F
    AttachContentLocation = &H3713001F
    AttachExtension = &H3703001F
    AttachFilename = &H3704001F
    AttachLongFilename = &H3707001F
    AttachLongPathname = &H370D001F
    AttachMimeTag = &H370E001F
    AttachPathname = &H3708001F
    AttachPayloadClass = &H371A001F
    AttachPayloadProviderGuidString = &H3719001F
    AttachTransportName = &H370C001F
    ''' <summary>
    ''' A small id still sits in the high word, so the stored value is &amp;H0004001F, which is
    ''' 262175, not 4.
    ''' </summary>
    AutoForwardComment = &H0004001F
    Body = &H1000001F
    BodyContentId = &H1015001F
    BodyContentLocation = &H1014001F
    BodyHtml = &H1013001F
    Business2TelephoneNumber = &H3A1B001F
    BusinessFaxNumber = &H3A24001F
    BusinessHomePage = &H3A51001F
    BusinessTelephoneNumber = &H3A08001F
    CallbackTelephoneNumber = &H3A02001F
    CallId = &H6806001F
    CarTelephoneNumber = &H3A1E001F
    Comment = &H3004001F
    CompanyMainTelephoneNumber = &H3A57001F
    CompanyName = &H3A16001F
    ComputerNetworkName = &H3A49001F
    ContainerClass = &H3613001F
    ConversationTopic = &H0070001F
    Country = &H3A26001F
    CreatorName = &H3FF8001F
    CreatorSimpleDispName = &H4038001F
    CustomerId = &H3A4A001F
    DepartmentName = &H3A18001F
    DisplayBcc = &H0E02001F
    DisplayCc = &H0E03001F
    DisplayName = &H3001001F
    DisplayNamePrefix = &H3A45001F
    DisplayTo = &H0E04001F
    EmailAddress = &H3003001F
    ''' <summary>
    ''' The same suffix rule as above applies here: id &amp;H8093 is past &amp;H7FFF, so the whole
    ''' tag exceeds the Integer range and keeps UI.
    ''' </summary>
    EmailAddress1 = &H8093001FUI
    FlatURLName = &H670E001F
    FreeBusyMessageEmailAddress = &H6849001F
    FtpSite = &H3A4C001F
    Generation = &H3A05001F
    GivenName = &H3A06001F
    GovernmentIdNumber = &H3A07001F
    Hobbies = &H3A43001F
    Home2TelephoneNumber = &H3A2F001F
    HomeAddressCity = &H3A59001F
    HomeAddressCountry = &H3A5A001F
    HomeAddressPostalCode = &H3A5B001F
    HomeAddressPostOfficeBox = &H3A5E001F
    HomeAddressStateOrProvince = &H3A5C001F
    HomeAddressStreet = &H3A5D001F
    HomeFaxNumber = &H3A25001F
    HomeTelephoneNumber = &H3A09001F
    Initials = &H3A0A001F
    InReplyToId = &H1042001F
    InternetMessageId = &H1035001F
    InternetReferences = &H1039001F
    InternetReturnPath = &H1046001F
    IsdnNumber = &H3A2D001F
    Keyword = &H3A0B001F
    Language = &H3A0C001F
    LastModifierName = &H3FFA001F
    LastModifierSimpleDispName = &H4039001F
    LISErrorItemUrl = &H65AD001F
    LISErrorLogUrl = &H6570001F
    LISErrorSourceUrl = &H65AE001F
    LISModifiedPropertyList = &H65AF001F
    ListHelp = &H1043001F
    ListSubscribe = &H1044001F
    ListUnsubscribe = &H1045001F
    Locality = &H3A27001F
    Location = &H3A0D001F
    MailboxOwnerName = &H661C001F
    ManagerName = &H3A4E001F
    MemberName = &H6672001F
    ''' <summary>
    ''' Members are ordered by name, not by value, so adjacent lines can hold far-apart tags, such
    ''' as &amp;H001A001F here and &amp;H3A0F001F on the next line.
    ''' </summary>
    MessageClass = &H001A001F
    MessageHandlingSystemCommonName = &H3A0F001F
    MiddleName = &H3A44001F
    ModernAuthObjectID = &H3D1D001F
    ModernAuthUpn = &H3D16001F
    MobileTelephoneNumber = &H3A1C001F
    NextSendAcct = &H0E29001F
    Nickname = &H3A4F001F
    NormalizedSubject = &H0E1D001F
    OfficeLocation = &H3A19001F
    OfflineAddressBookName = &H6800001F
    OrganizationalIdNumber = &H3A10001F
    OriginalAuthorName = &H004D001F
    OriginalDisplayBcc = &H0072001F
    OriginalDisplayCc = &H0073001F
    OriginalDisplayName = &H3A13001F
    OriginalDisplayTo = &H0074001F
    OriginalInternetMessageID = &H1046001F
    OriginalMessageClass = &H004B001F
    OriginalMessageId = &H1046001F
    OriginalSenderAddressType = &H0066001F
    OriginalSenderEmailAddress = &H0067001F
    OriginalSenderName = &H005A001F
    OriginalSentRepresentingAddressType = &H0068001F
    OriginalSentRepresentingEmailAddress = &H0069001F
    OriginalSentRepresentingName = &H005D001F
    OriginalSubject = &H0049001F
    OtherAddressCity = &H3A5F001F
    OtherAddressCountry = &H3A60001F
    OtherAddressPostalCode = &H3A61001F
    OtherAddressPostOfficeBox = &H3A64001F
    OtherAddressStateOrProvince = &H3A62001F
    OtherAddressStreet = &H3A63001F
    OtherTelephoneNumber = &H3A1F001F
    PagerTelephoneNumber = &H3A21001F
    PersonalHomePage = &H3A50001F
    PostalAddress = &H3A15001F
    PostalCode = &H3A2A001F
    PostOfficeBox = &H3A2B001F
    PrimaryFaxNumber = &H3A23001F
    PrimarySendAccount = &H0E28001F
    PrimaryTelephoneNumber = &H3A1A001F
    Profession = &H3A46001F
    ProviderDisplayName = &H3418001F
    ProviderIcon = &H3417001F
    PstPasswordSzNew = &H6704001F
    PstPasswordSzOld = &H6703001F
    PstPath = &H6700001F
    PstPathHint = &H6771001F
    PublicFolderAdministrativeDescription = &H671C001F
    PurportedSenderDomain = &H4083001F
    RadioTelephoneNumber = &H3A1D001F
    RcvdRepresentingSimpleDispName = &H4035001F
    ReadReceiptAddrType = &H4029001F
    ReadReceiptDisplayName = &H402B001F
    ReadReceiptEmailAddress = &H402A001F
    ''' <summary>
    ''' ReadReceiptName repeats &amp;H402B001F from ReadReceiptDisplayName, and both names compile
    ''' to one value. Comparing either name against a tag read back succeeds. Enum.GetName or
    ''' ToString on that value returns just one of the two names, and calling code should not depend
    ''' on which one.
    ''' </summary>
    ReadReceiptName = &H402B001F
    ReceivedByAddressType = &H0075001F
    ReceivedByEmailAddress = &H0076001F
    ReceivedByName = &H0040001F
    ReceivedRepresentingAddressType = &H0077001F
    ReceivedRepresentingEmailAddress = &H0078001F
    ReceivedRepresentingName = &H0044001F
    RecipientDisplayName = &H5FF6001F
    RecipientSipUri = &H5FE5001F
    ReferredByName = &H3A47001F
    ReplyRecipientNames = &H0050001F
    ReportDisposition = &H0080001F
    ReportDispositionMode = &H0081001F
    ReportName = &H003A001F
    ReportText = &H1001001F
    RtfSyncBodyTag = &H1008001F
    RuleMessageName = &H65EC001F
    RuleMessageProvider = &H65EB001F
    ''' <summary>
    ''' RuleMsgProvider is a second spelling for &amp;H65EB001F, the value of RuleMessageProvider.
    ''' Enum.Parse on either name yields the same tag.
    ''' </summary>
    RuleMsgProvider = &H65EB001F
    RuleName = &H6682001F
    RuleProvider = &H6681001F
    SecurityDescriptorAsXml = &H0E6A001F
    SenderAddressType = &H0C1E001F
    SenderEmailAddress = &H0C1F001F
    SenderName = &H0C1A001F
    SenderSimpleDispName = &H4030001F
    SenderSMTPAddress = &H5D01001F
    SenderTelephoneNumber = &H6802001F
    SentRepresentingAddressType = &H0064001F
    SentRepresentingEmailAddress = &H0065001F
    SentRepresentingName = &H0042001F
    SentRepresentingSimpleDispName = &H4031001F
    SentRepresentingSmtpAddress = &H5D02001F
    ServiceInstallId = &H3D13001F
    SmtpAddress = &H39FE001F
    SpamJunkSenders = &H041A001F
    SpamTrustedRecipients = &H0419001F
    SpamTrustedSenders = &H0418001F
    SpouseName = &H3A48001F
    ''' <summary>
    ''' The six Sql members use ids &amp;H65D0 to &amp;H65D5 in this order: Sql, SqlSelect, SqlFrom,
    ''' SqlWhere, SqlOrder, SqlGroup. They are listed alphabetically instead.
    ''' </summary>
    Sql = &H65D0001F
    SqlFrom = &H65D2001F
    SqlGroup = &H65D5001F
    SqlOrder = &H65D4001F
    SqlSelect = &H65D1001F
    SqlWhere = &H65D3001F
    StateOrProvince = &H3A28001F
    StreetAddress = &H3A29001F
    Subject = &H0037001F
    SubjectPrefix = &H003D001F
    Surname = &H3A11001F
    TelecommunicationsDeviceForDeafTelephoneNumber = &H3A4B001F
    TelexNumber = &H3A2C001F
    TemporaryDefaultDocument = &H3F20001F
    TextAttachmentCharset = &H371B001F
    Title = &H3A17001F
    TransmitableDisplayName = &H3A20001F
    TransportMessageHeaders = &H007D001F
    URLCompName = &H10F3001F
    URLName = &H6707001F
    ViewDescriptorName = &H7006001F
    ViewDescriptorStrings = &H7002001F
    VoiceMessageAttachmentOrder = &H6805001F
    VoiceMessageSenderName = &H6803001F
    WlinkGroupName = &H6851001F

    ''' <summary>
    ''' From here the names follow the PR_..._W form. The W suffix does not select a different
    ''' encoding, because every tag in the enum already carries type &amp;H001F. This first entry
    ''' repeats the &amp;H39FF001F of AddressBookDisplayNamePrintable.
    ''' </summary>
    PR_7BIT_DISPLAY_NAME_W = &H39FF001F
    PR_ABSTRACT_W = &H3FDA001F
    ''' <summary>
    ''' A member set from another member, like Account here, is fixed at compile time and follows
    ''' that member if its literal is edited. Members that repeat a literal, such as
    ''' PR_ASSISTANT_TELEPHONE_NUMBER_W below, do not follow, so a changed id must be changed in
    ''' each place it is written.
    ''' </summary>
    PR_ACCOUNT_W = Account
    PR_ADDR_CC_W = &H0E98001F
    PR_ADDR_TO_W = &H0E97001F
    PR_ADDRTYPE_W = AddressType
    PR_ADMIN_SECURITY_DESCRIPTOR_AS_XML_W = &H0E6B001F
    PR_ANR_W = Anr
    PR_ASSISTANT_TELEPHONE_NUMBER_W = &H3A2E001F
    PR_ASSISTANT_W = Assistant
    PR_ATTACH_CONTENT_BASE_W = &H3711001F
    PR_ATTACH_CONTENT_ID_W = &H3712001F
    PR_ATTACH_CONTENT_LOCATION_W = &H3713001F
    PR_ATTACH_EXTENSION_W = &H3703001F
    PR_ATTACH_FILENAME_W = &H3704001F
    PR_ATTACH_LONG_FILENAME_W = &H3707001F
    PR_ATTACH_LONG_PATHNAME_W = &H370D001F
    PR_ATTACH_MIME_TAG_W = &H370E001F
    PR_ATTACH_PATHNAME_W = &H3708001F
    PR_ATTACH_PAYLOAD_CLASS_W = &H371A001F
    PR_ATTACH_PAYLOAD_PROV_GUID_STR_W = &H3719001F
    PR_ATTACH_TRANSPORT_NAME_W = &H370C001F
    PR_AUTO_FORWARD_COMMENT_W = AutoForwardComment
    PR_BEEPER_TELEPHONE_NUMBER_W = &H3A21001F
    PR_BODY_CONTENT_ID_W = &H1015001F
    PR_BODY_CONTENT_LOCATION_W = &H1014001F
    PR_BODY_HTML_W = &H1013001F
    PR_BODY_W = &H1000001F
    PR_BUSINESS_ADDRESS_CITY_W = &H3A27001F
    PR_BUSINESS_ADDRESS_COUNTRY_W = &H3A26001F
    ''' <summary>
    ''' Without the _W suffix this name still holds a Unicode-typed tag. It is the same
    ''' &amp;H3A27001F as Locality, PR_BUSINESS_ADDRESS_CITY_W, PR_BUSINESS_ADDRESS_LOCALITY_W and
    ''' PR_LOCALITY_W, so all five compare equal.
    ''' </summary>
    PR_BUSINESS_ADDRESS_LOCALITY = &H3A27001F
    PR_BUSINESS_ADDRESS_LOCALITY_W = &H3A27001F
    PR_BUSINESS_ADDRESS_POST_OFFICE_BOX_W = &H3A2B001F
    PR_BUSINESS_ADDRESS_POSTAL_CODE_W = &H3A2A001F
    PR_BUSINESS_ADDRESS_STATE_OR_PROVINCE_W = &H3A28001F
    PR_BUSINESS_ADDRESS_STREET_W = &H3A29001F
    PR_BUSINESS_FAX_NUMBER_W = &H3A24001F
    PR_BUSINESS_HOME_PAGE_W = &H3A51001F
    PR_BUSINESS_TELEPHONE_NUMBER_W = &H3A08001F
    PR_BUSINESS2_TELEPHONE_NUMBER_W = &H3A1B001F
    PR_CALLBACK_TELEPHONE_NUMBER_W = &H3A02001F
    PR_CAR_TELEPHONE_NUMBER_W = &H3A1E001F
    ''' <summary>
    ''' The cellular name repeats &amp;H3A1C001F, the value of MobileTelephoneNumber and
    ''' PR_MOBILE_TELEPHONE_NUMBER_W, as a literal rather than a reference.
    ''' </summary>
    PR_CELLULAR_TELEPHONE_NUMBER_W = &H3A1C001F
    PR_COMMENT_W = Comment
    PR_COMPANY_MAIN_PHONE_NUMBER_W = &H3A57001F
    PR_COMPANY_NAME_W = &H3A16001F
    PR_COMPUTER_NETWORK_NAME_W = &H3A49001F
    PR_CONTAB_FOLDER_NAME_W = &H6613001F
    PR_CONTAB_STORE_NAME_W = &H6612001F
    PR_CONTAINER_CLASS_W = ContainerClass
    PR_CONTENT_IDENTIFIER_W = &H0008001F
    PR_CONVERSATION_TOPIC_W = ConversationTopic
    PR_COUNTRY_W = Country
    PR_CREATOR_NAME_W = CreatorName
    PR_CUSTOMER_ID_W = CustomerId
    PR_DEPARTMENT_NAME_W = DepartmentName
    PR_DISPLAY_BCC_W = DisplayBcc
    PR_DISPLAY_CC_W = DisplayCc
    PR_DISPLAY_NAME_PREFIX_W = DisplayNamePrefix
    PR_DISPLAY_NAME_W = DisplayName
    PR_DISPLAY_TO_W = DisplayTo
    PR_DROPDOWN_DISPLAY_NAME_W = &H6003001F
    PR_EMAIL_ADDRESS_W = EmailAddress
    ''' <summary>
    ''' Most PR_EMS_AB_ members use ids from &amp;H8004 upward and so need the UI suffix. The few
    ''' below &amp;H8000, such as the printable display name and room description tags, are written
    ''' without it.
    ''' </summary>
    PR_EMS_AB_ADDRESS_TYPE_W = &H8048001FUI
    PR_EMS_AB_ADMD_W = &H8049001FUI
    PR_EMS_AB_ADMIN_DESCRIPTION_W = &H804A001FUI
    PR_EMS_AB_ADMIN_DISPLAY_NAME_W = &H804B001FUI
    PR_EMS_AB_ADMIN_EXTENSION_DLL_W = &H804C001FUI
    PR_EMS_AB_ALIASED_OBJECT_NAME_W = &H804D001FUI
    PR_EMS_AB_ALT_RECIPIENT_W = &H804E001FUI
    PR_EMS_AB_ANONYMOUS_ACCOUNT_W = &H8C26001FUI
    PR_EMS_AB_ASSOC_PROTOCOL_CFG_NNTP_W = &H81A5001FUI
    PR_EMS_AB_AUTHENTICATION_TO_USE_W = &H819A001FUI
    PR_EMS_AB_AUTHORIZED_DOMAIN_W = &H8054001FUI
    PR_EMS_AB_AUTHORIZED_USER_W = &H8056001FUI
    PR_EMS_AB_AUTOREPLY_MESSAGE_W = &H800A001FUI
    PR_EMS_AB_AUTOREPLY_SUBJECT_W = &H803E001FUI
    PR_EMS_AB_AVAILABLE_DISTRIBUTIONS_W = &H818B001FUI
    PR_EMS_AB_CHARACTER_SET_W = &H8185001FUI
    PR_EMS_AB_COMPUTER_NAME_W = &H8065001FUI
    PR_EMS_AB_COUNTRY_NAME_W = &H8069001FUI
    PR_EMS_AB_DIAGNOSTIC_REG_KEY_W = &H8071001FUI
    ''' <summary>
    ''' This has the same value as PR_7BIT_DISPLAY_NAME_W and AddressBookDisplayNamePrintable. Id
    ''' &amp;H39FF is under &amp;H8000, so the plain literal fits in an Integer and needs no suffix.
    ''' </summary>
    PR_EMS_AB_DISPLAY_NAME_PRINTABLE_W = &H39FF001F
    PR_EMS_AB_DISPLAY_NAME_SUFFIX_W = &H8C44001FUI
    PR_EMS_AB_DMD_NAME_W = &H8C56001FUI
    PR_EMS_AB_DOMAIN_DEF_ALT_RECIP_W = &H8075001FUI
    PR_EMS_AB_DOMAIN_NAME_W = &H8076001FUI
    PR_EMS_AB_DXA_CONF_SEQ_W = &H807E001FUI
    PR_EMS_AB_DXA_IMP_SEQ_W = &H8083001FUI
    PR_EMS_AB_DXA_LOCAL_ADMIN_W = &H8088001FUI
    PR_EMS_AB_DXA_NATIVE_ADDRESS_TYPE_W = &H808A001FUI
    PR_EMS_AB_DXA_PASSWORD_W = &H808C001FUI
    PR_EMS_AB_DXA_PREV_REMOTE_ENTRIES_W = &H8090001FUI
    PR_EMS_AB_DXA_RECIPIENT_CP_W = &H8094001FUI
    PR_EMS_AB_DXA_REMOTE_CLIENT_W = &H8095001FUI
    PR_EMS_AB_DXA_REQ_SEQ_W = &H8096001FUI
    PR_EMS_AB_DXA_REQNAME_W = &H8099001FUI
    PR_EMS_AB_DXA_SVR_SEQ_W = &H809A001FUI
    PR_EMS_AB_EMPLOYEE_NUMBER_W = &H8C67001FUI
    PR_EMS_AB_EMPLOYEE_TYPE_W = &H8C69001FUI
    PR_EMS_AB_ENCRYPT_ALG_SELECTED_NA_W = &H8043001FUI
    PR_EMS_AB_ENCRYPT_ALG_SELECTED_OTHER_W = &H803D001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_1_W = &H802D001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_10_W = &H8036001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_11_W = &H8C57001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_12_W = &H8C58001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_13_W = &H8C59001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_14_W = &H8C60001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_15_W = &H8C61001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_2_W = &H802E001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_3_W = &H802F001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_4_W = &H8030001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_5_W = &H8031001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_6_W = &H8032001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_7_W = &H8033001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_8_W = &H8034001FUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_9_W = &H8035001FUI
    PR_EMS_AB_FOLDER_PATHNAME_W = &H8004001FUI
    PR_EMS_AB_FOLDERS_CONTAINER_W = &H80AE001FUI
    PR_EMS_AB_FORWARDING_ADDRESS_W = &H8C64001FUI
    PR_EMS_AB_GATEWAY_LOCAL_CRED_W = &H80B0001FUI
    PR_EMS_AB_GATEWAY_LOCAL_DESIG_W = &H80B1001FUI
    PR_EMS_AB_GENERATION_QUALIFIER_W = &H8C53001FUI
    PR_EMS_AB_GROUP_BY_ATTR_1_W = &H81B7001FUI
    PR_EMS_AB_GROUP_BY_ATTR_2_W = &H81B8001FUI
    PR_EMS_AB_GROUP_BY_ATTR_3_W = &H81B9001FUI
    PR_EMS_AB_GROUP_BY_ATTR_4_W = &H81BA001FUI
    PR_EMS_AB_GROUP_BY_ATTR_VALUE_DN_W = &H8C1A001FUI
    PR_EMS_AB_GROUP_BY_ATTR_VALUE_STR_W = &H8C19001FUI
    PR_EMS_AB_HELP_FILE_NAME_W = &H803B001FUI
    ''' <summary>
    ''' &amp;HFFF9001F is 4294508575 as an unsigned value, far past the Integer range. It fits here
    ''' only because of the UInteger base type and the UI suffix.
    ''' </summary>
    PR_EMS_AB_HIERARCHY_PATH_W = &HFFF9001FUI
    PR_EMS_AB_HOME_MDB_W = &H8006001FUI
    PR_EMS_AB_HOME_MTA_W = &H8007001FUI
    PR_EMS_AB_HOME_PUBLIC_SERVER_W = &H803F001FUI
    PR_EMS_AB_HOUSE_IDENTIFIER_W = &H8C54001FUI
    PR_EMS_AB_IMPORT_CONTAINER_W = &H80BA001FUI
    PR_EMS_AB_IMPORTED_FROM_W = &H8042001FUI
    PR_EMS_AB_INBOUND_DN_W = &H8C1E001FUI
    PR_EMS_AB_INBOUND_NEWSFEED_W = &H8193001FUI
    PR_EMS_AB_INSADMIN_W = &H81C5001FUI
    PR_EMS_AB_KM_SERVER_W = &H800D001FUI
    PR_EMS_AB_LABELEDURI_W = &H8C51001FUI
    PR_EMS_AB_LANGUAGE_ISO639_W = &H8C6C001FUI
    PR_EMS_AB_LOCAL_BRIDGE_HEAD_ADDRESS_W = &H80C7001FUI
    PR_EMS_AB_LOCAL_BRIDGE_HEAD_W = &H80C6001FUI
    PR_EMS_AB_LOG_FILENAME_W = &H80CA001FUI
    PR_EMS_AB_MAIL_DROP_W = &H8C63001FUI
    PR_EMS_AB_MANAGER_W = &H8005001FUI
    PR_EMS_AB_MODERATOR_W = &H8199001FUI
    PR_EMS_AB_MTA_LOCAL_CRED_W = &H80EF001FUI
    PR_EMS_AB_MTA_LOCAL_DESIG_W = &H80F0001FUI
    PR_EMS_AB_NEWSGROUP_W = &H8198001FUI
    PR_EMS_AB_NNTP_CHARACTER_SET_W = &H817D001FUI
    PR_EMS_AB_NNTP_CONTENT_FORMAT_W = &H8176001FUI
    PR_EMS_AB_NT_MACHINE_NAME_W = &H80F3001FUI
    PR_EMS_AB_OBJ_DIST_NAME_W = &H803C001FUI
    PR_EMS_AB_OFF_LINE_AB_SERVER_W = &H80FA001FUI
    PR_EMS_AB_OUTBOUND_NEWSFEED_W = &H8195001FUI
    PR_EMS_AB_OWA_SERVER_W = &H8C66001FUI
    PR_EMS_AB_OWNER_W = &H800C001FUI
    PR_EMS_AB_PERSONAL_TITLE_W = &H8C6B001FUI
    PR_EMS_AB_PHONETIC_COMPANY_NAME_W = &H8C91001FUI
    PR_EMS_AB_PHONETIC_DEPARTMENT_NAME_W = &H8C90001FUI
    PR_EMS_AB_PHONETIC_DISPLAY_NAME_W = &H8C92001FUI
    PR_EMS_AB_PHONETIC_GIVEN_NAME_W = &H8C8E001FUI
    PR_EMS_AB_PHONETIC_SURNAME_W = &H8C8F001FUI
    PR_EMS_AB_POP_CHARACTER_SET_W = &H8179001FUI
    PR_EMS_AB_POP_CONTENT_FORMAT_W = &H8177001FUI
    PR_EMS_AB_PRMD_W = &H810E001FUI
    PR_EMS_AB_PROXY_GENERATOR_DLL_W = &H810F001FUI
    PR_EMS_AB_RAS_ACCOUNT_W = &H81AD001FUI
    PR_EMS_AB_RAS_CALLBACK_NUMBER_W = &H8115001FUI
    PR_EMS_AB_RAS_PHONE_NUMBER_W = &H8116001FUI
    PR_EMS_AB_RAS_PHONEBOOK_ENTRY_NAME_W = &H8117001FUI
    PR_EMS_AB_RAS_REMOTE_SRVR_NAME_W = &H8118001FUI
    PR_EMS_AB_REMOTE_BRIDGE_HEAD_ADDRESS_W = &H811B001FUI
    PR_EMS_AB_REMOTE_BRIDGE_HEAD_W = &H811A001FUI
    PR_EMS_AB_REMOTE_OUT_BH_SERVER_W = &H811C001FUI
    PR_EMS_AB_REMOTE_SITE_W = &H811D001FUI
    PR_EMS_AB_RESPONSIBLE_LOCAL_DXA_W = &H8123001FUI
    PR_EMS_AB_RID_SERVER_W = &H8124001FUI
    PR_EMS_AB_ROOM_DESCRIPTION_W = &H0809001F
    ''' <summary>
    ''' &amp;HFFFE001F is the highest value in the enum, with id &amp;HFFFE.
    ''' </summary>
    PR_EMS_AB_SERVER_W = &HFFFE001FUI
    PR_EMS_AB_SERVICE_RESTART_MESSAGE_W = &H8135001FUI
    PR_EMS_AB_SITE_FOLDER_SERVER_W = &H8167001FUI
    PR_EMS_AB_SMIME_ALG_SELECTED_NA_W = &H8C35001FUI
    PR_EMS_AB_SMIME_ALG_SELECTED_OTHER_W = &H8C36001FUI
    PR_EMS_AB_STREET_ADDRESS_W = &H813A001FUI
    PR_EMS_AB_SUB_SITE_W = &H817B001FUI
    PR_EMS_AB_TARGET_ADDRESS_W = &H8011001FUI
    PR_EMS_AB_TELEPHONE_PERSONAL_PAGER_W = &H8C68001FUI
    PR_EMS_AB_TRACKING_LOG_PATH_NAME_W = &H8146001FUI
    PR_EMS_AB_TYPE_W = &H8C38001FUI
    PR_EMS_AB_USENET_SITE_NAME_W = &H8189001FUI
    PR_EMS_AB_VIEW_CONTAINER_1_W = &H81BF001FUI
    PR_EMS_AB_VIEW_CONTAINER_2_W = &H81C0001FUI
    PR_EMS_AB_VIEW_CONTAINER_3_W = &H81C1001FUI
    PR_EMS_AB_VIEW_SITE_W = &H81BE001FUI
    PR_EMS_AB_VOICE_MAIL_PASSWORD_W = &H8C3D001FUI
    PR_EMS_AB_VOICE_MAIL_USER_ID_W = &H8C3C001FUI
    PR_EMS_AB_WWW_HOME_PAGE_W = &H8175001FUI
    PR_EMS_AB_X25_REMOTE_MTA_PHONE_W = &H815F001FUI
    PR_EMS_AB_X500_NC_W = &H81A2001FUI
    PR_EMS_AB_X500_RDN_W = &H81A1001FUI
    PR_FLAT_URL_NAME_W = FlatURLName
    PR_FORM_CATEGORY_SUB_W = &H3305001F
    PR_FORM_CATEGORY_W = &H3304001F
    PR_FORM_CONTACT_NAME_W = &H3303001F
    PR_FORM_DESIGNER_NAME_W = &H3308001F
    PR_FORM_VERSION_W = &H3301001F
    PR_FTP_SITE_W = FtpSite
    PR_GENERATION_W = Generation
    PR_GIVEN_NAME_W = GivenName
    PR_GOVERNMENT_ID_NUMBER_W = GovernmentIdNumber
    PR_HOBBIES_W = Hobbies
    PR_HOME_ADDRESS_CITY_W = HomeAddressCity
    PR_HOME_ADDRESS_COUNTRY_W = HomeAddressCountry
    PR_HOME_ADDRESS_POST_OFFICE_BOX_W = HomeAddressPostOfficeBox
    PR_HOME_ADDRESS_POSTAL_CODE_W = HomeAddressPostalCode
    PR_HOME_ADDRESS_STATE_OR_PROVINCE_W = HomeAddressStateOrProvince
    PR_HOME_ADDRESS_STREET_W = HomeAddressStreet
    PR_HOME_FAX_NUMBER_W = HomeFaxNumber
    PR_HOME_TELEPHONE_NUMBER_W = HomeTelephoneNumber
    PR_HOME2_TELEPHONE_NUMBER_W = Home2TelephoneNumber
    PR_IDENTITY_DISPLAY_W = &H3E00001F
    PR_IN_REPLY_TO_ID_W = InReplyToId
    PR_INITIALS_W = Initials
    PR_INTERNET_APPROVED_W = &H1030001F
    PR_INTERNET_CONTROL_W = &H1031001F
    PR_INTERNET_DISTRIBUTION_W = &H1032001F
    PR_INTERNET_FOLLOWUP_TO_W = &H1033001F
    PR_INTERNET_MESSAGE_ID_W = InternetMessageId
    PR_INTERNET_NEWSGROUPS_W = &H1036001F
    PR_INTERNET_NNTP_PATH_W = &H1038001F
    PR_INTERNET_ORGANIZATION_W = &H1037001F
    PR_INTERNET_PRECEDENCE_W = &H1041001F
    PR_INTERNET_REFERENCES_W = InternetReferences
    PR_INTERNET_RETURN_PATH_W = InternetReturnPath
    PR_ISDN_NUMBER_W = IsdnNumber
    PR_KEYWORD_W = Keyword
    PR_LANGUAGE_W = Language
    PR_LANGUAGES_W = &H002F001F
    PR_LAST_MODIFIER_NAME_W = LastModifierName
    PR_LIST_HELP_W = ListHelp
    PR_LIST_SUBSCRIBE_W = ListSubscribe
    PR_LIST_UNSUBSCRIBE_W = ListUnsubscribe
    PR_LOCALITY_W = &H3A27001F
    PR_LOCATION_W = Location
    PR_LOCK_NULL_URL_W = &H380C001F
    PR_MAILBOX_OWNER_NAME_W = MailboxOwnerName
    PR_MANAGER_NAME_W = ManagerName
    PR_MAPIFORM_COMPOSECOMMAND_W = &H682F001F
    PR_MEMBER_NAME_W = MemberName
    PR_MESSAGE_CLASS_W = MessageClass
    PR_MESSAGE_SITE_NAME_W = &H65E7001F
    PR_MHS_COMMON_NAME_W = MessageHandlingSystemCommonName
    PR_MIDDLE_NAME_W = MiddleName
    PR_MOBILE_TELEPHONE_NUMBER_W = &H3A1C001F
    PR_NEWSGROUP_NAME_W = &H0E24001F
    ''' <summary>
    ''' PR_NEXT_SEND_ACCT and PR_PRIMARY_SEND_ACCT drop the _W suffix, yet they point at
    ''' NextSendAcct and PrimarySendAccount. The low word of each is therefore still &amp;H001F.
    ''' </summary>
    PR_NEXT_SEND_ACCT = NextSendAcct
    PR_NICK_NAME_W = &H6001001F
    PR_NICKNAME_W = Nickname
    PR_NNTP_XREF_W = &H1040001F
    PR_NORMALIZED_SUBJECT_W = NormalizedSubject
    PR_NT_SECURITY_DESCRIPTOR_AS_XML_W = &H0E6A001F
    PR_NT_USER_NAME_W = &H66A0001F
    PR_OAB_CONTAINER_GUID_W = &H6802001F
    PR_OAB_DN_W = &H6804001F
    PR_OAB_NAME_W = &H6800001F
    PR_OFFICE_LOCATION_W = OfficeLocation
    ''' <summary>
    ''' Different names reach the same tag through references: PR_OFFICE_TELEPHONE_NUMBER_W resolves
    ''' to &amp;H3A08001F via BusinessTelephoneNumber, the same value as
    ''' PR_BUSINESS_TELEPHONE_NUMBER_W above.
    ''' </summary>
    PR_OFFICE_TELEPHONE_NUMBER_W = BusinessTelephoneNumber
    PR_OFFICE2_TELEPHONE_NUMBER_W = Business2TelephoneNumber
    PR_ORGANIZATIONAL_ID_NUMBER_W = OrganizationalIdNumber
    PR_ORIG_MESSAGE_CLASS_W = OriginalMessageClass
    PR_ORIGINAL_AUTHOR_ADDRTYPE_W = &H0079001F
    PR_ORIGINAL_AUTHOR_EMAIL_ADDRESS_W = &H007A001F
    PR_ORIGINAL_AUTHOR_NAME_W = OriginalAuthorName
    PR_ORIGINAL_DISPLAY_BCC_W = OriginalDisplayBcc
    PR_ORIGINAL_DISPLAY_CC_W = OriginalDisplayCc
    PR_ORIGINAL_DISPLAY_NAME_W = OriginalDisplayName
    PR_ORIGINAL_DISPLAY_TO_W = OriginalDisplayTo
    PR_ORIGINAL_SENDER_ADDRTYPE_W = OriginalSenderAddressType
    PR_ORIGINAL_SENDER_EMAIL_ADDRESS_W = OriginalSenderEmailAddress
    PR_ORIGINAL_SENDER_NAME_W = OriginalSenderName
    PR_ORIGINAL_SENT_REPRESENTING_ADDRTYPE_W = OriginalSentRepresentingAddressType
    PR_ORIGINAL_SENT_REPRESENTING_EMAIL_ADDRESS_W = OriginalSentRepresentingEmailAddress
    PR_ORIGINAL_SENT_REPRESENTING_NAME_W = OriginalSentRepresentingName
    PR_ORIGINAL_SUBJECT_W = OriginalSubject
    PR_ORIGINALLY_INTENDED_RECIP_ADDRTYPE_W = &H007B001F
    PR_ORIGINALLY_INTENDED_RECIP_EMAIL_ADDRESS_W = &H007C001F
    PR_OTHER_ADDRESS_CITY_W = &H3A5F001F
    PR_OTHER_ADDRESS_COUNTRY_W = &H3A60001F
    PR_OTHER_ADDRESS_POST_OFFICE_BOX_W = &H3A64001F
    PR_OTHER_ADDRESS_POSTAL_CODE_W = &H3A61001F
    PR_OTHER_ADDRESS_STATE_OR_PROVINCE_W = &H3A62001F
    PR_OTHER_ADDRESS_STREET_W = &H3A63001F
    PR_OTHER_TELEPHONE_NUMBER_W = &H3A1F001F
    ''' <summary>
    ''' This is a chained reference. PR_PAGER_TELEPHONE_NUMBER_W takes PR_BEEPER_TELEPHONE_NUMBER_W,
    ''' the literal &amp;H3A21001F, which equals PagerTelephoneNumber. Editing the beeper literal
    ''' moves this member too, but not PagerTelephoneNumber.
    ''' </summary>
    PR_PAGER_TELEPHONE_NUMBER_W = PR_BEEPER_TELEPHONE_NUMBER_W
    PR_PARENT_DISPLAY_W = &H0E05001F
    PR_PARENT_URL_NAME_W = &H670D001F
    PR_PERSONAL_HOME_PAGE_W = &H3A50001F
    PR_POST_FOLDER_NAMES_W = &H103C001F
    PR_POST_OFFICE_BOX_W = &H3A2B001F
    PR_POST_REPLY_FOLDER_NAMES_W = &H103E001F
    PR_POSTAL_ADDRESS_W = &H3A15001F
    PR_POSTAL_CODE_W = &H3A2A001F
    PR_PREFERRED_BY_NAME_W = &H3A47001F
    PR_PREVIEW_UNREAD_W = &H3FD8001F
    PR_PREVIEW_W = &H3FD9001F
    PR_PRIMARY_FAX_NUMBER_W = &H3A23001F
    PR_PRIMARY_SEND_ACCT = PrimarySendAccount
    PR_PRIMARY_TELEPHONE_NUMBER_W = PrimaryTelephoneNumber
    PR_PROFESSION_W = Profession
    ''' <summary>
    ''' PR_PROFILE_AUTH_USER_W and PR_NT_USER_NAME_W are separate literals that hold the same
    ''' &amp;H66A0001F, so the two names are interchangeable as values.
    ''' </summary>
    PR_PROFILE_AUTH_USER_W = &H66A0001F
    PR_PROFILE_HOME_SERVER_FQDN = &H662A001F
    PR_PROFILE_NAME_W = &H3D12001F
    PR_PROFILE_OFFLINE_STORE_PATH_W = &H6610001F
    PR_PROFILE_USER_SMTP_ADDRESS_W = &H6641001F
    ''' <summary>
    ''' Both spellings, with and without _W, refer to ProviderDisplayName, so they stay equal if
    ''' that member changes. The same holds for the two provider icon names below.
    ''' </summary>
    PR_PROVIDER_DISPLAY_NAME = ProviderDisplayName
    PR_PROVIDER_DISPLAY_NAME_W = ProviderDisplayName
    PR_PROVIDER_DISPLAY_W = &H3006001F
    PR_PROVIDER_DLL_NAME_W = &H300A001F
    PR_PROVIDER_ICON = ProviderIcon
    PR_PROVIDER_ICON_W = ProviderIcon
    PR_PST_PATH_HINT_W = PstPathHint
    PR_PST_PATH_W = PstPath
    PR_PST_PW_SZ_NEW_W = PstPasswordSzNew
    PR_PST_PW_SZ_OLD_W = PstPasswordSzOld
    PR_PURPORTED_SENDER_DOMAIN = &H4083001F
    PR_RADIO_TELEPHONE_NUMBER_W = RadioTelephoneNumber
    PR_RCVD_REPRESENTING_ADDRTYPE_W = ReceivedRepresentingAddressType
    PR_RCVD_REPRESENTING_EMAIL_ADDRESS_W = ReceivedRepresentingEmailAddress
    PR_RCVD_REPRESENTING_NAME_W = ReceivedRepresentingName
    PR_RECEIVED_BY_ADDRTYPE_W = ReceivedByAddressType
    PR_RECEIVED_BY_EMAIL_ADDRESS_W = ReceivedByEmailAddress
    PR_RECEIVED_BY_NAME_W = ReceivedByName
    PR_RECIPIENT_DISPLAY_NAME_W = RecipientDisplayName
    PR_RECIPIENT_NUMBER_FOR_ADVICE_W = &H0C14001F
    PR_REFERRED_BY_NAME_W = ReferredByName
    PR_REMOTE_PROGRESS_TEXT_W = &H3E0C001F
    PR_REPLY_RECIPIENT_NAMES_W = ReplyRecipientNames
    PR_REPORT_NAME_W = ReportName
    PR_REPORT_TEXT_W = &H1001001F
    PR_RESOURCE_PATH_W = &H3E07001F
    PR_ROH_PROXY_PRINCIPAL_NAME = &H6625001F
    PR_ROH_PROXY_SERVER = &H6622001F
    PR_RTF_SYNC_BODY_TAG_W = RtfSyncBodyTag
    PR_RULE_MSG_NAME_W = RuleMessageName
    PR_RULE_MSG_PROVIDER_W = RuleMessageProvider
    PR_RULE_NAME_W = RuleName
    PR_RULE_PROVIDER_W = RuleProvider
    PR_SEARCH_ALL_INDEXED_PROPS_W = &H0EAF001F
    PR_SEARCH_ATTACHMENTS_W = &H0EA5001F
    PR_SEARCH_RECIP_EMAIL_BCC_W = &H0EA8001F
    PR_SEARCH_RECIP_EMAIL_CC_W = &H0EA7001F
    PR_SEARCH_RECIP_EMAIL_TO_W = &H0EA6001F
    PR_SENDER_ADDRTYPE_W = SenderAddressType
    PR_SENDER_EMAIL_ADDRESS_W = SenderEmailAddress
    PR_SENDER_NAME_W = SenderName
    ''' <summary>
    ''' The plain and _W forms are separate literals with the same value &amp;H5D01001F, matching
    ''' SenderSMTPAddress. Unlike referenced members, they must be edited together.
    ''' </summary>
    PR_SENDER_SMTP_ADDRESS = &H5D01001F
    PR_SENDER_SMTP_ADDRESS_W = &H5D01001F
    PR_SENT_REPRESENTING_ADDRTYPE_W = SentRepresentingAddressType
    PR_SENT_REPRESENTING_EMAIL_ADDRESS_W = SentRepresentingEmailAddress
    PR_SENT_REPRESENTING_NAME_W = SentRepresentingName
    PR_SENT_REPRESENTING_SMTP_ADDRESS = &H5D02001F
    PR_SENT_REPRESENTING_SMTP_ADDRESS_W = &H5D02001F
    PR_SERVER_TYPE_DISPLAY_NAME = &H341D001F
    PR_SERVICE_DLL_NAME_W = &H3D0A001F
    PR_SERVICE_INSTALL_ID = &H3D13001F
    PR_SERVICE_INSTALL_ID_W = &H3D13001F
    PR_SERVICE_NAME_W = &H3D09001F
    PR_SMTP_ADDRESS_W = &H39FE001F
    PR_SPAM_JUNK_SENDERS_W = &H041A001F
    PR_SPAM_TRUSTED_RECIPIENTS_W = &H0419001F
    PR_SPAM_TRUSTED_SENDERS_W = &H0418001F
    PR_SPOUSE_NAME_W = &H3A48001F
    PR_SRC_URL_NAME_W = &H670F001F
    PR_STATE_OR_PROVINCE_W = StateOrProvince
    PR_STATUS_STRING_W = &H3E08001F
    PR_STREET_ADDRESS_W = &H3A29001F
    PR_SUBJECT_PREFIX_W = &H003D001F
    PR_SUBJECT_W = Subject
    PR_SUPERSEDES_W = &H103A001F
    ''' <summary>
    ''' Written without a leading zero, &amp;HC1B001F equals &amp;H0C1B001F, with id &amp;H0C1B.
    ''' </summary>
    PR_SUPPLEMENTARY_INFO_W = &HC1B001F
    PR_SURNAME_W = &H3A11001F
    PR_TELEX_NUMBER_W = &H3A2C001F
    PR_TITLE_W = Title
    PR_TRANSMITABLE_DISPLAY_NAME_W = TransmitableDisplayName
    PR_TRANSPORT_MESSAGE_HEADERS_W = TransportMessageHeaders
    PR_TTYTDD_PHONE_NUMBER_W = &H3A4B001F
    PR_URL_COMP_NAME_W = &H10F3001F
    PR_URL_NAME_W = &H6707001F
    PR_VD_NAME_W = &H7006001F
    PR_VD_STRINGS_W = &H7002001F
    ''' <summary>
    ''' PR_WLINK_GROUP_NAME refers to WlinkGroupName, so &amp;H6851001F is written in only one
    ''' place.
    ''' </summary>
    PR_WLINK_GROUP_NAME = WlinkGroupName
    ' The engine's mailbox identity properties (009 MailboxSyncInfo.vb), as in Tags.
    PR_IDENTITY_LAST_DESTINATION_DISPLAY_NAME = &H6786001FUI
    PR_IDENTITY_LAST_SOURCE_DISPLAY_NAME = &H6787001FUI
    PR_IDENTITY_SYNC_HOST = &H6788001FUI
    PR_IDENTITY_TRACKING_DB = &H6789001FUI
End Enum
End Namespace

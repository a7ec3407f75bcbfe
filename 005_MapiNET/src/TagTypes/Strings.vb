Namespace TagTypes
''' <summary>
''' Each member is a 32-bit MAPI property tag: the high 16 bits hold the property ID and the low 16
''' bits hold the property type. Every member here has &amp;H001E in the low word, which is the
''' String8 type. So `tag And &amp;HFFFFUI` is always &amp;H1E, and `tag &gt;&gt; 16` is the ID; for
''' PR_SUBJECT (&amp;H37001E) the ID is &amp;H0037. Members are listed by name, not by value, and
''' many names share one value. On a shared value, ToString and [Enum].GetName return just one of
''' the names, with no rule for which one.
''' </summary>
Public Enum Strings As UInteger
    ''' <summary>
    ''' Values at &amp;H80000000 or above need the UI suffix. Without it the hex literal is an
    ''' Integer, so &amp;H8C98001E would be negative and would not fit UInteger, and the enum fails
    ''' to compile. These values also exceed Integer.MaxValue: this one is 2,358,771,742, so CInt on
    ''' it throws OverflowException while overflow checks are on.
    ''' </summary>
    AddressBookHierarchicalRootDepartment = &H8C98001EUI
    ''' <summary>
    ''' Written in decimal, this is &amp;H8006001E, the same tag as PR_EMS_AB_HOME_MDB. A decimal
    ''' literal this large is a Long constant that fits UInteger, so it needs no suffix.
    ''' </summary>
    AddressBookHomeMessageDatabase = 2147876894
    ''' <summary>
    ''' An Single-line String8 property that specifies the type of messaging account used to establish the e-mail address of a contact.
    ''' </summary>
    [AddrType] = &H3002001E

    ''' <summary>
    ''' Same values as PR_CONTAB_FOLDER_NAME and PR_CONTAB_STORE_NAME, so either name reads and
    ''' writes the same property.
    ''' </summary>
    ContactAddressBookFolderName = &H6613001E
    ContactAddressBookStoreName = &H6612001E

    ''' <summary>
    ''' Short literals drop leading zeros: &amp;H8001E is ID &amp;H0008 with type &amp;H001E. Same
    ''' value as PR_CONTENT_IDENTIFIER.
    ''' </summary>
    ContentIdentifier = &H8001E

    ''' <summary>
    ''' Specifies a default value for the PR_MESSAGE_CLASS property on new messages in a folder.
    ''' </summary>
    DefaultPostMessageClass = &H36E5001E

    ''' <summary>
    ''' The friendly names from here to UrlComponentName each repeat the value of a PR_ member
    ''' further down; for example, DsnRemoteMta equals PR_DSN_REMOTE_MTA. A dictionary keyed by this
    ''' enum treats such a pair as one key. In a Select Case, only the first arm matching either
    ''' name runs.
    ''' </summary>
    DsnRemoteMta = &HC21001E
    ''' <summary>
    ''' A String property that specifies the Internet domain name of the local Mail Transfer Agent (MTA) for NDR messages and MDNs.
    ''' </summary>
    DsnReportingMta = &H6820001E

    ''' <summary>
    ''' These five repeat PR_FORM_CATEGORY, PR_FORM_CATEGORY_SUB, PR_FORM_CONTACT_NAME,
    ''' PR_FORM_DESIGNER_NAME and PR_FORM_VERSION value for value.
    ''' </summary>
    FormCategory = &H3304001E
    FormCategorySub = &H3305001E
    FormContactName = &H3303001E
    FormDesignerName = &H3308001E
    FormVersion = &H3301001E

    IdentityDisplay = &H3E00001E

    ''' <summary>
    ''' A String8 property set to the Internet e-mail address of the person who approved a newsgroup message.
    ''' </summary>
    ''' <remarks>This property is not stored in a database, but is constructed from information transmitted on the wire.</remarks>
    InternetApproved = &H1030001E
    ''' <summary>
    ''' A String8 property set to a valid newsgroup control message text.
    ''' </summary>
    InternetControl = &H1031001E
    ''' <summary>
    ''' A String8 property set to the name of the distribution of the message, which determines the geographic scope of the readership that is intended.
    ''' </summary>
    ''' <remarks>This property is not stored in a database, but is constructed from information transmitted on the wire.</remarks>
    InternetDistribution = &H1032001E
    ''' <summary>
    ''' A String8 property that contains the name of the newsgroup or newsgroups to which follow-up articles are to be sent.
    ''' </summary>
    ''' <remarks>Each newsgroup is separated from other newsgroups in this field by a comma and has the format of "news://NewsServerName/NewsgroupName".</remarks>
    InternetFollowupTo = &H1033001E
    ''' <summary>
    ''' A String8 property that identifies the computers that relayed the message, thus allowing site administrators to track newsgroup postings across the Internet newsfeed.
    ''' </summary>
    ''' <remarks>This property is constructed from information transmitted on the wire.</remarks>
    InternetNntpPath = &H1038001E
    ''' <summary>
    ''' A String8 property that contains the name of the organization that is affiliated with the sender of the message.
    ''' </summary>
    InternetOrganization = &H1037001E

    Languages = &H2F001E

    MapiFormComposeCommand = &H682F001E
    NonDeliveryReportFromName = &H6905001E

    ''' <summary>
    ''' Indicates the Offline Address Book (OAB) container ID of a contact.
    ''' </summary>
    OfflineAddressBookContainerGuid = &H6802001E
    ''' <summary>
    ''' Indicates the Distinguished Name (DN) of an offline address book (OAB) distribution list.
    ''' </summary>
    OfflineAddressBookDistinguishedName = &H6804001E
    OrgEmailAddress = &H403E001E
    OriginalAuthorAddressType = &H79001E
    OriginalAuthorEmailAddress = &H7A001E
    OriginallyIntendedRecipAddrtype = &H7B001E
    OriginallyIntendedRecipEmailAddress = &H7C001E
    OriginalSenderAddrType = &H66001E
    OriginalSentRepresentingAddrType = &H68001E

    ParentDisplay = &HE05001E

    ''' <summary>
    ''' PreferredByName, PR_PREFERRED_BY_NAME and PR_REFERRED_BY_NAME all hold &amp;H3A47001E and
    ''' cannot be told apart at run time.
    ''' </summary>
    PreferredByName = &H3A47001E

    ''' <summary>
    ''' The primary SMTP email address (PR_ADDRTYPE set to SMTP)
    ''' </summary>
    PrimarySMTPAddress = &H39FE001E

    ''' <summary>
    ''' A string property that specifies a unique name to identify a Mapi service profile.
    ''' </summary>
    ProfileName = &H3D12001E
    ProviderDisplay = &H3006001E
    ProviderDllName = &H300A001E
    RcvdRepresentingAddrType = &H77001E

    ''' <summary>
    ''' Display name of the representative of the reciever of the message.
    ''' </summary>
    RcvdRepresentingName = &H44001E
    ReceivedByAddrType = &H75001E

    RecipientNumberForAdvice = &HC14001E
    RemoteProgressText = &H3E0C001E
    ReportDispositionOptions = &H85001E
    ReportOriginalSender = &H82001E
    ResourcePath = &H3E07001E
    RuleMsgName = &H65EC001E
    SenderAddrType = &HC1E001E
    SentRepresentingAddrType = &H64001E
    ServiceDllName = &H3D0A001E
    ServiceEntryName = &H3D0B001E
    ServiceName = &H3D09001E
    StatusString = &H3E08001E
    SupplementaryInfo = &HC1B001E
    TransmitableDisplayName = &H3A20001E
    UrlComponentName = &H10F3001E

    ''' <summary>
    ''' A string property that specifies the display name as a string of seven-bit ASCII characters.
    ''' </summary>
    PR_7BIT_DISPLAY_NAME = &H39FF001E
    PR_ABSTRACT = &H3FDA001E
    PR_ACCOUNT = &H3A00001E

    PR_ADDR_CC = &HE98001E
    PR_ADDR_TO = &HE97001E

    PR_ADDRESS_BOOK_DISPLAY_NAME = &H3FE8001E

    ''' <summary>
    ''' Same value as AddrType above.
    ''' </summary>
    PR_ADDRTYPE = &H3002001E

    ''' <summary>
    ''' Used to restrict access to the contents of the message store. 
    ''' </summary>
    PR_ADMIN_SECURITY_DESCRIPTOR_AS_XML = &HE6B001E
    PR_AGING_FILE_NAME_AFTER9 = &H6859001E
    ''' <summary>
    ''' Allows a recipient to be found more quickly by MAPI servers such as the Microsoft Exchange Server.
    ''' </summary>
    PR_ANR = &H360C001E
    ''' <summary>
    ''' The anti-virus scan information in String form.
    ''' </summary>
    PR_ANTIVIRUS_SCAN_INFO = &HE88001E
    ''' <summary>
    ''' The name of the anti-virus software vendor and version.
    ''' </summary>
    PR_ANTIVIRUS_VENDOR = &HE85001E
    ''' <summary>
    ''' Used to store the name of a contact's assistant.
    ''' </summary>
    PR_ASSISTANT = &H3A30001E

    ''' <summary>
    ''' Used to store a contact's assistant's telephone number.
    ''' </summary>
    PR_ASSISTANT_TELEPHONE_NUMBER = &H3A2E001E
    PR_ATTACH_CONTENT_BASE = &H3711001E
    PR_ATTACH_CONTENT_ID = &H3712001E
    PR_ATTACH_CONTENT_LOCATION = &H3713001E
    PR_ATTACH_EXTENSION = &H3703001E
    PR_ATTACH_FILENAME = &H3704001E
    PR_ATTACH_LONG_FILENAME = &H3707001E
    PR_ATTACH_LONG_PATHNAME = &H370D001E
    PR_ATTACH_MIME_TAG = &H370E001E
    PR_ATTACH_PATHNAME = &H3708001E
    PR_ATTACH_PAYLOAD_CLASS = &H371A001E
    PR_ATTACH_PAYLOAD_PROV_GUID_STR = &H3719001E
    PR_ATTACH_TRANSPORT_NAME = &H370C001E

    PR_AUTO_FORWARD_COMMENT = &H4001E

    ''' <summary>
    ''' Same tag as PR_PAGER_TELEPHONE_NUMBER.
    ''' </summary>
    PR_BEEPER_TELEPHONE_NUMBER = &H3A21001E
    ''' <summary>
    ''' Type &amp;H001E stores 8-bit text in a code page, not UTF-16. The Unicode form of the same
    ''' property has &amp;H001F in the low word, for example &amp;H1000001F, and no member of this
    ''' enum uses it.
    ''' </summary>
    PR_BODY = &H1000001E
    PR_BODY_CONTENT_ID = &H1015001E
    PR_BODY_CONTENT_LOCATION = &H1014001E
    PR_BODY_HTML = &H1013001E
    ''' <summary>
    ''' City, PR_BUSINESS_ADDRESS_LOCALITY and PR_LOCALITY share &amp;H3A27001E. The other business
    ''' address fields here likewise share values with PR_COUNTRY, PR_POST_OFFICE_BOX,
    ''' PR_POSTAL_CODE, PR_STATE_OR_PROVINCE and PR_STREET_ADDRESS. If one object gets different
    ''' text under the generic name and the business name, only the last write survives.
    ''' </summary>
    PR_BUSINESS_ADDRESS_CITY = &H3A27001E
    PR_BUSINESS_ADDRESS_COUNTRY = &H3A26001E
    PR_BUSINESS_ADDRESS_LOCALITY = &H3A27001E
    PR_BUSINESS_ADDRESS_POST_OFFICE_BOX = &H3A2B001E
    PR_BUSINESS_ADDRESS_POSTAL_CODE = &H3A2A001E
    PR_BUSINESS_ADDRESS_STATE_OR_PROVINCE = &H3A28001E
    PR_BUSINESS_ADDRESS_STREET = &H3A29001E
    PR_BUSINESS_FAX_NUMBER = &H3A24001E
    PR_BUSINESS_HOME_PAGE = &H3A51001E
    ''' <summary>
    ''' This and the next line carry the same tags as PR_OFFICE_TELEPHONE_NUMBER and
    ''' PR_OFFICE2_TELEPHONE_NUMBER.
    ''' </summary>
    PR_BUSINESS_TELEPHONE_NUMBER = &H3A08001E
    PR_BUSINESS2_TELEPHONE_NUMBER = &H3A1B001E
    PR_CALLBACK_TELEPHONE_NUMBER = &H3A02001E
    PR_CAR_TELEPHONE_NUMBER = &H3A1E001E
    ''' <summary>
    ''' Same tag as PR_MOBILE_TELEPHONE_NUMBER.
    ''' </summary>
    PR_CELLULAR_TELEPHONE_NUMBER = &H3A1C001E
    'PR_CERT_DISPLAY_NAME is a String property that identifies the original Windows display name of a certificate.
    PR_CERT_DISPLAY_NAME = &HB001E
    PR_COMMENT = &H3004001E
    PR_COMPANY_MAIN_PHONE_NUMBER = &H3A57001E
    PR_COMPANY_NAME = &H3A16001E
    PR_COMPUTER_NETWORK_NAME = &H3A49001E
    PR_CONTAB_FOLDER_NAME = &H6613001E
    PR_CONTAB_STORE_NAME = &H6612001E
    'PR_CONTAINER_CLASS is a string that specifies an object identifier used to determine the set of possible object interfaces and properties attached to the object.
    PR_CONTAINER_CLASS = &H3613001E
    'PR_CONTENT_IDENTIFIER is a string used to recognize and distinguish a message.
    PR_CONTENT_IDENTIFIER = &H8001E
    'PR_CONVERSATION_TOPIC is a String property that indicates the topic of a message thread.
    PR_CONVERSATION_TOPIC = &H70001E
    PR_COUNTRY = &H3A26001E
    'PR_CREATOR_NAME  is a String property that identifies the user who created the represented object.
    PR_CREATOR_NAME = &H3FF8001E
    'PR_CREATOR_SID_AS_XML is a String property that contains the SID in XML format.
    PR_CREATOR_SID_AS_XML = &HE6C001E
    PR_CUSTOMER_ID = &H3A4A001E
    PR_DEF_POST_DISPLAYNAME = &H36E6001E
    PR_DEF_POST_MSGCLASS = &H36E5001E
    PR_DEPARTMENT_NAME = &H3A18001E
    PR_DISPLAY_BCC = &HE02001E
    PR_DISPLAY_CC = &HE03001E
    'PR_DISPLAY_NAME is a String property that specifies a display name for an entity.
    PR_DISPLAY_NAME = &H3001001E
    PR_DISPLAY_NAME_PREFIX = &H3A45001E
    PR_DISPLAY_TO = &HE04001E
    ''' <summary>
    ''' Maintained by LDAP-ADSI providers
    ''' </summary>
    PR_DROPDOWN_DISPLAY_NAME = &H6003001E
    PR_DSN_REMOTE_MTA = &HC21001E
    PR_EMAIL_ADDRESS = &H3003001E
    ''' <summary>
    ''' Most address book members from here on have IDs of &amp;H8000 or more, which is why they end
    ''' in UI. The few without the suffix are below &amp;H80000000.
    ''' </summary>
    PR_EMS_AB_ADDRESS_TYPE = &H8048001EUI
    PR_EMS_AB_ADMD = &H8049001EUI
    PR_EMS_AB_ADMIN_DESCRIPTION = &H804A001EUI
    ''' <summary>
    ''' Used to store a custom display name for the address list.
    ''' </summary>
    PR_EMS_AB_ADMIN_DISPLAY_NAME = &H804B001EUI
    PR_EMS_AB_ADMIN_EXTENSION_DLL = &H804C001EUI
    ''' <summary>
    ''' An X.500 distinguished name of the primary address list object.
    ''' </summary>
    PR_EMS_AB_ALIASED_OBJECT_NAME = &H804D001EUI
    ''' <summary>
    ''' An X.500 distinguished name of the primary address list object (Attribute added to Schema: Exchange 5.5)
    ''' </summary>
    PR_EMS_AB_ALIASED_OBJECT_NAME_T = &H804D001EUI

    ''' <summary>
    ''' PR_EMS_AB_ALT_RECIPIENT is a string containing the X.500 distinguished name of the primary address list object.
    ''' </summary>
    PR_EMS_AB_ALT_RECIPIENT = &H804E001EUI
    ''' <summary>
    ''' PR_EMS_AB_ALT_RECIPIENT_T is a string containing the X.500 distinguished name of the primary address list object. In the Exchange 5.5 universal data, this property is an attribute added to the schema of the address list object.
    ''' </summary>
    PR_EMS_AB_ALT_RECIPIENT_T = &H804E001EUI
    PR_EMS_AB_ANONYMOUS_ACCOUNT = &H8C26001EUI
    PR_EMS_AB_ASSOC_PROTOCOL_CFG_NNTP = &H81A5001EUI
    ''' <summary>
    ''' This has the same value as the name without the _T suffix, and so does every _T member that
    ''' follows its base name, since both names use type &amp;H001E. The two names are
    ''' interchangeable.
    ''' </summary>
    PR_EMS_AB_ASSOC_PROTOCOL_CFG_NNTP_T = &H81A5001EUI
    PR_EMS_AB_AUTHENTICATION_TO_USE = &H819A001EUI
    PR_EMS_AB_AUTHORIZED_DOMAIN = &H8054001EUI
    PR_EMS_AB_AUTHORIZED_USER = &H8056001EUI
    PR_EMS_AB_AUTOREPLY_MESSAGE = &H800A001EUI
    PR_EMS_AB_AUTOREPLY_SUBJECT = &H803E001EUI
    PR_EMS_AB_AVAILABLE_DISTRIBUTIONS = &H818B001EUI
    PR_EMS_AB_CHARACTER_SET = &H8185001EUI
    PR_EMS_AB_COMPUTER_NAME = &H8065001EUI
    PR_EMS_AB_COUNTRY_NAME = &H8069001EUI
    PR_EMS_AB_DIAGNOSTIC_REG_KEY = &H8071001EUI
    ''' <summary>
    ''' Same value as PR_7BIT_DISPLAY_NAME. It is below &amp;H80000000, so unlike its neighbours it
    ''' has no UI suffix.
    ''' </summary>
    PR_EMS_AB_DISPLAY_NAME_PRINTABLE = &H39FF001E
    PR_EMS_AB_DISPLAY_NAME_SUFFIX = &H8C44001EUI
    PR_EMS_AB_DMD_NAME = &H8C56001EUI
    PR_EMS_AB_DOMAIN_DEF_ALT_RECIP = &H8075001EUI
    PR_EMS_AB_DOMAIN_DEF_ALT_RECIP_T = &H8075001EUI
    PR_EMS_AB_DOMAIN_NAME = &H8076001EUI
    PR_EMS_AB_DXA_CONF_SEQ = &H807E001EUI
    PR_EMS_AB_DXA_IMP_SEQ = &H8083001EUI
    PR_EMS_AB_DXA_LOCAL_ADMIN = &H8088001EUI
    PR_EMS_AB_DXA_LOCAL_ADMIN_T = &H8088001EUI
    PR_EMS_AB_DXA_NATIVE_ADDRESS_TYPE = &H808A001EUI
    PR_EMS_AB_DXA_PASSWORD = &H808C001EUI
    PR_EMS_AB_DXA_PREV_REMOTE_ENTRIES = &H8090001EUI
    PR_EMS_AB_DXA_PREV_REMOTE_ENTRIES_T = &H8090001EUI
    PR_EMS_AB_DXA_RECIPIENT_CP = &H8094001EUI
    PR_EMS_AB_DXA_REMOTE_CLIENT = &H8095001EUI
    PR_EMS_AB_DXA_REMOTE_CLIENT_T = &H8095001EUI
    PR_EMS_AB_DXA_REQ_SEQ = &H8096001EUI
    PR_EMS_AB_DXA_REQNAME = &H8099001EUI
    PR_EMS_AB_DXA_SVR_SEQ = &H809A001EUI
    PR_EMS_AB_EMPLOYEE_NUMBER = &H8C67001EUI
    PR_EMS_AB_EMPLOYEE_TYPE = &H8C69001EUI
    PR_EMS_AB_ENCRYPT_ALG_SELECTED_NA = &H8043001EUI
    PR_EMS_AB_ENCRYPT_ALG_SELECTED_OTHER = &H803D001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_1 = &H802D001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_10 = &H8036001EUI

    ''' <summary>
    ''' Extension attributes 1 to 10 sit at ID &amp;H802C + N: attribute 1 is &amp;H802D and
    ''' attribute 10 is &amp;H8036. Attributes 11 to 15 are in the &amp;H8C57 range instead, so the
    ''' tag for N cannot be computed that way past 10.
    ''' </summary>
    PR_EMS_AB_EXTENSION_ATTRIBUTE_11 = &H8C57001EUI

    PR_EMS_AB_EXTENSION_ATTRIBUTE_12 = &H8C58001EUI

    PR_EMS_AB_EXTENSION_ATTRIBUTE_13 = &H8C59001EUI

    PR_EMS_AB_EXTENSION_ATTRIBUTE_14 = &H8C60001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_15 = &H8C61001EUI

    PR_EMS_AB_EXTENSION_ATTRIBUTE_2 = &H802E001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_3 = &H802F001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_4 = &H8030001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_5 = &H8031001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_6 = &H8032001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_7 = &H8033001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_8 = &H8034001EUI
    PR_EMS_AB_EXTENSION_ATTRIBUTE_9 = &H8035001EUI
    PR_EMS_AB_FOLDER_PATHNAME = &H8004001EUI
    PR_EMS_AB_FOLDERS_CONTAINER = &H80AE001EUI
    PR_EMS_AB_FOLDERS_CONTAINER_T = &H80AE001EUI
    PR_EMS_AB_FORWARDING_ADDRESS = &H8C64001EUI
    PR_EMS_AB_GATEWAY_LOCAL_CRED = &H80B0001EUI
    PR_EMS_AB_GATEWAY_LOCAL_DESIG = &H80B1001EUI

    ''' <summary>
    ''' Differentiates a contact with the same last and first name.
    ''' </summary>
    PR_EMS_AB_GENERATION_QUALIFIER = &H8C53001EUI
    ''' <summary>
    ''' Group-by attribute N has ID &amp;H81B6 + N: attribute 1 is &amp;H81B7 and attribute 4 is
    ''' &amp;H81BA.
    ''' </summary>
    PR_EMS_AB_GROUP_BY_ATTR_1 = &H81B7001EUI
    PR_EMS_AB_GROUP_BY_ATTR_2 = &H81B8001EUI
    PR_EMS_AB_GROUP_BY_ATTR_3 = &H81B9001EUI
    PR_EMS_AB_GROUP_BY_ATTR_4 = &H81BA001EUI
    PR_EMS_AB_GROUP_BY_ATTR_VALUE_DN = &H8C1A001EUI
    PR_EMS_AB_GROUP_BY_ATTR_VALUE_DN_T = &H8C1A001EUI
    PR_EMS_AB_GROUP_BY_ATTR_VALUE_STR = &H8C19001EUI
    PR_EMS_AB_HELP_FILE_NAME = &H803B001EUI
    PR_EMS_AB_HIERARCHY_PATH = &HFFF9001EUI
    ''' <summary>
    ''' Same value as AddressBookHomeMessageDatabase, written there in decimal.
    ''' </summary>
    PR_EMS_AB_HOME_MDB = &H8006001EUI
    PR_EMS_AB_HOME_MDB_T = &H8006001EUI
    PR_EMS_AB_HOME_MTA = &H8007001EUI
    PR_EMS_AB_HOME_MTA_T = &H8007001EUI
    ''' <summary>
    ''' PR_EMS_AB_HOME_PUBLIC_SERVER is a string containing the X.500 distinguished name of the primary address list object. This property is constructed from the LegacyExchangeDN attribute of the object returned by the LDAP provider.
    ''' </summary>
    PR_EMS_AB_HOME_PUBLIC_SERVER = &H803F001EUI
    ''' <summary>
    ''' PR_EMS_AB_HOME_PUBLIC_SERVER_T is a string containing the X.500 distinguished name of the primary address list object.
    ''' </summary>
    PR_EMS_AB_HOME_PUBLIC_SERVER_T = &H803F001EUI
    PR_EMS_AB_HOUSE_IDENTIFIER = &H8C54001EUI
    PR_EMS_AB_IMPORT_CONTAINER = &H80BA001EUI
    PR_EMS_AB_IMPORT_CONTAINER_T = &H80BA001EUI
    PR_EMS_AB_IMPORTED_FROM = &H8042001EUI
    PR_EMS_AB_INBOUND_DN = &H8C1E001EUI
    PR_EMS_AB_INBOUND_DN_T = &H8C1E001EUI
    PR_EMS_AB_INBOUND_NEWSFEED = &H8193001EUI
    PR_EMS_AB_INSADMIN = &H81C5001EUI
    PR_EMS_AB_INSADMIN_T = &H81C5001EUI
    PR_EMS_AB_KM_SERVER = &H800D001EUI
    PR_EMS_AB_KM_SERVER_T = &H800D001EUI
    PR_EMS_AB_LABELEDURI = &H8C51001EUI
    PR_EMS_AB_LANGUAGE_ISO639 = &H8C6C001EUI
    PR_EMS_AB_LOCAL_BRIDGE_HEAD = &H80C6001EUI
    PR_EMS_AB_LOCAL_BRIDGE_HEAD_ADDRESS = &H80C7001EUI
    PR_EMS_AB_LOG_FILENAME = &H80CA001EUI
    PR_EMS_AB_MAIL_DROP = &H8C63001EUI
    PR_EMS_AB_MANAGER = &H8005001EUI
    PR_EMS_AB_MANAGER_T = &H8005001EUI
    PR_EMS_AB_MODERATOR = &H8199001EUI

    PR_EMS_AB_MTA_LOCAL_CRED = &H80EF001EUI
    PR_EMS_AB_MTA_LOCAL_DESIG = &H80F0001EUI

    PR_EMS_AB_NEWSGROUP = &H8198001EUI
    PR_EMS_AB_NNTP_CHARACTER_SET = &H817D001EUI
    PR_EMS_AB_NNTP_CONTENT_FORMAT = &H8176001EUI
    PR_EMS_AB_NT_MACHINE_NAME = &H80F3001EUI
    PR_EMS_AB_OBJ_DIST_NAME = &H803C001EUI
    PR_EMS_AB_OBJ_DIST_NAME_T = &H803C001EUI
    PR_EMS_AB_OFF_LINE_AB_SERVER = &H80FA001EUI
    PR_EMS_AB_OFF_LINE_AB_SERVER_T = &H80FA001EUI
    PR_EMS_AB_ORG_UNIT_ROOT_DN = &H8CA8001EUI
    PR_EMS_AB_OUTBOUND_NEWSFEED = &H8195001EUI
    PR_EMS_AB_OWA_SERVER = &H8C66001EUI
    PR_EMS_AB_OWNER = &H800C001EUI
    PR_EMS_AB_OWNER_T = &H800C001EUI
    PR_EMS_AB_PERSONAL_TITLE = &H8C6B001EUI
    PR_EMS_AB_PHONETIC_COMPANY_NAME = &H8C91001EUI
    PR_EMS_AB_PHONETIC_DEPARTMENT_NAME = &H8C90001EUI
    PR_EMS_AB_PHONETIC_DISPLAY_NAME = &H8C92001EUI
    PR_EMS_AB_PHONETIC_GIVEN_NAME = &H8C8E001EUI
    PR_EMS_AB_PHONETIC_SURNAME = &H8C8F001EUI
    PR_EMS_AB_POP_CHARACTER_SET = &H8179001EUI
    PR_EMS_AB_POP_CONTENT_FORMAT = &H8177001EUI
    PR_EMS_AB_PRMD = &H810E001EUI
    PR_EMS_AB_PROXY_GENERATOR_DLL = &H810F001EUI
    PR_EMS_AB_RAS_ACCOUNT = &H81AD001EUI
    PR_EMS_AB_RAS_CALLBACK_NUMBER = &H8115001EUI
    PR_EMS_AB_RAS_PHONE_NUMBER = &H8116001EUI
    PR_EMS_AB_RAS_PHONEBOOK_ENTRY_NAME = &H8117001EUI
    PR_EMS_AB_RAS_REMOTE_SRVR_NAME = &H8118001EUI
    PR_EMS_AB_REMOTE_BRIDGE_HEAD = &H811A001EUI
    PR_EMS_AB_REMOTE_BRIDGE_HEAD_ADDRESS = &H811B001EUI
    PR_EMS_AB_REMOTE_OUT_BH_SERVER = &H811C001EUI
    PR_EMS_AB_REMOTE_OUT_BH_SERVER_T = &H811C001EUI
    PR_EMS_AB_REMOTE_SITE = &H811D001EUI
    PR_EMS_AB_REMOTE_SITE_T = &H811D001EUI
    PR_EMS_AB_RESPONSIBLE_LOCAL_DXA = &H8123001EUI

    PR_EMS_AB_RESPONSIBLE_LOCAL_DXA_T = &H8123001EUI
    PR_EMS_AB_RID_SERVER = &H8124001EUI
    PR_EMS_AB_RID_SERVER_T = &H8124001EUI
    PR_EMS_AB_ROOM_DESCRIPTION = &H809001E
    PR_EMS_AB_SERVER = &HFFFE001EUI
    PR_EMS_AB_SERVICE_RESTART_MESSAGE = &H8135001EUI
    PR_EMS_AB_SITE_FOLDER_SERVER = &H8167001EUI
    PR_EMS_AB_SITE_FOLDER_SERVER_T = &H8167001EUI
    PR_EMS_AB_SMIME_ALG_SELECTED_NA = &H8C35001EUI
    PR_EMS_AB_SMIME_ALG_SELECTED_OTHER = &H8C36001EUI
    PR_EMS_AB_STREET_ADDRESS = &H813A001EUI
    PR_EMS_AB_SUB_SITE = &H817B001EUI
    PR_EMS_AB_TARGET_ADDRESS = &H8011001EUI
    PR_EMS_AB_TELEPHONE_PERSONAL_PAGER = &H8C68001EUI
    PR_EMS_AB_TRACKING_LOG_PATH_NAME = &H8146001EUI
    PR_EMS_AB_TYPE = &H8C38001EUI
    PR_EMS_AB_USENET_SITE_NAME = &H8189001EUI
    ''' <summary>
    ''' View container N has ID &amp;H81BE + N, so container 1 is &amp;H81BF. PR_EMS_AB_VIEW_SITE
    ''' sits just below it at &amp;H81BE.
    ''' </summary>
    PR_EMS_AB_VIEW_CONTAINER_1 = &H81BF001EUI
    PR_EMS_AB_VIEW_CONTAINER_2 = &H81C0001EUI
    PR_EMS_AB_VIEW_CONTAINER_3 = &H81C1001EUI
    PR_EMS_AB_VIEW_SITE = &H81BE001EUI
    PR_EMS_AB_VOICE_MAIL_PASSWORD = &H8C3D001EUI
    PR_EMS_AB_VOICE_MAIL_USER_ID = &H8C3C001EUI
    PR_EMS_AB_WWW_HOME_PAGE = &H8175001EUI
    PR_EMS_AB_X25_REMOTE_MTA_PHONE = &H815F001EUI
    PR_EMS_AB_X500_NC = &H81A2001EUI
    PR_EMS_AB_X500_RDN = &H81A1001EUI
    PR_FAVORITES_DEFAULT_NAME = &H6635001E
    PR_FLAT_URL_NAME = &H670E001E
    PR_FOLDER_PATHNAME = &H66B5001E
    PR_FORM_CATEGORY = &H3304001E
    PR_FORM_CATEGORY_SUB = &H3305001E
    PR_FORM_CONTACT_NAME = &H3303001E
    PR_FORM_DESIGNER_NAME = &H3308001E
    PR_FORM_VERSION = &H3301001E
    PR_FREEBUSY_EMA = &H6849001E
    PR_FTP_SITE = &H3A4C001E
    PR_GENERATION = &H3A05001E
    PR_GIVEN_NAME = &H3A06001E
    PR_GOVERNMENT_ID_NUMBER = &H3A07001E
    PR_HIERARCHY_SERVER = &H6633001E
    PR_HOBBIES = &H3A43001E
    PR_HOME_ADDRESS_CITY = &H3A59001E
    PR_HOME_ADDRESS_COUNTRY = &H3A5A001E
    PR_HOME_ADDRESS_POST_OFFICE_BOX = &H3A5E001E
    PR_HOME_ADDRESS_POSTAL_CODE = &H3A5B001E
    PR_HOME_ADDRESS_STATE_OR_PROVINCE = &H3A5C001E
    PR_HOME_ADDRESS_STREET = &H3A5D001E
    PR_HOME_FAX_NUMBER = &H3A25001E
    PR_HOME_TELEPHONE_NUMBER = &H3A09001E
    PR_HOME2_TELEPHONE_NUMBER = &H3A2F001E
    PR_IDENTITY_DISPLAY = &H3E00001E
    PR_IN_REPLY_TO_ID = &H1042001E
    PR_INBOUND_NEWSFEED_DN = &H668D001E
    PR_INITIALS = &H3A0A001E
    PR_INTERNET_APPROVED = &H1030001E
    PR_INTERNET_CHARSET = &H669A001E
    PR_INTERNET_CONTROL = &H1031001E
    PR_INTERNET_DISTRIBUTION = &H1032001E
    PR_INTERNET_FOLLOWUP_TO = &H1033001E
    'PR_INTERNET_MESSAGE_ID is String containing the Internet e-mail message ID.
    PR_INTERNET_MESSAGE_ID = &H1035001E
    PR_INTERNET_NEWSGROUP_NAME = &H66A7001E
    PR_INTERNET_NEWSGROUPS = &H1036001E
    PR_INTERNET_NNTP_PATH = &H1038001E
    PR_INTERNET_ORGANIZATION = &H1037001E
    PR_INTERNET_PRECEDENCE = &H1041001E
    PR_INTERNET_REFERENCES = &H1039001E
    PR_INTERNET_RETURN_PATH = &H1046001E
    PR_ISDN_NUMBER = &H3A2D001E
    PR_KEYWORD = &H3A0B001E
    PR_LANGUAGE = &H3A0C001E
    PR_LANGUAGES = &H2F001E
    PR_LAST_MODIFIER_NAME = &H3FFA001E
    PR_LAST_MODIFIER_SID_AS_XML = &HE6D001E
    PR_LIST_HELP = &H1043001E
    PR_LIST_SUBSCRIBE = &H1044001E
    PR_LIST_UNSUBSCRIBE = &H1045001E
    PR_LOCALITY = &H3A27001E
    'PR_LOCATION is String identifying the location of a meeting or a contact
    PR_LOCATION = &H3A0D001E
    'PR_MAILBOX_OWNER_NAME is a String property that indicates the name associated with a mailbox. When you change PR_DISPLAY_NAME, this value does not change unless you specify it.
    PR_MAILBOX_OWNER_NAME = &H661C001E
    'PR_MANAGER_NAME is a String property containing the name of the contact's manager.
    PR_MANAGER_NAME = &H3A4E001E
    PR_MAPIFORM_COMPOSECOMMAND = &H682F001E
    PR_MEMBER_NAME = &H6672001E
    ''' <summary>
    ''' The class of the message object.
    ''' </summary>
    PR_MESSAGE_CLASS = &H1A001E
    PR_MESSAGE_SITE_NAME = &H65E7001E
    PR_MHS_COMMON_NAME = &H3A0F001E
    PR_MIDDLE_NAME = &H3A44001E

    ''' <summary>
    ''' Used to store a contact's cell phone number
    ''' </summary>
    PR_MOBILE_TELEPHONE_NUMBER = &H3A1C001E
    PR_NDR_FROM_NAME = &H6905001E
    PR_NEWSGROUP_COMPONENT = &H66A5001E
    'PR_NEWSGROUP_NAME is a string containing the name of a newsgroup associated with a given message.
    PR_NEWSGROUP_NAME = &HE24001E
    ''' <summary>
    ''' This is not the same tag as PR_NICKNAME (&amp;H3A4F001E) below, despite the near-identical
    ''' name.
    ''' </summary>
    PR_NICK_NAME = &H6001001E

    ''' <summary>
    ''' Property is used in the Global Address List (GAL) UI.
    ''' </summary>
    PR_NICKNAME = &H3A4F001E

    PR_NNTP_XREF = &H1040001E
    ''' <summary>
    ''' Role N in this block has ID &amp;HE7B + N: role 1 is &amp;HE7C and role 8 is &amp;HE83.
    ''' </summary>
    PR_NON_XMT_SECURITY_ROLE_1_AS_XML = &HE7C001E
    PR_NON_XMT_SECURITY_ROLE_2_AS_XML = &HE7D001E
    PR_NON_XMT_SECURITY_ROLE_3_AS_XML = &HE7E001E
    PR_NON_XMT_SECURITY_ROLE_4_AS_XML = &HE7F001E
    PR_NON_XMT_SECURITY_ROLE_5_AS_XML = &HE80001E
    PR_NON_XMT_SECURITY_ROLE_6_AS_XML = &HE81001E
    PR_NON_XMT_SECURITY_ROLE_7_AS_XML = &HE82001E
    PR_NON_XMT_SECURITY_ROLE_8_AS_XML = &HE83001E
    PR_NORMALIZED_SUBJECT = &HE1D001E
    'PR_NT_SECURITY_DESCRIPTOR_AS_XML is a string containing information about a Windows Access Control List (ACL). The information is represented in eXtensible Markup Language (XML).
    PR_NT_SECURITY_DESCRIPTOR_AS_XML = &HE6A001E
    PR_NT_USER_NAME = &H66A0001E
    PR_OAB_CONTAINER_GUID = &H6802001E
    PR_OAB_DN = &H6804001E
    ''' <summary>
    ''' Indicates the name of an Offline Address Book (OAB).
    ''' </summary>
    PR_OAB_NAME = &H6800001E
    PR_OFFICE_LOCATION = &H3A19001E
    PR_OFFICE_TELEPHONE_NUMBER = &H3A08001E
    PR_OFFICE2_TELEPHONE_NUMBER = &H3A1B001E
    ''' <summary>
    '''  Maintained by LDAP-ADSI providers
    ''' </summary>
    PR_ORG_EMAIL_ADDRESS = &H403E001E
    ''' <summary>
    ''' Used to store a contact's employee number (often a number)
    ''' </summary>
    PR_ORGANIZATIONAL_ID_NUMBER = &H3A10001E
    'PR_ORIG_MESSAGE_CLASS contains a string that specifies the identifier that is used to obtain the set of possible object interfaces and properties attached to the original object; that is, the object being forwarded or replied to.
    PR_ORIG_MESSAGE_CLASS = &H4B001E
    PR_ORIGINAL_AUTHOR_ADDRTYPE = &H79001E
    PR_ORIGINAL_AUTHOR_EMAIL_ADDRESS = &H7A001E
    'PR_ORIGINAL_AUTHOR_NAME is a string that specifies the display name of the writer of the original message being replied to or forwarded.
    PR_ORIGINAL_AUTHOR_NAME = &H4D001E
    PR_ORIGINAL_AUTHOR_SID_AS_XML = &HE76001E
    PR_ORIGINAL_DISPLAY_BCC = &H72001E
    PR_ORIGINAL_DISPLAY_CC = &H73001E
    PR_ORIGINAL_DISPLAY_NAME = &H3A13001E
    PR_ORIGINAL_DISPLAY_TO = &H74001E
    PR_ORIGINAL_SENDER_ADDRTYPE = &H66001E
    PR_ORIGINAL_SENDER_EMAIL_ADDRESS = &H67001E
    PR_ORIGINAL_SENDER_NAME = &H5A001E
    PR_ORIGINAL_SENDER_SID_AS_XML = &HE70001E
    PR_ORIGINAL_SENT_REPRESENTING_ADDRTYPE = &H68001E
    PR_ORIGINAL_SENT_REPRESENTING_EMAIL_ADDRESS = &H69001E
    PR_ORIGINAL_SENT_REPRESENTING_NAME = &H5D001E
    PR_ORIGINAL_SENT_REPRESENTING_SID_AS_XML = &HE71001E 'Undocumented
    PR_ORIGINAL_SUBJECT = &H49001E
    PR_ORIGINALLY_INTENDED_RECIP_ADDRTYPE = &H7B001E
    PR_ORIGINALLY_INTENDED_RECIP_EMAIL_ADDRESS = &H7C001E
    PR_ORIGINATOR_ADDR = &H665C001E
    PR_ORIGINATOR_ADDRTYPE = &H665D001E
    PR_ORIGINATOR_NAME = &H665B001E
    PR_ORIGINATOR_SID_AS_XML = &HE74001E 'Undocumented
    PR_OTHER_ADDRESS_CITY = &H3A5F001E
    PR_OTHER_ADDRESS_COUNTRY = &H3A60001E
    PR_OTHER_ADDRESS_POST_OFFICE_BOX = &H3A64001E
    PR_OTHER_ADDRESS_POSTAL_CODE = &H3A61001E
    PR_OTHER_ADDRESS_STATE_OR_PROVINCE = &H3A62001E
    PR_OTHER_ADDRESS_STREET = &H3A63001E
    PR_OTHER_TELEPHONE_NUMBER = &H3A1F001E
    PR_OUTBOUND_NEWSFEED_DN = &H668E001E
    PR_OWA_URL = &H10F1001E
    PR_PAGER_TELEPHONE_NUMBER = &H3A21001E
    PR_PARENT_DISPLAY = &HE05001E
    PR_PARENT_URL_NAME = &H670D001E
    PR_PERSONAL_HOME_PAGE = &H3A50001E
    PR_POST_FOLDER_NAMES = &H103C001E
    PR_POST_OFFICE_BOX = &H3A2B001E
    PR_POST_REPLY_FOLDER_NAMES = &H103E001E
    PR_POSTAL_ADDRESS = &H3A15001E
    PR_POSTAL_CODE = &H3A2A001E
    PR_PREFERRED_BY_NAME = &H3A47001E
    PR_PREVIEW = &H3FD9001E
    PR_PREVIEW_UNREAD = &H3FD8001E
    PR_PRIMARY_FAX_NUMBER = &H3A23001E
    PR_PRIMARY_TELEPHONE_NUMBER = &H3A1A001E
    PR_PROFESSION = &H3A46001E
    PR_PROFILE_AB_FILES_PATH = &H660E001E
    PR_PROFILE_ALLPUB_COMMENT = &H6617001E
    PR_PROFILE_ALLPUB_DISPLAY_NAME = &H6616001E
    PR_PROFILE_BINDING_ORDER = &H6609001E
    PR_PROFILE_FAVFLD_COMMENT = &H6615001E
    PR_PROFILE_FAVFLD_DISPLAY_NAME = &H660F001E
    PR_PROFILE_HOME_SERVER = &H6602001E
    PR_PROFILE_HOME_SERVER_DN = &H6612001E
    PR_PROFILE_MAILBOX = &H660B001E
    PR_PROFILE_MOAB = &H667B001E
    PR_PROFILE_MOAB_GUID = &H667C001E
    PR_PROFILE_NAME = &H3D12001E
    PR_PROFILE_OFFLINE_STORE_PATH = &H6610001E
    PR_PROFILE_RPC_PROXY_SERVER = &H6622001E
    PR_PROFILE_SERVER = &H660C001E
    PR_PROFILE_SERVER_DN = &H6614001E
    PR_PROFILE_UNRESOLVED_NAME = &H6607001E
    PR_PROFILE_UNRESOLVED_SERVER = &H6608001E
    PR_PROFILE_USER = &H6603001E
    PR_PROFILE_USER_SMTP_ADDRESS = &H6641001E
    PR_PROVIDER_DISPLAY = &H3006001E
    PR_PROVIDER_DISPLAY_NAME = &H3418001E
    PR_PROVIDER_DLL_NAME = &H300A001E
    PR_PROVIDER_ICON = &H3417001E
    PR_PST_PATH = &H6700001E
    PR_PST_PATH_HINT = &H6771001E
    PR_PST_PW_SZ_NEW = &H6704001E
    PR_PST_PW_SZ_OLD = &H6703001E
    PR_RADIO_TELEPHONE_NUMBER = &H3A1D001E
    PR_RCVD_REPRESENTING_ADDRTYPE = &H77001E
    PR_RCVD_REPRESENTING_EMAIL_ADDRESS = &H78001E
    PR_RCVD_REPRESENTING_NAME = &H44001E
    PR_RCVD_REPRESENTING_SID_AS_XML = &HE78001E
    PR_READ_RECEIPT_SID_AS_XML = &HE72001E
    PR_RECEIVED_BY_ADDRTYPE = &H75001E
    PR_RECEIVED_BY_EMAIL_ADDRESS = &H76001E
    PR_RECEIVED_BY_NAME = &H40001E
    PR_RECEIVED_BY_SID_AS_XML = &HE77001E
    PR_RECIPIENT_DISPLAY_NAME = &H5FF6001E
    PR_RECIPIENT_NUMBER_FOR_ADVICE = &HC14001E
    PR_REFERRED_BY_NAME = &H3A47001E
    PR_REMOTE_HEADER_LOC = &H78001E
    PR_REMOTE_PROGRESS_TEXT = &H3E0C001E
    PR_REPLICA_SERVER = &H6644001E
    PR_REPLY_RECIPIENT_NAMES = &H50001E
    PR_REPLY_RECIPIENT_SMTP_PROXIES = &H3FFC001E
    PR_REPORT_DESTINATION_NAME = &H6664001E
    PR_REPORT_DESTINATION_SID_AS_XML = &HE75001E
    PR_REPORT_DISPOSITION = &H80001E
    PR_REPORT_DISPOSITION_MODE = &H81001E
    PR_REPORT_DISPOSITION_OPTIONS = &H85001E
    PR_REPORT_NAME = &H3A001E
    PR_REPORT_ORIGINAL_SENDER = &H82001E
    ''' <summary>
    ''' Identifies the security descriptor used when sending a report message.
    ''' </summary>
    PR_REPORT_SID_AS_XML = &HE73001E
    PR_REPORT_TEXT = &H1001001E
    PR_RESOURCE_PATH = &H3E07001E
    PR_RTF_SYNC_BODY_TAG = &H1008001E
    PR_RULE_MSG_NAME = &H65EC001E
    PR_RULE_MSG_PROVIDER = &H65EB001E
    PR_RULE_NAME = &H6682001E
    PR_RULE_PROVIDER = &H6681001E
    PR_SEARCH_ALL_INDEXED_PROPS = &HEAF001E
    PR_SENDER_ADDRTYPE = &HC1E001E
    PR_SENDER_EMAIL_ADDRESS = &HC1F001E
    PR_SENDER_NAME = &HC1A001E
    PR_SENDER_SID_AS_XML = &HE6E001E
    PR_SENDER_SMTP_ADDRESS = &H5D01001E
    PR_SENT_REPRESENTING_ADDRTYPE = &H64001E
    PR_SENT_REPRESENTING_EMAIL_ADDRESS = &H65001E
    PR_SENT_REPRESENTING_NAME = &H42001E
    PR_SENT_REPRESENTING_SID_AS_XML = &HE6F001E
    PR_SENT_REPRESENTING_SMTP_ADDRESS = &H5D02001E
    PR_SERVICE_DLL_NAME = &H3D0A001E
    PR_SERVICE_ENTRY_NAME = &H3D0B001E
    PR_SERVICE_INSTALL_ID = &H3D13001E
    PR_SERVICE_NAME = &H3D09001E
    ''' <summary>
    ''' Same tag as PrimarySMTPAddress above.
    ''' </summary>
    PR_SMTP_ADDRESS = &H39FE001E
    PR_SPOUSE_NAME = &H3A48001E
    PR_SRC_URL_NAME = &H670F001E
    PR_STATE_OR_PROVINCE = &H3A28001E
    PR_STATUS_STRING = &H3E08001E
    PR_STREET_ADDRESS = &H3A29001E
    PR_SUBJECT = &H37001E
    PR_SUBJECT_PREFIX = &H3D001E
    PR_SUPERSEDES = &H103A001E
    'PR_SUPPLEMENTARY_INFO is a text field used to store additional information. Usually the value will be a URI.
    PR_SUPPLEMENTARY_INFO = &HC1B001E
    ''' <summary>
    ''' Last name of a contact.
    ''' </summary>
    PR_SURNAME = &H3A11001E
    PR_SVR_GENERATING_QUOTA_MSG = &H3FF7001E
    PR_TELEX_NUMBER = &H3A2C001E
    PR_TITLE = &H3A17001E
    ''' <summary>
    ''' Used to store a contact's internet display name.
    ''' </summary>
    PR_TRANSMITABLE_DISPLAY_NAME = &H3A20001E
    PR_TRANSPORT_MESSAGE_HEADERS = &H7D001E
    PR_TTYTDD_PHONE_NUMBER = &H3A4B001E
    PR_URL_COMP_NAME = &H10F3001E
    PR_URL_NAME = &H6707001E
    PR_USER_NAME = &H661A001E
    'PR_VD_NAME is a String property that specifies the name for a publisher or vendor of an information product such as software.
    PR_VD_NAME = &H7006001E
    'PR_VD_STRINGS is a String property that holds arbitrary values.
    PR_VD_STRINGS = &H7002001E
    ''' <summary>
    ''' Role N in this block has ID &amp;H3D24 + N: role 1 is &amp;H3D25 and role 8 is &amp;H3D2C.
    ''' This range is separate from the PR_NON_XMT roles.
    ''' </summary>
    PR_XMT_SECURITY_ROLE_1_AS_XML = &H3D25001E
    PR_XMT_SECURITY_ROLE_2_AS_XML = &H3D26001E
    PR_XMT_SECURITY_ROLE_3_AS_XML = &H3D27001E
    PR_XMT_SECURITY_ROLE_4_AS_XML = &H3D28001E
    PR_XMT_SECURITY_ROLE_5_AS_XML = &H3D29001E
    PR_XMT_SECURITY_ROLE_6_AS_XML = &H3D2A001E
    PR_XMT_SECURITY_ROLE_7_AS_XML = &H3D2B001E
    PR_XMT_SECURITY_ROLE_8_AS_XML = &H3D2C001E
    ' Names the callers use for tags not listed above (values as in Mapi.NET.Tags).
    PR_ADMIN_DISPLAY_NAME = &H8030001EUI
    PR_DISPLAY_NAME_A = &H3001001EUI
    PR_EMS_AB_NAME_SUFFIX = &H8C64001EUI
    PR_HOME_SERVER_ADDRS_A = &H661E101EUI
    PR_HOME_SERVICE_ADDRS_A = &H661F101EUI
    PR_MAILBOX_DN = &H660B001EUI
    PR_PROFILE_HOME_SERVER_A = &H6602001EUI
    PR_PROFILE_MAILBOX_A = &H660B001EUI
    PR_PROFILE_NAME_A = &H3D12001EUI
    PR_PROFILE_SERVER_DN_A = &H6614001EUI
    PR_SERVICE_DLL_NAME_A = &H3D0A001EUI
    PR_SERVICE_ENTRY_NAME_A = &H3D0B001EUI
    PR_SERVICE_NAME_A = &H3D09001EUI
    PR_SERVICE_TAG = &H67C0001EUI
    PR_USER_ACCOUNT_CONTROL = &H67C1001EUI
    ' The engine's mailbox identity properties (009 MailboxSyncInfo.vb), as in Tags.
    PR_IDENTITY_LAST_DESTINATION_DISPLAY_NAME = &H6786001EUI
    PR_IDENTITY_LAST_SOURCE_DISPLAY_NAME = &H6787001EUI
    PR_IDENTITY_SYNC_HOST = &H6788001EUI
    PR_IDENTITY_TRACKING_DB = &H6789001EUI
End Enum
End Namespace

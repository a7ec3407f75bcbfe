' Declares property tags as UInteger enum constants, one enum per 16-bit type code: the high 16
' bits of each value are the property ID and the low 16 bits the type, following the MAPI tag
' layout. Within any one enum every member shares a single low word: 1003, 0014, 1102, 101E, 101F,
' and 1102 again for MV_EntryIDs. There are no methods or state; callers cast members to UInteger
' or pass them where a tag is expected. Many numbers appear under several names, through aliases
' or repeated literals, so a single value can correspond to more than one member.
Option Explicit On

Namespace TagTypes
''' <summary>
''' Members differ only in their high word. For example, ContactAddressBookMultipleAddressFlags,
''' &amp;H6625_1003UI, shifted right by 16 gives ID &amp;H6625, and And &amp;HFFFF gives type
''' &amp;H1003. The UI suffix makes each literal a UInteger, which the members with IDs of
''' &amp;H8000 and above need: an unsuffixed hex literal with the top bit set is a negative Integer
''' and cannot convert to the UInteger base type.
''' </summary>
Public Enum MV_Integers As UInteger
    ''' <summary>
    ''' The compiler ignores digit separators, so &amp;H6625_1003UI and &amp;H66251003UI are the
    ''' same number; the underscore only marks where the ID ends and the type begins.
    ''' </summary>
    ContactAddressBookMultipleAddressFlags = &H6625_1003UI
    ContactAddressBookStoreSupportMasks = &H6621_1003UI
    ContentSortOrder = &H360D_1003UI
    DelegateFlags = &H686B_1003UI
    FormHostMap = &H3306_1003UI
    OfflineAddressBookTruncatedProperties = &H6805_1003UI
    ''' <summary>
    ''' The ScheduleInfoMonths IDs (&amp;H684F Merged, &amp;H6851 Tentative, &amp;H6853 Busy,
    ''' &amp;H6855 Away) are each one below the matching ScheduleInfoFreeBusy ID in MV_Binary
    ''' (&amp;H6850, &amp;H6852, &amp;H6854, &amp;H6856).
    ''' </summary>
    ScheduleInfoMonthsAway = &H6855_1003UI
    ScheduleInfoMonthsBusy = &H6853_1003UI
    ScheduleInfoMonthsMerged = &H684F_1003UI
    ScheduleInfoMonthsTentative = &H6851_1003UI
    ''' <summary>
    ''' From here the PR_ aliases name the earlier members rather than repeating literals, so each
    ''' pair shares one value and follows any edit to the descriptive member. Because of these
    ''' duplicates, ToString or Enum.GetName on such a value may return either name, so callers
    ''' should compare numbers, not text.
    ''' </summary>
    PR_CONTAB_MULTI_ADDR_FLAGS = ContactAddressBookMultipleAddressFlags
    PR_CONTAB_STORE_SUPPORT_MASKS = ContactAddressBookStoreSupportMasks
    PR_CONTENTS_SORT_ORDER = ContentSortOrder
    ''' <summary>
    ''' Members without a descriptive twin carry their literal directly; this ID, &amp;H810D, lies
    ''' in the top half of the 16-bit range, which is where the UI suffix matters.
    ''' </summary>
    PR_EMS_AB_PREFERRED_DELIVERY_METHOD = &H810D_1003UI
    PR_EMS_AB_SCHEMA_VERSION = &H817C_1003UI
    PR_EMS_AB_VOICE_MAIL_RECORDING_LENGTH = &H8C43_1003UI
    PR_DELEGATE_FLAGS = DelegateFlags
    PR_FORM_HOST_MAP = FormHostMap
    PR_OAB_TRUNCATED_PROPS = OfflineAddressBookTruncatedProperties
    PR_SCHDINFO_MONTHS_BUSY = ScheduleInfoMonthsBusy
    PR_SCHDINFO_MONTHS_MERGED = ScheduleInfoMonthsMerged
    ''' <summary>
    ''' The PR_ name says OOF while its target is called Away; both resolve to &amp;H6855_1003UI.
    ''' </summary>
    PR_SCHDINFO_MONTHS_OOF = ScheduleInfoMonthsAway
    PR_SCHDINFO_MONTHS_TENTATIVE = ScheduleInfoMonthsTentative
End Enum
''' <summary>
''' Every member ends in the low word 0014, which lacks the &amp;H1000 bit that is set in the low
''' word of every other enum here. The Unsorted region repeats several numbers from the first block
''' as separate literals; for example, ContainerModifyVersion and PR_CONTAINER_MODIFY_VERSION are
''' both &amp;H3614_0014UI. Those repeats are independent constants, so changing one leaves the
''' other as it was.
''' </summary>
Public Enum LargeInts As UInteger
    ''' PR_MEMBER_ADDRESS_BOOK_MESSAGE_ID
    AddrbookMID = &H674F_0014UI
    ''' <summary>
    ''' Defined by reference, so it tracks AddrbookMID if that literal changes.
    ''' </summary>
    AddressBookMessageId = AddrbookMID
    ''' PR_CHANGE_NUM
    ChangeNumber = &H67A4_0014UI
    ''' <summary>
    ''' Cn and ChangeNumber share &amp;H67A4_0014UI, so a formatted value may print under either
    ''' name.
    ''' </summary>
    Cn = ChangeNumber
    ''' PR_CONTAINER_MODIFY_VERSION
    ContainerModifyVersion = &H3614_0014UI
    ''' PR_CREATION_VERSION
    CreationVersion = &HE19_0014UI
    ''' PR_CURRENT_VERSION
    CurrentVersion = &HE00_0014UI
    ''' PR_FID
    FID = &H6748_0014UI
    ''' <summary>
    ''' FolderId aliases FID, &amp;H6748_0014UI; ParentFolderId below is a separate ID, &amp;H6749,
    ''' with no alias.
    ''' </summary>
    FolderId = FID
    ''' PR_INST_ID
    InstID = &H674D_0014UI
    ''' PR_MEMBER_ID
    MemberId = &H6671_0014UI
    ''' PR_MESSAGE_SIZE_EXTENDED
    MessageSizeExtended = &HE08_0014UI
    ''' PR_MID
    MID = &H674A_0014UI
    ''' PR_MODIFY_VERSION
    ModifyVersion = &HE1A_0014UI
    ''' PR_PARENT_FID
    ParentFolderId = &H6749_0014UI
    ''' PR_REPL_CHANGENUM
    ReplChangenum = &HE33_0014UI
    ''' PR_RULE_ID
    RuleId = &H6674_0014UI
#Region "Unsorted LargeInts"
    ''' PR_ASSOC_MESSAGE_SIZE_EXTENDED
    PR_ASSOC_MESSAGE_SIZE_EXTENDED = &H66B4_0014UI

    ''' PR_CONTAINER_MODIFY_VERSION
    PR_CONTAINER_MODIFY_VERSION = &H3614_0014UI

    ''' PR_CREATION_VERSION
    PR_CREATION_VERSION = &HE19_0014UI

    ''' PR_CURRENT_VERSION
    PR_CURRENT_VERSION = &HE00_0014UI

    ''' PR_DELETED_ASSOC_MESSAGE_SIZE_EXTENDED
    PR_DELETED_ASSOC_MESSAGE_SIZE_EXTENDED = &H669D_0014UI

    ''' PR_DELETED_MESSAGE_SIZE_EXTENDED
    PR_DELETED_MESSAGE_SIZE_EXTENDED = &H669B_0014UI

    ''' PR_DELETED_NORMAL_MESSAGE_SIZE_EXTENDED
    PR_DELETED_NORMAL_MESSAGE_SIZE_EXTENDED = &H669C_0014UI

    ''' PR_FILE_SIZE_EXTENDED
    PR_FILE_SIZE_EXTENDED = &H6747_0014UI

    ''' PR_LOCK_BRANCH_ID
    PR_LOCK_BRANCH_ID = &H3800_0014UI

    ''' PR_LOCK_RESOURCE_DID
    PR_LOCK_RESOURCE_DID = &H3802_0014UI

    ''' PR_LOCK_RESOURCE_FID
    PR_LOCK_RESOURCE_FID = &H3801_0014UI

    ''' PR_LOCK_RESOURCE_VID
    PR_LOCK_RESOURCE_VID = &H3803_0014UI

    ''' PR_MEMBER_ID
    PR_MEMBER_ID = &H6671_0014UI

    ''' PR_MESSAGE_SIZE_EXTENDED
    PR_MESSAGE_SIZE_EXTENDED = &HE08_0014UI

    ''' PR_MIME_SIZE_EXTENDED
    PR_MIME_SIZE_EXTENDED = &H6746_0014UI

    ''' PR_MODIFY_VERSION
    PR_MODIFY_VERSION = &HE1A_0014UI

    ''' PR_NORMAL_MESSAGE_SIZE_EXTENDED
    PR_NORMAL_MESSAGE_SIZE_EXTENDED = &H66B3_0014UI

    ''' PR_PF_MSG_SIZE_LIMIT
    PR_PF_MSG_SIZE_LIMIT = &H6722_0014UI

    ''' PR_PF_OVER_HARD_QUOTA_LIMIT
    PR_PF_OVER_HARD_QUOTA_LIMIT = &H6721_0014UI

    ''' PR_REPL_CHANGENUM
    PR_REPL_CHANGENUM = &HE33_0014UI

    ''' PR_REPLICA_VERSION
    PR_REPLICA_VERSION = &H664B_0014UI

    ''' PR_RULE_ID
    PR_RULE_ID = &H6674_0014UI

    ''' PR_RULE_SERVER_RULE_ID
    PR_RULE_SERVER_RULE_ID = &H65A0_0014UI

    ''' PR_SOURCE_FID
    PR_SOURCE_FID = &HE5F_0014UI


#End Region
    ' The engine's mailbox identity properties (009 MailboxSyncInfo.vb), as in Tags.
    PR_IDENTITY_HASH = &H67850014UI
End Enum
''' <summary>
''' Every member ends in 1102. Descriptive names come first, followed by PR_ names, some of which
''' alias the descriptive ones and some of which stand alone as literals. Every value in MV_EntryIDs
''' also appears here; for example, AdditionalRenEntryIds and MV_EntryIDs.PR_ADDITIONAL_REN_ENTRYIDS
''' are both &amp;H36D8_1102UI, held under two distinct enum types.
''' </summary>
Public Enum MV_Binary As UInteger
    AbSearchPath = &H3D05_1102UI
    AdditionalRenEntryIds = &H36D8_1102UI
    ''' <summary>
    ''' PR_EMS_AB_X509_CERT below repeats this literal, &amp;H8C6A_1102UI, rather than aliasing it.
    ''' MV_Uni.PR_EMS_AB_PAGER_OTHER uses the same ID &amp;H8C6A with low word 101F, so only the
    ''' full 32-bit value tells them apart.
    ''' </summary>
    AddressBookX509Certificate = &H8C6A_1102UI
    ConflictItems = &H1098_1102UI
    ContactAddressBookFolderEntryIds = &H6620_1102UI
    ContactAddressBookStoreEntryIds = &H6626_1102UI
    FreeBusyEntryIds = &H36E4_1102UI
    ScheduleInfoDelegateEntryIds = &H6845_1102UI
    ScheduleInfoFreeBusyAway = &H6856_1102UI
    ScheduleInfoFreeBusyBusy = &H6854_1102UI
    ScheduleInfoFreeBusyMerged = &H6850_1102UI
    ScheduleInfoFreeBusyTentative = &H6852_1102UI
    UserX509Certificate = &H3A70_1102UI
    PR_EMS_AB_ATTRIBUTE_CERTIFICATE = &H8C45_1102UI
    ''' <summary>
    ''' Aliases from here reference the descriptive members above, so their values track them.
    ''' </summary>
    PR_AB_SEARCH_PATH = AbSearchPath
    PR_ADDITIONAL_REN_ENTRYIDS = AdditionalRenEntryIds
    PR_CONFLICT_ITEMS = ConflictItems
    PR_CONTAB_FOLDER_ENTRYIDS = ContactAddressBookFolderEntryIds
    PR_CONTAB_STORE_ENTRYIDS = ContactAddressBookStoreEntryIds
    ''' <summary>
    ''' No descriptive counterpart exists in this enum; MV_EntryIDs repeats this value,
    ''' &amp;H3A53_1102UI, as a literal.
    ''' </summary>
    PR_CONTACT_ENTRYIDS = &H3A53_1102UI
    PR_EMS_AB_AUTHORITY_REVOCATION_LIST = &H8026_1102UI
    PR_EMS_AB_CA_CERTIFICATE = &H8003_1102UI
    PR_EMS_AB_CROSS_CERTIFICATE_CRL = &H8C30_1102UI
    PR_EMS_AB_CROSS_CERTIFICATE_PAIR = &H8025_1102UI
    PR_EMS_AB_DELIV_EITS = &H806B_1102UI
    PR_EMS_AB_DELIV_EXT_CONT_TYPES = &H806C_1102UI
    PR_EMS_AB_DELTA_REVOCATION_LIST = &H8C46_1102UI
    PR_EMS_AB_DL_MEMBER_RULE = &H8074_1102UI
    PR_EMS_AB_EXTENSION_DATA = &H80A8_1102UI
    PR_EMS_AB_FACSIMILE_TELEPHONE_NUMBER = &H80AB_1102UI
    PR_EMS_AB_HTTP_PUB_PF = &H819E_1102UI
    PR_EMS_AB_KCC_STATUS = &H80C2_1102UI
    PR_EMS_AB_MONITORING_ESCALATION_PROCEDURE = &H80E2_1102UI
    PR_EMS_AB_POSTAL_ADDRESS = &H810C_1102UI
    PR_EMS_AB_REGISTERED_ADDRESS = &H8119_1102UI
    PR_EMS_AB_SEARCH_GUIDE = &H812E_1102UI
    PR_EMS_AB_SECURITY_POLICY = &H8C47_1102UI
    PR_EMS_AB_SECURITY_PROTOCOL = &H8037_1102UI
    PR_EMS_AB_SUPPORTED_APPLICATION_CONTEXT = &H813D_1102UI
    PR_EMS_AB_TELETEX_TERMINAL_IDENTIFIER = &H8143_1102UI
    PR_EMS_AB_UNMERGED_ATTRIBUTES = &H8C6F_1102UI
    PR_EMS_AB_USER_PASSWORD = &H8153_1102UI
    PR_EMS_AB_VIEW_DEFINITION = &H8C1B_1102UI
    PR_EMS_AB_VOICE_MAIL_FLAGS = &H8C40_1102UI
    PR_EMS_AB_X509_CERT = &H8C6A_1102UI
    PR_FREEBUSY_ENTRYIDS = FreeBusyEntryIds
    ''' <summary>
    ''' Even without a digit separator, &amp;H667F1102UI still splits as ID &amp;H667F and type
    ''' &amp;H1102.
    ''' </summary>
    PR_IMPLIED_RESTRICTIONS = &H667F1102UI
    PR_SCHDINFO_DELEGATE_ENTRYIDS = ScheduleInfoDelegateEntryIds
    PR_SCHDINFO_FREEBUSY_BUSY = ScheduleInfoFreeBusyBusy
    PR_SCHDINFO_FREEBUSY_MERGED = ScheduleInfoFreeBusyMerged
    PR_SCHDINFO_FREEBUSY_OOF = ScheduleInfoFreeBusyAway
    PR_SCHDINFO_FREEBUSY_TENTATIVE = ScheduleInfoFreeBusyTentative
    ''' <summary>
    ''' The leading zero of the ID is omitted: &amp;H355_1102UI equals &amp;H0355_1102UI, which is
    ''' ID &amp;H0355.
    ''' </summary>
    PR_SECURITY_PROFILES = &H355_1102UI
    PR_USER_X509_CERTIFICATE = UserX509Certificate
End Enum
''' <summary>
''' Every member ends in 101E, and for the shared tags the IDs match MV_Uni's 101F members. For
''' example, PR_EMS_AB_MEMBER_A is &amp;H8009_101EUI and MV_Uni.PR_EMS_AB_MEMBER_W is
''' &amp;H8009_101FUI, so (value And &amp;HFFFF0000UI) Or &amp;H101FUI turns one into the other
''' whenever both enums list that ID.
''' </summary>
Public Enum MV_Ansi As UInteger
    ContactAddressBookDisplayNames = &H6624_101EUI
    ContactAddressBookFolderNames = &H6623_101EUI
    ContactAddressBookStoreNames = &H6622_101EUI
    ContactAddressTypes = &H3A54_101EUI
    ''' <summary>
    ''' IDs &amp;H0084 here and &amp;H0083 on the next line are written with their leading zeros
    ''' dropped.
    ''' </summary>
    ReportDispositionToEmailAddresses = &H84_101EUI
    ReportDispositionToNames = &H83_101EUI
    ScheduleInfoDelegateNames = &H6844_101EUI
    ServiceDeleteFiles = &H3D10_101EUI
    ServiceSupportFiles = &H3D0F_101EUI
    PR_BUSINESS2_TELEPHONE_NUMBER_A_MV = &H3A1B_101EUI
    PR_CHILDRENS_NAMES_A = &H3A58_101EUI
    ''' <summary>
    ''' This repeats ContactAddressBookDisplayNames, &amp;H6624_101EUI, as a copied literal rather
    ''' than an alias, and the following three PR_CONTAB/PR_CONTACT members do the same for their
    ''' descriptive twins. Editing one of the originals does not change these.
    ''' </summary>
    PR_CONTAB_DISPLAY_NAMES_A = &H6624_101EUI
    PR_CONTAB_FOLDER_NAMES = &H6623_101EUI
    PR_CONTAB_STORE_NAMES_A = &H6622_101EUI
    PR_CONTACT_ADDRTYPES_A = &H3A54_101EUI
    PR_CONTACT_EMAIL_ADDRESSES_A = &H3A56_101EUI
    PR_EMS_AB_ADC_GLOBAL_NAMES_A = &H8C70_101EUI
    ''' <summary>
    ''' The _A and _T members of a pair share one literal, here &amp;H804F_101EUI. The enum
    ''' therefore sees them as one value, and a value read back may be named with either suffix.
    ''' </summary>
    PR_EMS_AB_ALT_RECIPIENT_BL_A = &H804F_101EUI
    PR_EMS_AB_ALT_RECIPIENT_BL_T = &H804F_101EUI
    PR_EMS_AB_ASSOC_REMOTE_DXA_A = &H8051_101EUI
    PR_EMS_AB_ASSOC_REMOTE_DXA_T = &H8051_101EUI
    PR_EMS_AB_AUTH_ORIG_BL_A = &H8053_101EUI
    PR_EMS_AB_AUTH_ORIG_BL_T = &H8053_101EUI
    PR_EMS_AB_AVAILABLE_AUTHORIZATION_PACKAGES_A = &H8181_101EUI
    PR_EMS_AB_BRIDGEHEAD_SERVERS_A = &H8174_101EUI
    PR_EMS_AB_BRIDGEHEAD_SERVERS_T = &H8174_101EUI
    PR_EMS_AB_BUSINESS_CATEGORY_A = &H8057_101EUI
    PR_EMS_AB_CAN_CREATE_PF_A = &H8058_101EUI
    PR_EMS_AB_CAN_CREATE_PF_BL_A = &H8059_101EUI
    PR_EMS_AB_CAN_CREATE_PF_BL_T = &H8059_101EUI
    PR_EMS_AB_CAN_CREATE_PF_DL_A = &H805A_101EUI
    PR_EMS_AB_CAN_CREATE_PF_DL_BL_A = &H805B_101EUI
    PR_EMS_AB_CAN_CREATE_PF_DL_BL_T = &H805B_101EUI
    PR_EMS_AB_CAN_CREATE_PF_DL_T = &H805A_101EUI
    PR_EMS_AB_CAN_CREATE_PF_T = &H8058_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_A = &H805C_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_BL_A = &H805D_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_BL_T = &H805D_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_DL_A = &H805E_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_DL_BL_A = &H805F_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_DL_BL_T = &H805F_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_DL_T = &H805E_101EUI
    PR_EMS_AB_CAN_NOT_CREATE_PF_T = &H805C_101EUI
    PR_EMS_AB_CHARACTER_SET_LIST_A = &H8182_101EUI
    ''' <summary>
    ''' This uses ID &amp;HFFF8, outside the &amp;H8008 to &amp;H8C96 span of the other PR_EMS_AB_
    ''' members in this enum.
    ''' </summary>
    PR_EMS_AB_CHILD_RDNS = &HFFF8_101EUI
    PR_EMS_AB_CONNECTED_DOMAINS_A = &H8066_101EUI
    PR_EMS_AB_DESCRIPTION_A = &H806F_101EUI
    PR_EMS_AB_DESTINATION_INDICATOR_A = &H8070_101EUI
    PR_EMS_AB_DISABLED_GATEWAY_PROXY_A = &H81C3_101EUI
    PR_EMS_AB_DL_MEM_REJECT_PERMS_BL_A = &H8072_101EUI
    PR_EMS_AB_DL_MEM_REJECT_PERMS_BL_T = &H8072_101EUI
    PR_EMS_AB_DL_MEM_SUBMIT_PERMS_BL_A = &H8073_101EUI
    PR_EMS_AB_DL_MEM_SUBMIT_PERMS_BL_T = &H8073_101EUI
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_A = &H807C_101EUI
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_BL_A = &H8C76_101EUI
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_BL_T = &H8C76_101EUI
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_LINKED_A = &H8C71_101EUI
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_LINKED_T = &H8C71_101EUI
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_T = &H807C_101EUI
    PR_EMS_AB_DXA_IN_TEMPLATE_MAP_A = &H8087_101EUI
    PR_EMS_AB_DXA_OUT_TEMPLATE_MAP_A = &H808B_101EUI
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_A = &H80A1_101EUI
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_BL_A = &H8C77_101EUI
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_BL_T = &H8C77_101EUI
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_LINKED_A = &H8C72_101EUI
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_LINKED_T = &H8C72_101EUI
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_T = &H80A1_101EUI
    PR_EMS_AB_ENABLED_AUTHORIZATION_PACKAGES_A = &H8184_101EUI
    PR_EMS_AB_ENCRYPT_ALG_LIST_NA_A = &H8040_101EUI
    PR_EMS_AB_ENCRYPT_ALG_LIST_OTHER_A = &H8041_101EUI
    PR_EMS_AB_EXPORT_CONTAINERS_A = &H80A5_101EUI
    PR_EMS_AB_EXPORT_CONTAINERS_T = &H80A5_101EUI
    PR_EMS_AB_EXTENSION_NAME_A = &H80A9_101EUI
    PR_EMS_AB_EXTENSION_NAME_INHERITED_A = &H80AA_101EUI
    PR_EMS_AB_GATEWAY_PROXY_A = &H80B2_101EUI
    PR_EMS_AB_HAS_FULL_REPLICA_NCS_A = &H80B5_101EUI
    PR_EMS_AB_HAS_FULL_REPLICA_NCS_T = &H80B5_101EUI
    PR_EMS_AB_HAS_MASTER_NCS_A = &H80B6_101EUI
    PR_EMS_AB_HAS_MASTER_NCS_T = &H80B6_101EUI
    PR_EMS_AB_HOME_MDB_BL_A = &H8014_101EUI
    PR_EMS_AB_HOME_MDB_BL_T = &H8014_101EUI
    PR_EMS_AB_HTTP_PUB_AB_ATTRIBUTES_A = &H81A9_101EUI
    PR_EMS_AB_HTTP_SERVERS_A = &H81AB_101EUI
    PR_EMS_AB_INBOUND_HOST_A = &H818E_101EUI
    PR_EMS_AB_INBOUND_SITES_A = &H80BC_101EUI
    PR_EMS_AB_INBOUND_SITES_T = &H80BC_101EUI
    PR_EMS_AB_INTERNATIONAL_ISDN_NUMBER_A = &H80BE_101EUI
    PR_EMS_AB_IS_MEMBER_OF_DL_A = &H8008_101EUI
    PR_EMS_AB_IS_MEMBER_OF_DL_T = &H8008_101EUI
    PR_EMS_AB_KNOWLEDGE_INFORMATION_A = &H80C3_101EUI
    PR_EMS_AB_LDAP_DISPLAY_NAME_A = &H8171_101EUI
    PR_EMS_AB_LOCAL_SCOPE_A = &H80C9_101EUI
    PR_EMS_AB_LOCAL_SCOPE_T = &H80C9_101EUI
    PR_EMS_AB_MEMBER_A = &H8009_101EUI
    PR_EMS_AB_MEMBER_T = &H8009_101EUI
    PR_EMS_AB_MONITORED_CONFIGURATIONS_A = &H80D9_101EUI
    PR_EMS_AB_MONITORED_CONFIGURATIONS_T = &H80D9_101EUI
    PR_EMS_AB_MONITORED_SERVERS_A = &H80DA_101EUI
    PR_EMS_AB_MONITORED_SERVERS_T = &H80DA_101EUI
    PR_EMS_AB_MONITORED_SERVICES_A = &H80DB_101EUI
    PR_EMS_AB_MONITORING_CACHED_VIA_MAIL_A = &H80E0_101EUI
    PR_EMS_AB_MONITORING_CACHED_VIA_MAIL_T = &H80E0_101EUI
    PR_EMS_AB_MONITORING_CACHED_VIA_RPC_A = &H80E1_101EUI
    PR_EMS_AB_MONITORING_CACHED_VIA_RPC_T = &H80E1_101EUI
    PR_EMS_AB_MONITORING_RECIPIENTS_A = &H80E9_101EUI
    PR_EMS_AB_MONITORING_RECIPIENTS_NDR_A = &H80EA_101EUI
    PR_EMS_AB_MONITORING_RECIPIENTS_NDR_T = &H80EA_101EUI
    PR_EMS_AB_MONITORING_RECIPIENTS_T = &H80E9_101EUI
    PR_EMS_AB_NETWORK_ADDRESS_A = &H8170_101EUI
    PR_EMS_AB_NNTP_DISTRIBUTIONS_A = &H8197_101EUI
    PR_EMS_AB_NNTP_NEWSFEEDS_A = &H81A6_101EUI
    PR_EMS_AB_NNTP_NEWSFEEDS_T = &H81A6_101EUI
    PR_EMS_AB_OBJ_VIEW_CONTAINERS_A = &H81C7_101EUI
    PR_EMS_AB_OBJ_VIEW_CONTAINERS_T = &H81C7_101EUI
    PR_EMS_AB_OFF_LINE_AB_CONTAINERS_A = &H80F8_101EUI
    PR_EMS_AB_OFF_LINE_AB_CONTAINERS_T = &H80F8_101EUI
    PR_EMS_AB_ORGANIZATION_NAME_A = &H8101_101EUI
    PR_EMS_AB_ORGANIZATIONAL_UNIT_NAME_A = &H8102_101EUI
    PR_EMS_AB_OUTBOUND_SITES_A = &H8105_101EUI
    PR_EMS_AB_OUTBOUND_SITES_T = &H8105_101EUI
    PR_EMS_AB_OWNER_BL_A = &H8024_101EUI
    PR_EMS_AB_OWNER_BL_T = &H8024_101EUI
    PR_EMS_AB_PF_CONTACTS_A = &H8038_101EUI
    PR_EMS_AB_PF_CONTACTS_T = &H8038_101EUI
    PR_EMS_AB_PROTOCOL_SETTINGS_A = &H81B6_101EUI
    PR_EMS_AB_PROXY_ADDRESSES_A = &H800F_101EUI
    PR_EMS_AB_PUBLIC_DELEGATES_A = &H8015_101EUI
    PR_EMS_AB_PUBLIC_DELEGATES_BL_A = &H8110_101EUI
    PR_EMS_AB_PUBLIC_DELEGATES_BL_T = &H8110_101EUI
    PR_EMS_AB_PUBLIC_DELEGATES_T = &H8015_101EUI
    PR_EMS_AB_REFERRAL_LIST_A = &H81A3_101EUI
    PR_EMS_AB_REPORTS_A = &H800E_101EUI
    PR_EMS_AB_REPORTS_T = &H800E_101EUI
    PR_EMS_AB_ROLE_OCCUPANT_A = &H8125_101EUI
    PR_EMS_AB_ROLE_OCCUPANT_T = &H8125_101EUI
    PR_EMS_AB_ROOM_CONTAINERS_A = &H8C96_101EUI
    PR_EMS_AB_ROUTING_LIST_A = &H8126_101EUI
    PR_EMS_AB_RUNS_ON_A = &H812A_101EUI
    PR_EMS_AB_RUNS_ON_T = &H812A_101EUI
    PR_EMS_AB_SEE_ALSO_A = &H812F_101EUI
    PR_EMS_AB_SEE_ALSO_T = &H812F_101EUI
    PR_EMS_AB_SERIAL_NUMBER_A = &H8130_101EUI
    PR_EMS_AB_SITE_AFFINITY_A = &H8137_101EUI
    PR_EMS_AB_SITE_PROXY_SPACE_A = &H8138_101EUI
    PR_EMS_AB_SMIME_ALG_LIST_NA_A = &H8C33_101EUI
    PR_EMS_AB_SMIME_ALG_LIST_OTHER_A = &H8C34_101EUI
    PR_EMS_AB_SUB_REFS_A = &H813B_101EUI
    PR_EMS_AB_SUB_REFS_T = &H813B_101EUI
    PR_EMS_AB_SUPPORTING_STACK_A = &H813E_101EUI
    PR_EMS_AB_SUPPORTING_STACK_BL_A = &H813F_101EUI
    PR_EMS_AB_SUPPORTING_STACK_BL_T = &H813F_101EUI
    PR_EMS_AB_SUPPORTING_STACK_T = &H813E_101EUI
    PR_EMS_AB_TARGET_MTAS_A = &H8142_101EUI
    PR_EMS_AB_TELEPHONE_NUMBER_A = &H8012_101EUI
    PR_EMS_AB_UNAUTH_ORIG_BL_A = &H8152_101EUI
    PR_EMS_AB_UNAUTH_ORIG_BL_T = &H8152_101EUI
    PR_EMS_AB_VOICE_MAIL_GREETINGS_A = &H8C3F_101EUI
    PR_EMS_AB_X121_ADDRESS_A = &H8158_101EUI
    PR_HOME2_TELEPHONE_NUMBER_A_MV = &H3A2F_101EUI
    PR_PROFILE_HOME_SERVER_ADDRS = &H6613_101EUI
    ''' <summary>
    ''' From here the PR_ names alias the descriptive members at the top instead of repeating their
    ''' literals, so these five follow any edit to them.
    ''' </summary>
    PR_REPORT_DISPOSITION_TO_EMAIL_ADDRESSES = ReportDispositionToEmailAddresses
    PR_REPORT_DISPOSITION_TO_NAMES = ReportDispositionToNames
    PR_SCHDINFO_DELEGATE_NAMES_A = ScheduleInfoDelegateNames
    PR_SERVICE_DELETE_FILES_A = ServiceDeleteFiles
    PR_SERVICE_SUPPORT_FILES_A = ServiceSupportFiles
    ' Names the callers use for tags not listed above (multi-valued: type 101F / 101E).
    PR_EMS_AB_PROXY_ADDRESSES = &H800F101EUI
End Enum
''' <summary>
''' Every member ends in 101F. The descriptive members at the top are defined through PR_ members
''' declared further down; the compiler resolves such forward references as long as no chain of
''' references loops back. Some numbers carry three names: DelegateNames, ScheduleInfoDelegateNamesW
''' and PR_SCHDINFO_DELEGATE_NAMES_W are all &amp;H684B_101FUI.
''' </summary>
Public Enum MV_Uni As UInteger
    ''' <summary>
    ''' The qualified form MV_Uni.PR_EMS_AB_NETWORK_ADDRESS_W means the same here as the bare member
    ''' names used in MV_Integers; the value is &amp;H8170_101FUI.
    ''' </summary>
    AddressBookNetworkAddress = MV_Uni.PR_EMS_AB_NETWORK_ADDRESS_W
    AddressBookProxyAddresses = MV_Uni.PR_EMS_AB_PROXY_ADDRESSES_W
    AddressBookRoomContainers = MV_Uni.PR_EMS_AB_ROOM_CONTAINERS_W
    AddressBookSenderHintTranslations = MV_Uni.PR_EMS_AB_DL_SENDER_HINT_TRANSLATIONS_W
    ''' <summary>
    ''' This literal, &amp;H3A1B_101FUI, is repeated by PR_BUSINESS2_TELEPHONE_NUMBER further down;
    ''' its 101E twin is MV_Ansi.PR_BUSINESS2_TELEPHONE_NUMBER_A_MV.
    ''' </summary>
    Business2TelephoneNumbers = &H3A1B_101FUI
    ChildrensNames = &H3A58_101FUI
    DelegateNames = &H684B_101FUI
    Home2TelephoneNumbers = &H3A2F_101FUI
    ScheduleInfoDelegateNamesW = &H684B_101FUI
    ''' <summary>
    ''' Literals from here on drop the separator: &amp;H3A58101FUI is ID &amp;H3A58 with low word
    ''' &amp;H101F, the same number as ChildrensNames above.
    ''' </summary>
    PR_CHILDRENS_NAMES_W = &H3A58101FUI
    PR_CONTAB_DISPLAY_NAMES_W = &H6624101FUI    'Tag: PR_CONTAB_DISPLAY_NAMES Type: MVUnicode
    PR_CONTACT_ADDRTYPES_W = &H3A54101FUI       'Tag: PR_CONTACT_ADDRTYPES Type: MVUnicode
    PR_CONTACT_EMAIL_ADDRESSES_W = &H3A56101FUI 'Tag: PR_CONTACT_EMAIL_ADDRESSES Type: MVUnicode

    PR_EMS_AB_ADC_GLOBAL_NAMES_W = &H8C70101FUI                             'Tag: PR_EMS_AB_ADC_GLOBAL_NAMES Type: MVUnicode
    PR_EMS_AB_ALT_RECIPIENT_BL_W = &H804F101FUI                             'Tag: PR_EMS_AB_ALT_RECIPIENT_BL Type: MVUnicode
    PR_EMS_AB_ASSOC_REMOTE_DXA_W = &H8051101FUI                             'Tag: PR_EMS_AB_ASSOC_REMOTE_DXA Type: MVUnicode
    PR_EMS_AB_AUTH_ORIG_BL_W = &H8053101FUI                                 'Tag: PR_EMS_AB_AUTH_ORIG_BL Type: MVUnicode
    PR_EMS_AB_AVAILABLE_AUTHORIZATION_PACKAGES_W = &H8181101FUI             'Tag: PR_EMS_AB_AVAILABLE_AUTHORIZATION_PACKAGES Type: MVUnicode
    PR_EMS_AB_BRIDGEHEAD_SERVERS_W = &H8174101FUI                           'Tag: PR_EMS_AB_BRIDGEHEAD_SERVERS Type: MVUnicode
    PR_EMS_AB_BUSINESS_CATEGORY_W = &H8057101FUI                            'Tag: PR_EMS_AB_BUSINESS_CATEGORY Type: MVUnicode
    PR_EMS_AB_CAN_CREATE_PF_BL_W = &H8059101FUI                             'Tag: PR_EMS_AB_CAN_CREATE_PF_BL Type: MVUnicode
    PR_EMS_AB_CAN_CREATE_PF_DL_BL_W = &H805B101FUI                          'Tag: PR_EMS_AB_CAN_CREATE_PF_DL_BL Type: MVUnicode
    PR_EMS_AB_CAN_CREATE_PF_DL_W = &H805A101FUI                             'Tag: PR_EMS_AB_CAN_CREATE_PF_DL Type: MVUnicode
    PR_EMS_AB_CAN_CREATE_PF_W = &H8058101FUI                                'Tag: PR_EMS_AB_CAN_CREATE_PF Type: MVUnicode
    PR_EMS_AB_CAN_NOT_CREATE_PF_BL_W = &H805D101FUI                         'Tag: PR_EMS_AB_CAN_NOT_CREATE_PF_BL Type: MVUnicode
    PR_EMS_AB_CAN_NOT_CREATE_PF_DL_BL_W = &H805F101FUI                      'Tag: PR_EMS_AB_CAN_NOT_CREATE_PF_DL_BL Type: MVUnicode
    PR_EMS_AB_CAN_NOT_CREATE_PF_DL_W = &H805E101FUI                         'Tag: PR_EMS_AB_CAN_NOT_CREATE_PF_DL Type: MVUnicode
    PR_EMS_AB_CAN_NOT_CREATE_PF_W = &H805C101FUI                            'Tag: PR_EMS_AB_CAN_NOT_CREATE_PF Type: MVUnicode
    PR_EMS_AB_CHARACTER_SET_LIST_W = &H8182101FUI                           'Tag: PR_EMS_AB_CHARACTER_SET_LIST Type: MVUnicode
    PR_EMS_AB_CONNECTED_DOMAINS_W = &H8066101FUI                            'Tag: PR_EMS_AB_CONNECTED_DOMAINS Type: MVUnicode
    PR_EMS_AB_DESCRIPTION_W = &H806F101FUI                                  'Tag: PR_EMS_AB_DESCRIPTION Type: MVUnicode
    PR_EMS_AB_DESTINATION_INDICATOR_W = &H8070101FUI                        'Tag: PR_EMS_AB_DESTINATION_INDICATOR Type: MVUnicode
    PR_EMS_AB_DISABLED_GATEWAY_PROXY_W = &H81C3101FUI                       'Tag: PR_EMS_AB_DISABLED_GATEWAY_PROXY Type: MVUnicode
    PR_EMS_AB_DL_MEM_REJECT_PERMS_BL_W = &H8072101FUI                       'Tag: PR_EMS_AB_DL_MEM_REJECT_PERMS_BL Type: MVUnicode
    PR_EMS_AB_DL_MEM_SUBMIT_PERMS_BL_W = &H8073101FUI                       'Tag: PR_EMS_AB_DL_MEM_SUBMIT_PERMS_BL Type: MVUnicode
    ''' <summary>
    ''' ID &amp;H8CAC has no 101E member in MV_Ansi, so swapping the low word yields a number that
    ''' enum does not name. AddressBookSenderHintTranslations at the top aliases this member.
    ''' </summary>
    PR_EMS_AB_DL_SENDER_HINT_TRANSLATIONS_W = &H8CAC101FUI                  'Tag: PR_EMS_AB_DL_SENDER_HINT_TRANSLATIONS Type: MVUnicode
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_BL_W = &H8C76101FUI                   'Tag: PR_EMS_AB_DXA_CONF_CONTAINER_LIST_BL Type: MVUnicode
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_LINKED_W = &H8C71101FUI               'Tag: PR_EMS_AB_DXA_CONF_CONTAINER_LIST_LINKED Type: MVUnicode
    PR_EMS_AB_DXA_CONF_CONTAINER_LIST_W = &H807C101FUI                      'Tag: PR_EMS_AB_DXA_CONF_CONTAINER_LIST Type: MVUnicode
    PR_EMS_AB_DXA_IN_TEMPLATE_MAP_W = &H8087101FUI                          'Tag: PR_EMS_AB_DXA_IN_TEMPLATE_MAP Type: MVUnicode
    PR_EMS_AB_DXA_OUT_TEMPLATE_MAP_W = &H808B101FUI                         'Tag: PR_EMS_AB_DXA_OUT_TEMPLATE_MAP Type: MVUnicode
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_BL_W = &H8C77101FUI                 'Tag: PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_BL Type: MVUnicode
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_LINKED_W = &H8C72101FUI             'Tag: PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_LINKED Type: MVUnicode
    PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST_W = &H80A1101FUI                    'Tag: PR_EMS_AB_DXA_UNCONF_CONTAINER_LIST Type: MVUnicode
    PR_EMS_AB_ENABLED_AUTHORIZATION_PACKAGES_W = &H8184101FUI               'Tag: PR_EMS_AB_ENABLED_AUTHORIZATION_PACKAGES Type: MVUnicode
    PR_EMS_AB_ENCRYPT_ALG_LIST_NA_W = &H8040101FUI                          'Tag: PR_EMS_AB_ENCRYPT_ALG_LIST_NA Type: MVUnicode
    PR_EMS_AB_ENCRYPT_ALG_LIST_OTHER_W = &H8041101FUI                       'Tag: PR_EMS_AB_ENCRYPT_ALG_LIST_OTHER Type: MVUnicode
    PR_EMS_AB_EXPORT_CONTAINERS_W = &H80A5101FUI                            'Tag: PR_EMS_AB_EXPORT_CONTAINERS Type: MVUnicode
    PR_EMS_AB_EXTENSION_NAME_INHERITED_W = &H80AA101FUI                     'Tag: PR_EMS_AB_EXTENSION_NAME_INHERITED Type: MVUnicode
    PR_EMS_AB_EXTENSION_NAME_W = &H80A9101FUI                               'Tag: PR_EMS_AB_EXTENSION_NAME Type: MVUnicode
    PR_EMS_AB_GATEWAY_PROXY_W = &H80B2101FUI                                'Tag: PR_EMS_AB_GATEWAY_PROXY Type: MVUnicode
    PR_EMS_AB_HAS_FULL_REPLICA_NCS_W = &H80B5101FUI                         'Tag: PR_EMS_AB_HAS_FULL_REPLICA_NCS Type: MVUnicode
    PR_EMS_AB_HAS_MASTER_NCS_W = &H80B6101FUI                               'Tag: PR_EMS_AB_HAS_MASTER_NCS Type: MVUnicode
    PR_EMS_AB_HOME_MDB_BL_W = &H8014101FUI                                  'Tag: PR_EMS_AB_HOME_MDB_BL Type: MVUnicode
    PR_EMS_AB_HTTP_PUB_AB_ATTRIBUTES_W = &H81A9101FUI                       'Tag: PR_EMS_AB_HTTP_PUB_AB_ATTRIBUTES Type: MVUnicode
    PR_EMS_AB_HTTP_SERVERS_W = &H81AB101FUI                                 'Tag: PR_EMS_AB_HTTP_SERVERS Type: MVUnicode
    PR_EMS_AB_INBOUND_HOST_W = &H818E101FUI                                 'Tag: PR_EMS_AB_INBOUND_HOST Type: MVUnicode
    PR_EMS_AB_INBOUND_SITES_W = &H80BC101FUI                                'Tag: PR_EMS_AB_INBOUND_SITES Type: MVUnicode
    PR_EMS_AB_INTERNATIONAL_ISDN_NUMBER_W = &H80BE101FUI                    'Tag: PR_EMS_AB_INTERNATIONAL_ISDN_NUMBER Type: MVUnicode
    PR_EMS_AB_IS_MEMBER_OF_DL_W = &H8008101FUI                              'Tag: PR_EMS_AB_IS_MEMBER_OF_DL Type: MVUnicode
    PR_EMS_AB_KNOWLEDGE_INFORMATION_W = &H80C3101FUI                        'Tag: PR_EMS_AB_KNOWLEDGE_INFORMATION Type: MVUnicode
    PR_EMS_AB_LDAP_DISPLAY_NAME_W = &H8171101FUI                            'Tag: PR_EMS_AB_LDAP_DISPLAY_NAME Type: MVUnicode
    PR_EMS_AB_LOCAL_SCOPE_W = &H80C9101FUI                                  'Tag: PR_EMS_AB_LOCAL_SCOPE Type: MVUnicode
    PR_EMS_AB_MEMBER_W = &H8009101FUI                                       'Tag: PR_EMS_AB_MEMBER Type: MVUnicode
    PR_EMS_AB_MONITORED_CONFIGURATIONS_W = &H80D9101FUI                     'Tag: PR_EMS_AB_MONITORED_CONFIGURATIONS Type: MVUnicode
    PR_EMS_AB_MONITORED_SERVERS_W = &H80DA101FUI                            'Tag: PR_EMS_AB_MONITORED_SERVERS Type: MVUnicode
    PR_EMS_AB_MONITORED_SERVICES_W = &H80DB101FUI                           'Tag: PR_EMS_AB_MONITORED_SERVICES Type: MVUnicode
    PR_EMS_AB_MONITORING_CACHED_VIA_MAIL_W = &H80E0101FUI                   'Tag: PR_EMS_AB_MONITORING_CACHED_VIA_MAIL Type: MVUnicode
    PR_EMS_AB_MONITORING_CACHED_VIA_RPC_W = &H80E1101FUI                    'Tag: PR_EMS_AB_MONITORING_CACHED_VIA_RPC Type: MVUnicode
    PR_EMS_AB_MONITORING_RECIPIENTS_NDR_W = &H80EA101FUI                    'Tag: PR_EMS_AB_MONITORING_RECIPIENTS_NDR Type: MVUnicode
    PR_EMS_AB_MONITORING_RECIPIENTS_W = &H80E9101FUI                        'Tag: PR_EMS_AB_MONITORING_RECIPIENTS Type: MVUnicode
    PR_EMS_AB_NETWORK_ADDRESS_W = &H8170101FUI                              'Tag: PR_EMS_AB_NETWORK_ADDRESS Type: MVUnicode
    PR_EMS_AB_NNTP_DISTRIBUTIONS_W = &H8197101FUI                           'Tag: PR_EMS_AB_NNTP_DISTRIBUTIONS Type: MVUnicode
    PR_EMS_AB_NNTP_NEWSFEEDS_W = &H81A6101FUI                               'Tag: PR_EMS_AB_NNTP_NEWSFEEDS Type: MVUnicode
    PR_EMS_AB_OBJ_VIEW_CONTAINERS_W = &H81C7101FUI                          'Tag: PR_EMS_AB_OBJ_VIEW_CONTAINERS Type: MVUnicode
    PR_EMS_AB_OFF_LINE_AB_CONTAINERS_W = &H80F8101FUI                       'Tag: PR_EMS_AB_OFF_LINE_AB_CONTAINERS Type: MVUnicode
    PR_EMS_AB_ORGANIZATION_NAME_W = &H8101101FUI                            'Tag: PR_EMS_AB_ORGANIZATION_NAME Type: MVUnicode
    PR_EMS_AB_ORGANIZATIONAL_UNIT_NAME_W = &H8102101FUI                     'Tag: PR_EMS_AB_ORGANIZATIONAL_UNIT_NAME Type: MVUnicode
    PR_EMS_AB_OUTBOUND_SITES_W = &H8105101FUI                               'Tag: PR_EMS_AB_OUTBOUND_SITES Type: MVUnicode
    PR_EMS_AB_OWNER_BL_W = &H8024101FUI                                     'Tag: PR_EMS_AB_OWNER_BL Type: MVUnicode
    PR_EMS_AB_PF_CONTACTS_W = &H8038101FUI                                  'Tag: PR_EMS_AB_PF_CONTACTS Type: MVUnicode
    PR_EMS_AB_PROTOCOL_SETTINGS_W = &H81B6101FUI                            'Tag: PR_EMS_AB_PROTOCOL_SETTINGS Type: MVUnicode
    ''' <summary>
    ''' AddressBookProxyAddresses aliases this member, and PR_EMS_AB_PROXY_ADDRESSES further down
    ''' repeats it as a literal, so three names share &amp;H800F_101FUI. MV_Ansi holds the 101E form
    ''' under PR_EMS_AB_PROXY_ADDRESSES_A and PR_EMS_AB_PROXY_ADDRESSES.
    ''' </summary>
    PR_EMS_AB_PROXY_ADDRESSES_W = &H800F101FUI                              'Tag: PR_EMS_AB_PROXY_ADDRESSES Type: MVUnicode
    PR_EMS_AB_PUBLIC_DELEGATES_BL_W = &H8110101FUI                          'Tag: PR_EMS_AB_PUBLIC_DELEGATES_BL Type: MVUnicode
    PR_EMS_AB_PUBLIC_DELEGATES_W = &H8015101FUI                             'Tag: PR_EMS_AB_PUBLIC_DELEGATES Type: MVUnicode
    PR_EMS_AB_REFERRAL_LIST_W = &H81A3101FUI                                'Tag: PR_EMS_AB_REFERRAL_LIST Type: MVUnicode
    PR_EMS_AB_REPORTS_W = &H800E101FUI                                      'Tag: PR_EMS_AB_REPORTS Type: MVUnicode
    PR_EMS_AB_ROLE_OCCUPANT_W = &H8125101FUI                                'Tag: PR_EMS_AB_ROLE_OCCUPANT Type: MVUnicode
    ''' <summary>
    ''' AddressBookRoomContainers at the top resolves to this value, &amp;H8C96_101FUI.
    ''' </summary>
    PR_EMS_AB_ROOM_CONTAINERS_W = &H8C96101FUI                              'Tag: PR_EMS_AB_ROOM_CONTAINERS Type: MVUnicode
    PR_EMS_AB_ROUTING_LIST_W = &H8126101FUI                                 'Tag: PR_EMS_AB_ROUTING_LIST Type: MVUnicode
    PR_EMS_AB_RUNS_ON_W = &H812A101FUI                                      'Tag: PR_EMS_AB_RUNS_ON Type: MVUnicode
    PR_EMS_AB_SEE_ALSO_W = &H812F101FUI                                     'Tag: PR_EMS_AB_SEE_ALSO Type: MVUnicode
    PR_EMS_AB_SERIAL_NUMBER_W = &H8130101FUI                                'Tag: PR_EMS_AB_SERIAL_NUMBER Type: MVUnicode
    PR_EMS_AB_SITE_AFFINITY_W = &H8137101FUI                                'Tag: PR_EMS_AB_SITE_AFFINITY Type: MVUnicode
    PR_EMS_AB_SITE_PROXY_SPACE_W = &H8138101FUI                             'Tag: PR_EMS_AB_SITE_PROXY_SPACE Type: MVUnicode
    PR_EMS_AB_SMIME_ALG_LIST_NA_W = &H8C33101FUI                            'Tag: PR_EMS_AB_SMIME_ALG_LIST_NA Type: MVUnicode
    PR_EMS_AB_SMIME_ALG_LIST_OTHER_W = &H8C34101FUI                         'Tag: PR_EMS_AB_SMIME_ALG_LIST_OTHER Type: MVUnicode
    PR_EMS_AB_SUB_REFS_W = &H813B101FUI                                     'Tag: PR_EMS_AB_SUB_REFS Type: MVUnicode
    PR_EMS_AB_SUPPORTING_STACK_BL_W = &H813F101FUI                          'Tag: PR_EMS_AB_SUPPORTING_STACK_BL Type: MVUnicode
    PR_EMS_AB_SUPPORTING_STACK_W = &H813E101FUI                             'Tag: PR_EMS_AB_SUPPORTING_STACK Type: MVUnicode
    PR_EMS_AB_TARGET_MTAS_W = &H8142101FUI                                  'Tag: PR_EMS_AB_TARGET_MTAS Type: MVUnicode
    PR_EMS_AB_TELEPHONE_NUMBER_W = &H8012101FUI                             'Tag: PR_EMS_AB_TELEPHONE_NUMBER Type: MVUnicode
    PR_EMS_AB_UNAUTH_ORIG_BL_W = &H8152101FUI                               'Tag: PR_EMS_AB_UNAUTH_ORIG_BL Type: MVUnicode
    PR_EMS_AB_VOICE_MAIL_GREETINGS_W = &H8C3F101FUI                         'Tag: PR_EMS_AB_VOICE_MAIL_GREETINGS Type: MVUnicode
    PR_EMS_AB_X121_ADDRESS_W = &H8158101FUI                                 'Tag: PR_EMS_AB_X121_ADDRESS Type: MVUnicode

    ''' <summary>
    ''' This is the same number as DelegateNames and ScheduleInfoDelegateNamesW at the top, restated
    ''' as a literal rather than an alias.
    ''' </summary>
    PR_SCHDINFO_DELEGATE_NAMES_W = &H684B101FUI               'Tag: PR_SCHDINFO_DELEGATE_NAMES Type: MVUnicode
    PR_SERVICE_DELETE_FILES_W = &H3D10101FUI                  'Tag: PR_SERVICE_DELETE_FILES Type: MVUnicode
    PR_SERVICE_SUPPORT_FILES_W = &H3D0F101FUI                 'Tag: PR_SERVICE_SUPPORT_FILES Type: MVUnicode

    ' Names the callers use for tags not listed above (multi-valued: type 101F / 101E).
    PR_ADMIN_DESCRIPTION = &H8030101FUI
    ''' <summary>
    ''' These names lack the _W suffix but use the same 101F low word. PR_BUSINESS2_TELEPHONE_NUMBER
    ''' and PR_HOME2_TELEPHONE_NUMBER duplicate Business2TelephoneNumbers and Home2TelephoneNumbers
    ''' as separate literals.
    ''' </summary>
    PR_BUSINESS2_TELEPHONE_NUMBER = &H3A1B101FUI
    PR_EMS_AB_NOTES = &H3004101FUI
    ''' <summary>
    ''' ID &amp;H8C6A also appears in MV_Binary with low word 1102; within this enum,
    ''' &amp;H8C6A101FUI belongs to this name alone.
    ''' </summary>
    PR_EMS_AB_PAGER_OTHER = &H8C6A101FUI
    ''' <summary>
    ''' PR_EMS_AB_PROXY_ADDRESSES_W above holds the same value, so either name compares equal to it.
    ''' </summary>
    PR_EMS_AB_PROXY_ADDRESSES = &H800F101FUI
    PR_EMS_AB_WWW_HOME_PAGE = &H8175101FUI
    PR_HOME2_TELEPHONE_NUMBER = &H3A2F101FUI
End Enum

''' <summary>
''' Every member ends in 1102, the same low word as MV_Binary, and each value here also appears
''' there; for example, PR_CONTACT_ENTRYIDS is &amp;H3A53_1102UI in both.
''' PR_ADDITIONAL_REN_ENTRYIDS, PR_IPM_JUNK_ENTRYID and PR_OUTLOOK_2003_ENTRYIDS all hold
''' &amp;H36D81102UI, and PR_DELEGATES_ENTRYIDS equals PR_SCHDINFO_DELEGATE_ENTRYIDS. Equality tests
''' cannot tell such names apart, and formatting one of these values may produce any of its names.
''' </summary>
Public Enum MV_EntryIDs As UInteger
    ''' PR_ADDITIONAL_REN_ENTRYIDS
    PR_ADDITIONAL_REN_ENTRYIDS = &H36D81102UI

    ''' PR_CONTAB_FOLDER_ENTRYIDS
    PR_CONTAB_FOLDER_ENTRYIDS = &H66201102UI

    ''' PR_CONTAB_STORE_ENTRYIDS
    PR_CONTAB_STORE_ENTRYIDS = &H66261102UI

    ''' PR_CONTACT_ENTRYIDS
    PR_CONTACT_ENTRYIDS = &H3A531102UI

    ''' PR_DELEGATES_ENTRYIDS
    PR_DELEGATES_ENTRYIDS = &H68451102UI

    ''' PR_FREEBUSY_ENTRYIDS
    PR_FREEBUSY_ENTRYIDS = &H36E41102UI

    ''' PR_IPM_JUNK_ENTRYID
    PR_IPM_JUNK_ENTRYID = &H36D81102UI

    ''' PR_OUTLOOK_2003_ENTRYIDS
    PR_OUTLOOK_2003_ENTRYIDS = &H36D81102UI

    ''' PR_SCHDINFO_DELEGATE_ENTRYIDS
    PR_SCHDINFO_DELEGATE_ENTRYIDS = &H68451102UI

End Enum

End Namespace

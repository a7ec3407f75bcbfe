Namespace TagTypes
    ''' <summary>
    ''' Each member is a 32-bit property tag. The high 16 bits are the property ID and the low 16
    ''' bits are the MAPI property type, where 0x0003 marks a 32-bit integer (PT_LONG). For example,
    ''' Importance = 1507331 = &amp;H170003, which is ID &amp;H0017 and type 3. A new entry whose
    ''' low word is not 3 would name a property of another type. Many values appear under more than
    ''' one name. Enum allows this, but ToString and Enum.GetName return only one of the names that
    ''' share a value, and which one is not fixed. Store and compare the number, not the name.
    ''' </summary>
    Public Enum UIntegers As UInteger
        ''' <summary>
        ''' Every member has an explicit value, so sorting, inserting or removing members never
        ''' shifts another member's tag.
        ''' </summary>
        AbSearchPathCustomization = 1025179651
        ''' <summary>
        ''' Access is &amp;H0FF40003 (267649024 = &amp;HFF4 * 65536, plus 3), and AccessLevel two
        ''' lines down is &amp;H0FF70003, three IDs higher. Members are sorted by name, not by tag,
        ''' so tags that sit next to each other can be far apart in this list. Search by value
        ''' before adding a tag, or it may become one more alias. A tag that is not listed can still
        ''' be cast to UIntegers; Enum.IsDefined returns False for it, and ToString gives its
        ''' decimal digits.
        ''' </summary>
        Access = 267649027
        AccessLevel = 267845635
        ''' <summary>
        ''' 65539 = 1 * 65536 + 3, so this tag has ID 1 and type 3.
        ''' </summary>
        AcknowledgementMode = 65539
        ''' <summary>
        ''' A decimal literal above 2147483647 takes the UI suffix here. The same kind of value
        ''' without it, as in AddressBookSeniorityIndex, is typed Long and still converts because
        ''' the constant fits UInteger. Changing the underlying type to Integer would reject every
        ''' member from 2147483648 up.
        ''' </summary>
        AddressBookContainerId = 4294770691UI
        ''' <summary>
        ''' 2154430467 - 3 = 2154430464 = &amp;H806A * 65536, so this is &amp;H806A0003.
        ''' PR_EMS_AB_DELIV_CONT_LENGTH holds the same number. The next three readable names match
        ''' PR_EMS_AB_DISPLAY_TYPE_EX, PR_EMS_AB_DL_EXTERNAL_MEMBER_COUNT and
        ''' PR_EMS_AB_DL_TOTAL_MEMBER_COUNT in the same way.
        ''' </summary>
        AddressBookDeliveryContentLength = 2154430467UI
        AddressBookDisplayTypeExtended = 2358444035UI
        AddressBookDistributionListExternalMemberCount = 2363686915UI
        ''' <summary>
        ''' 2363621379 is exactly 65536, one ID, below the external count 2363686915, although the
        ''' name sort lists it second.
        ''' </summary>
        AddressBookDistributionListMemberCount = 2363621379UI
        ''' <summary>
        ''' 134676483 = 2055 * 65536 + 3 = &amp;H08070003. Its ID is below &amp;H8000, so it fits
        ''' Integer and needs no UI suffix, even though it sits among address-book names that do.
        ''' PR_EMS_AB_ROOM_CAPACITY holds the same value.
        ''' </summary>
        AddressBookRoomCapacity = 134676483
        ''' <summary>
        ''' 2359296003 = &amp;H8CA00003 (36000 = &amp;H8CA0). PR_EMS_AB_HAB_SENIORITY_INDEX and
        ''' PR_EMS_AB_SENIORITY_INDEX repeat this number, so three names share it.
        ''' </summary>
        AddressBookSeniorityIndex = 2359296003
        ArchivePeriod = 807272451
        AssociatedContentCount = 907476995
        AttachFlags = 924057603
        ''' <summary>
        ''' 2147287043 = &amp;H7FFD * 65536 + 3, only 196605 below 2147483648. Its top bit is clear,
        ''' so it needs no suffix. AttachmentLinkId below it is &amp;H7FFA0003. A tag with ID
        ''' &amp;H8000, only three IDs higher, would cross into the range that needs UI.
        ''' </summary>
        AttachmentFlags = 2147287043
        AttachmentLinkId = 2147090435
        AttachMethod = 923074563
        AttachMimeSequence = 923795459
        ''' <summary>
        ''' 237043715 = &amp;HE21 * 65536 + 3 = 237043712 + 3 = &amp;HE210003. This is the same tag
        ''' that PR_ATTACH_NUM writes in hex.
        ''' </summary>
        AttachNumber = 237043715
        ''' <summary>
        ''' AttachSize is &amp;HE200003, one ID below AttachNumber. PR_ATTACH_SIZE writes the same
        ''' number in hex. Decimal and hex spellings become the same UInteger constant, so equality
        ''' tests between them hold.
        ''' </summary>
        AttachSize = 236978179
        AutoResponseSuppress = 1071579139
        BlockStatus = 278265859
        BodyCrc = 236716035
        CodePageId = 1724055555
        ContactAddressBookStoreSupportMask = 1712390147
        ContainerFlags = 905969667
        ''' <summary>
        ''' ContentCount = &amp;H36020003, and ContentUnreadCount, 65536 higher, is &amp;H36030003.
        ''' PR_CONTENT_COUNT and PR_CONTENT_UNREAD write these same tags in hex. ContainerFlags
        ''' (&amp;H36000003), FolderType (&amp;H36010003), Status (&amp;H360B0003) and
        ''' AssociatedContentCount (&amp;H36170003) belong to the same block of IDs.
        ''' </summary>
        ContentCount = 906100739
        ContentFilterSpamConfidenceLevel = 1081475075
        ''' <summary>
        ''' 589827 = 9 * 65536 + 3, so ContentLength has ID &amp;H0009. DiscardReason below is 17 *
        ''' 65536 + 3 = &amp;H110003.
        ''' </summary>
        ContentLength = 589827
        ContentUnreadCount = 906166275
        ControlFlags = 1056964611
        ControlType = 1057095683
        DeferredSendNumber = 1072365571
        DeferredSendUnits = 1072431107
        DeliveryPoint = 201785347
        DeltaX = 1057161219
        DeltaY = 1057226755
        ''' <summary>
        ''' 805634051 = &amp;H30000000 + 5 * 65536 + 3 = &amp;H30050003, the same tag that PR_DEPTH
        ''' writes in hex. RowId, five IDs lower, is &amp;H30000003.
        ''' </summary>
        Depth = 805634051
        DiscardReason = 1114115
        ''' <summary>
        ''' DisplayType is &amp;H39000003 and DisplayTypeEx is &amp;H39050003. They are five IDs
        ''' apart (327680 = 5 * 65536) and are different tags.
        ''' </summary>
        DisplayType = 956301315
        DisplayTypeEx = 956628995
        EcWarning = 1074724867
        ''' <summary>
        ''' EndAttach (&amp;H400E0003) belongs to a block of IDs from &amp;H4000 up. The block also
        ''' holds NewAttach (&amp;H40000003), StartEmbed (&amp;H40010003), EndEmbed
        ''' (&amp;H40020003), StartRecip and EndToRecip (&amp;H4003, &amp;H4004), the folder and
        ''' message markers from &amp;H4009 to &amp;H400D, EcWarning (&amp;H400F) and StartFAIMsg
        ''' (&amp;H40100003). The name sort scatters this block, so find its members by value.
        ''' </summary>
        EndAttach = 1074659331
        EndEmbed = 1073872899
        EndFolder = 1074462723
        EndMessage = 1074593795
        EndToRecip = 1074003971
        ExpiryNumber = 1072496643
        ExpiryUnits = 1072562179
        ExplicitConversion = 201392131
        ExtendedRuleSizeLimit = 245039107
        FaxNumberOfPages = 1745092611
        FlagStatus = 277872643
        FolderType = 906035203
        FollowupIcon = 278200323
        FormMessageBehavior = 856293379
        FreeBusyCountMonths = 1751711747
        ''' <summary>
        ''' FreeBusyPublishStart is &amp;H68470003 and FreeBusyPublishEnd is &amp;H68480003, one ID
        ''' (65536) higher. Start and End are not interchangeable even though each shares its number
        ''' with other names.
        ''' </summary>
        FreeBusyPublishEnd = 1749549059
        FreeBusyPublishStart = 1749483523
        ''' <summary>
        ''' FXDelProp (&amp;H40160003), IdsetGiven (&amp;H40170003) and FXErrorInfo (&amp;H40180003)
        ''' have consecutive IDs. SenderFlags, SentRepresentingFlags, RcvdByFlags and
        ''' RcvdRepresentingFlags follow at &amp;H4019 to &amp;H401C.
        ''' </summary>
        FXDelProp = 1075183619
        FXErrorInfo = 1075314691
        HierarchyChangeNumber = 1715339267
        IconIndex = 276824067
        IdsetGiven = 1075249155
        Importance = 1507331
        ''' <summary>
        ''' 1074921475 - 1073741824 = 1179651 = 18 * 65536 + 3, so IncrSyncChg is &amp;H40120003.
        ''' IncrSyncDel, IncrSyncEnd and IncrSyncMsg follow at &amp;H4013 to &amp;H4015.
        ''' IncrSyncRead is &amp;H402F, the two state markers are &amp;H403A and &amp;H403B, and the
        ''' Partial and GroupId names sit at &amp;H407A, &amp;H407C and &amp;H407D.
        ''' </summary>
        IncrSyncChg = 1074921475
        IncrSyncChgPartial = 1081933827
        IncrSyncDel = 1074987011
        IncrSyncEnd = 1075052547
        IncrSyncGroupId = 1081868291
        IncrSyncMsg = 1075118083
        IncrSyncMsgPartial = 1081737219
        IncrSyncRead = 1076822019
        IncrSyncStateBegin = 1077542915
        IncrSyncStateEnd = 1077608451
        InetMailOverrideFormat = 1493303299
        InitialDetailsPane = 1057488899
        InstanceNum = 1733165059
        InternetArticleNumber = 237174787
        ''' <summary>
        ''' InternetCodepage, InternetCpid and PR_INTERNET_CPID share 1071513603 = &amp;H3FDE0003.
        ''' These are spellings of one tag, and editing one without the others splits them.
        ''' </summary>
        InternetCodepage = 1071513603
        InternetCpid = 1071513603
        InternetLines = 271843331
        ''' <summary>
        ''' InternetMailOverrideFormat and InetMailOverrideFormat both hold 1493303299.
        ''' PR_INETMAIL_OVERRIDE_FORMAT holds it too, so three names give one tag.
        ''' </summary>
        InternetMailOverrideFormat = 1493303299
        ItemTemporaryflags = 278331395
        JunkAddRecipientsToSafeSendersList = 1627586563
        JunkIncludeContacts = 1627389955
        JunkPermanentlyDelete = 1627521027
        JunkThreshold = 1627455491
        LastVerbExecuted = 276889603
        LatestPstEnsure = 1727660035
        LISErrorCode = 1705639939
        LISErrorItemType = 1705705475
        LISErrorOperation = 1705771011
        LISExtendedErrorinfo = 1706033155
        LISUnreadCount = 1694564355
        ''' <summary>
        ''' LocaleId, MessageLocaleId and SortLocaleId are three separate tags. PR_LOCALE_ID,
        ''' PR_MESSAGE_LOCALE_ID and PR_SORT_LOCALE_ID match them one to one. PR_EFORMS_LOCALE_ID
        ''' (1072234499) matches none of them.
        ''' </summary>
        LocaleId = 1721827331
        LtpParentNid = 1743847427
        LtpRowId = 1743912963
        LtpRowVer = 1743978499
        MaximumSubmitMessageSize = 1718419459
        MemberRights = 1718812675
        ''' <summary>
        ''' MessageCodepage (1073545219), InternetCodepage (1071513603) and CodePageId (1724055555)
        ''' are three different numbers, so a code-page lookup must use the specific member it
        ''' needs.
        ''' </summary>
        MessageCodepage = 1073545219
        MessageDownloadTime = 236453891
        MessageEditorFormat = 1493762051
        ''' <summary>
        ''' MessageFlags = &amp;HE070003, and MessageSize, 65536 higher, is &amp;HE080003.
        ''' PR_MESSAGE_FLAGS and PR_MESSAGE_SIZE write them in hex. SpoolerStatus and
        ''' TransportStatus (&amp;HE10, &amp;HE11) form one nearby run. SubmitFlags,
        ''' RecipientStatus, TransportKey and MessageStatus (&amp;HE14 to &amp;HE17) form another.
        ''' </summary>
        MessageFlags = 235339779
        MessageLocaleId = 1072758787
        MessageSize = 235405315
        MessageStatus = 236388355
        ''' <summary>
        ''' MsgEditorFormat and MsgStatus are second spellings of MessageEditorFormat and
        ''' MessageStatus with the same values. The RuleMsg names below pair the same way with the
        ''' RuleMessage names.
        ''' </summary>
        MsgEditorFormat = 1493762051
        ''' <summary>
        ''' Enum.Parse accepts either MsgStatus or MessageStatus and returns 236388355 =
        ''' &amp;HE170003 for both, the tag that PR_MSG_STATUS writes in hex.
        ''' </summary>
        MsgStatus = 236388355
        NativeBodyInfo = 269877251
        NewAttach = 1073741827
        NonDeliveryReportDiagCode = 201654275
        NonDeliveryReportReasonCode = 201588739
        NonReceiptReason = 4063235
        NormalMessageSize = 1723006979
        ObjectType = 268304387
        OfflineAddressBookMessageClass = 1745027075
        OfflineAddressBookSequence = 1744896003
        OrdinalMost = 920780803
        ''' <summary>
        ''' OriginalSensitivity = 46 * 65536 + 3 = &amp;H2E0003. Sensitivity is &amp;H360003,
        ''' Security &amp;H340003, Priority &amp;H260003 and OwnerAppointmentId &amp;H620003. These
        ''' are all distinct tags despite the related names.
        ''' </summary>
        OriginalSensitivity = 3014659
        OwnerAppointmentId = 6422531
        PhysicalDeliveryMode = 202047491
        PhysicalDeliveryReportRequest = 202113027
        Priority = 2490371
        ProfileOabCountAttemptedFulldn = 1714749443
        ProfileOabCountAttemptedIncrdn = 1714814979
        ProfileType = 1711931395
        ProhibitReceiveQuota = 1718222851
        ProhibitSendQuota = 1718484995
        ProviderOrdinal = 806158339
        PstBestBodyPro = 1713176579
        PstConfigurationFlags = 1735393283
        ''' <summary>
        ''' PstHiddenCount and PstHiddenUnread carry the same numbers as
        ''' ProfileOabCountAttemptedFulldn and ProfileOabCountAttemptedIncrdn. The tag alone cannot
        ''' tell which of the two names was meant.
        ''' </summary>
        PstHiddenCount = 1714749443
        PstHiddenUnread = 1714814979
        PstPassword = 1744764931
        PstSubTreeContainer = 1735524355
        RcvdByFlags = 1075511299
        RcvdRepresentingFlags = 1075576835
        ''' <summary>
        ''' RecipientFlags = 24573 * 65536 + 3 = &amp;H5FFD0003, and RecipientTrackStatus is
        ''' &amp;H5FFF0003. RecipientOrder and RecipientResourceState sit lower, at &amp;H5FDF0003
        ''' and &amp;H5FDE0003.
        ''' </summary>
        RecipientFlags = 1610416131
        RecipientNumber = 1717698563
        RecipientOrder = 1608450051
        RecipientResourceState = 1608384515
        RecipientStatus = 236257283
        RecipientTrackStatus = 1610547203
        ''' <summary>
        ''' RecipientType = &amp;H0C150003. It forms one block of IDs in the &amp;H0C00s with
        ''' ExplicitConversion (&amp;H0C01), the non-delivery codes (&amp;H0C04, &amp;H0C05),
        ''' DeliveryPoint (&amp;H0C07), the physical delivery names (&amp;H0C0B, &amp;H0C0C),
        ''' RegisteredMailType (&amp;H0C16), RequestedDeliveryMethod (&amp;H0C18) and TypeOfX400User
        ''' (&amp;H0C1C).
        ''' </summary>
        RecipientType = 202702851
        RegisteredMailType = 202768387
        RemoteProgress = 1040908291
        RenderingPosition = 923467779
        ReplFlags = 238551043
        RequestedDeliveryMethod = 202899459
        ResolveMethod = 1072103427
        ResourceFlags = 805896195
        ''' <summary>
        ''' ResourceMethods (&amp;H3E020003), ResourceType (&amp;H3E030003) and StatusCode
        ''' (&amp;H3E040003) have consecutive IDs, and RemoteProgress is &amp;H3E0B0003.
        ''' PR_RESOURCE_TYPE writes the middle one in hex.
        ''' </summary>
        ResourceMethods = 1040318467
        ResourceType = 1040384003
        RetentionFlags = 807206915
        RetentionPeriod = 807010307
        ''' <summary>
        ''' Rights has the same value as PR_PROFILE_ABP_ALLOW_RECONNECT (1715011587), so code
        ''' matching on this number also matches that profile property.
        ''' </summary>
        Rights = 1715011587
        RoamingDatatypes = 2080768003
        RowId = 805306371
        RowType = 267714563
        RTFSyncBodyCount = 268894211
        RTFSyncBodyCRC = 268828675
        RtfSyncPrefixCount = 269484035
        RtfSyncTrailingCount = 269549571
        RuleActionNumber = 1716518915
        RuleActionType = 1716060163
        RuleError = 1715994627
        RuleLevel = 1719861251
        ''' <summary>
        ''' RuleLevel, RuleSequence, RuleState and RuleUserFlags hold values different from the
        ''' RuleMessage and RuleMsg names with the same endings. For example, RuleLevel is
        ''' 1719861251 but RuleMessageLevel is 1710030851, so the shorter names cannot be swapped in
        ''' for the message ones.
        ''' </summary>
        RuleMessageLevel = 1710030851
        RuleMessageSequence = 1710424067
        RuleMessageState = 1709768707
        RuleMessageUserFlags = 1709834243
        RuleMsgLevel = 1710030851
        RuleMsgSequence = 1710424067
        RuleMsgState = 1709768707
        RuleMsgUserFlags = 1709834243
        RuleSequence = 1719009283
        RuleState = 1719074819
        RuleUserFlags = 1719140355
        ''' <summary>
        ''' Four members hold 1749090307: this one, SearchFolderTemplateId,
        ''' PR_SCHDINFO_RESOURCE_TYPE and PR_WB_SF_TEMPLATE_ID.
        ''' </summary>
        ScheduleInfoResourceType = 1749090307
        ''' <summary>
        ''' SearchFolderEfpFlags equals FreeBusyPublishEnd (1749549059). SearchFolderTag equals
        ''' FreeBusyPublishStart and WlinkSaveStamp (1749483523). SearchFolderTemplateId equals
        ''' ScheduleInfoResourceType (1749090307). A lookup by value cannot separate these names.
        ''' </summary>
        SearchFolderEfpFlags = 1749549059
        SearchFolderExpiration = 1748631555
        SearchFolderLastUsed = 1748238339
        SearchFolderStorageType = 1749417987
        SearchFolderTag = 1749483523
        SearchFolderTemplateId = 1749090307
        SecureSubmitFlags = 1707474947
        Security = 3407875
        SenderFlags = 1075380227
        SenderIdStatus = 1081671683
        SendInternetEncoding = 980484099
        Sensitivity = 3538947
        SentRepresentingFlags = 1075445763
        SortLocaleId = 1728380931
        ''' <summary>
        ''' 68878339 = 1051 * 65536 + 3 = &amp;H041B0003, and PR_SPAM_THRESHOLD matches it.
        ''' ContentFilterSpamConfidenceLevel is a separate tag at &amp;H40760003. It pairs with
        ''' PR_CONTENT_FILTER_SCL, not with PR_CONTENT_FILTER_PCL (1082392579).
        ''' </summary>
        SpamThreshold = 68878339
        SpoolerStatus = 235929603
        StartEmbed = 1073807363
        StartFAIMsg = 1074790403
        StartMessage = 1074528259
        StartRecip = 1073938435
        StartSubFld = 1074397187
        StartTopFld = 1074331651
        Status = 906690563
        StatusCode = 1040449539
        StoreState = 873332739
        StoreSupportMask = 873267203
        StoreUnicodeMask = 873398275
        SubmitFlags = 236191747
        ''' <summary>
        ''' PR_TODO_ITEM_FLAGS writes 237699075 as &amp;HE2B0003 (&amp;HE2B = 3627; 3627 * 65536 +
        ''' 3). TrustSender and PR_TRUST_SENDER pair the same way at &amp;HE790003.
        ''' </summary>
        ToDoItemFlags = 237699075
        TransportKey = 236322819
        TransportStatus = 235995139
        TrustSender = 242810883
        ''' <summary>
        ''' TypeOfX400User shares its value with PR_TYPE_OF_MTS_USER, not with PR_X400_ENVELOPE_TYPE
        ''' (1716715523). The PR_ twin of a readable name therefore cannot be found by matching
        ''' words in the names.
        ''' </summary>
        TypeOfX400User = 203161603
        ValidFolderMask = 903806979
        ''' <summary>
        ''' ViewDescriptorFlags = &amp;H70000000 + 3 * 65536 + 3 = &amp;H70030003, and
        ''' ViewDescriptorVersion is &amp;H70070003. PR_VD_FLAGS and PR_VD_VERSION hold the same
        ''' numbers.
        ''' </summary>
        ViewDescriptorFlags = 1879244803
        ViewDescriptorVersion = 1879506947
        ''' <summary>
        ''' VoiceMessageDuration has the same value as OfflineAddressBookSequence (1744896003).
        ''' Which name a reader sees for this value depends on the name lookup, not on the object
        ''' read.
        ''' </summary>
        VoiceMessageDuration = 1744896003
        WlinkCalendarColor = 1750269955
        WlinkFlags = 1749680131
        WlinkROGroupType = 1754398723
        ''' <summary>
        ''' Five members hold 1749483523: WlinkSaveStamp, FreeBusyPublishStart, SearchFolderTag,
        ''' PR_FREEBUSY_PUBLISH_START and PR_WB_SF_TAG. None of the PR_WLINK_ names carries it.
        ''' </summary>
        WlinkSaveStamp = 1749483523
        WlinkSection = 1750204419
        WlinkType = 1749614595
        ''' <summary>
        ''' XCoordinate (&amp;H3F050003) and YCoordinate (&amp;H3F060003) continue the run that
        ''' starts at ControlFlags (&amp;H3F000003) and goes through ControlType, DeltaX and DeltaY.
        ''' InitialDetailsPane is &amp;H3F080003. PR_XPOS and PR_YPOS hold the same two values.
        ''' </summary>
        XCoordinate = 1057292291
        YCoordinate = 1057357827
        ''' <summary>
        ''' The PR_ constants below repeat many of the readable values above. They also add tags
        ''' that have no readable name, such as PR_AGING_DEFAULT. Nothing ties a readable name to
        ''' its PR_ twin, so a value changed on one side leaves the other on the old tag.
        ''' </summary>
        PR_AB_SEARCH_PATH_CUSTOMIZATION = 1025179651
        PR_ACCESS = 267649027
        PR_ACCESS_LEVEL = 267845635
        ''' <summary>
        ''' &amp;H10003 is 65539, the same tag as AcknowledgementMode. A hex literal of
        ''' &amp;H80000000 or more without the UI suffix is a negative Integer and will not convert
        ''' to UInteger. Tags in that range must be written as &amp;H...UI.
        ''' </summary>
        PR_ACKNOWLEDGEMENT_MODE = &H10003
        PR_AGING_DEFAULT = 1750990851
        PR_AGING_GRANULARITY = 921567235
        PR_AGING_PERIOD = 921436163
        PR_ANTIVIRUS_SCAN_STATUS = 243728387
        PR_ANTIVIRUS_VERSION = 243662851
        PR_ARCHIVE_PERIOD = 807272451
        PR_ASSOC_CONTENT_COUNT = 907476995
        ''' <summary>
        ''' PR_ASSOC_MESSAGE_SIZE, PR_ASSOC_MSG_W_ATTACH_COUNT and the two ATTACH_ON_..._COUNT
        ''' members have no readable twin. Code that checks only the readable names does not see
        ''' these tags.
        ''' </summary>
        PR_ASSOC_MESSAGE_SIZE = 1723072515
        PR_ASSOC_MSG_W_ATTACH_COUNT = 1722679299
        PR_ATTACH_FLAGS = 924057603
        PR_ATTACH_METHOD = 923074563
        PR_ATTACH_MIME_SEQUENCE = 923795459
        PR_ATTACH_NUM = &HE210003
        PR_ATTACH_ON_ASSOC_MSG_COUNT = 1722941443
        PR_ATTACH_ON_NORMAL_MSG_COUNT = 1722875907
        PR_ATTACH_SIZE = &HE200003
        PR_ATTACHMENT_FLAGS = 2147287043
        PR_ATTACHMENT_LINKID = 2147090435
        PR_AUTO_RESPONSE_SUPPRESS = 1071579139
        PR_BLOCK_STATUS = 278265859
        PR_BODY_CRC = 236716035
        PR_CACHED_COLUMN_COUNT = 1722548227
        PR_CATEG_COUNT = 1722482691
        ''' <summary>
        ''' &amp;H200003 = 2097155 has ID &amp;H20. PR_CERT_MESSAGE_ENCODING below, &amp;H60003 =
        ''' 393219, has ID 6.
        ''' </summary>
        PR_CERT_DEFAULTS = &H200003
        PR_CERT_MESSAGE_ENCODING = &H60003
        ''' <summary>
        ''' PR_CERT_PROP_VERSION is &amp;H10003 too, so 65539 carries three names, along with
        ''' AcknowledgementMode and PR_ACKNOWLEDGEMENT_MODE.
        ''' </summary>
        PR_CERT_PROP_VERSION = &H10003
        PR_CODE_PAGE_ID = 1724055555
        PR_CONTAB_STORE_SUPPORT_MASK = 1712390147
        PR_CONTACT_COUNT = 1723269123
        PR_CONTACT_DEFAULT_ADDRESS_INDEX = 978649091
        PR_CONTAINER_FLAGS = 905969667
        PR_CONTENT_COUNT = &H36020003
        PR_CONTENT_FILTER_PCL = 1082392579
        PR_CONTENT_FILTER_SCL = 1081475075
        PR_CONTENT_LENGTH = 589827
        PR_CONTENT_UNREAD = &H36030003
        PR_CONTROL_FLAGS = 1056964611
        PR_CONTROL_TYPE = 1057095683
        PR_CONVERSION_STATE = 1735917571
        PR_DEFERRED_SEND_NUMBER = 1072365571
        PR_DEFERRED_SEND_UNITS = 1072431107
        PR_DELETED_ASSOC_MSG_COUNT = 1715666947
        PR_DELETED_COUNT_TOTAL = 1728774147
        PR_DELETED_FOLDER_COUNT = 1715535875
        PR_DELETED_MSG_COUNT = 1715470339
        PR_DELIVERY_POINT = 201785347
        PR_DELTAX = 1057161219
        PR_DELTAY = 1057226755
        PR_DEPTH = &H30050003
        PR_DISABLE_WINSOCK = 1712848899
        PR_DISCARD_REASON = 1114115
        PR_DISPLAY_TYPE = 956301315
        PR_DISPLAY_TYPE_EX = 956628995
        PR_DL_REPORT_FLAGS = 1071316995
        PR_DOTSTUFF_STATE = 1610678275
        PR_EFORMS_LOCALE_ID = 1072234499
        ''' <summary>
        ''' These address-book tags have IDs at &amp;H8000 or above. For example, 2151940099 =
        ''' &amp;H80440003, which is ID &amp;H8044 and type 3. The top bit is set, which is why the
        ''' UInteger base is needed.
        ''' </summary>
        PR_EMS_AB_ACCESS_CATEGORY = 2151940099UI
        ''' <summary>
        ''' 2152071171 - 3 - 2147483648 = 4587520 = 70 * 65536, so this tag's ID is &amp;H8046, two
        ''' above PR_EMS_AB_ACCESS_CATEGORY.
        ''' </summary>
        PR_EMS_AB_ACTIVATION_STYLE = 2152071171UI
        PR_EMS_AB_ASSOCIATION_LIFETIME = 2152857603UI
        PR_EMS_AB_CLOCK_ALERT_OFFSET = 2153840643UI
        PR_EMS_AB_CLOCK_WARNING_OFFSET = 2153971715UI
        PR_EMS_AB_CONNECTION_LIST_FILTER_TYPE = 2176057347UI
        PR_EMS_AB_CONTAINER_INFO = 2154233859UI
        ''' <summary>
        ''' PR_EMS_AB_CONTAINERID and PR_EMS_AB_DOS_ENTRYID both equal &amp;HFFFD0003, as does
        ''' AddressBookContainerId.
        ''' </summary>
        PR_EMS_AB_CONTAINERID = 4294770691UI
        PR_EMS_AB_CONTENT_TYPE = 2173042691UI
        PR_EMS_AB_COST = 2154299395UI
        PR_EMS_AB_DELIV_CONT_LENGTH = 2154430467UI
        PR_EMS_AB_DELIVERY_MECHANISM = 2154692611UI
        PR_EMS_AB_DISPLAY_TYPE_EX = 2358444035UI
        PR_EMS_AB_DL_EXTERNAL_MEMBER_COUNT = 2363686915UI
        PR_EMS_AB_DL_TOTAL_MEMBER_COUNT = 2363621379UI
        PR_EMS_AB_DO_OAB_VERSION = 2352611331UI
        PR_EMS_AB_DOS_ENTRYID = 4294770691UI
        PR_EMS_AB_DXA_ADMIN_UPDATE = 2155479043UI
        PR_EMS_AB_DXA_CONF_SEQ_USN = 2155806723UI
        PR_EMS_AB_DXA_EXCHANGE_OPTIONS = 2155872259UI
        PR_EMS_AB_DXA_FLAGS = 2156003331UI
        PR_EMS_AB_DXA_IMP_SEQ_USN = 2156199939UI
        PR_EMS_AB_DXA_LOGGING_LEVEL = 2156462083UI
        PR_EMS_AB_DXA_PREV_EXCHANGE_OPTIONS = 2156724227UI
        PR_EMS_AB_DXA_PREV_IN_EXCHANGE_SENSITIVITY = 2156855299UI
        PR_EMS_AB_DXA_PREV_REPLICATION_SENSITIVITY = 2156986371UI
        PR_EMS_AB_DXA_PREV_TEMPLATE_OPTIONS = 2157051907UI
        PR_EMS_AB_DXA_PREV_TYPES = 2157117443UI
        PR_EMS_AB_DXA_REQ_SEQ_USN = 2157445123UI
        PR_EMS_AB_DXA_SVR_SEQ_USN = 2157707267UI
        PR_EMS_AB_DXA_TASK = 2157772803UI
        PR_EMS_AB_DXA_TEMPLATE_OPTIONS = 2157838339UI
        PR_EMS_AB_DXA_TYPES = 2157969411UI
        PR_EMS_AB_ENABLED_PROTOCOLS = 2172583939UI
        PR_EMS_AB_ENCAPSULATION_METHOD = 2158100483UI
        PR_EMS_AB_GARBAGE_COLL_PERIOD = 2158952451UI
        ''' <summary>
        ''' This line has no suffix, unlike its neighbours, and still yields 2359296003. Adding or
        ''' removing UI on such a line therefore does not change the tag.
        ''' </summary>
        PR_EMS_AB_HAB_SENIORITY_INDEX = 2359296003
        PR_EMS_AB_HEURISTICS = 2159476739UI
        PR_EMS_AB_HTTP_PUB_GAL_LIMIT = 2174484483UI
        PR_EMS_AB_IMPORT_SENSITIVITY = 2159738883UI
        PR_EMS_AB_INCOMING_MSG_SIZE_LIMIT = 2173698051UI
        PR_EMS_AB_INSTANCE_TYPE = 2159869955UI
        PR_EMS_AB_LANGUAGE = 2172125187UI
        PR_EMS_AB_LDAP_SEARCH_CFG = 2350710787UI
        PR_EMS_AB_LINE_WRAP = 2160328707UI
        PR_EMS_AB_LINK_ID = 2160394243UI
        PR_EMS_AB_LOG_ROLLOVER_INTERVAL = 2160787459UI
        PR_EMS_AB_MAPI_DISPLAY_TYPE = 2160918531UI
        PR_EMS_AB_MAPI_ID = 2160984067UI
        PR_EMS_AB_MDB_BACKOFF_INTERVAL = 2161049603UI
        PR_EMS_AB_MDB_MSG_TIME_OUT_PERIOD = 2161115139UI
        PR_EMS_AB_MDB_OVER_QUOTA_LIMIT = 2161180675UI
        PR_EMS_AB_MDB_STORAGE_QUOTA = 2161246211UI
        PR_EMS_AB_MDB_UNREAD_LIMIT = 2161311747UI
        PR_EMS_AB_MONITORING_ALERT_DELAY = 2161901571UI
        PR_EMS_AB_MONITORING_ALERT_UNITS = 2161967107UI
        PR_EMS_AB_MONITORING_AVAILABILITY_STYLE = 2162032643UI
        PR_EMS_AB_MONITORING_HOTSITE_POLL_INTERVAL = 2162360323UI
        PR_EMS_AB_MONITORING_HOTSITE_POLL_UNITS = 2162425859UI
        PR_EMS_AB_MONITORING_MAIL_UPDATE_INTERVAL = 2162491395UI
        PR_EMS_AB_MONITORING_MAIL_UPDATE_UNITS = 2162556931UI
        PR_EMS_AB_MONITORING_NORMAL_POLL_INTERVAL = 2162622467UI
        PR_EMS_AB_MONITORING_NORMAL_POLL_UNITS = 2162688003UI
        PR_EMS_AB_MONITORING_RPC_UPDATE_INTERVAL = 2162884611UI
        PR_EMS_AB_MONITORING_RPC_UPDATE_UNITS = 2162950147UI
        PR_EMS_AB_MONITORING_WARNING_DELAY = 2163015683UI
        PR_EMS_AB_MONITORING_WARNING_UNITS = 2163081219UI
        PR_EMS_AB_N_ADDRESS_TYPE = 2163343363UI
        PR_EMS_AB_NEWSFEED_TYPE = 2173960195UI
        PR_EMS_AB_NUM_OF_OPEN_RETRIES = 2163474435UI
        PR_EMS_AB_NUM_OF_TRANSFER_RETRIES = 2163539971UI
        PR_EMS_AB_OBJECT_CLASS_CATEGORY = 2163605507UI
        PR_EMS_AB_OBJECT_VERSION = 2163671043UI
        PR_EMS_AB_OFF_LINE_AB_STYLE = 2163933187UI
        PR_EMS_AB_OID_TYPE = 2163998723UI
        PR_EMS_AB_OM_SYNTAX = 2164129795UI
        PR_EMS_AB_OPEN_RETRY_INTERVAL = 2164260867UI
        PR_EMS_AB_OUTGOING_MSG_SIZE_LIMIT = 2173632515UI
        PR_EMS_AB_PERIOD_REPL_STAGGER = 2164981763UI
        PR_EMS_AB_PORT_NUMBER = 2176122883UI
        PR_EMS_AB_QUOTA_NOTIFICATION_STYLE = 2165440515UI
        PR_EMS_AB_RANGE_LOWER = 2165506051UI
        PR_EMS_AB_RANGE_UPPER = 2165571587UI
        PR_EMS_AB_REPLICATED_OBJECT_VERSION = 2355232771UI
        PR_EMS_AB_REPLICATION_MAIL_MSG_SIZE = 2171076611UI
        PR_EMS_AB_REPLICATION_SENSITIVITY = 2166226947UI
        PR_EMS_AB_REPLICATION_STAGGER = 2166292483UI
        PR_EMS_AB_REQ_SEQ = 2166489091UI
        PR_EMS_AB_ROOM_CAPACITY = 134676483
        PR_EMS_AB_RTS_CHECKPOINT_SIZE = 2166816771UI
        PR_EMS_AB_RTS_RECOVERY_TIMEOUT = 2166882307UI
        PR_EMS_AB_RTS_WINDOW_SIZE = 2166947843UI
        PR_EMS_AB_SCHEMA_FLAGS = 2171797507UI
        PR_EMS_AB_SEARCH_FLAGS = 2167209987UI
        PR_EMS_AB_SENIORITY_INDEX = 2359296003
        PR_EMS_AB_SERVICE_ACTION_FIRST = 2167472131UI
        PR_EMS_AB_SERVICE_ACTION_OTHER = 2167537667UI
        PR_EMS_AB_SERVICE_ACTION_SECOND = 2167603203UI
        PR_EMS_AB_SERVICE_RESTART_DELAY = 2167668739UI
        PR_EMS_AB_SESSION_DISCONNECT_TIMER = 2167799811UI
        PR_EMS_AB_SUBMISSION_CONT_LENGTH = 2168193027UI
        PR_EMS_AB_TEMP_ASSOC_THRESHOLD = 2168717315UI
        PR_EMS_AB_TOMBSTONE_LIFETIME = 2168782851UI
        PR_EMS_AB_TRANS_RETRY_MINS = 2168913923UI
        PR_EMS_AB_TRANS_TIMEOUT_MINS = 2168979459UI
        PR_EMS_AB_TRANSFER_RETRY_INTERVAL = 2169044995UI
        PR_EMS_AB_TRANSFER_TIMEOUT_NON_URGENT = 2169110531UI
        PR_EMS_AB_TRANSFER_TIMEOUT_NORMAL = 2169176067UI
        PR_EMS_AB_TRANSFER_TIMEOUT_URGENT = 2169241603UI
        PR_EMS_AB_TRANSLATION_TABLE_USED = 2169307139UI
        PR_EMS_AB_TRUST_LEVEL = 2169438211UI
        PR_EMS_AB_TURN_REQUEST_THRESHOLD = 2169503747UI
        ''' <summary>
        ''' 2150170627 - 3 - 2147483648 = 2686976 = 41 * 65536, so this is &amp;H80290003. It has no
        ''' UI, like the seniority-index lines, and no readable twin.
        ''' </summary>
        PR_EMS_AB_USN_CHANGED = 2150170627
        PR_EMS_AB_USN_CREATED = 2169765891UI
        PR_EMS_AB_USN_DSA_LAST_OBJ_REMOVED = 2169831427UI
        PR_EMS_AB_USN_INTERSITE = 2172256259UI
        PR_EMS_AB_USN_LAST_OBJ_REM = 2169896963UI
        PR_EMS_AB_USN_SOURCE = 2169962499UI
        PR_EMS_AB_VIEW_FLAGS = 2350383107UI
        PR_EMS_AB_VOICE_MAIL_SPEED = 2353135619UI
        PR_EMS_AB_VOICE_MAIL_VOLUME = 2353070083UI
        PR_EMS_AB_X400_SELECTOR_SYNTAX = 2170617859UI
        PR_EMS_AB_XMIT_TIMEOUT_NON_URGENT = 2170748931UI
        PR_EMS_AB_XMIT_TIMEOUT_NORMAL = 2170814467UI
        PR_EMS_AB_XMIT_TIMEOUT_URGENT = 2170880003UI
        PR_EXCESS_STORAGE_USED = 1073086467
        PR_EXPIRY_NUMBER = 1072496643
        PR_EXPIRY_UNITS = 1072562179
        PR_EXPLICIT_CONVERSION = 201392131
        PR_EXTENDED_RULE_SIZE_LIMIT = 245039107
        PR_FILE_SIZE = 1732706307
        PR_FLAG_STATUS = 277872643
        PR_FOLDER_CHILD_COUNT = 1714946051
        PR_FOLDER_DESIGN_FLAGS = 1071775747
        PR_FOLDER_FLAGS = 1722286083
        PR_FOLDER_TYPE = 906035203
        PR_FOLLOWUP_ICON = 278200323
        PR_FORM_MESSAGE_BEHAVIOR = 856293379
        PR_FREEBUSY_COUNT_MONTHS = 1751711747
        PR_FREEBUSY_PUBLISH_END = 1749549059
        PR_FREEBUSY_PUBLISH_START = 1749483523
        PR_GW_ADMIN_OPERATIONS = 1717043203
        PR_HIERARCHY_CHANGE_NUM = 1715339267
        PR_ICON_INDEX = 276824067
        PR_IMPORTANCE = 1507331
        PR_INETMAIL_OVERRIDE_FORMAT = 1493303299
        PR_INITIAL_DETAILS_PANE = 1057488899
        PR_INTERNET_ARTICLE_NUMBER = 237174787
        PR_INTERNET_CPID = &H3FDE0003
        PR_INTERNET_LINES = 271843331
        PR_ITEM_TMPFLAGS = 278331395
        PR_JUNK_ADD_RECIPS_TO_SSL = 1627586563
        PR_JUNK_INCLUDE_CONTACTS = 1627389955
        PR_JUNK_PERMANENTLY_DELETE = 1627521027
        PR_JUNK_THRESHOLD = 1627455491
        PR_LAST_VERB_EXECUTED = 276889603
        PR_LATEST_PST_ENSURE = 1727660035
        PR_LOCALE_ID = 1721827331
        PR_LOCK_DEPTH = 940048387
        PR_LOCK_TIMEOUT = 940113923
        PR_LTP_PARENT_NID = 1743847427
        PR_LTP_ROW_ID = 1743912963
        PR_LTP_ROW_VER = 1743978499
        PR_MAX_CACHED_VIEWS = 241696771
        PR_MAX_INDICES = 241041411
        PR_MAX_SUBMIT_MESSAGE_SIZE = 1718419459
        PR_MEMBER_RIGHTS = 1718812675
        PR_MESSAGE_CODEPAGE = 1073545219
        PR_MESSAGE_DOWNLOAD_TIME = 236453891
        PR_MESSAGE_FLAGS = &HE070003
        PR_MESSAGE_LOCALE_ID = 1072758787
        PR_MESSAGE_SIZE = &HE080003
        PR_MIME_SIZE = 1732640771
        PR_MSG_BODY_ID = 1071448067
        PR_MSG_EDITOR_FORMAT = 1493762051
        PR_MSG_STATUS = &HE170003
        PR_NATIVE_BODY_INFO = 269877251
        PR_NDR_DIAG_CODE = 201654275
        PR_NDR_REASON_CODE = 201588739
        PR_NICK_NAME_WEIGHT = 1610874883
        PR_NON_RECEIPT_REASON = 4063235
        PR_NORMAL_MESSAGE_SIZE = 1723006979
        PR_NORMAL_MSG_W_ATTACH_COUNT = 1722613763
        PR_OAB_COMPRESSED_SIZE = 1745420291
        PR_OAB_FILE_SIZE = 1745485827
        PR_OAB_FILETYPE = 1745354755
        PR_OAB_LANGID = 1745289219
        PR_OAB_MESSAGE_CLASS = 1745027075
        PR_OAB_SEQUENCE = 1744896003
        PR_OBJECT_TYPE = 268304387
        PR_OFFLINE_FLAGS = 1715273731
        PR_OFFLINE_FOLDER = 2080702467
        PR_ORDINAL_MOST = 920780803
        PR_ORIGINAL_SENSITIVITY = 3014659
        PR_OST_ENCRYPTION = 1728184323
        PR_OVERALL_AGE_LIMIT = 1721303043
        PR_OVERALL_MSG_AGE_LIMIT = 1720909827
        PR_OWNER_APPT_ID = 6422531
        PR_OWNER_COUNT = 1723203587
        PR_PHYSICAL_DELIVERY_MODE = 202047491
        PR_PHYSICAL_DELIVERY_REPORT_REQUEST = 202113027
        PR_PRIORITY = 2490371
        PR_PROFILE_ABP_ALLOW_RECONNECT = 1715011587
        PR_PROFILE_ABP_MTHREAD_TIMEOUT_SECS = 1715077123
        PR_PROFILE_AUTH_PACKAGE = 1712914435
        PR_PROFILE_CONFIG_FLAGS = 1711341571
        PR_PROFILE_CONNECT_FLAGS = 1711538179
        PR_PROFILE_MAX_RESTRICT = 1712128003
        PR_PROFILE_MOAB_SEQ = 1719468035
        PR_PROFILE_OPEN_FLAGS = 1711865859
        PR_PROFILE_RECONNECT_INTERVAL = 1712979971
        PR_PROFILE_RPC_PROXY_SERVER_AUTH_PACKAGE = 1713831939
        PR_PROFILE_RPC_PROXY_SERVER_FLAGS = 1713569795
        PR_PROFILE_SERVER_VERSION = 1713045507
        PR_PROFILE_TRANSPORT_FLAGS = 1711603715
        PR_PROFILE_TYPE = 1711931395
        PR_PROFILE_UI_STATE = 1711669251
        PR_PROFILE_VERSION = 1711276035
        PR_PROHIBIT_RECEIVE_QUOTA = 1718222851
        PR_PROHIBIT_SEND_QUOTA = 1718484995
        PR_PROVIDER_ORDINAL = 806158339
        PR_PST_BEST_BODY_PRO = 1713176579
        PR_PST_CONFIG_FLAGS = 1735393283
        ''' <summary>
        ''' PR_PST_ENCRYPTION and PR_OST_ENCRYPTION share 1728184323.
        ''' </summary>
        PR_PST_ENCRYPTION = 1728184323
        PR_PST_HIDDEN_COUNT = 1714749443
        PR_PST_HIDDEN_UNREAD = 1714814979
        PR_PST_PASSWORD = 1744764931
        PR_PST_SUBTREE_CONTAINER = 1735524355
        ''' <summary>
        ''' PR_QUOTA_RECEIVE is &amp;H341C0003, while ProhibitReceiveQuota is &amp;H666A0003. The
        ''' similar wording covers two different tags, and the same holds for the send and warning
        ''' quota names.
        ''' </summary>
        PR_QUOTA_RECEIVE = 874250243
        PR_QUOTA_RECEIVE_THRESHOLD = 1730347011
        PR_QUOTA_SEND = 874184707
        PR_QUOTA_SEND_THRESHOLD = 1730281475
        PR_QUOTA_WARNING = 874119171
        PR_QUOTA_WARNING_THRESHOLD = 1730215939
        PR_RANK = 1729232899
        PR_RECIPIENT_FLAGS = 1610416131
        PR_RECIPIENT_NUMBER = 1717698563
        PR_RECIPIENT_ON_ASSOC_MSG_COUNT = 1722810371
        PR_RECIPIENT_ON_NORMAL_MSG_COUNT = 1722744835
        PR_RECIPIENT_ORDER = 1608450051
        PR_RECIPIENT_RESOURCESTATE = 1608384515
        PR_RECIPIENT_STATUS = 236257283
        PR_RECIPIENT_TRACKSTATUS = 1610547203
        PR_RECIPIENT_TYPE = 202702851
        PR_REGISTERED_MAIL_TYPE = 202768387
        PR_REMOTE_PROGRESS = 1040908291
        PR_RENDERING_POSITION = 923467779
        PR_REPL_FLAGS = 238551043
        PR_REPLICATION_ALWAYS_INTERVAL = 1720975363
        PR_REPLICATION_MESSAGE_PRIORITY = 1720844291
        PR_REPLICATION_MSG_SIZE = 1721040899
        PR_REPLICATION_STYLE = 1720713219
        PR_REQUESTED_DELIVERY_METHOD = 202899459
        PR_RESOLVE_METHOD = 1072103427
        PR_RESOURCE_FLAGS = 805896195
        PR_RESOURCE_METHODS = 1040318467
        PR_RESOURCE_TYPE = &H3E030003
        PR_RESTRICTION_COUNT = 1722417155
        PR_RETENTION_AGE_LIMIT = 1724121091
        PR_RETENTION_FLAGS = 807206915
        PR_RETENTION_PERIOD = 807010307
        PR_RIGHTS = 1715011587
        PR_ROAMING_DATATYPES = 2080768003
        ''' <summary>
        ''' PR_ROH_FLAGS and PR_ROH_PROXY_AUTH_SCHEME repeat the values of
        ''' PR_PROFILE_RPC_PROXY_SERVER_FLAGS and PR_PROFILE_RPC_PROXY_SERVER_AUTH_PACKAGE.
        ''' </summary>
        PR_ROH_FLAGS = 1713569795
        PR_ROH_PROXY_AUTH_SCHEME = 1713831939
        PR_ROW_TYPE = 267714563
        PR_ROWID = 805306371
        PR_RTF_SYNC_BODY_COUNT = 268894211
        PR_RTF_SYNC_BODY_CRC = 268828675
        PR_RTF_SYNC_PREFIX_COUNT = 269484035
        PR_RTF_SYNC_TRAILING_COUNT = 269549571
        PR_RULE_ACTION_NUMBER = 1716518915
        PR_RULE_ACTION_TYPE = 1716060163
        PR_RULE_ERROR = 1715994627
        PR_RULE_LEVEL = 1719861251
        PR_RULE_MSG_LEVEL = 1710030851
        PR_RULE_MSG_SEQUENCE = 1710424067
        PR_RULE_MSG_STATE = 1709768707
        PR_RULE_MSG_USER_FLAGS = 1709834243
        PR_RULE_SEQUENCE = 1719009283
        PR_RULE_STATE = 1719074819
        PR_RULE_USER_FLAGS = 1719140355
        PR_SCHDINFO_RESOURCE_TYPE = 1749090307
        PR_SEARCH_OWNER_ID = 874053635
        PR_SECURE_SUBMIT_FLAGS = 1707474947
        PR_SECURITY = 3407875
        ''' <summary>
        ''' PR_SECURITY_FLAGS (1845559299) and PR_SECURITY (3407875, shared with Security) are
        ''' unrelated tags despite the shared word.
        ''' </summary>
        PR_SECURITY_FLAGS = 1845559299
        PR_SEND_INTERNET_ENCODING = 980484099
        PR_SENDER_ID_STATUS = 1081671683
        PR_SENSITIVITY = 3538947
        PR_SORT_LOCALE_ID = 1728380931
        PR_SPAM_THRESHOLD = 68878339
        PR_SPOOLER_STATUS = 235929603
        PR_STATUS = 906690563
        PR_STATUS_CODE = 1040449539
        PR_STORAGE_LIMIT_INFORMATION = 1722023939
        PR_STORAGE_QUOTA_LIMIT = 1073020931
        PR_STORE_STATE = 873332739
        PR_STORE_SUPPORT_MASK = 873267203
        PR_STORE_UNICODE_MASK = 873398275
        PR_SUBMIT_FLAGS = 236191747
        PR_SYNCHRONIZE_FLAGS = 1709441027
        ''' <summary>
        ''' 2148007939 - 3 - 2147483648 = 524288 = 8 * 65536, ID &amp;H8008. It sits outside the
        ''' PR_EMS_AB_ group but needs UI for the same top-bit reason.
        ''' </summary>
        PR_TCV_CONST_LONG_ONE = 2148007939UI
        PR_TODO_ITEM_FLAGS = &HE2B0003
        PR_TRANSPORT_KEY = 236322819
        PR_TRANSPORT_STATUS = 235995139
        PR_TRUST_SENDER = &HE790003
        PR_TYPE_OF_MTS_USER = 203161603
        PR_VALID_FOLDER_MASK = 903806979
        PR_VD_FLAGS = 1879244803
        PR_VD_VERSION = 1879506947
        ''' <summary>
        ''' The PR_WB_SF_ values repeat the search-folder readable names. Through those names they
        ''' also repeat the free/busy and schedule tags above them.
        ''' </summary>
        PR_WB_SF_EFP_FLAGS = 1749549059
        PR_WB_SF_EXPIRATION = 1748631555
        PR_WB_SF_LAST_USED = 1748238339
        PR_WB_SF_STORAGE_TYPE = 1749417987
        PR_WB_SF_TAG = 1749483523
        PR_WB_SF_TEMPLATE_ID = 1749090307
        ''' <summary>
        ''' Each PR_WLINK_ member here equals the readable Wlink name with the same ending, for
        ''' example PR_WLINK_TYPE and WlinkType at 1749614595.
        ''' </summary>
        PR_WLINK_CALENDAR_COLOR = 1750269955
        PR_WLINK_FLAGS = 1749680131
        PR_WLINK_RO_GROUP_TYPE = 1754398723
        PR_WLINK_SECTION = 1750204419
        PR_WLINK_TYPE = 1749614595
        PR_X400_ENVELOPE_TYPE = 1716715523
        PR_XPOS = 1057292291
        PR_YPOS = 1057357827
    End Enum
End Namespace

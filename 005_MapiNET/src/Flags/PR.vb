' Declares the numeric codes and bit masks that a MAPI wrapper passes to MAPI and reads back from
' it. These cover property values such as importance, sensitivity and message flags, option flags
' for opening, saving, reading and logging off, and profile and connection settings. Enums marked
' Flags are combined with Or and tested with And or HasFlag; the others hold one code at a time
' and are compared with =. Many enums end with alias members that reuse an earlier value, so one
' number can carry two names, and Enum.ToString may print either of them.
' ProfileServerConnectionType puts a System.ComponentModel Description attribute on each protocol
' member, which can be read back through reflection.
Imports System.ComponentModel

Namespace Flags
    ''' <summary>
    ''' ReadOnly is 0, so HasFlag(ReadOnly) returns True for every value. A read-only level is
    ''' therefore found as the absence of the Modify bit, not by testing ReadOnly.
    ''' </summary>
    <Flags()>
    Public Enum PR_ACCESS_LEVEL As UInteger
        [ReadOnly] = 0

        Modify = 1
        ' Names the callers use for the members above (aliases).
        ReadWrite = Modify
        Value1 = [ReadOnly]
    End Enum

    <Flags()>
    Public Enum PR_ATTACH_FLAGS As UInteger
        ''' <summary>
        ''' None and its alias Value1 are both 0, and the other three members are separate bits. A
        ''' value of 5, for example, means InvisibleInHtml together with MHTMLReference.
        ''' </summary>
        None = 0

        InvisibleInHtml = 1

        InvisibleInRTF = 2

        MHTMLReference = 4
        ' Names the callers use for the members above (aliases).
        Value1 = None
    End Enum

    ''' <summary>
    ''' The members are sequential codes from 0 to 6, not bits. ATTACH_BY_REF_RESOLVE (3) equals
    ''' ATTACH_BY_VALUE Or ATTACH_BY_REFERENCE, and HasFlag(ATTACH_BY_VALUE) is True for 3, 5 and 7.
    ''' Match a stored method with = or Select Case.
    ''' </summary>
    <Flags()>
    Public Enum PR_ATTACH_METHOD
        [NO_ATTACHMENT] = &H0

        [ATTACH_BY_VALUE] = &H1

        [ATTACH_BY_REFERENCE] = &H2

        [ATTACH_BY_REF_RESOLVE] = &H3

        [ATTACH_BY_REF_ONLY] = &H4

        [ATTACH_EMBEDDED_MSG] = &H5

        [ATTACH_OLE] = &H6
        ' Names the callers use for the members above (aliases).
        None = NO_ATTACHMENT
    End Enum

    ''' <summary>
    ''' The three levels are exclusive codes, and Normal is 1 rather than 0. A variable left at its
    ''' default value therefore reads as Low.
    ''' </summary>
    Public Enum PR_IMPORTANCE As UInteger
        Low = 0

        Normal = 1

        High = 2
    End Enum

    ''' <summary>
    ''' The codes leave gaps: 1 to 101, 107, 109 to 499, 501 to 509, 550 to 565 and 575 to 578 have
    ''' no member. A stored value in a gap still converts to this type, but ToString prints the bare
    ''' number. The % suffix types each literal as Integer, and VB widens it to the UInt32 base
    ''' type.
    ''' </summary>
    Public Enum PR_LAST_VERB_EXECUTED As UInt32
        Open = 0%

        [ReplyToSender] = 102%

        [ReplyToAll] = 103%

        Forward = 104%

        Print = 105%

        [SaveAs] = 106%

        [ReplyToFolder] = 108%

        Save = 500%

        Properties = 510%

        Followup = 511%

        Accept = 512%

        Tentative = 513%

        Reject = 514%

        Decline = 515%

        Invite = 516%

        Update = 517%

        Cancel = 518%

        [SilentInvite] = 519%

        [SilentCancel] = 520%

        [RecallMessage] = 521%

        [ForwardResponse] = 522%

        [ForwardCancel] = 523%

        [FollowupClear] = 524%

        [ForwardAppointment] = 525%

        [OpenResend] = 526%

        [StatusReport] = 527%

        [JournalOpen] = 528%

        [JournalOpenLink] = 529%

        [ComposeReplace] = 530%

        Edit = 531%

        [DeleteProcess] = 532%

        [TentativeAppointmentTime] = 533%

        [EditTemplate] = 534%

        [FindInCalendar] = 535%

        [ForwardAsFile] = 536%

        [ChangeAttendees] = 537%

        [RecalculateTitle] = 538%

        [PropertyChange] = 539%

        [ForwardAsVcal] = 540%

        [ForwardAsIcal] = 541%

        [ForwardAsBusinessCard] = 542%

        [DeclineAppointmentTime] = 543%

        Process = 544%

        [OpenWithWord] = 545%

        [OpenInstanceOfSeries] = 546%

        [FilloutThisForm] = 547%

        [FollowupDefault] = 548%

        [ReplyWithMail] = 549%

        [ToDoToday] = 566%

        [ToDoTomorrow] = 567%

        [ToDoThisWeek] = 568%

        [ToDoNextWeek] = 569%

        [ToDoThisMonth] = 570%

        [ToDoNextMonth] = 571%

        [ToDoNoDate] = 572%

        [FollowupComplete] = 573%

        [CopyToPostFolder] = 574%

        [SeriesInvitationUpdateToPartialAttendeeList] = 579%

        [SeriesCancellationUpdateToPartialAttendeeList] = 580%
    End Enum

    ''' <summary>
    ''' The members are listed out of bit order. The defined bits are every power of two from 1 to
    ''' 32768 except 2048 and 16384, plus 262144 (&amp;H40000). A value of 17 reads as Read Or
    ''' HasAttach.
    ''' </summary>
    <Flags()>
    Public Enum PR_MESSAGE_FLAGS As UInteger
        None = 0

        Read = 1

        [OriginMiscExt] = 32768

        [OriginInternet] = 8192

        [OriginX400] = 4096

        [OriginExternalSender] = 262144

        [ReadOnce] = 1024

        [NRNPending] = 512

        [RNPending] = 256

        [ReSend] = 128

        Associated = 64

        [FromMe] = 32

        [HasAttach] = 16

        [Unsent] = 8

        Submit = 4

        [Unmodified] = 2
    End Enum

    ''' <summary>
    ''' This enum has the same member names with the same values as PR_MESSAGE_FLAGS. A value
    ''' therefore converts between the two with a plain CType and keeps every bit.
    ''' </summary>
    <Flags()>
    Public Enum PR_MSG_FLAGS As UInteger
        None = 0

        Read = 1

        [OriginMiscExt] = 32768

        [OriginInternet] = 8192

        [OriginX400] = 4096

        [OriginExternalSender] = 262144

        [ReadOnce] = 1024

        [NRNPending] = 512

        [RNPending] = 256

        [ReSend] = 128

        Associated = 64

        [FromMe] = 32

        [HasAttach] = 16

        [Unsent] = 8

        Submit = 4

        [Unmodified] = 2
    End Enum

    ''' <summary>
    ''' Bits 16 through 128 and bit 1024 have no member. MsgDeliveryNotificationSent is &amp;H4000
    ''' (16384), and Draft Or Answered gives 768.
    ''' </summary>
    <Flags()>
    Public Enum PR_MSG_STATUS As UInteger
        None = 0

        Highlighted = 1

        Tagged = 2

        Hidden = 4

        MarkedForDelete = 8

        Draft = 256

        Answered = 512

        Conflict = 2048

        RemoteDownload = 4096

        RemoteDelete = 8192

        MsgDeliveryNotificationSent = &H4000
    End Enum

    ''' <summary>
    ''' Object types are sequential codes, not bits. MAPI_FOLDER (3) equals MAPI_STORE Or
    ''' MAPI_ADDRBOOK, and MAPI_MESSAGE (5) equals MAPI_STORE Or MAPI_ABCONT, so compare with =
    ''' rather than HasFlag.
    ''' </summary>
    <Flags()>
    Public Enum PR_OBJECT_TYPE As UInteger
        Unknown = 0

        [MAPI_ADDRBOOK] = &H2

        [MAPI_STORE] = &H1

        [MAPI_FOLDER] = &H3

        [MAPI_ABCONT] = &H4

        [MAPI_MESSAGE] = &H5

        [MAPI_MAILUSER] = &H6

        [MAPI_ATTACH] = &H7

        [MAPI_DISTLIST] = &H8

        [MAPI_PROFSECT] = &H9

        [MAPI_STATUS] = &HA

        [MAPI_SESSION] = &HB

        [MAPI_FORMINFO] = &HC
    End Enum

    ''' <summary>
    ''' The enum is declared As Integer so that NonImportant can be -1. Converting -1 to an unsigned
    ''' type with CType raises OverflowException under VB's default overflow checking.
    ''' </summary>
    Public Enum PR_PRIORITY As Integer
        NonImportant = -1

        Normal = 0

        Important = 1
    End Enum

    ''' <summary>
    ''' The UI suffix keeps &amp;H8000F001 unsigned. Without the suffix, the hex literal is a
    ''' negative Integer and cannot be used as a constant of this UInteger enum.
    ''' </summary>
    Public Enum PR_PROFILE_AUTH_PACKAGE As UInteger
        None = 0%

        Kerberos = 16%

        Ntlm = 10%

        Kerberos_Ntlm = 9%

        Anonymous = &H8000F001UI
    End Enum

    ''' <summary>
    ''' UseCachedExchangeMode is &amp;H180, which is two bits (256 and 128).
    ''' HasFlag(UseCachedExchangeMode) is True only when both bits are set, so a value holding just
    ''' 128 fails the test.
    ''' </summary>
    <Flags()>
    Public Enum PR_PROFILE_CONFIG_FLAGS As UInteger
        None = 0

        PromptForCredentials = 8

        ShowConnectUI = 4

        ShowStartupUI = 2

        Service = 1

        DownloadPublicFolderFavorites = &H400

        UseCachedExchangeMode = &H180

        UseSMTPAddresses = 64

        OstCacheOnly = 32

        NoAutoDetect = 16
    End Enum

    <Flags()>
    Public Enum PR_PROFILE_CONNECT_FLAGS As UInteger
        None = 0

        UseReadWritePrivilege = &H1000

        UseReadOnlyPrivilege = &H800

        UseLegacyUdpNotifications = &H200

        UseTransportPrivilege = &H400

        UseDelegatedAuthPrivilege = &H100

        RestoreDatabase = &H80

        NoAddressResolution = 64

        ''' <summary>
        ''' NoTableNotifications and NoNotifications share the value 32. Setting either one sets
        ''' both names, and ToString on 32 may print either name.
        ''' </summary>
        NoTableNotifications = 32

        NoNotifications = 32

        AnonymousAccess = 16

        NoUnderCoverConnection = 8

        UseSeparateConnection = 4

        NoRpcEncryption = 2

        UseAdminPrivilege = 1
    End Enum

    ''' <summary>
    ''' Every power of two from 1 to 8388608 (&amp;H800000) has exactly one single-bit member, so
    ''' any mix of those bits splits back into unique names. The Common members are preset
    ''' combinations of those bits.
    ''' </summary>
    <Flags()>
    Public Enum PR_PROFILE_OPEN_FLAGS As UInteger
        None = 0%

        [Public] = 2%

        ExchangeTransport = 8388608%
        MailboxGuid = 4194304%

        XForestMove = 2097152%

        RestoreDatabase = 1048576%

        NoLocalization = 524288%

        CliWithReplidGuidMappingFix = 262144%
        EnableLazyLogging = 131072%

        CliWithNamedpropFix = 65536%

        CacheExchange = 32768%

        FailIfNoMailbox = 16384%

        Local = 8192%

        CallbackLogon = 4096%

        OverrideLastModifier = 2048%

        NoMail = 1024%

        IgnoreHomeMdb = 512%

        AlternateServer = 256%

        InternetAnonymous = 128%

        RemoteTransport = 64%

        Transport = 32%

        OverrideHomeMdb = 16%

        TakeOwnership = 8%

        HomeLogon = 4%

        UseAdminPrivilege = 1%

        ''' <summary>
        ''' CommonAdminOpen is 1 Or 4 Or 8 Or 1024, which is 1037. CommonOpen drops
        ''' UseAdminPrivilege and is 1036. Because both are named, ToString on 1036 prints
        ''' CommonOpen instead of the four separate names.
        ''' </summary>
        CommonAdminOpen = UseAdminPrivilege Or HomeLogon Or TakeOwnership Or NoMail

        CommonOpen = HomeLogon Or TakeOwnership Or NoMail
        ''' <summary>
        ''' CommonAdminPublicFolder is 1027, which is Public (2) Or NoMail (1024) Or
        ''' UseAdminPrivilege (1). CommonPublicFolder is the same set without UseAdminPrivilege, giving 1026.
        ''' </summary>
        CommonAdminPublicFolder = [Public] Or 1025

        CommonPublicFolder = [Public] Or NoMail
        ' Names the callers use for the members above (aliases).
        OPENSTORE_PUBLIC = [Public]
        OPENSTORE_TAKE_OWNERSHIP = TakeOwnership
    End Enum

    <Flags()>
    Public Enum PR_PROFILE_TRANSPORT_FLAGS As UInteger
        None = 0%

        Upload = 2%

        Download = 1%
    End Enum

    ''' <summary>
    ''' PublicStore (3) equals PrimaryUser Or Delegate. A profile type is therefore matched with =
    ''' rather than HasFlag, since HasFlag(Delegate) is also True for 3.
    ''' </summary>
    <Flags()>
    Public Enum PR_PROFILE_TYPE As UInteger
        NotSet = 0%

        [Delegate] = 2%

        Subscription = 4%

        PublicStore = 3%

        PrimaryUser = 1%
    End Enum

    <Flags()>
    Public Enum PR_PROFILE_UI_STATE As UInteger
        None = 0%

        EncryptData = 16384%

        WorkOffline = 512%

        WorkOnline = 256%
    End Enum

    ''' <summary>
    ''' Unicode occupies the top bit, 2147483648. Bit 4 has no member, so a value of 7 falls outside
    ''' the named bits.
    ''' </summary>
    <Flags()>
    Public Enum PR_PST_CONFIG_FLAGS As UInteger
        None = 0%

        Unicode = &H80000000UI

        CreateWithoutWarning = 1%

        PreserveDisplayName = 2%

        OST_CONFIG_POLICY_DELAY_IGNORE_OST = 8%

        OST_CONFIG_CREATE_NEW_DEFAULT_OST = 16%
    End Enum

    ''' <summary>
    ''' RESOURCE_DEFAULT_STORE reuses 2, the value of SERVICE_SINGLE_COPY. A value with that bit
    ''' answers to both names, and ToString may print either one.
    ''' </summary>
    <Flags()>
    Public Enum PR_RESOURCE_FLAGS As UInteger
        SERVICE_DEFAULT_STORE = 1%

        SERVICE_SINGLE_COPY = 2%

        SERVICE_CREATE_WITH_STORE = 4%

        SERVICE_PRIMARY_IDENTITY = 8%

        SERVICE_NO_PRIMARY_IDENTITY = 32%

        STATUS_NO_DEFAULT_STORE = 64%

        STATUS_PRIMARY_STORE = 4096%
        ' Names the callers use (Stores.vb): STATUS_DEFAULT_STORE (2) and the service's default-store bit;
        ' the public store, opened outside the stores table, gets no resource bits.
        RESOURCE_DEFAULT_STORE = 2%
        RESOURCE_TYPE_DEFAULT_STORE = SERVICE_DEFAULT_STORE
        ''' <summary>
        ''' RESOURCE_CONTAINER is 0, so HasFlag(RESOURCE_CONTAINER) is always True. Check for it
        ''' with = 0.
        ''' </summary>
        RESOURCE_CONTAINER = 0%
    End Enum

    ''' <summary>
    ''' The resource types are consecutive codes from 33 to 40. MAPI_STORE_PROVIDER Or MAPI_AB gives
    ''' 35, which is MAPI_AB_PROVIDER, so these values are compared whole with =.
    ''' </summary>
    <Flags()>
    Public Enum PR_RESOURCE_TYPE As UInteger
        MAPI_STORE_PROVIDER = 33%

        MAPI_AB = 34%

        MAPI_AB_PROVIDER = 35%

        MAPI_TRANSPORT_PROVIDER = 36%

        MAPI_SPOOLER = 37%

        MAPI_PROFILE_PROVIDER = 38%

        MAPI_SUBSYSTEM = 39%

        MAPI_HOOK_PROVIDER = 40%
        ' Names the callers use for the members above (aliases).
        MAPI_STORE = MAPI_STORE_PROVIDER
        PR_RT_PST = MAPI_STORE_PROVIDER
        MAPI_GLOBAL_TRANSPORT = MAPI_TRANSPORT_PROVIDER
    End Enum

    ''' <summary>
    ''' Bit 16 has no member. AllFlags is 1 Or 2 Or 4 Or 8 Or 32, which is 47, and
    ''' AllExceptMutualAuth is 43, that is 47 without the 4 bit. Default is 0, so HasFlag(Default)
    ''' is always True.
    ''' </summary>
    <Flags()>
    Public Enum PR_ROH_FLAGS As UInteger
        HttpFirstOnSlow = 32

        HttpFirstOnFast = 8

        MutuallyAuthenticate = 4

        UseSslOnly = 2

        UseRpcOnHttp = 1

        [Default] = 0

        AllFlags = UseRpcOnHttp Or UseSslOnly Or MutuallyAuthenticate Or HttpFirstOnFast Or HttpFirstOnSlow

        [AllExceptMutualAuth] = UseRpcOnHttp Or UseSslOnly Or HttpFirstOnFast Or HttpFirstOnSlow
        ' Names the callers use for the members above (aliases).
        ROH_USE_RPC_HTTP = UseRpcOnHttp
        ROH_SSL_ONLY = UseSslOnly
        ROH_MUTUAL_AUTH_ONLY = MutuallyAuthenticate
        ROH_HTTP_FIRST_ON_FAST = HttpFirstOnFast
        ROH_HTTP_FIRST_ON_SLOW = HttpFirstOnSlow
    End Enum

    Public Enum PR_ROH_PROXY_AUTH_SCHEME As UInteger
        Negotiate = 16

        Ntlm = 2

        Basic = 1
    End Enum

    <Flags()>
    Public Enum PR_RULE_STATE As UInteger
        ''' <summary>
        ''' Disabled is 0, which makes it the absence of Enabled rather than a bit of its own.
        ''' HasFlag(Disabled) is True even for enabled rules.
        ''' </summary>
        Disabled = 0%

        Enabled = 1%

        [Error] = 2%

        OnlyWhenOOF = 4%

        KeepOOFHistory = 8%

        ExitLevel = &H10%

        SkipIfSclIsSafe = &H20%

        RuleParseError = &H40%

        ''' <summary>
        ''' &amp;H80000000L is a Long equal to 2147483648, and converting that Long to UInteger
        ''' keeps the top bit. The unsuffixed literal &amp;H80000000 would be a negative Integer.
        ''' </summary>
        ClearOOFHistory = CType(&H80000000L, UInteger)
    End Enum

    Public Enum PR_SENSITIVITY As UInteger
        None = 0

        Personal = 1

        [Private] = 2

        CompanyConfidential = 3
    End Enum

    ''' <summary>
    ''' Bit &amp;H20000 has no member, and STORE_UNICODE_OK is &amp;H40000 (262144). A support mask
    ''' is tested bit by bit, for example mask And STORE_SEARCH_OK &lt;&gt; 0.
    ''' </summary>
    <Flags()>
    Public Enum PR_STORE_SUPPORT_MASK As UInteger
        STORE_ENTRYID_UNIQUE = &H1

        STORE_READONLY = &H2

        STORE_SEARCH_OK = &H4

        STORE_MODIFY_OK = &H8

        STORE_CREATE_OK = &H10

        STORE_ATTACH_OK = &H20

        STORE_OLE_OK = &H40

        STORE_SUBMIT_OK = &H80

        STORE_NOTIFY_OK = &H100

        STORE_MV_PROPS_OK = &H200

        STORE_CATEGORIZE_OK = &H400

        STORE_RTF_OK = &H800

        STORE_RESTRICTION_OK = &H1000

        STORE_SORT_OK = &H2000

        STORE_PUBLIC_FOLDERS = &H4000

        STORE_UNCOMPRESSED_RTF = &H8000

        STORE_HTML_OK = &H10000

        STORE_UNICODE_OK = &H40000
    End Enum

    <Flags()>
    Public Enum PrepareRecipsFlags As UInteger
        None = 0%

        CacheOnly = 16384%
    End Enum

    ''' <summary>
    ''' The values are implicit and run from 0 (NotSpecified) to 14 (NamedPipes) in declaration
    ''' order. Inserting a member before NamedPipes shifts every number after it. The aliases at the
    ''' end take explicit values and shift nothing.
    ''' </summary>
    Public Enum ProfileServerConnectionType As Integer
        NotSpecified

        ''' <summary>
        ''' Each Description string is the RPC protocol sequence for its member. An alias shares the
        ''' number but its own field carries no attribute, so an attribute lookup that starts from
        ''' an alias name finds none.
        ''' </summary>
        <Description("ncacn_http")>
        HTTP

        <Description("ncacn_ip_tcp")>
        TCP

        <Description("ncacn_at_dsp")>
        AppleTalkDSP

        <Description("ncacn_dnet_nsp")>
        DecNET

        <Description("ncacn_nb_ipx")>
        NetBIOS_IPX

        <Description("ncacn_spx")>
        SPX

        <Description("ncacn_nb_nb")>
        NetBEUI_NBT

        <Description("ncacn_nb_tcp")>
        TCP_NBT

        <Description("ncacn_vns_spp")>
        Banyan

        <Description("ncalrpc")>
        LocalRPC

        <Description("ncadg_ipx")>
        IPX

        <Description("ncadg_ip_udp")>
        UDP

        <Description("netbios")>
        Netbios

        <Description("ncacn_np")>
        NamedPipes
        ' Names the callers use for the members above (aliases).
        Modern_HTTPS = HTTP
        TCP_IP = TCP
        SPX_IPX = SPX
        Microsoft_SPX_IPX = NetBIOS_IPX
        NetBIOS_LAN_Manager = Netbios
        NetBIOS_TCP = TCP_NBT
        Banyan_VINES = Banyan
        Local_procedure_call = LocalRPC
        Datagrams_IPX = IPX
        Datagrams_IP_UDP = UDP
        Named_pipes = NamedPipes
    End Enum

    <Flags()>
    Public Enum QueryColumnsFlags As UInteger
        None = 0%

        AllColumns = 1%
    End Enum

    <Flags()>
    Public Enum QueryRowsFlags As UInteger
        None = 0%

        NoAdvance = 1%
    End Enum

    <Flags()>
    Public Enum RTFSyncFlags As UInteger
        None = 0%

        BodyChanged = 1%

        RtfChanged = 2%
    End Enum

    ''' <summary>
    ''' ShowDialog (2) exists here but has no counterpart in SetReadFlagFlags. The remaining members
    ''' use the same values in both enums.
    ''' </summary>
    <Flags()>
    Public Enum ReadFlags As UInteger
        None = 0

        ClearRead = 4

        ClearNRN = 64

        ClearRN = 32

        GenerateReceiptOnly = 16

        DeferredErrors = 8

        ShowDialog = 2

        SuppressReceipt = 1
    End Enum

    <Flags()>
    Public Enum RecipOptionsFlags As UInteger
        None = 0

        Unicode = &H80000000UI
    End Enum

    <Flags()>
    Public Enum RecipientFlags As Integer
        None = 0

        SendableRecipient = 1

        Organizer = 2

        ExceptionResponse = 16

        ExceptionDelete = 32

        Reserved1 = 64

        Reserved2 = 128

        OriginalAttendee = 256

        Reserved3 = 512
    End Enum

    Public Enum RecurrenceType As Integer
        None = 0

        Daily = 1

        Weekly = 2

        Monthly = 3

        Yearly = 4
    End Enum

    <Flags()>
    Public Enum ResolveNameFlags As UInteger
        None = 0%

        TitleUnicode = 64%

        CacheOnly = 16384%

        ShowDialog = 8%

        Unicode = &H80000000UI
    End Enum

    Public Enum ResponseStatus As Integer
        None = 0

        Organized = 1

        Tentative = 2

        Accepted = 3

        Declined = 4

        NotResponded = 5
    End Enum

    <Flags()>
    Public Enum RestrictFlags As UInteger
        None = 0%

        Async = 1%

        AsBatch = 2%
    End Enum

    ''' <summary>
    ''' KEEP_OPEN_READONLY (1) and KEEP_OPEN_READWRITE (2) are separate bits, so combining them
    ''' yields 3. FORCE_SAVE (4) adds onto either of them.
    ''' </summary>
    <Flags()>
    Public Enum SaveChangesFlags As UInteger
        None = 0

        KEEP_OPEN_READONLY = &H1

        KEEP_OPEN_READWRITE = &H2

        FORCE_SAVE = &H4

        MAPI_DEFERRED_ERRORS = &H8
        ' Names the callers use for the members above (aliases).
        KeepOpenReadWrite = KEEP_OPEN_READWRITE
        ForceSave = FORCE_SAVE
        Commit = KEEP_OPEN_READWRITE
    End Enum

    <Flags()>
    Public Enum SaveContentsSortFlags As UInteger
        None = 0%

        Recursive = 2%
    End Enum

    <Flags()>
    Public Enum SearchState As UInteger
        None = 0

        Foreground = 8

        Rebuild = 2

        Recursive = 4

        Running = 1
    End Enum

    <Flags()>
    Public Enum SessionOpenEntryFlags As UInteger
        None = 0%

        BestAccess = 16%

        CacheOnly = 16384%

        DeferredErrors = 8%

        Modify = 1%

        NoCache = 512%

        ShowSoftDeletes = 2%

        DontThrowIfEntryIsMissing = 134217728%

        ''' <summary>
        ''' &amp;H421B is 16384 Or 512 Or 16 Or 8 Or 2 Or 1, which is 16923. It covers every member
        ''' except DontThrowIfEntryIsMissing (&amp;H8000000), so masking a value with AllFlags
        ''' clears that bit.
        ''' </summary>
        [AllFlags] = &H421B%

        ''' <summary>
        ''' BestModify is 16 Or 1, which is 17. Read is 0 and Write is 1, so Read adds no bits when
        ''' Or'ed into other flags.
        ''' </summary>
        BestModify = BestAccess Or Modify
        ' Names the callers use for the members above (aliases).
        Read = None
        Write = Modify
    End Enum

    <Flags()>
    Public Enum SetColumnsFlags As UInteger
        None = 0%

        Async = 1%

        AsBatch = 2%
        ' Names the callers use for the members above (aliases).
        [False] = None
    End Enum

    <Flags()>
    Public Enum SetDefaultProfileFlags As UInteger
        None = 0%

        Unicode = 2147483648UI
    End Enum

    ''' <summary>
    ''' The values match ReadFlags except that bit 2 is absent. ClearNRNPending (64) and
    ''' ClearRNPending (32) line up with ReadFlags.ClearNRN and ReadFlags.ClearRN.
    ''' </summary>
    <Flags()>
    Public Enum SetReadFlagFlags As UInteger
        None = 0%

        ClearRead = 4%

        ClearNRNPending = 64%

        ClearRNPending = 32%

        GenerateReceiptOnly = 16%

        DeferredErrors = 8%

        SuppressReceipt = 1%
    End Enum

    <Flags()>
    Public Enum SetReceiveFolderFlags As UInteger
        None = 0%

        Unicode = 2147483648UI
    End Enum

    <Flags()>
    Public Enum SetSearchCriteriaFlags As UInteger
        None = 0%

        BackgroundSearch = 32%

        ForegroundSearch = 16%

        NonContentIndexedSearch = 131072%

        RecursiveSearch = 4%

        RestartSearch = 2%

        ShallowSearch = 8%

        StopSearch = 1%
    End Enum

    <Flags()>
    Public Enum ShowFormFlags As UInteger
        None = 0

        MAPI_POST_MESSAGE = &H1

        MAPI_NEW_MESSAGE = &H2
    End Enum

    <Flags()>
    Public Enum SideEffects As Integer
        None = 0

        OpenToDelete = 1

        NoFrame = 8

        CoerceToInbox = &H10

        OpenToCopy = &H20

        OpenToMove = &H40

        OpenForContextMenu = &H100

        CannotUndoDelete = &H400

        CannotUndoCopy = &H800

        CannotUndoMove = &H1000

        HasScript = &H2000

        OpenToPermDelete = &H4000
        ' Names the callers use for the members above (aliases).
        OpenForCtxMenu = OpenForContextMenu
    End Enum

    <Flags()>
    Public Enum SortTableFlags As UInteger
        None = 0%

        Async = 1%

        AsBatch = 2%
    End Enum

    <Flags()>
    Public Enum StoreLogoffFlags As UInteger
        None = 0%

        Abort = 8%

        NoWait = 1%

        Orderly = 2%

        Purge = 4%

        Quiet = 16%

        Inbout = &H20000%

        Outbound = &H40000%

        OutboundQueue = &H80000%
    End Enum

    <Flags()>
    Public Enum StoreOpenEntryFlags As UInteger
        None = 0%

        BestAccess = 16%

        DeferredErrors = 8%

        Modify = 1%

        NoCache = 512%

        DontThrowIfEntryIsMissing = 134217728%

        ''' <summary>
        ''' &amp;H219 is 512 Or 16 Or 8 Or 1, which is 537. Masking with it keeps NoCache,
        ''' BestAccess, DeferredErrors and Modify, and clears DontThrowIfEntryIsMissing along with
        ''' the three caller-side bits declared below.
        ''' </summary>
        [AllFlags] = &H219%

        BestModify = BestAccess Or Modify
        ' Names the callers use for the members above (aliases).
        MAPI_BEST_ACCESS = BestAccess
        MAPI_MODIFY = Modify
        Write = Modify
        Read = None
        DontThrowIfResource = DontThrowIfEntryIsMissing
        ' Caller-side bits above MAPI's: Store's FolderFromID/ItemFromID mask all but QuotaExemptRead (which no caller sets) off before OpenEntry.
        OpenWhereFolderIsProcessed = &H10000000UI
        UniqueItemID = &H20000000UI
        QuotaExemptRead = &H40000000UI
    End Enum

    <Flags()>
    Public Enum SubObjectTypes As UInteger
        Recipients = &HE12000D

        Attachments = &HE13000D
        ' Names the callers use for tags not listed above (values as in Mapi.NET.Tags).
        PR_MESSAGE_ATTACHMENTS = Attachments
        PR_MESSAGE_RECIPIENTS = Recipients
    End Enum

    <Flags()>
    Public Enum SubmitMessageFlags As UInteger
        None = 0%

        Force = 1%
    End Enum

    ''' <summary>
    ''' The values are implicit, from NotAssigned (0) to SelfAssigned (5). Reordering the members
    ''' changes the stored numbers.
    ''' </summary>
    Public Enum TaskMode As Integer
        NotAssigned

        Request

        Accepted

        Declined

        Updated

        SelfAssigned
    End Enum

    ''' <summary>
    ''' The values are implicit, from Unstarted (0) to Deferred (4), so a default value reads as
    ''' Unstarted.
    ''' </summary>
    Public Enum TaskStatus As Integer
        Unstarted

        InProgress

        Completed

        WaitingOnOther

        Deferred
    End Enum

    Public Enum WellknownProfileSections As Integer
        LegacyGlobalProfSect

        Outlook

        Capone

        Accounts

        Connection

        Address
        ' Names the callers use for the members above (aliases).
        PSETID_LEGACY_GLOBAL = LegacyGlobalProfSect
        PSETID_OUTLOOK_9 = Outlook
        GlobalIdentity = Accounts
        StoreProvider = Capone
        ProviderTable = Capone
        RegistryProfile = Address
        ''' <summary>
        ''' PrimaryStoreProvider is the only alias whose value, 6, matches no member above; it is
        ''' one past Address (5). A member added after Address would take 6 implicitly and share the
        ''' number with this alias.
        ''' </summary>
        PrimaryStoreProvider = 6
    End Enum
End Namespace

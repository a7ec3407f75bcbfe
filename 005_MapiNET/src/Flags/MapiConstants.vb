' Holds the numeric flags, enumeration codes, status codes and two message-class prefixes of the
' MAPI messaging interface as compile-time constants, so callers can pass them to native calls and
' test returned masks and HRESULTs without literal numbers. The class has no state and no methods,
' and every member is a Const. Values are of two kinds: single-bit flags that are combined with Or
' and tested with And, and sequential codes that are compared with =. The same number often
' appears under several names, because each group only has meaning for the call that takes it.
Namespace Flags
    ''' <summary>
    ''' Plain holder for Const members; an instance carries no data, so members are read as
    ''' MapiConstants.Name. Visual Basic identifiers are not case-sensitive, so TBLSTAT_SORT_ERROR
    ''' in caller code resolves to the oddly cased TBlSTAT_SORT_ERROR below.
    ''' </summary>
    Public Class MapiConstants
        'MAPI Constants
        Public Const fnevCriticalError As UInteger = &H1
        ''' <summary>
        ''' The notification event values each occupy one bit, so a mask for several events is their
        ''' Or: fnevObjectCreated Or fnevObjectDeleted = &amp;H4 Or &amp;H8 = &amp;HC. A received
        ''' event type is then tested with (mask And fnevX) &lt;&gt; 0.
        ''' </summary>
        Public Const fnevNewMail As UInteger = &H2
        Public Const fnevObjectCreated As UInteger = &H4
        Public Const fnevObjectDeleted As UInteger = &H8
        Public Const fnevObjectModified As UInteger = &H10
        Public Const fnevObjectMoved As UInteger = &H20
        Public Const fnevObjectCopied As UInteger = &H40
        Public Const fnevSearchComplete As UInteger = &H80
        Public Const fnevTableModified As UInteger = &H100
        Public Const fnevStatusObjectModified As UInteger = &H200
        Public Const fnevReservedForMapi As UInteger = &H40000000
        ''' <summary>
        ''' The UI suffix is required here and on every other &amp;H8xxxxxxx literal below, because
        ''' a bare &amp;H80000000 is a negative Integer in Visual Basic and cannot be assigned to a
        ''' UInteger constant.
        ''' </summary>
        Public Const fnevExtended As UInteger = &H80000000UI

        ''' <summary>
        ''' U+FFFE is a Unicode noncharacter, so it is not expected inside ordinary text and can
        ''' separate path components without clashing with their characters.
        ''' </summary>
        Public Const PathnameDelimiter As Char = ChrW(&HFFFE)
        ''' <summary>
        ''' The status values 1, 2 and 4 are separate bits, so more than one can be set in a single
        ''' status word.
        ''' </summary>
        Public Const STATUS_AVAILABLE As UInteger = 1
        Public Const STATUS_OFFLINE As UInteger = 2
        Public Const STATUS_FAILURE As UInteger = 4

        'ulFlags constants
        Public Const AB_NO_DIALOG As UInteger = &H1
        Public Const AB_UNICODEUI As Integer = &H40
        Public Const AB_RESOLVE As Integer = &H20
        Public Const AB_SELECTONLY As Integer = &H10
        ''' <summary>
        ''' 1 &lt;&lt; 3 is evaluated at compile time to 8, so ADDRESS_ONE sits on a different bit
        ''' from DIALOG_MODAL (1), DIALOG_SDI (2) and DIALOG_OPTIONS (4), and all four can be
        ''' combined.
        ''' </summary>
        Public Const ADDRESS_ONE As Integer = 1 << 3
        Public Const DIALOG_MODAL As Integer = 1
        Public Const DIALOG_OPTIONS As Integer = 1 << 2
        Public Const DIALOG_SDI As Integer = 1 << 1
        Public Const MAPI_DEFAULT_SERVICES As Integer = 1

        ''' <summary>
        ''' Several names below share a value, such as MAPI_Modify, MAPI_Move, MAPI_NoStrings and
        ''' MAPI_KeepOpenReadOnly all being &amp;H1, or MAPI_DeferredErrors and MAPI_Dialog both
        ''' being &amp;H8. A bit therefore only carries the meaning of the call it is passed to, and
        ''' a mask cannot be decoded without knowing that call.
        ''' </summary>
        Public Const MAPI_Create As UInteger = &H2
        Public Const MAPI_DeclineOk As UInteger = &H4
        Public Const MAPI_Default As UInteger = &H0
        Public Const MAPI_DeferredErrors As UInteger = &H8
        Public Const MAPI_Dialog As UInteger = &H8
        Public Const MAPI_ExtendedCallbacks As UInteger = &H400
        Public Const MAPI_ForceSave As UInteger = &H4
        Public Const MAPI_KeepOpenReadOnly As UInteger = &H1
        Public Const MAPI_KeepOpenReadWrite As UInteger = &H2
        Public Const MAPI_Modify As UInteger = &H1
        Public Const MAPI_Move As UInteger = &H1
        Public Const MAPI_NoIds As UInteger = &H2
        Public Const MAPI_NoReplace As UInteger = &H2
        Public Const MAPI_NoStrings As UInteger = &H1
        Public Const MAPI_SaveMsgUnlock As UInteger = &H40
        Public Const MAPI_Unicode As UInteger = &H80000000UI

        ''' <summary>
        ''' The SEARCH_* values are status bits, while the *_SEARCH group further down holds request
        ''' flags. Bits overlap across the two groups (SEARCH_FOREGROUND and SHALLOW_SEARCH are both
        ''' &amp;H8), so values from one group must not be tested against the other.
        ''' </summary>
        Public Const SEARCH_FOREGROUND As Integer = &H8
        Public Const SEARCH_REBUILD As Integer = 1 << 1
        Public Const SEARCH_RECURSIVE As Integer = 1 << 2
        Public Const SEARCH_RUNNING As Integer = 1 << 0

        Public Const BACKGROUND_SEARCH As Integer = &H20
        Public Const FOREGROUND_SEARCH As Integer = &H10
        Public Const NON_CONTENT_INDEXED_SEARCH As Integer = &H20000
        Public Const RECURSIVE_SEARCH As Integer = &H4
        Public Const RESTART_SEARCH As Integer = &H2
        Public Const SHALLOW_SEARCH As Integer = &H8
        Public Const STOP_SEARCH As Integer = &H1

        ''' <summary>
        ''' Recipient types are sequential codes, not bits: MAPI_BCC = 3 = MAPI_TO Or MAPI_CC, so (3
        ''' And MAPI_TO) &lt;&gt; 0 would wrongly report a BCC recipient as TO. Compare them with =
        ''' instead.
        ''' </summary>
        Public Const MAPI_TO As UInteger = &H1
        Public Const MAPI_CC As UInteger = &H2
        Public Const MAPI_BCC As UInteger = &H3
        ''' <summary>
        ''' MAPI_P1 and MAPI_SUBMITTED lie in high bits and are Or-ed onto a recipient type. MAPI_TO
        ''' Or MAPI_SUBMITTED = &amp;H80000001, which no longer equals MAPI_TO, so those bits have
        ''' to be masked off before comparing.
        ''' </summary>
        Public Const MAPI_P1 As UInteger = &H10000000
        Public Const MAPI_SUBMITTED As UInteger = &H80000000UI
        Public Const MAPI_SEND_NO_RICH_INFO As Integer = &H10000

        ''' <summary>
        ''' The MODRECIP values 2, 4 and 8 are distinct bits.
        ''' </summary>
        Public Const MODRECIP_ADD As Integer = &H2
        Public Const MODRECIP_MODIFY As Integer = &H4
        Public Const MODRECIP_REMOVE As Integer = &H8

        Public Const FORCE_SUBMIT As Integer = &H1

        Public Const CLEAR_READ_FLAG As Integer = &H4
        Public Const CLEAR_NRN_PENDING As Integer = &H40
        Public Const CLEAR_RN_PENDING As Integer = &H20
        Public Const GENERATE_RECEIPT_ONLY As Integer = &H10
        Public Const SUPPRESS_RECEIPT As Integer = &H1

        ''' <summary>
        ''' TBL_ASYNC and TBL_NOADVANCE are both 1. They belong to different table calls and cannot
        ''' be told apart inside a combined mask.
        ''' </summary>
        Public Const TBL_ASYNC As Integer = &H1
        Public Const TBL_BATCH As Integer = &H2
        Public Const TBL_NOADVANCE As Integer = &H1

        Public Const TBL_ALL_COLUMNS As Integer = &H1

        ''' <summary>
        ''' TABLE_SORT_ASCEND is 0, so an ascending sort cannot be detected with And. A sort
        ''' direction must be compared with = or checked by testing that the TABLE_SORT_DESCEND bit
        ''' is clear.
        ''' </summary>
        Public Const TABLE_SORT_ASCEND As Integer = 0
        Public Const TABLE_SORT_COMBINE As Integer = &H2
        Public Const TABLE_SORT_DESCEND As Integer = &H1

        Public Const DIR_BACKWARD As Integer = &H1

        ''' <summary>
        ''' Restriction types run from 0 to 12 as one enumeration. A restriction has exactly one of
        ''' these, compared with =; an Or of two (RES_OR Or RES_NOT = 3) silently becomes
        ''' RES_CONTENT.
        ''' </summary>
        Public Const RES_AND As Integer = 0
        Public Const RES_OR As Integer = 1
        Public Const RES_NOT As Integer = 2
        Public Const RES_CONTENT As Integer = 3
        Public Const RES_PROPERTY As Integer = 4
        Public Const RES_COMPAREPROPS As Integer = 5
        Public Const RES_BITMASK As Integer = 6
        Public Const RES_SIZE As Integer = 7
        Public Const RES_EXIST As Integer = 8
        Public Const RES_SUBRESTRICTION As Integer = 9
        Public Const RES_COMMENT As Integer = 10
        Public Const RES_COUNT As Integer = 11
        Public Const RES_ANNOTATION As Integer = 12

        Public Const BMR_EQZ As Integer = 0
        Public Const BMR_NEZ As Integer = 1

        ''' <summary>
        ''' The relational operators are declared out of numeric order; their values run LT 0, LE 1,
        ''' GT 2, GE 3, EQ 4, NE 5, RE 6. They are single codes, not combinable bits.
        ''' </summary>
        Public Const RELOP_GE As Integer = 3
        Public Const RELOP_GT As Integer = 2
        Public Const RELOP_LE As Integer = 1
        Public Const RELOP_LT As Integer = 0
        Public Const RELOP_NE As Integer = 5
        Public Const RELOP_RE As Integer = 6
        Public Const RELOP_EQ As Integer = 4

        ''' <summary>
        ''' The bookmark values 0, 1 and 2 select a starting point by equality. BOOKMARK_BEGINNING
        ''' is 0, so it is also what an unset Integer holds.
        ''' </summary>
        Public Const BOOKMARK_BEGINNING As Integer = 0
        Public Const BOOKMARK_CURRENT As Integer = 1
        Public Const BOOKMARK_END As Integer = 2

        ''' <summary>
        ''' Table status values are codes checked with =, not bit tests. For example,
        ''' TBLSTAT_RESTRICT_ERROR (&amp;HF) has every bit of TBLSTAT_SORTING (&amp;H9) set, so an
        ''' And test for sorting would also match a restriction error.
        ''' </summary>
        Public Const TBLSTAT_COMPLETE As Integer = 0
        Public Const TBLSTAT_QCHANGED As Integer = 7
        Public Const TBLSTAT_RESTRICT_ERROR As Integer = &HF
        Public Const TBLSTAT_RESTRICTING As Integer = &HE
        Public Const TBLSTAT_SETCOL_ERROR As Integer = &HD
        Public Const TBLSTAT_SETTING_COLS As Integer = &HB
        Public Const TBlSTAT_SORT_ERROR As Integer = &HA
        Public Const TBLSTAT_SORTING As Integer = &H9

        Public Const TBLTYPE_DYNAMIC As Integer = 2
        Public Const TBLTYPE_KEYSET As Integer = 1
        Public Const TBLTYPE_SNAPSHOT As Integer = 0

        Public Const MAPI_ForceAccess As UInteger = &H80000

        Public Const MAPI_MsgServiceUIReadOnly As UInteger = &H8
        Public Const MAPI_ServiceUIAllowed As UInteger = &H10
        Public Const MAPI_ServiceUIAlways As UInteger = &H2

        ''' <summary>
        ''' MNID_ID is 0, so a named-property kind must be compared with = rather than tested with
        ''' And.
        ''' </summary>
        Public Const MNID_ID As UInteger = &H0
        Public Const MNID_STRING As UInteger = &H1

        ''' <summary>
        ''' The low bits choose one match mode by equality (0 full string, 1 substring, 2 prefix),
        ''' and the &amp;H10000-range bits are modifiers that can be Or-ed onto it. FL_SUBSTRING Or
        ''' FL_IGNORECASE = &amp;H10001, and masking with &amp;HFFFF gives back the mode, 1.
        ''' </summary>
        Public Const FL_FULLSTRING As Integer = &H0
        Public Const FL_PREFIX As Integer = &H2
        Public Const FL_SUBSTRING As Integer = &H1

        Public Const FL_IGNORECASE As Integer = &H10000
        Public Const FL_IGNORENONSPACE As Integer = &H20000
        Public Const FL_LOOSE As Integer = &H40000

        'SPI Constants
        Public Const CURRENT_SPI_VERSION As UInteger = &H10010

        ''Mapi module constants
        Public Const Logon_AllowOthers As UInteger = &H8
        ''' <summary>
        ''' The Logon_* values are bits passed together in one flags word. Logon_SimpleDefault
        ''' (&amp;H1009) equals Logon_ForceDownload Or Logon_AllowOthers Or Logon_LogonUI, and
        ''' Logon_SimpleExplicit (&amp;H1012) equals Logon_ForceDownload Or Logon_ExplicitProfile Or
        ''' Logon_NewSession.
        ''' </summary>
        Public Const Logon_Default As UInteger = &H0
        Public Const Logon_ExplicitProfile As UInteger = &H10
        Public Const Logon_Extended As UInteger = &H20
        Public Const Logon_ForceDownload As UInteger = &H1000
        Public Const Logon_LogonUI As UInteger = &H1
        Public Const Logon_NewSession As UInteger = &H2
        Public Const Logon_NoMail As UInteger = &H8000
        Public Const Logon_NTService As UInteger = &H10000
        Public Const Logon_PasswordUI As UInteger = &H20000
        Public Const Logon_ServiceUIAlways As UInteger = &H2000
        Public Const Logon_SimpleDefault As UInteger = &H1009
        Public Const Logon_SimpleExplicit As UInteger = &H1012
        Public Const Logon_TimeoutShort As UInteger = &H100000
        Public Const Logon_Unicode As UInteger = &H80000000UI
        Public Const Logon_UseDefaultProfile As UInteger = &H40
        ''' <summary>
        ''' The mixed-case Logoff_* pair and the upper-case LOGOFF_* group reuse bits, since
        ''' Logoff_UI and LOGOFF_ORDERLY are both &amp;H2. Take flags for one logoff call from a
        ''' single group.
        ''' </summary>
        Public Const Logoff_Shared As UInteger = &H1
        Public Const Logoff_UI As UInteger = &H2
        Public Const LOGOFF_ABORT As Integer = &H8
        Public Const LOGOFF_NO_WAIT As Integer = &H1
        Public Const LOGOFF_ORDERLY As Integer = &H2
        Public Const LOGOFF_PURGE As Integer = &H4
        Public Const LOGOFF_QUIET As Integer = &H10
        Public Const LOGOFF_INBOUND As Integer = &H20000
        Public Const LOGOFF_OUTBOUND As Integer = &H40000
        Public Const LOGOFF_OUTBOUND_QUEUE As Integer = &H80000
        ''' <summary>
        ''' Logon_NTService and NTService are both &amp;H10000, and ReservedForMapi repeats
        ''' fnevReservedForMapi.
        ''' </summary>
        Public Const MultithreadNotifications As UInteger = &H1
        Public Const NoCoInit As UInteger = &H8
        Public Const NTService As UInteger = &H10000
        Public Const ReservedForMapi As UInteger = &H40000000
        Public Const UseGivenProfile As UInteger = &H2
        Public Const UseMemoryMappedProfile As UInteger = &H4

        'Mapi errors
        Public Const AccessDenied As UInteger = &H6
        ''' <summary>
        ''' The error values follow the HRESULT layout: a set top bit (&amp;H8xxxxxxx) marks a
        ''' failure, and codes without it, such as &amp;H40380 or the small values &amp;H1 to
        ''' &amp;H1A, read as success under a test of that bit alone. Several names share one value:
        ''' CallFailed, Fail and SyncError are all &amp;H80004005, and NotEnoughMemory equals
        ''' OutOfMemory. In a Select Case over these codes, only the first matching Case runs.
        ''' </summary>
        Public Const AccountDisabled As UInteger = &H80040124UI
        Public Const AmbiguousRecip As UInteger = &H80040700UI
        Public Const AmbiguousRecipient As UInteger = &H15
        Public Const ApproxCount As UInteger = &H40482
        Public Const AttachmentNotFound As UInteger = &HB
        Public Const AttachmentOpenFailure As UInteger = &HC
        Public Const AttachmentWriteFailure As UInteger = &HD
        Public Const BadCharWidth As UInteger = &H80040103UI
        Public Const BadColumn As UInteger = &H80040118UI
        Public Const BadRecipType As UInteger = &HF
        Public Const BadValue As UInteger = &H80040301UI
        Public Const Busy As UInteger = &H8004010BUI
        Public Const CallFailed As UInteger = &H80004005UI
        Public Const Cancel As UInteger = &H80040501UI
        Public Const CancelMessage As UInteger = &H40580
        Public Const Collision As UInteger = &H80040604UI
        Public Const Computed As UInteger = &H8004011AUI
        Public Const CorruptData As UInteger = &H8004011BUI
        Public Const CorruptStore As UInteger = &H80040600UI
        Public Const DeclineCopy As UInteger = &H80040306UI
        Public Const DiskError As UInteger = &H80040116UI
        Public Const DiskFull As UInteger = &H4
        Public Const EndOfSession As UInteger = &H80040200UI
        Public Const ErrorsReturned As UInteger = &H40380
        Public Const ExtendedError As UInteger = &H80040119UI
        Public Const Fail As UInteger = &H80004005UI
        Public Const FailOneProvider As UInteger = &H8004011DUI
        Public Const Failure As UInteger = &H2
        Public Const FolderCycle As UInteger = &H8004060BUI
        Public Const HasFolders As UInteger = &H80040609UI
        Public Const HasMessages As UInteger = &H8004060AUI
        Public Const InsufficientMemory As UInteger = &H5
        Public Const InterfaceNotSupported As UInteger = &H80004002UI
        Public Const InvalidAccessTime As UInteger = &H80040123UI
        Public Const InvalidBookmark As UInteger = &H80040405UI
        Public Const InvalidEditFields As UInteger = &H18
        Public Const InvalidEntryId As UInteger = &H80040107UI
        Public Const InvalidMessage As UInteger = &H11
        Public Const InvalidObject As UInteger = &H80040108UI
        Public Const InvalidParameter As UInteger = &H80070057UI
        Public Const InvalidRecips As UInteger = &H19
        Public Const InvalidSession As UInteger = &H13
        Public Const InvalidType As UInteger = &H80040302UI
        Public Const InvalidWorkstationAccount As UInteger = &H80040122UI
        Public Const LogonFailed As UInteger = &H80040111UI
        Public Const LogonFailure As UInteger = &H3
        Public Const MessageInUse As UInteger = &H16
        Public Const MissingRequiredColumn As UInteger = &H80040202UI
        Public Const NetworkError As UInteger = &H80040115UI
        Public Const NetworkFailure As UInteger = &H17
        Public Const NoAccess As UInteger = &H80070005UI
        Public Const NoInterface As UInteger = &H80004002UI
        Public Const NoMessages As UInteger = &H10
        Public Const NonStandard As UInteger = &H80040606UI
        Public Const NoRecipients As UInteger = &H80040607UI
        Public Const NoService As UInteger = &H40203
        Public Const NoSupport As UInteger = &H80040102UI
        Public Const NoSuppress As UInteger = &H80040602UI
        Public Const NotEnoughDisk As UInteger = &H8004010DUI
        Public Const NotEnoughMemory As UInteger = &H8007000EUI
        Public Const NotEnoughResources As UInteger = &H8004010EUI
        Public Const NotFound As UInteger = &H8004010FUI
        Public Const NotInitialized As UInteger = &H80040605UI
        Public Const NotInQueue As UInteger = &H80040601UI
        Public Const NotMe As UInteger = &H80040502UI
        Public Const NotSupported As UInteger = &H1A
        Public Const ObjectChanged As UInteger = &H80040109UI
        Public Const ObjectDeleted As UInteger = &H8004010AUI
        Public Const OutOfMemory As UInteger = &H8007000EUI
        Public Const PartialCompletion As UInteger = &H40680
        Public Const PasswordChangeRequired As UInteger = &H80040120UI
        Public Const PasswordExpired As UInteger = &H80040121UI
        Public Const PositionChanged As UInteger = &H40481
        Public Const SessionLimit As UInteger = &H80040112UI
        Public Const StgAccessDenied As UInteger = &H80030005UI
        Public Const StgCannotConsolidate As UInteger = &H30206
        Public Const StgCantSave As UInteger = &H80030103UI
        Public Const StgConsolidationFailed As UInteger = &H30205
        Public Const StgConverted As UInteger = &H30200
        Public Const StgFileAlreadyExists As UInteger = &H80030050UI
        Public Const StgFileNotFound As UInteger = &H80030002UI
        Public Const StgInsufficientMemory As UInteger = &H80030008UI
        Public Const StgInvalidFlag As UInteger = &H800300FFUI
        Public Const StgInvalidFunction As UInteger = &H80030001UI
        Public Const StgInvalidName As UInteger = &H800300FCUI
        Public Const StgInvalidParameter As UInteger = &H80030057UI
        Public Const StgInvalidPointer As UInteger = &H80030009UI
        Public Const StgLockViolation As UInteger = &H80030021UI
        Public Const StgMediumFull As UInteger = &H80030070UI
        Public Const StgMultipleOpens As UInteger = &H30204
        Public Const StgNotCurrent As UInteger = &H80030201UI
        Public Const StgPending As UInteger = &H8000000AUI
        Public Const StgReverted As UInteger = &H80030202UI
        Public Const StgTooManyOpenFiles As UInteger = &H80030004UI
        Public Const StgWriteFault As UInteger = &H8003001DUI
        Public Const StoreFull As UInteger = &H8004060CUI
        Public Const StringTooLong As UInteger = &H80040105UI
        Public Const Submitted As UInteger = &H80040608UI
        ''' <summary>
        ''' Success is 0, so it is the only code here that a zero-initialised result already holds.
        ''' </summary>
        Public Const Success As UInteger = &H0
        Public Const SyncClientChangeNewer As UInteger = &H40821
        Public Const SyncConflict As UInteger = &H80040802UI
        Public Const SyncError As UInteger = &H80004005UI
        Public Const SyncIgnore As UInteger = &H80040801UI
        Public Const SyncIncest As UInteger = &H80040804UI
        Public Const SyncInvalidParameter As UInteger = &H80070057UI
        Public Const SyncNoParent As UInteger = &H80040803UI
        Public Const SyncObjectDeleted As UInteger = &H80040800UI
        Public Const SyncProgress As UInteger = &H40820
        Public Const SyncUnknownFlags As UInteger = &H80040106UI
        Public Const SyncUnsynchronized As UInteger = &H80040805UI
        Public Const TableEmpty As UInteger = &H80040402UI
        Public Const TableTooBig As UInteger = &H80040403UI
        Public Const TextTooLarge As UInteger = &H12
        Public Const TimeOut As UInteger = &H80040401UI
        Public Const TooBig As UInteger = &H80040305UI
        Public Const TooComplex As UInteger = &H80040117UI
        Public Const TooManyFiles As UInteger = &H9
        Public Const TooManyRecipients As UInteger = &HA
        Public Const TooManySessions As UInteger = &H8
        Public Const TypeNoSupport As UInteger = &H80040303UI
        Public Const TypeNotSupported As UInteger = &H14
        Public Const UnableToAbort As UInteger = &H80040114UI
        Public Const UnableToComplete As UInteger = &H80040400UI
        Public Const Unconfigured As UInteger = &H8004011CUI
        Public Const UnexpectedId As UInteger = &H80040307UI
        Public Const UnexpectedType As UInteger = &H80040304UI
        Public Const UnknownCpid As UInteger = &H8004011EUI
        Public Const UnknownEntryId As UInteger = &H80040201UI
        Public Const UnknownFlags As UInteger = &H80040106UI
        Public Const UnknownLcid As UInteger = &H8004011FUI
        Public Const UnknownRecipient As UInteger = &HE
        Public Const UserAbort As UInteger = &H1
        Public Const UserCancel As UInteger = &H80040113UI
        Public Const Version As UInteger = &H80040110UI
        Public Const Wait As UInteger = &H80040500UI

        'MAPI Object Types
        Public Const Mapi_StoreProvider As UInteger = &H21
        Public Const Mapi_Ab As UInteger = &H22
        Public Const Mapi_AbProvider As UInteger = &H23
        Public Const Mapi_TransportProvider As UInteger = &H24
        Public Const Mapi_Spooler As UInteger = &H25
        Public Const Mapi_ProfileProvider As UInteger = &H26
        Public Const Mapi_SubSystem As UInteger = &H27
        Public Const Mapi_HookProvider As UInteger = &H28
        Public Const MAPI_Delegate As UInteger = &H2
        Public Const MAPI_PrimaryUser As UInteger = &H1
        Public Const MAPI_PublicStore As UInteger = &H3
        Public Const MAPI_Subscription As UInteger = &H4

        'MAPI Service Install Version
        Public Const MSG_SERVICE_INSTALL As UInteger = &H1
        Public Const MSG_SERVICE_CREATE As UInteger = &H2
        Public Const MSG_SERVICE_CONFIGURE As UInteger = &H3
        Public Const MSG_SERVICE_DELETE As UInteger = &H4
        Public Const MSG_SERVICE_UNINSTALL As UInteger = &H5
        Public Const MSG_SERVICE_PROVIDER_CREATE As UInteger = &H6
        Public Const MSG_SERVICE_PROVIDER_DELETE As UInteger = &H7
        Public Const MSG_LOCKED As Integer = &H1
        Public Const MSG_UNLOCKED As Integer = &H0

        Public Const UI_SERVICE As UInteger = &H2
        Public Const SERVICE_UI_ALWAYS As UInteger = &H2
        Public Const SERVICE_UI_ALLOWED As UInteger = &H10

        Public Const UI_CURRENT_PROVIDER_FIRST As UInteger = &H4
        Public Const MSG_SERVICE_UI_READ_ONLY As UInteger = &H8

        Public Const MAPI_STORE As UInteger = &H1
        Public Const MAPI_ADDRBOOK As UInteger = &H2
        Public Const MAPI_FOLDER As UInteger = &H3
        Public Const MAPI_ABCONT As UInteger = &H4
        Public Const MAPI_MESSAGE As UInteger = &H5
        Public Const MAPI_MAILUSER As UInteger = &H6
        Public Const MAPI_ATTACH As UInteger = &H7
        Public Const MAPI_DISTLIST As UInteger = &H8
        Public Const MAPI_PROFSECT As UInteger = &H9
        Public Const MAPI_STATUS As UInteger = &HA
        Public Const MAPI_SESSION As UInteger = &HB
        Public Const MAPI_FORMINFO As UInteger = &HC

        ''' <summary>
        ''' The access bits are distinct powers of two from &amp;H1 to &amp;H20, so a grant is their
        ''' Or, and MAPI_ACCESS_READ Or MAPI_ACCESS_MODIFY = 3. Each right is tested with (value And
        ''' bit) &lt;&gt; 0.
        ''' </summary>
        Public Const MAPI_ACCESS_MODIFY As UInteger = &H1
        Public Const MAPI_ACCESS_READ As UInteger = &H2
        Public Const MAPI_ACCESS_DELETE As UInteger = &H4
        Public Const MAPI_ACCESS_CREATE_HIERARCHY As UInteger = &H8
        Public Const MAPI_ACCESS_CREATE_CONTENTS As UInteger = &H10
        Public Const MAPI_ACCESS_CREATE_ASSOCIATED As UInteger = &H20

        Public Const MDB_NO_DIALOG As UInteger = &H1
        Public Const MDB_WRITE As UInteger = &H4

        ''' <summary>
        ''' MAPI_DEFERRED_ERRORS repeats MAPI_DeferredErrors (&amp;H8) under a second spelling, and
        ''' either name can be passed.
        ''' </summary>
        Public Const MAPI_DEFERRED_ERRORS As UInteger = &H8
        Public Const MAPI_BEST_ACCESS As UInteger = &H10

        Public Const MDB_TEMPORARY As UInteger = &H20
        Public Const MDB_ONLINE As UInteger = &H100
        Public Const MDB_NO_MAIL As UInteger = &H80

        'MsgStoreEntryIDFlags
        Public Const SHOW_SOFT_DELETES As UInteger = &H2
        Public Const DELETE_HARD_DELETE As UInteger = &H10
        Public Const MAPI_NO_CACHE As UInteger = &H200
        Public Const MAPI_CACHE_ONLY As UInteger = &H4000

        Public Const DEL_ASSOCIATED As Integer = &H8
        'Message status flags
        Public Const MSGSTATUS_DELMARKED As Integer = &H8
        Public Const MSGSTATUS_HIDDEN As Integer = &H4
        Public Const MSGSTATUS_HIGHLIGHTED As Integer = &H1
        ''' <summary>
        ''' 1 &lt;&lt; 13 evaluates to &amp;H2000, the bit just above MSGSTATUS_REMOTE_DOWNLOAD
        ''' (&amp;H1000), so both remote flags can be set on one message.
        ''' </summary>
        Public Const MSGSTATUS_REMOTE_DELETE As Integer = 1 << 13
        Public Const MSGSTATUS_REMOTE_DOWNLOAD As Integer = &H1000
        Public Const MSGSTATUS_TAGGED As Integer = &H2
        Public Const RECURSIVE_SORT As Integer = &H2

        'Folder Open flags
        Public Const OPEN_IF_EXISTS As Integer = 1

        Public Const ITEMPROC_FORCE As Integer = 1 << 11
        Public Const SPAMFILTER_ONSAVE As Integer = 1 << 7

        ''' <summary>
        ''' FOLDER_SEARCH and FOLDER_DIALOG are both 1 &lt;&lt; 1 = 2, and FOLDER_GENERIC,
        ''' FOLDER_MOVE, DEL_MESSAGES and MESSAGE_MOVE are all 1. Each is valid only for its own
        ''' folder or message call.
        ''' </summary>
        Public Const FOLDER_GENERIC As Integer = 1
        Public Const FOLDER_SEARCH As Integer = 1 << 1
        Public Const COPY_SUBFOLDERS As Integer = 1 << 4
        Public Const FOLDER_DIALOG As Integer = 1 << 1
        Public Const FOLDER_MOVE As Integer = 1
        Public Const DEL_FOLDERS As Integer = 1 << 2
        Public Const DEL_MESSAGES As Integer = 1
        Public Const MESSAGE_DIALOG As Integer = 1 << 1
        Public Const MESSAGE_MOVE As Integer = 1
        Public Const MAPI_ASSOCIATED As Integer = 1 << 6
        Public Const ACLTABLE_FREEBUSY As Integer = 1 << 1

        Public Const CONVENIENT_DEPTH As Integer = 1
        ''' <summary>
        ''' The store kinds &amp;H1 to &amp;H5 are a numbered list, not bits, and are compared with
        ''' =.
        ''' </summary>
        Public Const MAPI_DEFAULT_STORE As Integer = &H1
        Public Const MAPI_SIMPLE_STORE_TEMPORARY As Integer = &H2
        Public Const MAPI_SIMPLE_STORE_PERMANENT As Integer = &H3
        Public Const MAPI_PRIMARY_STORE As Integer = &H4
        Public Const MAPI_SECONDARY_STORE As Integer = &H5

        Public Const ATTACH_DIALOG As UInteger = &H1

        'Message Store properties
        'PR_STORE_SUPPORT Flags
        Public Const STORE_ENTRYID_UNIQUE As UInteger = &H1
        Public Const STORE_READONLY As UInteger = &H2
        Public Const STORE_SEARCH_OK As UInteger = &H4
        Public Const STORE_MODIFY_OK As UInteger = &H8
        Public Const STORE_CREATE_OK As UInteger = &H10
        Public Const STORE_ATTACH_OK As UInteger = &H20
        Public Const STORE_OLE_OK As UInteger = &H40
        Public Const STORE_SUBMIT_OK As UInteger = &H80
        Public Const STORE_NOTIFY_OK As UInteger = &H100
        Public Const STORE_MV_PROPS_OK As UInteger = &H200
        Public Const STORE_CATEGORIZE_OK As UInteger = &H400
        Public Const STORE_RTF_OK As UInteger = &H800
        Public Const STORE_RESTRICTION_OK As UInteger = &H1000
        Public Const STORE_SORT_OK As UInteger = &H2000
        Public Const STORE_PUBLIC_FOLDERS As UInteger = &H4000
        Public Const STORE_UNCOMPRESSED_RTF As UInteger = &H8000

        'the ulFlag for EMS_AB_ADDRESS_LOOKUP ui
        Public Const EMS_AB_ADDRESS_LOOKUP As Integer = &H1

        'Reserved message classe prefixes
        Public Const ReplyTemplateMsgClassPrefix As String = "IPM.Note.Rules.ReplyTemplate."
        Public Const OOFTemplateMsgClassPrefix As String = "IPM.Note.Rules.OofTemplate."
    End Class
End Namespace

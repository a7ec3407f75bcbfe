' Names for MAPI, OLE storage and Win32 status codes, typed UInteger so both success values and
' high-bit failure values fit without a sign. Many names share one value, so equality checks work
' for any alias, but converting a value back to text may return any of the names that share it.
' Small values such as 1 through &H1A sit in the same enum as the HRESULT-shaped ones and do not
' follow the HRESULT layout.
Namespace Enums

    ''' <summary>
    ''' Error Codes
    ''' </summary>
    Public Enum Mapi_Error As UInteger
        ''' <summary>
        ''' [False] and UserAbort are both 1, so a result of 1 cannot tell them apart.
        ''' </summary>
        [False] = &H1
        ''' <summary>
        ''' Values at or above &amp;H80000000 have the HRESULT severity bit set and need the UI
        ''' suffix. An Integer HRESULT must be reinterpreted bit for bit before it is compared with
        ''' these values, because CUInt on a negative Integer raises OverflowException under VB's
        ''' default integer checks.
        ''' </summary>
        Aborted = &H80004004UI
        AccessDenied = &H6
        AccountDisabled = &H80040124UI
        ''' <summary>
        ''' AmbiguousRecip and AmbiguousRecipient are different values, so they never compare equal.
        ''' </summary>
        AmbiguousRecip = &H80040700UI
        AmbiguousRecipient = &H15
        ApproxCount = &H40482
        AttachmentNotFound = &HB
        AttachmentOpenFailure = &HC
        AttachmentWriteFailure = &HD
        BadCharWidth = &H80040103UI
        BadColumn = &H80040118UI
        BadRecipType = &HF
        BadValue = &H80040301UI
        Busy = &H8004010BUI
        ''' <summary>
        ''' CallFailed, Fail and SyncError all hold &amp;H80004005.
        ''' </summary>
        CallFailed = &H80004005UI
        Cancel = &H80040501UI
        CancelMessage = &H40580
        Collision = &H80040604UI
        Computed = &H8004011AUI
        CorruptData = &H8004011BUI
        CorruptStore = &H80040600UI
        DeclineCopy = &H80040306UI
        DiskError = &H80040116UI
        DiskFull = &H4
        EndOfSession = &H80040200UI
        ErrorsReturned = &H40380
        ExtendedError = &H80040119UI
        [Fail] = &H80004005UI
        FailOneProvider = &H8004011DUI
        Failure = &H2
        FolderCycle = &H8004060BUI
        HasFolders = &H80040609UI
        HasMessages = &H8004060AUI
        InsufficientMemory = &H5
        InterfaceNotSupported = &H80004002UI
        InvalidAccessTime = &H80040123UI
        InvalidBookmark = &H80040405UI
        InvalidEditFields = &H18
        InvalidEntryId = &H80040107UI
        InvalidMessage = &H11
        InvalidObject = &H80040108UI
        ''' <summary>
        ''' InvalidParameter and SyncInvalidParameter share &amp;H80070057.
        ''' </summary>
        InvalidParameter = &H80070057UI
        InvalidRecips = &H19
        InvalidSession = &H13
        InvalidType = &H80040302UI
        InvalidWorkstationAccount = &H80040122UI
        ''' <summary>
        ''' LogonFailed and LogonFailure are distinct codes, &amp;H80040111 and 3.
        ''' </summary>
        LogonFailed = &H80040111UI
        LogonFailure = &H3
        MessageInUse = &H16
        MissingRequiredColumn = &H80040202UI
        NameNotFound = &H81002746UI
        NetworkError = &H80040115UI
        NetworkFailure = &H17
        NoAccess = &H80070005UI
        ''' <summary>
        ''' NoInterface has the same value as InterfaceNotSupported.
        ''' </summary>
        NoInterface = &H80004002UI
        NoMessages = &H10
        NonStandard = &H80040606UI
        NoRecipients = &H80040607UI
        NoService = &H40203
        ''' <summary>
        ''' NoSupport (&amp;H80040102) and NotSupported (&amp;H1A) are different values.
        ''' </summary>
        NoSupport = &H80040102UI
        NoSuppress = &H80040602UI
        NotEnoughDisk = &H8004010DUI
        ''' <summary>
        ''' NotEnoughMemory and OutOfMemory are the same value.
        ''' </summary>
        NotEnoughMemory = &H8007000EUI
        NotEnoughResources = &H8004010EUI
        NotFound = &H8004010FUI
        NotInitialized = &H80040605UI
        NotInQueue = &H80040601UI
        NotMe = &H80040502UI
        NotSupported = &H1A
        ObjectChanged = &H80040109UI
        ObjectDeleted = &H8004010AUI
        Offline = &H80040126UI
        OutOfMemory = &H8007000EUI
        PartialCompletion = &H40680
        PasswordChangeRequired = &H80040120UI
        PasswordExpired = &H80040121UI
        PositionChanged = &H40481
        Reconnected = &H80040125UI
        SessionLimit = &H80040112UI
        ''' <summary>
        ''' The Stg members use the &amp;H8003xxxx and &amp;H0003xxxx ranges, and several of them,
        ''' such as StgConverted and StgMultipleOpens, have the severity bit clear.
        ''' </summary>
        StgAccessDenied = &H80030005UI
        StgCannotConsolidate = &H30206
        StgCantSave = &H80030103UI
        StgConsolidationFailed = &H30205
        StgConverted = &H30200
        StgFileAlreadyExists = &H80030050UI
        StgFileNotFound = &H80030002UI
        StgInsufficientMemory = &H80030008UI
        StgInvalidFlag = &H800300FFUI
        StgInvalidFunction = &H80030001UI
        StgInvalidHandle = &H80030006UI
        StgInvalidName = &H800300FCUI
        StgInvalidParameter = &H80030057UI
        StgInvalidPointer = &H80030009UI
        StgLockViolation = &H80030021UI
        StgMediumFull = &H80030070UI
        StgMultipleOpens = &H30204
        StgNotCurrent = &H80030101UI
        StgPending = &H8000000AUI
        StgReverted = &H80030102UI
        StgTooManyOpenFiles = &H80030004UI
        StgWriteFault = &H8003001DUI
        StoreFull = &H8004060CUI
        StringTooLong = &H80040105UI
        Submitted = &H80040608UI
        ''' <summary>
        ''' Success is 0. Codes like ApproxCount, PositionChanged or SyncProgress also have the
        ''' severity bit clear but are not 0, so a test for Success alone treats them as separate
        ''' outcomes.
        ''' </summary>
        Success = &H0
        SyncClientChangeNewer = &H40821
        SyncConflict = &H80040802UI
        SyncError = &H80004005UI
        SyncIgnore = &H80040801UI
        SyncIncest = &H80040804UI
        SyncInvalidParameter = &H80070057UI
        SyncNoParent = &H80040803UI
        SyncObjectDeleted = &H80040800UI
        SyncProgress = &H40820
        SyncUnknownFlags = &H80040106UI
        SyncUnsynchronized = &H80040805UI
        TableEmpty = &H80040402UI
        TableTooBig = &H80040403UI
        TextTooLarge = &H12
        Timeout = &H80040401UI
        TooBig = &H80040305UI
        TooComplex = &H80040117UI
        TooManyFiles = &H9
        TooManyRecipients = &HA
        TooManySessions = &H8
        ''' <summary>
        ''' TypeNoSupport and TypeNotSupported (&amp;H14) are different values.
        ''' </summary>
        TypeNoSupport = &H80040303UI
        TypeNotSupported = &H14
        UnableToAbort = &H80040114UI
        UnableToComplete = &H80040400UI
        Unconfigured = &H8004011CUI
        UnexpectedId = &H80040307UI
        UnexpectedType = &H80040304UI
        UnknownCpid = &H8004011EUI
        UnknownEntryId = &H80040201UI
        ''' <summary>
        ''' UnknownFlags and SyncUnknownFlags share &amp;H80040106.
        ''' </summary>
        UnknownFlags = &H80040106UI
        UnknownLcid = &H8004011FUI
        UnknownRecipient = &HE
        UserAbort = &H1
        UserCancel = &H80040113UI
        Version = &H80040110UI
        Wait = &H80040500UI
        ' Names the callers use for the members above (aliases).
        SUCCESS_SUCCESS = Success
        NOT_FOUND = NotFound
        MAPI_E_NOT_FOUND = NotFound
        NO_ACCESS = NoAccess
        MAPI_E_NO_ACCESS = NoAccess
        NO_SUPPORT = NoSupport
        BAD_VALUE = BadValue
        MAPI_E_COLLISION = Collision
        ObjectExists = Collision
        MAPI_E_INVALID_ENTRYID = InvalidEntryId
        MAPI_E_USER_CANCEL = UserCancel
        OBJECT_BUSY = Busy
        TABLE_BUSY = Busy
        ''' <summary>
        ''' PropertyProblems holds the same value as ErrorsReturned, &amp;H40380.
        ''' </summary>
        PropertyProblems = &H40380
        PartialComplete = PartialCompletion
        ' Connection-loss codes the engine catches (COM/Win32 HRESULTs): CO_E_OBJNOTREG,
        ' HRESULT_FROM_WIN32(ERROR_BAD_UNIT), HRESULT_FROM_WIN32(ERROR_CONNECTION_ABORTED).
        OBJECT_UNREGISTERED = &H800401FBUI
        UNKNOWN_DEVICE = &H80070014UI
        CONNECTION_TERMINATED = &H800704D4UI
    End Enum

End Namespace

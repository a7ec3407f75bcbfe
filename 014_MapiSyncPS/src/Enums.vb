''' <summary>
''' Gives forty members fixed, contiguous values from 0 to 39, so reordering the declarations leaves
''' each number unchanged, and an unset CmdletNames variable reads as ServiceStatusCheck.
''' </summary>
Public Enum CmdletNames
    ServiceStatusCheck = 0
    LogEntries = 1
    LogFiles = 2
    SupportOption = 3
    QueuePosition = 4
    PreSharedKey = 5
    MapiConnection = 6
    SyncTaskProgress = 7
    CompletedTaskStats = 8
    SyncTaskStats = 9
    RemovedTasks = 10
    MaxConcurrency = 11
    LicenseRequest = 12
    License = 13
    ItemTrackingDetail = 14
    FolderTrackingDetail = 15
    TrackingTable = 16
    TrackingInfo = 17
    ConnectionInfo = 18
    SyncOptions = 19
    FormattedCredential = 20
    MailboxSyncDescriptor = 21
    CachedCredential = 22
    SyncService = 23
    SyncTask = 24
    FolderExclusion = 25
    StartingFolder = 26
    FolderSpecificAllowedActions = 27
    FolderSpecificAllowedActionsCollection = 28
    AllowedFolderActions = 29
    AllowedItemActions = 30
    PstSyncDescriptor = 31
    PublicFolderSyncDescriptor = 32
    DateRange = 33
    ItemFilter = 34
    ServiceProfiles = 35
    UserModeSyncEngine = 36
    SuperExMergeInfo = 37
    SyncServiceSettings = 38
    ''' <summary>
    ''' A member added below without an explicit value would take 40.
    ''' </summary>
    SyncTaskMonitor = 39
End Enum

''' <summary>
''' SyncService is 0, the default of any uninitialized Enum, so an unset CredStore reads as
''' SyncService rather than CurrentUser.
''' </summary>
Public Enum CredStore
    SyncService = 0
    CurrentUser = 1
End Enum

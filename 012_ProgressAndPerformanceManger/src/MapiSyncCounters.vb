''' <summary>
''' These counters hold Double values such as progress and throughput, so they are kept apart from
''' the integer counters.
''' </summary>
<System.Windows.Markup.ValueSerializer(GetType(Double))>
Public Enum MapiSyncFloatCounters
  ''' <summary>
  ''' The float counters take every number from 0 through 15 with no gaps; the alias members below
  ''' reuse those numbers instead of taking new ones.
  ''' </summary>
  OverallProgress = 0
  StartupProgress = 1
  KBCopiedSourceToTarget = 2
  KBCopiedTargetToSource = 3
  KBUpdatedSourceToTarget = 4
  KBUpdatedTargetToSource = 5
  KBDeletedInSource = 6
  KBDeletedInTarget = 7
  MapiBPSToSource = 8
  MapiBPSFromSource = 9
  MapiBPSToTarget = 10
  MapiBPSFromTarget = 11
  MapiBPSTotal = 12
  MapiBPSTotal30sAvg = 13
  MapiBPSSourceToTarget30sAvg = 14
  MapiBPSTargetToSource30sAvg = 15
  ' The names the module's viewers read, on the slots the engine writes.
  ThreadProgress_Initalize = StartupProgress
  ''' <summary>
  ''' Value 1 now carries four names, so a write through any of them lands in the same slot; turning
  ''' the number 1 back into a name yields only one of them, and which one is not fixed.
  ''' </summary>
  SyncEngineStartupPercentage = StartupProgress
  CopyProgress = StartupProgress
  ''' <summary>
  ''' The Kb aliases sit on the rate slots: KbReadFromSource reads slot 9 and KbReadFromTarget slot
  ''' 11, the values written as MapiBPSFromSource and MapiBPSFromTarget.
  ''' </summary>
  KbReadFromSource = MapiBPSFromSource
  KbReadFromTarget = MapiBPSFromTarget
  ''' <summary>
  ''' The written-to names pair with the To rate slots, 8 and 10.
  ''' </summary>
  KbWrittenToSource = MapiBPSToSource
  KbWrittenToTarget = MapiBPSToTarget
End Enum

''' <summary>
''' Counts run contiguously from 0; add new members after the last so existing numbers keep their
''' meaning.
''' </summary>
<System.Windows.Markup.ValueSerializer(GetType(Integer))>
Public Enum MapiSyncInt32Counters
  ''' <summary>
  ''' Numbers run from 0 through 53 without gaps, so the next new counter takes 54.
  ''' </summary>
  TotalSourceFolders = 0
  TotalTargetFolders = 1
  TotalSourceItems = 2
  TotalTargetItems = 3
  TotalEnumeratedSourceItems = 4
  TotalEnumeratedTargetItems = 5
  SourceFoldersEnumerated = 6
  TargetFoldersEnumerated = 7
  SourceFoldersAnalyzed = 8
  TargetFoldersAnalyzed = 9
  SourceFoldersSkippedNotSupported = 10
  TargetFoldersSkippedNotSupported = 11
  FoldersProcessed = 12
  SourceFoldersSkipped = 13
  TargetFoldersSkipped = 14
  SourceFoldersCreated = 15
  TargetFoldersCreated = 16
  SourceFoldersMoved = 17
  TargetFoldersMoved = 18
  SourceFoldersUpdated = 19
  TargetFoldersUpdated = 20
  SourceFoldersDeleted = 21
  TargetFoldersDeleted = 22
  SourceItemsAnalyzed = 23
  TargetItemsAnalyzed = 24
  SourceContentsEnumerated = 25
  TargetContentsEnumerated = 26
  SourceItemsEnumerated = 27
  TargetItemsEnumerated = 28
  TotalItemsToProcess = 29
  ItemsProcessed = 30
  ItemsCompleted = 31
  ItemsCopiedSourceToTarget = 32
  ItemsCopiedTargetToSource = 33
  ItemsCopiedVerifiedSourceToTarget = 34
  ItemsCopiedVerifiedTargetToSource = 35
  ItemsUpdatedSourceToTarget = 36
  ItemsUpdatedTargetToSource = 37
  ItemsNoChanges = 38
  ItemsDeletedInSource = 39
  ItemsDeletedInTarget = 40
  MapiItemActions = 41
  MapiActive = 42
  CalendarFixesCompleted = 43
  ItemActionFailures = 44
  ItemsSkipped = 45
  SourceItemCreateSkippedDeniedBySyncOption = 46
  TargetItemCreateSkippedDeniedBySyncOption = 47
  SourceItemModifySkippedDeniedBySyncOption = 48
  TargetItemModifySkippedDeniedBySyncOption = 49
  SourceFoldersEnumerationCompleted = 50
  TargetFoldersEnumerationCompleted = 51
  DuplicatedItemsSkipped = 52
  ItemsCopied = 53
  ' The names the module's viewers read, on the slots the engine writes.
  TotalNumberOfSourceFolders = TotalSourceFolders
  TotalNumberOfDestinationFolders = TotalTargetFolders
  SourceFolderCount = TotalSourceFolders
  TargetFolderCount = TotalTargetFolders
  SourceFolderEnumerated = SourceFoldersEnumerated
  TargetFolderEnumerated = TargetFoldersEnumerated
  SourceFoldersMatched = SourceFoldersAnalyzed
  TargetFoldersMatched = TargetFoldersAnalyzed
  TotalNumberOfSourceItems = TotalSourceItems
  TotalNumberOfDestinationItems = TotalTargetItems
  SourceTotalItems = TotalSourceItems
  TargetTotalItems = TotalTargetItems
  ''' <summary>
  ''' ItemsEnumerated resolves to 4 (TotalEnumeratedSourceItems), not to 27 (SourceItemsEnumerated);
  ''' SourceItemsToAnalyze below is the alias on 27.
  ''' </summary>
  ItemsEnumerated = TotalEnumeratedSourceItems
  ItemsEnumerated_Target = TotalEnumeratedTargetItems
  SourceItemsToAnalyze = SourceItemsEnumerated
  TargetItemsToAnalyze = TargetItemsEnumerated
  ItemsAnalyzed = SourceItemsAnalyzed
  ItemsAnalyzed_Target = TargetItemsAnalyzed
  ItemComparisonStarted = SourceContentsEnumerated
  ItemComparisonStarted_Target = TargetContentsEnumerated
  ItemsToProcess = TotalItemsToProcess
  TargetTotalItemsToProcess = TotalItemsToProcess
  ''' <summary>
  ''' ComparisonProgressMax shares slot 38 with ItemsNoChanges, so it reads the count of items found
  ''' unchanged.
  ''' </summary>
  ComparisonProgressMax = ItemsNoChanges
  TaskProcessed = ItemsProcessed
  ''' <summary>
  ''' TargetItemsProcessed has no target-side slot of its own and reads the same value 30 as
  ''' TaskProcessed and ItemsProcessed.
  ''' </summary>
  TargetItemsProcessed = ItemsProcessed
  ItemsFinished = ItemsCompleted
  TaskCompleted = ItemsCompleted
End Enum

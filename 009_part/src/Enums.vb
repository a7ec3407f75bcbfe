''' <summary>
''' Explicit numbers keep each member's value fixed if members are reordered. Unknown = 0 is what an
''' unset variable of this type holds.
''' </summary>
Public Enum Dispositions
  Unknown = 0
  NoChanges = 1
  Modified = 2
  [New] = 3
  Deleted = 4
  SkipDueToPreviousError = 5
End Enum

''' <summary>
''' Source = 0, so an unset value of this type means Source. Friend: a public type of this name in
''' the global namespace would hide System.Environment in every project that references the engine.
''' </summary>
Friend Enum Environment
  Source = 0
  Target = 1
End Enum

Public Enum EventSources
  Main = 0
  Mapi = 1
End Enum

''' <summary>
''' Each member names a distinct locking area; explicit values keep each one's number fixed.
''' </summary>
Public Enum Lockers
  FolderProcessor = 0
  FolderProcessorLoop = 1
  ContentProcessor = 2
  SyncProcess = 3
  ItemProcessor = 4
  ContentsEnumeratorFolderOpen = 5
  ItemProcessorDupeCheck = 6
End Enum


''' <summary>
''' Message levels; explicit values keep each level's number fixed.
''' </summary>
Public Enum MapiSyncMessages
  Info = 0
  Warning = 1
  [Error] = 2
  Detail = 3
  Debug = 4
End Enum

''' <summary>
''' Defines the binary state of a folder within an incremental synchronization operation.
''' </summary>
''' <remarks>
''' This determines whether a folder is processed by IMAPI.CopyFolder or ExchangeStoreService.ImportFolder().
''' In an incremental sync, these objects also become state markers.
''' </remarks>
Public Enum FolderSyncBehaviors As Byte
   ''' <summary>
   ''' Represents a folder that has been included in the synchronization passively.
   ''' IMAPI.CopyFolder is not called on it directly, but it is copied as a prerequisite, i.e: a parent folder.
   ''' </summary>
   IncludeSingle

   ''' <summary>
   ''' Represents a folder that has been included in the synchronization actively.
   ''' IMAPI.CopyFolderTree copies the actively included folder and recurses into its subfolders.
   ''' </summary>
   IncludeSubTree

   ''' <summary>
   ''' Represents a folder within a branch that was excluded from the sync. It is unlikely
   ''' that you will see subfolders of a exact excluded folder in the sync data.
   ''' </summary>
   ExcludeExact

   ''' <summary>
   ''' Represents folders that were excluded from the sync because they match a name pattern.
   ''' </summary>
   ExcludePattern
End Enum

''' <summary>
''' Identifies the side(s) of a synchronization a setting applies to.
''' </summary>
<Flags>
Public Enum ResourceTypes As Byte
   ''' <summary>
   ''' Source and Target are separate bits, so a setting can name one side alone or both.
   ''' </summary>
   Unspecified = 0
   Source = 1
   Target = 2
   ''' <summary>
   ''' Equals Source Or Target (1 Or 2 = 3), so a HasFlag test for either side succeeds on it.
   ''' </summary>
   SourceAndTarget = 3
End Enum

' Holds the settings of one synchronization between a source store and a target store, and writes
' them to and reads them from a binary stream. The two store types are fixed at construction. In
' FromStream they decide which generic SyncTask(Of ...) subclass is built and which descriptor
' types are read back. ToStream and FromStream must visit the fields in the same order: the two
' type bytes, the task GUID, the folder collections, the two rights bit masks, the options, both
' descriptors and both item filters. PeekTaskStoreTypesFromStream lets a caller read the two type
' bytes without consuming them.
Imports System.Text

''' <summary>
''' Must be inherited; concrete tasks come from the generic subclass, whose descriptor type
''' arguments supply the two store types passed to the constructor here.
''' </summary>
Public MustInherit Class SyncTask

#Region " Enums "

   ''' <summary>
   ''' Identifies the store type of the Source and Target resources.
   ''' </summary>
   Public Enum StoreTypes As Byte
      ''' <summary>
      ''' ToStream writes these numeric values as single bytes and FromStream reads them back, so
      ''' changing a value breaks streams already saved.
      ''' </summary>
      Unknown = 0
      Mailbox = 1
      Archive = 2
      PST = 3
      PublicFolder = 4
      ' Other names the callers use for the same stores; declared after the first names, which
      ' ToString keeps returning.
      ArchiveMailbox = Archive
      ExchangeServer = Mailbox
   End Enum

   ''' <summary>
   ''' Identifies the store type of the Source and Target resources.
   ''' </summary>
   Public Enum StoreTypesAbbreviated As Byte
      ''' <summary>
      ''' The values mirror StoreTypes one for one, so the abbreviated properties can convert the
      ''' stored StoreTypes by number; for example, Archive (2) becomes ARC (2).
      ''' </summary>
      Unk = 0
      MBX = 1
      ARC = 2
      PST = 3
      PF = 4
   End Enum
#End Region

#Region " Constants and Private Members "
   ''' <summary>
   ''' Separates the folder names of a MAPI folder path (U+FFFE, as in FolderFilters).
   ''' </summary>
   Public Const MapiFolderPathDelimiter As String = ChrW(65534)

   ''' <summary>
   ''' Set only by the constructor and exposed only through read-only properties, so a task's store
   ''' pair cannot change after creation.
   ''' </summary>
   Private _sourceStoreType As StoreTypes
   Private _targetStoreType As StoreTypes

   Private _TaskID As System.Guid
   Private _FolderExclusions As FolderFilters
   Private _StartingFolders As FolderSyncPairs
   Private _FolderSpecificRights As AllowedActionsCollection
   Private _SyncRights As SyncRights
   Private _SyncOptions As MapiSyncOptions

   Private _Source As StoreDescriptor
   Private _Target As StoreDescriptor

   ''' <summary>
   ''' Created at declaration, before the rest of the constructor body runs, so both filters exist
   ''' on every task and FromStream can load into them.
   ''' </summary>
   Public SourceItemFilter As ItemFilter = New ItemFilter()
   Public TargetItemFilter As ItemFilter = New ItemFilter()

#End Region

#Region " Interface "

#Region " Constructor "
   Public Sub New(SourceStoreType As StoreTypes, TargetStoreType As StoreTypes)
      ' Each new task gets a fresh GUID; FromStream later overwrites it with the stored one.
      TaskID = System.Guid.NewGuid()
      ' FolderExclusions, SyncRights and SyncOptions have no setters, so these instances are the
      ' only ones the task holds, and FromStream loads into them in place.
      _FolderExclusions = New FolderFilters()
      StartingFolders = New FolderSyncPairs()
      FolderSpecificRights = New AllowedActionsCollection()
      _SyncRights = New SyncRights()
      _SyncOptions = New MapiSyncOptions()
      _sourceStoreType = SourceStoreType
      _targetStoreType = TargetStoreType
   End Sub
#End Region

#Region " General Properties and Methods "

   Public ReadOnly Property SourceStoreType() As StoreTypes
      Get
         Return _sourceStoreType
      End Get
   End Property

   Public ReadOnly Property SourceStoreTypeAbbreviated() As StoreTypesAbbreviated
      Get
         ' Converts by numeric value into the parallel enum; for example, PublicFolder (4) gives
         ' PF.
         Return _sourceStoreType
      End Get
   End Property

   Public ReadOnly Property TargetStoreType() As StoreTypes
      Get
         Return _targetStoreType
      End Get
   End Property

   Public ReadOnly Property TargetStoreTypeAbbreviated() As StoreTypesAbbreviated
      Get
         Return _targetStoreType
      End Get
   End Property

   Public ReadOnly Property TaskTypeString() As String
      Get
         ' For a Mailbox source and a PST target this gives "Mailbox-to-PST".
         Return Me.SourceStoreType.ToString() & "-to-" & Me.TargetStoreType.ToString()
      End Get
   End Property

   Public Property TaskID As System.Guid
      Set(value As System.Guid)
         _TaskID = value
      End Set
      Get
         Return _TaskID
      End Get
   End Property

   ''' <summary>
   ''' Returns Me only when its runtime type is exactly T. A base type or a differently
   ''' parameterized type yields Nothing instead of throwing; for example, asking a SyncTask(Of
   ''' MailboxDescriptor, PstDescriptor) for SyncTask(Of MailboxDescriptor, MailboxDescriptor) gives
   ''' Nothing.
   ''' </summary>
   Public Function GetTaskOf(Of T As SyncTask)() As T

      If Me.GetType() Is GetType(T) Then
         Return DirectCast(Me, T)
      Else
         Return Nothing
      End If

   End Function

#End Region

#Region " General Folder Filters and rights "

   Public ReadOnly Property FolderExclusions() As FolderFilters
      Get
         Return _FolderExclusions
      End Get
   End Property

   Public Property StartingFolders() As FolderSyncPairs
      Set(value As FolderSyncPairs)
         _StartingFolders = value
      End Set
      Get
         Return _StartingFolders
      End Get
   End Property

   Public Property FolderSpecificRights() As AllowedActionsCollection
      Set(value As AllowedActionsCollection)
         _FolderSpecificRights = value
      End Set
      Get
         Return _FolderSpecificRights
      End Get
   End Property

   Public ReadOnly Property SyncRights() As SyncRights
      Get
         Return _SyncRights
      End Get
   End Property

   Public ReadOnly Property SyncOptions() As MapiSyncOptions
      Get
         Return _SyncOptions
      End Get
   End Property


#End Region

#Region " Source and Target Descriptor properties and methods "

   ''' <summary>
   ''' Returns an abstract reference to the [Source] property (StoreDescriptor). This property should only be used if the SourceStoreType is unknown.
   ''' If resource-specific properties (i.e: Public Folder Entry ID) are required, call .SourceOf(Of **ResourceDescriptor**)() to get type-safe
   ''' references to ([Source]).
   ''' </summary>
   ''' <value></value>
   ''' <returns>StoreDescriptor -- an abstract reference to the [Source] property.</returns>
   ''' <remarks></remarks>
   Public Overridable Property Source() As StoreDescriptor
      Set(value As StoreDescriptor)
         _Source = value
      End Set
      Get
         Return _Source
      End Get
   End Property

   ''' <summary>
   ''' Checks the store type mapped from Desc against the task's fixed SourceStoreType before
   ''' casting, so a wrong Desc fails with a message naming both types rather than a bare cast
   ''' error.
   ''' </summary>
   Public Function SourceOf(Of Desc As StoreDescriptor)() As Desc
      If Not Me.SourceStoreType = StoreDescriptor.StoreType(GetType(Desc)) Then
         Throw New InvalidCastException(String.Format("The type provided ({0} does not match the store type ({1}) of this task.", GetType(Desc).Name, Me.SourceStoreType))
      End If

      Return DirectCast(Source, Desc)
   End Function

   ''' <summary>
   ''' Returns an abstract reference to the [Target] property (StoreDescriptor). This property should only be used if the [TargetStoreType] is unknown.
   ''' If resource-specific properties (i.e: Public Folder Entry ID) are required, call .TargetOf(Of **ResourceDescriptor**)() to get type-safe
   ''' references to ([Target]).
   ''' </summary>
   ''' <value></value>
   ''' <returns>StoreDescriptor -- an abstract reference to the [Target] property.</returns>
   ''' <remarks></remarks>
   Public Overridable Property Target() As StoreDescriptor
      Set(value As StoreDescriptor)
         _Target = value
      End Set
      Get
         Return _Target
      End Get
   End Property

   ''' <summary>
   ''' Same check as SourceOf, made against TargetStoreType.
   ''' </summary>
   Public Function TargetOf(Of Desc As StoreDescriptor)() As Desc
      If Not Me.TargetStoreType = StoreDescriptor.StoreType(GetType(Desc)) Then
         Throw New InvalidCastException(String.Format("The type provided ({0} does not match the store type ({1}) of this task.", GetType(Desc).Name, Me.TargetStoreType))
      End If

      Return DirectCast(Target, Desc)
   End Function

#End Region

#Region " Misc Overrides "

   Public Overrides Function ToString() As String
      Dim results As StringBuilder = New StringBuilder()
      results.AppendLine("SyncTask Properties:")
      results.AppendLine(String.Format("  TaskType = {0}-to-{1}", Me.SourceStoreType.ToString(), Me.TargetStoreType.ToString()))
      results.AppendLine(String.Format("  TaskID = {0}", Me.TaskID.ToString()))
      results.AppendLine(String.Format("  Source = {0}", Me.Source.ToString()))
      results.AppendLine(String.Format("  Target = {0}", Me.Target.ToString()))
      results.AppendLine(String.Format("  Folder SyncRights = {0}", Me.SyncRights.Folders.ToString()))
      results.AppendLine(String.Format("  Item SyncRights = {0}", Me.SyncRights.Items.ToString()))
      results.AppendLine("  Folder(s) to sync:")

      ' An empty StartingFolders list is reported as syncing the whole store from its root,
      ' subfolders included.
      If Me.StartingFolders.Any() Then
         For Each fsp As FolderSyncPair In Me.StartingFolders
            results.AppendLine(String.Format("    {0} <=> {1}; Include Subfolders? = {2}", fsp.SourceFolderPath, fsp.TargetFolderPath, fsp.Subfolders.ToString()))
         Next
      Else
         results.AppendLine("    <Store Root Folder>; Include Subfolders? = True")
      End If
      If Me.FolderSpecificRights IsNot Nothing AndAlso Me.FolderSpecificRights.Count() <> 0 Then
         results.AppendLine("  Folder-specific Rights:")
         results.AppendLine(Me.FolderSpecificRights.ToString().Replace(vbCrLf, Strings.Space(4) & vbCrLf))
      Else
         results.AppendLine("  No folder specific rights are configured.")
      End If

      If Me.SyncOptions IsNot Nothing Then
         results.AppendLine(String.Format("  Fix Calendar Items? = {0}", Me.SyncOptions.FixCalendarItems.ToString()))

         ' DateTime.MinValue counts as not set, so the start line is printed only for a later
         ' date.
         If Me.SyncOptions.StartSyncOnOrAfter > DateTime.MinValue Then
            results.AppendLine(String.Format("  Task start on or after:  {0}", Me.SyncOptions.StartSyncOnOrAfter.ToString("s")))
         End If

         If Me.SyncOptions.ItemSyncRange IsNot Nothing AndAlso Not Me.SyncOptions.ItemSyncRange.IsEmpty Then
            ' In the Age style, RangeTop and RangeBottom are counts of days. Otherwise they are
            ' tick counts, turned into DateTime values and printed in the sortable "s" format.
            If Me.SyncOptions.ItemSyncRange.Style = DateRangeOption.BetweenStyles.Age Then
               results.AppendLine(String.Format("  Only items modified between {0} and {1} days ago will be synchronized.", Me.SyncOptions.ItemSyncRange.RangeTop, Me.SyncOptions.ItemSyncRange.RangeBottom))
            Else
               results.AppendLine(String.Format("  Only items modified between {0} (UTC) and {1} (UTC) will be synchronized.", New DateTime(Me.SyncOptions.ItemSyncRange.RangeTop).ToString("s"), New DateTime(Me.SyncOptions.ItemSyncRange.RangeBottom).ToString("s")))
            End If
         End If
      End If

      Return results.ToString()

   End Function

#End Region

#Region " Stream Functions "


   ''' <summary>
   ''' Writes the task in the fixed order FromStream reads it and returns the number of bytes
   ''' written, measured from the stream's position on entry. The BinaryWriter is never disposed, so
   ''' the caller's stream stays open.
   ''' </summary>
   Public Overridable Function ToStream(stm As IO.Stream) As Integer
      Dim startPos As Long = stm.Position()
      Dim wtr As IO.BinaryWriter = New IO.BinaryWriter(stm)

      ' The two store-type bytes come first so that FromStream and PeekTaskStoreTypesFromStream
      ' can choose the task type before reading anything else.
      wtr.Write(CByte(Me.SourceStoreType))
      wtr.Write(CByte(Me.TargetStoreType))

      ' Guid.ToByteArray gives 16 bytes, matching the ReadBytes(16) in FromStream.
      wtr.Write(Me.TaskID.ToByteArray())
      Me.FolderExclusions.ToStream(stm)
      Me.StartingFolders.ToStream(stm)
      Me.FolderSpecificRights.ToStream(stm)
      ' FromStream reads the folder mask as a UInt32 and the item mask as a UInt16, so the widths
      ' written here must stay those.
      wtr.Write(Me.SyncRights.Folders.ToBitMask())
      wtr.Write(Me.SyncRights.Items.ToBitMask())
      Me.SyncOptions.ToStream(stm)

      ' The descriptors follow the options; FromStream reads each one with the descriptor type
      ' chosen from its header byte.
      Me.Source.ToStream(stm)
      Me.Target.ToStream(stm)

      Me.SourceItemFilter.ToStream(stm)
      Me.TargetItemFilter.ToStream(stm)

      Return CInt(stm.Position() - startPos)
   End Function

   ''' <summary>
   ''' The function name doubles as the result variable. The call below resolves to the Stream
   ''' overload, and the position is reset to 0 so the caller reads from the start.
   ''' </summary>
   Public Overridable Function ToStream() As IO.MemoryStream
      ToStream = New IO.MemoryStream()
      Me.ToStream(ToStream)
      ToStream.Position() = 0
   End Function

   ''' <summary>
   ''' Rebuilds a task written by ToStream. The header bytes select the concrete SyncTask(Of source,
   ''' target) type, whose constructor creates the collections that are then filled from the stream
   ''' in the order they were written.
   ''' </summary>
   Public Shared Function FromStream(stm As IO.Stream) As SyncTask
      Dim startPos As Long = stm.Position()
      Dim rdr As IO.BinaryReader = New IO.BinaryReader(stm)

      Dim sourceStoreType As StoreTypes = CType(rdr.ReadByte(), StoreTypes)
      Dim targetStoreType As StoreTypes = CType(rdr.ReadByte(), StoreTypes)
      Dim result As SyncTask = Nothing

      ' Only the four known store values are handled. Unknown or any other byte leaves result as
      ' Nothing, and the method then returns Nothing having consumed only the two header bytes.
      Select Case sourceStoreType
         Case StoreTypes.Archive
            Select Case targetStoreType
               Case StoreTypes.Archive
                  result = New SyncTask(Of ArchiveDescriptor, ArchiveDescriptor)
               Case StoreTypes.Mailbox
                  result = New SyncTask(Of ArchiveDescriptor, MailboxDescriptor)
               Case StoreTypes.PST
                  result = New SyncTask(Of ArchiveDescriptor, PstDescriptor)
               Case StoreTypes.PublicFolder
                  result = New SyncTask(Of ArchiveDescriptor, PublicFolderDescriptor)
            End Select

         Case StoreTypes.Mailbox
            Select Case targetStoreType
               Case StoreTypes.Archive
                  result = New SyncTask(Of MailboxDescriptor, ArchiveDescriptor)
               Case StoreTypes.Mailbox
                  result = New SyncTask(Of MailboxDescriptor, MailboxDescriptor)
               Case StoreTypes.PST
                  result = New SyncTask(Of MailboxDescriptor, PstDescriptor)
               Case StoreTypes.PublicFolder
                  result = New SyncTask(Of MailboxDescriptor, PublicFolderDescriptor)
            End Select

         Case StoreTypes.PST
            Select Case targetStoreType
               Case StoreTypes.Archive
                  result = New SyncTask(Of PstDescriptor, ArchiveDescriptor)
               Case StoreTypes.Mailbox
                  result = New SyncTask(Of PstDescriptor, MailboxDescriptor)
               Case StoreTypes.PST
                  ' PST-to-PST is rejected with an exception rather than by returning Nothing.
                  Throw New NotSupportedException("Synchronization between PST files is not supported.")
               Case StoreTypes.PublicFolder
                  result = New SyncTask(Of PstDescriptor, PublicFolderDescriptor)
            End Select

         Case StoreTypes.PublicFolder
            Select Case targetStoreType
               Case StoreTypes.Archive
                  result = New SyncTask(Of PublicFolderDescriptor, ArchiveDescriptor)
               Case StoreTypes.Mailbox
                  result = New SyncTask(Of PublicFolderDescriptor, MailboxDescriptor)
               Case StoreTypes.PST
                  result = New SyncTask(Of PublicFolderDescriptor, PstDescriptor)
               Case StoreTypes.PublicFolder
                  result = New SyncTask(Of PublicFolderDescriptor, PublicFolderDescriptor)
            End Select
      End Select

      If result IsNot Nothing Then
         ' Replaces the GUID the constructor generated with the stored one.
         result.TaskID = New System.Guid(rdr.ReadBytes(16))
         result.FolderExclusions.LoadFromStream(stm)
         result.StartingFolders.LoadFromStream(stm)
         result.FolderSpecificRights.LoadFromStream(stm)
         result.SyncRights.Folders.SetFromBitMask(rdr.ReadUInt32())
         result.SyncRights.Items.SetFromBitMask(rdr.ReadUInt16())
         result.SyncOptions.LoadFromStream(stm)

         ' The descriptor type read here follows the header byte, which keeps Source consistent
         ' with SourceStoreType so that SourceOf and TargetOf later accept it.
         Select Case sourceStoreType
            Case StoreTypes.Mailbox
               result.Source = StoreDescriptor.FromStream(Of MailboxDescriptor)(stm)
            Case StoreTypes.Archive
               result.Source = StoreDescriptor.FromStream(Of ArchiveDescriptor)(stm)
            Case StoreTypes.PST
               result.Source = StoreDescriptor.FromStream(Of PstDescriptor)(stm)
            Case StoreTypes.PublicFolder
               result.Source = StoreDescriptor.FromStream(Of PublicFolderDescriptor)(stm)
         End Select

         Select Case targetStoreType
            Case StoreTypes.Mailbox
               result.Target = StoreDescriptor.FromStream(Of MailboxDescriptor)(stm)
            Case StoreTypes.Archive
               result.Target = StoreDescriptor.FromStream(Of ArchiveDescriptor)(stm)
            Case StoreTypes.PST
               result.Target = StoreDescriptor.FromStream(Of PstDescriptor)(stm)
            Case StoreTypes.PublicFolder
               result.Target = StoreDescriptor.FromStream(Of PublicFolderDescriptor)(stm)
         End Select
         result.SourceItemFilter.LoadFromStream(stm)
         result.TargetItemFilter.LoadFromStream(stm)
      End If

      Return result
   End Function

   ''' <summary>
   ''' Reads the two header bytes and seeks back to the starting position, so the stream must be
   ''' seekable and a following FromStream call still sees the full record. For example, a header of
   ''' 1 then 3 returns (Mailbox, PST).
   ''' </summary>
   Public Shared Function PeekTaskStoreTypesFromStream(stm As IO.Stream) As (Source As StoreTypes, Target As StoreTypes)

      Dim startPos As Long = stm.Position()
      Dim rdr As IO.BinaryReader = New IO.BinaryReader(stm)

      Dim sourceStoreType As StoreTypes = CType(rdr.ReadByte(), StoreTypes)
      Dim targetStoreType As StoreTypes = CType(rdr.ReadByte(), StoreTypes)
      stm.Position = startPos
      Return (sourceStoreType, targetStoreType)

   End Function

#End Region

#End Region

End Class

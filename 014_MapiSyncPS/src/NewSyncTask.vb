' Builds a configured MapiSyncTask.SyncTask from PowerShell input and writes it to the pipeline as
' the New-SyncTask cmdlet. A ConnectionInfo object carrying source and target store types and
' descriptors is checked by a transformation attribute when parameters are bound. ProcessRecord
' then picks the generic SyncTask(Of source, target) type from the two store types, rejecting
' pairs that point at the same store or that match no branch. After that it copies the optional
' parameters onto the task and sets its folder and item sync rights according to which parameter
' set PowerShell bound. When a check in ProcessRecord fails, one error record is written and no
' task is output.
Imports System.Management.Automation
Imports System.Security
Imports System.IO
Imports SuperExMerge
Imports MapiSyncTask



''' <summary>
''' With no mode switch or rights parameter on the command line, PowerShell binds the "Simple" set,
''' which ProcessRecord gives the FullSync presets.
''' </summary>
<Cmdlet("New", "SyncTask", DefaultParameterSetName:="Simple")>
Public Class NewSyncTask : Inherits PSCmdlet : Implements IDynamicParameters

  ''' <summary>
  ''' Members Simple through FSND spell the same strings used as ParameterSetName values in the
  ''' Parameter attributes and matched in ProcessRecord; the Pair members repeat that list with a
  ''' Pair prefix.
  ''' </summary>
  Friend Enum SetNames As Integer
    Simple
    WithRights
    OWSSTT
    OWSTTS
    OWSSTTND
    OWSTTSND
    FS
    FSNSD
    FSNTD
    FSND
    PairSimple
    PairWithRights
    PairOWSSTT
    PairOWSTTS
    PairOWSSTTND
    PairOWSTTSND
    PairFS
    PairFSNSD
    PairFSNTD
    PairFSND
  End Enum

  ''' <summary>
  ''' Checks at binding time that the ConnectionInfo object has the shape ProcessRecord reads, so
  ''' the property lookups and casts there find what they expect.
  ''' </summary>
  Private Class SyncPairValidationAttribute : Inherits ArgumentTransformationAttribute

    ''' <summary>
    ''' Non-PSObject input passes through untouched. For a PSObject, the four property names are
    ''' checked for presence first and their value types second, in a fixed order. The first failure
    ''' throws ValidationMetadataException, so PowerShell rejects the argument; a valid object is
    ''' returned unchanged, never converted.
    ''' </summary>
    Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
      If Not TypeOf inputData Is PSObject Then
        Return inputData
      Else
        Dim objVal As PSObject = CType(inputData, PSObject)

        ' Names are compared with String.Equals, which is case-sensitive, so a property called
        ' "sourcetype" fails this check.
        If Not objVal.Properties.Any(Function(__) __.Name.Equals("SourceType")) Then
          Throw New ValidationMetadataException("The value provide does not have a 'SourceType' property.")
        ElseIf Not objVal.Properties.Any(Function(__) __.Name.Equals("TargetType")) Then
          Throw New ValidationMetadataException("The value provide does not have a 'TargetType' property.")
        ElseIf Not objVal.Properties.Any(Function(__) __.Name.Equals("Source")) Then
          Throw New ValidationMetadataException("The value provided does not have a 'Source' property.")
        ElseIf Not objVal.Properties.Any(Function(__) __.Name.Equals("Target")) Then
          Throw New ValidationMetadataException("The value provided does not have a 'Target' property.")
        ElseIf Not TypeOf objVal.Properties("SourceType").Value Is MapiSyncTask.SyncTask.StoreTypes Then
          Throw New ValidationMetadataException("The 'SourceType' property is not a 'SyncTask.StoreTypes' type.")
        ElseIf Not TypeOf objVal.Properties("TargetType").Value Is MapiSyncTask.SyncTask.StoreTypes Then
          Throw New ValidationMetadataException("The 'TargetType' property is not a 'SyncTask.StoreTypes' type.")
        ElseIf Not TypeOf objVal.Properties("Source").Value Is MapiSyncTask.StoreDescriptor Then
          Throw New ValidationMetadataException("The 'Source' property is not a type that inherts from 'SyncDescriptor'.")
        ElseIf Not TypeOf objVal.Properties("Target").Value Is MapiSyncTask.StoreDescriptor Then
          Throw New ValidationMetadataException("The 'Target' property is not a type that inherts from 'SyncDescriptor'.")
        End If
        Return inputData
      End If
    End Function

  End Class

  ''' <summary>
  ''' Turns a path string into a PstDescriptor, so a caller can name a PST file by its path instead
  ''' of building the descriptor.
  ''' </summary>
  Private Class PstFileTransformerAttribute : Inherits ArgumentTransformationAttribute

    ''' <summary>
    ''' Returns Nothing for null or for any type it does not recognise, rather than throwing. A
    ''' string such as "C:\mail\a.pst" yields a new descriptor with a new FormattedCredential,
    ''' CreateIfNotExist set and PSTFile pointing at that path. An existing PstDescriptor is
    ''' returned as is.
    ''' </summary>
    Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
      If inputData Is Nothing Then
        Return Nothing

      ElseIf TypeOf inputData Is String Then
        Dim val As New MapiSyncTask.PstDescriptor
        val.Creds = New FormattedCredential
        val.CreateIfNotExist = True

        ' If FileInfo rejects the path, the exception is swallowed and the descriptor is still
        ' returned, with PSTFile left unassigned.
        Try
          val.PSTFile = New System.IO.FileInfo(CType(inputData, String))
        Catch ex As Exception

        End Try
        Return val
      ElseIf TypeOf inputData Is MapiSyncTask.PstDescriptor Then
        Return inputData

      ElseIf TypeOf inputData Is PSObject Then
        Dim objInput As PSObject = CType(inputData, PSObject)
        If TypeOf objInput.BaseObject Is String Then
          Return Transform(engineIntrinsics, objInput.BaseObject)
        ElseIf TypeOf objInput.BaseObject Is MapiSyncTask.PstDescriptor Then
          Return Transform(engineIntrinsics, objInput.BaseObject)
        Else
          Return Nothing
        End If

      Else
        Return Nothing
      End If
    End Function
  End Class

  ''' <summary>
  ''' Returning Nothing adds no dynamic parameters, so the cmdlet has only the statically declared
  ''' parameters below.
  ''' </summary>
  Public Function GetDynamicParameters() As Object Implements IDynamicParameters.GetDynamicParameters
    Return Nothing
  End Function

  ''' <summary>
  ''' Mandatory in each of these ten parameter sets, so it must be supplied whichever of them is
  ''' bound. ProcessRecord reads its SourceType, TargetType, Source and Target properties without
  ''' further checks.
  ''' </summary>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="Simple" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="WithRights" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="OWSSTT" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="OWSTTS" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="OWSSTTND" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="OWSTTSND" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="FS" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="FSNSD" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="FSNTD" )>
  <Parameter( Mandatory:=True, Position:=0, ParameterSetName:="FSND" )>
  <SyncPairValidationAttribute>
  <[Alias]( "conn", "ci" )>
  Public Property ConnectionInfo As PSObject

  ''' <summary>
  ''' Belongs to every parameter set and defaults to an empty array when omitted; if given,
  ''' ValidateNotNullOrEmpty rejects a null or empty array. For two public-folder stores in the same
  ''' environment, at least one pair is required and no pair may use the same source and target
  ''' path.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  <System.Management.Automation.ValidateNotNullOrEmpty>
  Public Property Folders() As MapiSyncTask.FolderSyncPair() = {}


  ''' <summary>
  ''' Each filter is added to the task's FolderExclusions in the order given. When the parameter is
  ''' omitted, the default empty array adds none.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  <System.Management.Automation.ValidateNotNullOrEmpty>
  Public Property Exclusions() As MapiSyncTask.FolderFilter() = {}

  ''' <summary>
  ''' Copied to FolderExclusions.UseTokenizedPaths; False when the switch is absent.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  Public Property ExclusionsUseTokenizedPaths As System.Management.Automation.SwitchParameter

  ''' <summary>
  ''' Copied to SyncOptions.StartSyncOnOrAfter unconditionally, so when omitted the task receives
  ''' Date's default value.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  Public Property StartOnOrAfter As Date

  ''' <summary>
  ''' Copied to SyncOptions.ItemSyncRange unconditionally; when omitted, the enum's default value is
  ''' used.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  Public Property DateRangeForItems As MapiSyncTask.DateRangeOption

  ''' <summary>
  ''' Replaces the task's FolderSpecificRights only when supplied; otherwise the task keeps its own
  ''' value.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  <System.Management.Automation.ValidateNotNull>
  Public Property FolderSpecificAllowedActions As MapiSyncTask.AllowedActionsCollection

  ''' <summary>
  ''' This parameter and AllowedItemActions exist only in the WithRights set, so giving either
  ''' selects that set. ProcessRecord then converts both to bit masks for the task's sync rights.
  ''' </summary>
  <Parameter( Mandatory:=False, ParameterSetName:="WithRights" )>
  <System.Management.Automation.ValidateNotNull>
  Public Property AllowedFolderActions As MapiSyncTask.AllowedFolderActions

  <Parameter( Mandatory:=False, ParameterSetName:="WithRights" )>
  <System.Management.Automation.ValidateNotNull>
  Public Property AllowedItemActions As MapiSyncTask.AllowedItemActions

  ''' <summary>
  ''' The source and target item filters are assigned to the task only when supplied; otherwise the
  ''' task keeps its own values.
  ''' </summary>
  <Parameter( Mandatory:=False )>
  Public Property SourceItemFilter As MapiSyncTask.ItemFilter

  <Parameter( Mandatory:=False )>
  Public Property TargetItemFilter As MapiSyncTask.ItemFilter

  ''' <summary>
  ''' The MAPI/HTTP and admin-privilege switches map one to one onto SyncOptions flags, each False
  ''' when absent.
  ''' </summary>
  <Parameter( Mandatory := False )>
  Public Property DisableMapiHttpForSource As System.Management.Automation.SwitchParameter

  <Parameter( Mandatory := False )>
  Public Property DisableMapiHttpForTarget As System.Management.Automation.SwitchParameter

  <Parameter( Mandatory := False )>
  Public Property UseAdminPrivilegeForSource as System.Management.Automation.SwitchParameter

  <Parameter( Mandatory := False )>
  Public Property UseAdminPrivilegeForTarget as System.Management.Automation.SwitchParameter

  ''' <summary>
  ''' Each of the eight mode switches belongs to exactly one parameter set. ProcessRecord never
  ''' reads their values, only the ParameterSetName their presence selects, and passing two of them
  ''' leaves PowerShell no single set to bind.
  ''' </summary>
  <Parameter( Mandatory:=False, ParameterSetName:="OWSSTT" )>
  Public Property OneWaySyncSourceToTarget As System.Management.Automation.SwitchParameter

  <Parameter( Mandatory:=False, ParameterSetName:="OWSSTTND" )>
  Public Property OneWaySyncSourceToTargetNoDeletes As System.Management.Automation.SwitchParameter

  <Parameter( Mandatory:=False, ParameterSetName:="OWSTTS" )>
  Public Property OneWaySyncTargetToSource As System.Management.Automation.SwitchParameter

  <Parameter( Mandatory:=False, ParameterSetName:="OWSTTSND" )>
  Public Property OneWaySyncTargetToSourceNoDeletes As System.Management.Automation.SwitchParameter

  ''' <summary>
  ''' TwoWaySync selects "FS", which ProcessRecord treats the same as the default Simple set.
  ''' </summary>
  <Parameter( Mandatory:=False, ParameterSetName:="FS" )>
  Public Property TwoWaySync As System.Management.Automation.SwitchParameter

  <Parameter( Mandatory:=False, ParameterSetName:="FSNSD" )>
  Public Property TwoWaySyncNoSourceDeletes As System.Management.Automation.SwitchParameter


  <Parameter( Mandatory:=False, ParameterSetName:="FSNTD" )>
  Public Property TwoWaySyncNoTargetDeletes As System.Management.Automation.SwitchParameter


  <Parameter( Mandatory:=False, ParameterSetName:="FSND" )>
  Public Property TwoWaySyncNoDeletes As System.Management.Automation.SwitchParameter


  ''' <summary>
  ''' Work is ordered: read the store types, choose and construct the generic task, reject
  ''' unsupported or self-referencing pairs, then copy options and rights. Each early Return writes
  ''' an error and outputs nothing.
  ''' </summary>
  Protected Overrides Sub ProcessRecord()
    Dim ret As SyncTask = Nothing
    Dim ftSource As SyncTask.StoreTypes = CType(ConnectionInfo.Properties("SourceType").Value, Byte)
    Dim ftTarget As SyncTask.StoreTypes = CType(ConnectionInfo.Properties("TargetType").Value, Byte)

    ' The nested Select Case maps each (source, target) pair to a closed generic SyncTask. A pair
    ' with no matching Case leaves ret as Nothing, which is reported below as unsupported.
    Select Case ftSource
      Case SyncTask.StoreTypes.Archive
        Select Case ftTarget
          Case SyncTask.StoreTypes.Archive
            ret = New SyncTask(Of ArchiveDescriptor, ArchiveDescriptor)
          Case SyncTask.StoreTypes.Mailbox
            ret = New SyncTask(Of ArchiveDescriptor, MailboxDescriptor)
          Case SyncTask.StoreTypes.Pst
            ret = New SyncTask(Of ArchiveDescriptor, PstDescriptor)
          Case SyncTask.StoreTypes.PublicFolder
            ret = New SyncTask(Of ArchiveDescriptor, PublicFolderDescriptor)
        End Select

      Case SyncTask.StoreTypes.Mailbox
        Select Case ftTarget
          Case SyncTask.StoreTypes.Archive
            ret = New SyncTask(Of MailboxDescriptor, ArchiveDescriptor)
          Case SyncTask.StoreTypes.Mailbox
            ' Same-mailbox guard: the pair is rejected only if both the address and the
            ' AutoDiscover host match, ignoring case. Addresses differing only in letter case on
            ' the same host are rejected; a difference in either value is enough to proceed.
            If CType(ConnectionInfo.Properties("Source").Value, MailboxDescriptor).MailboxAddress.Equals(CType(ConnectionInfo.Properties("Target").Value, MailboxDescriptor).MailboxAddress, StringComparison.OrdinalIgnoreCase) AndAlso CType(ConnectionInfo.Properties("Source").Value, MailboxDescriptor).AutoDiscoverHost.Equals(CType(ConnectionInfo.Properties("Target").Value, MailboxDescriptor).AutoDiscoverHost, StringComparison.OrdinalIgnoreCase) Then
              WriteError(New System.NotSupportedException("The source and target mailbox descriptors appear to reference the same mailbox from the same environment.  Either the AutoDisover hostname or the mailbox ID must be different between the source and target mailbox descriptors.").AsErrorRecord)
              Return
            Else
              ret = New SyncTask(Of MailboxDescriptor, MailboxDescriptor)
            End If
          Case SyncTask.StoreTypes.Pst
            ret = New SyncTask(Of MailboxDescriptor, PstDescriptor)
          Case SyncTask.StoreTypes.PublicFolder
            ret = New SyncTask(Of MailboxDescriptor, PublicFolderDescriptor)
        End Select

      Case SyncTask.StoreTypes.PublicFolder
        Select Case ftTarget
          Case SyncTask.StoreTypes.Archive
            ret = New SyncTask(Of PublicFolderDescriptor, ArchiveDescriptor)
          Case SyncTask.StoreTypes.Mailbox
            ret = New SyncTask(Of PublicFolderDescriptor, MailboxDescriptor)
          Case SyncTask.StoreTypes.Pst
            ret = New SyncTask(Of PublicFolderDescriptor, PstDescriptor)
          Case SyncTask.StoreTypes.PublicFolder
            ' When both public-folder descriptors have the same address and host, ignoring case,
            ' the pair is allowed only with distinct starting folders, which are checked below.
            If CType(ConnectionInfo.Properties("Source").Value, MailboxDescriptor).MailboxAddress.Equals(CType(ConnectionInfo.Properties("Target").Value, MailboxDescriptor).MailboxAddress, StringComparison.OrdinalIgnoreCase) AndAlso
            CType(ConnectionInfo.Properties("Source").Value, MailboxDescriptor).AutoDiscoverHost.Equals(CType(ConnectionInfo.Properties("Target").Value, MailboxDescriptor).AutoDiscoverHost, StringComparison.OrdinalIgnoreCase) Then

              ' Rejects when no folder pairs exist or any pair maps a folder onto itself, ignoring
              ' case. For example, a pair "\Sales" to "\sales" fails, while "\Sales" to "\Archive"
              ' passes as long as every other pair also differs.
              If Me.Folders Is Nothing OrElse Me.Folders.Length = 0 OrElse Me.Folders.Any(Function(__) __.SourceFolderPath.Equals(__.TargetFolderPath, StringComparison.OrdinalIgnoreCase)) Then
                WriteError(New System.NotSupportedException("The source and target public folders descriptors appear to reference the same environment and same starting folders.").AsErrorRecord)
                Return
              End If
            End If

            ret = New SyncTask(Of PublicFolderDescriptor, PublicFolderDescriptor)
        End Select

      Case SyncTask.StoreTypes.Pst
        Select Case ftTarget
          Case SyncTask.StoreTypes.Archive
            ret = New SyncTask(Of PstDescriptor, ArchiveDescriptor)

          Case SyncTask.StoreTypes.Mailbox
            ret = New SyncTask(Of PstDescriptor, MailboxDescriptor)

          Case SyncTask.StoreTypes.PublicFolder
            ret = New SyncTask(Of PstDescriptor, PublicFolderDescriptor)

          ' Pst to Pst falls here and leaves ret as Nothing.
          Case Else
            ''Pst to PST is not supported
        End Select

    End Select

    ' Reached for Pst-to-Pst or for any store-type value the Select above does not handle.
    If ret Is Nothing Then
      WriteError(New System.NotSupportedException("The combination of source and target store types is not supported.").AsErrorRecord)
      Return
    End If

    ret.Source = CType(ConnectionInfo.Properties("Source").Value, StoreDescriptor)
    ret.Target = CType(ConnectionInfo.Properties("Target").Value, StoreDescriptor)
    If Me.FolderSpecificAllowedActions IsNot Nothing Then ret.FolderSpecificRights = Me.FolderSpecificAllowedActions
    ret.SyncOptions.StartSyncOnOrAfter = Me.StartOnOrAfter


    ' Tokenized-path mode is set on FolderExclusions before any filter is added.
    ret.FolderExclusions.UseTokenizedPaths = ExclusionsUseTokenizedPaths.ToBool
    For Each flt As MapiSyncTask.FolderFilter In Me.Exclusions
      ret.FolderExclusions.AddFilter(flt)
    Next

    ret.SyncOptions.DisableSourceMapiHttp = DisableMapiHttpForSource.ToBool()
    ret.SyncOptions.DisableTargetMapiHttp = DisableMapiHttpForTarget.ToBool()

    ret.SyncOptions.UseAdminPrivilegeForSource = UseAdminPrivilegeForSource.ToBool
    ret.SyncOptions.UseAdminPrivilegeForTarget = UseAdminPrivilegeForTarget.ToBool


    If Me.SourceItemFilter IsNot Nothing Then ret.SourceItemFilter = Me.SourceItemFilter


    If Me.TargetItemFilter IsNot Nothing Then ret.TargetItemFilter = Me.TargetItemFilter

    If ret IsNot Nothing Then
      ' The whole Folders array is passed to StartingFolders.Add in one call; with the default
      ' empty array, the call receives zero pairs.
      ret.StartingFolders.Add(Me.Folders)
      ret.SyncOptions.ItemSyncRange = Me.DateRangeForItems

      ' ParameterSetName picks the preset for folder and item rights. A set name with no Case here
      ' leaves the task's rights as they were.
      Select Case Me.ParameterSetName
        ' Simple and FS both get the FullSync presets.
        Case "Simple", "FS"
          ret.SyncRights.Folders = AllowedFolderActions.FullSync
          ret.SyncRights.Items = AllowedItemActions.FullSync

        ' The supplied rights objects are converted to bit masks, 32 bits for folders and 16 for
        ' items, and loaded into the task's existing rights objects with SetFromBitMask instead of
        ' replacing them.
        Case "WithRights"
          ret.SyncRights.Folders.SetFromBitMask(CType(AllowedFolderActions, UInt32))
          ret.SyncRights.Items.SetFromBitMask(CType(AllowedItemActions, UInt16))

        Case "FSND"
          ret.SyncRights.Folders = AllowedFolderActions.FullSyncNoDeletes
          ret.SyncRights.Items = AllowedItemActions.FullSyncNoDeletes

        ' Starts from the FullSync presets and then clears only AllowSourceDelete on folders and
        ' items. FSNTD below does the same for AllowTargetDelete.
        Case "FSNSD"
          ret.SyncRights.Folders = AllowedFolderActions.FullSync
          ret.SyncRights.Folders.AllowSourceDelete = False
          ret.SyncRights.Items = AllowedItemActions.FullSync
          ret.SyncRights.Items.AllowSourceDelete = False

        Case "FSNTD"
          ret.SyncRights.Folders = AllowedFolderActions.FullSync
          ret.SyncRights.Folders.AllowTargetDelete = False
          ret.SyncRights.Items = AllowedItemActions.FullSync
          ret.SyncRights.Items.AllowTargetDelete = False

        ' The four one-way sets each map to the matching OneWayFromSource or OneWayFromTarget
        ' preset, with or without deletes.
        Case "OWSSTT"
          ret.SyncRights.Folders = AllowedFolderActions.OneWayFromSource
          ret.SyncRights.Items = AllowedItemActions.OneWayFromSource


        Case "OWSSTTND"
          ret.SyncRights.Folders = AllowedFolderActions.OneWayFromSourceNoDeletes
          ret.SyncRights.Items = AllowedItemActions.OneWayFromSourceNoDeletes

        Case "OWSTTS"
          ret.SyncRights.Folders = AllowedFolderActions.OneWayFromTarget
          ret.SyncRights.Items = AllowedItemActions.OneWayFromTarget

        Case "OWSTTSND"
          ret.SyncRights.Folders = AllowedFolderActions.OneWayFromTargetNoDeletes
          ret.SyncRights.Items = AllowedItemActions.OneWayFromTargetNoDeletes

      End Select
    End If
    ' Writes the configured task to the pipeline as this record's single output.
    WriteObject(ret)
  End Sub

End Class

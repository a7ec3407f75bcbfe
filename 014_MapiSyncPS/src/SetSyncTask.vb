' A PowerShell cmdlet that edits an existing sync task, found by TaskID in the loader's queue
' table or working table, and then puts it back in the queue table. A task in the working table
' with a running Process is rejected. Any other working-table task is removed from that table,
' edited, reset to NotStarted and re-queued. Each optional parameter changes only its own part of
' the task, and in most cases only when it is supplied. The chosen parameter set then decides
' which preset of folder and item sync rights is applied.
Imports System.Management.Automation
Imports MapiSyncTask

''' <summary>
''' With no rights switch or rights values supplied, PowerShell resolves to the Simple set, which
''' leaves the task's sync rights as they are.
''' </summary>
<Cmdlet(VerbsCommon.Set, "SyncTask", DefaultParameterSetName:="Simple")>
Public Class SetSyncTask
    Inherits BaseCmdlet

    ''' <summary>
    ''' Member names must match the ParameterSetName strings in the attributes, because
    ''' ProcessRecord compares ParameterSetName against NameOf of these members.
    ''' </summary>
    Friend Enum SetNames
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
    End Enum


    ''' <summary>Processes the record.</summary>
    Protected Overrides Sub ProcessRecord()
        ' True only when the task was taken out of the working table; it later causes the state to
        ' be reset to NotStarted.
        Dim wasInWorkingTable As Boolean

        ' The ID must be present in at least one of the two tables; otherwise an error is written
        ' and nothing changes.
        If (Loader._ostTaskQueueTable.Contains(Me.TaskID) = False) AndAlso (Loader._ostTaskWorkingTable.Contains(Me.TaskID) = False) Then
            WriteError(New KeyNotFoundException("The TaskID provided does not match any existing tasks").AsErrorRecord())
            Return
        End If

        ' The queue table is checked first; the code treats Nothing from its indexer as meaning
        ' the task is not queued.
        Dim taskTest As ServiceTaskItem = Loader._ostTaskQueueTable(Me.TaskID)

        If (taskTest Is Nothing) Then
            taskTest = Loader._ostTaskWorkingTable(Me.TaskID)
            ' A working-table task with a Process attached is rejected. Otherwise it is removed
            ' from the working table before any edits, so the AddOrUpdate at the end leaves it in
            ' only the queue table.
            If (taskTest IsNot Nothing) AndAlso (taskTest.Process IsNot Nothing) Then
                WriteError(New Exception("The TaskID provided is for a task that is currently being processed and cannot be modified.  Stop the task first in order to make changes to it.").AsErrorRecord())
                Return
            Else
                Loader._ostTaskWorkingTable.RemoveItem(Me.TaskID)
                wasInWorkingTable = True
            End If
        End If

        ' StartOnOrAfter is a plain Date, so its default value is treated as "not given". The
        ' remove switch wins over a supplied date, and both the task item and its sync options are
        ' kept in step.
        If Me.RemoveStartOnOrAfterDate = False AndAlso Not StartOnOrAfter = Nothing Then
            taskTest.StartOnOrAfter = Me.StartOnOrAfter
            taskTest.SyncTask.SyncOptions.StartSyncOnOrAfter = Me.StartOnOrAfter

        ElseIf Me.RemoveStartOnOrAfterDate Then
            taskTest.StartOnOrAfter = Nothing
            taskTest.SyncTask.SyncOptions.StartSyncOnOrAfter = Nothing

        End If

        ' This is assigned on every call, so omitting the switch sets tokenized paths back to
        ' False even if it was set before.
        taskTest.SyncTask.FolderExclusions.UseTokenizedPaths = Me.ExclusionsUseTokenizedPaths.ToBool

        ' Existing exclusions are replaced only when new ones are supplied without the append
        ' switch. For example, existing {A, B} with -Exclusions C becomes {C}, or {A, B, C} with
        ' -AppendToExclusionsList. An empty array keeps {A, B}.
        If Me.AppendToExclusionsList = False AndAlso Me.Exclusions.Length <> 0 Then
            taskTest.SyncTask.FolderExclusions.Clear()
        End If

        For Each item In Me.Exclusions
            taskTest.SyncTask.FolderExclusions.AddFilter(item)
        Next

        If Not Me.DateRangeForItems Is Nothing Then
            taskTest.SyncTask.SyncOptions.ItemSyncRange = Me.DateRangeForItems
        End If

        If Me.AppendToFolderSpecificAllowedActions = False AndAlso Not Me.FolderSpecificAllowedActions Is Nothing AndAlso Me.FolderSpecificAllowedActions.Count <> 0 Then
            taskTest.SyncTask.FolderSpecificRights.Clear()
        End If
        ' Nothing or an empty collection leaves the folder-specific rights as they are. The given
        ' rights are added to the task's, which were cleared above unless the append switch is set.
        If Not Me.FolderSpecificAllowedActions Is Nothing AndAlso Me.FolderSpecificAllowedActions.Count <> 0 Then
            ' The collection is serialized to a stream and rewound to the start so that
            ' LoadFromStream reads all of it.
            Dim rights = Me.FolderSpecificAllowedActions.ToStream
            rights.Position = 0
            taskTest.SyncTask.FolderSpecificRights.LoadFromStream(rights)
        End If

        ' Follows the same replace-or-append rule as exclusions; an empty Folders array leaves the
        ' starting folders untouched.
        If Me.AppendToFolderList = False AndAlso Me.Folders.Length <> 0 Then
            taskTest.SyncTask.StartingFolders.Clear()
        End If

        If Me.Folders.Length <> 0 Then
            taskTest.SyncTask.StartingFolders.Add(Me.Folders)
        End If

        ' The nullable Booleans let an explicit $false be told apart from an omitted parameter;
        ' only supplied values are written.
        If Me.DisableMapiHttpForSource.HasValue Then
            taskTest.SyncTask.SyncOptions.DisableSourceMapiHttp = Me.DisableMapiHttpForSource.Value
        End If

        If Me.DisableMapiHttpForTarget.HasValue Then
            taskTest.SyncTask.SyncOptions.DisableTargetMapiHttp = Me.DisableMapiHttpForTarget.Value
        End If

        If Me.UseAdminPrivilegeForSource.HasValue Then
            taskTest.SyncTask.SyncOptions.UseAdminPrivilegeForSource = Me.UseAdminPrivilegeForSource.Value
        End If

        If Me.UseAdminPrivilegeForTarget.HasValue Then
            taskTest.SyncTask.SyncOptions.UseAdminPrivilegeForTarget = Me.UseAdminPrivilegeForTarget.Value
        End If

        ' Filters are replaced only when supplied; this cmdlet offers no way to clear an existing
        ' filter.
        If Not Me.SourceItemFilter Is Nothing Then
            taskTest.SyncTask.SourceItemFilter = Me.SourceItemFilter
        End If

        If Not Me.TargetItemFilter Is Nothing Then
            taskTest.SyncTask.TargetItemFilter = Me.TargetItemFilter
        End If

        ' A position of 0 places the task one below the position of the item GetOneItem("")
        ' returns; for example, 5 gives 4. If nothing is returned, 0 is used. Any other value is
        ' stored as given.
        If Me.QueuePosition.HasValue Then
            If Me.QueuePosition = 0 Then
                Dim queueTop = Loader._ostTaskQueueTable.GetOneItem("")
                If queueTop.HasValue Then
                    taskTest.QueuePosition = queueTop.Value.Item2.QueuePosition - 1
                Else
                    taskTest.QueuePosition = Me.QueuePosition.Value
                End If
            Else
                taskTest.QueuePosition = Me.QueuePosition.Value
            End If
        End If


        ' Simple changes no rights. Every other set overwrites both folder and item rights with a
        ' preset or with the supplied bit masks.
        Select Case Me.ParameterSetName

            Case NameOf(SetNames.Simple)

            Case NameOf(SetNames.FS)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.FullSync
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.FullSync
            Case NameOf(SetNames.WithRights)
                ' Only the WithRights set binds these two parameters, so they are read only here.
                taskTest.SyncTask.SyncRights.Folders.SetFromBitMask(Me.AllowedFolderActions)
                taskTest.SyncTask.SyncRights.Items.SetFromBitMask(Me.AllowedItemActions)

            Case NameOf(SetNames.FSND)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.FullSyncNoDeletes
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.FullSyncNoDeletes

            ' The FullSync preset is assigned first and then adjusted; reversing the order would
            ' let the preset overwrite the disabled source delete.
            Case NameOf(SetNames.FSNSD)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.FullSync
                taskTest.SyncTask.SyncRights.Folders.AllowSourceDelete = False
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.FullSync
                taskTest.SyncTask.SyncRights.Items.AllowSourceDelete = False

            ' Mirrors the previous case, disabling only target deletes on folders and items.
            Case NameOf(SetNames.FSNTD)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.FullSync
                taskTest.SyncTask.SyncRights.Folders.AllowTargetDelete = False
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.FullSync
                taskTest.SyncTask.SyncRights.Items.AllowTargetDelete = False

            Case NameOf(SetNames.OWSSTT)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.OneWayFromSource
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.OneWayFromSource

            Case NameOf(SetNames.OWSSTTND)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.OneWayFromSourceNoDeletes
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.OneWayFromSourceNoDeletes

            Case NameOf(SetNames.OWSTTS)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.OneWayFromTarget
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.OneWayFromTarget

            Case NameOf(SetNames.OWSTTSND)
                taskTest.SyncTask.SyncRights.Folders = AllowedFolderActions.OneWayFromTargetNoDeletes
                taskTest.SyncTask.SyncRights.Items = AllowedItemActions.OneWayFromTargetNoDeletes

        End Select


        ' A task pulled from the working table is set back to NotStarted so it is picked up again
        ' from the queue.
        If wasInWorkingTable Then
            taskTest.State = ServiceTaskItem.WorkStatus.NotStarted

        End If
        ' Every successful path ends here. A queued task has its entry updated, and a task from
        ' the working table is added to the queue.
        Loader._ostTaskQueueTable.AddOrUpdate(Me.TaskID, taskTest)

    End Sub

    ''' <summary>Gets or sets the identifier of the task.</summary>
    <Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="Simple"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="WithRights"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="OWSSTT"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="OWSTTS"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="OWSSTTND"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="OWSTTSND"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="FS"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="FSNSD"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="FSNTD"),
        Parameter(Mandatory:=True, Position:=0, ValueFromPipelineByPropertyName:=True, ParameterSetName:="FSND"),
        ValidateNotNullOrEmpty()>
    Public Property TaskID As Guid

    ''' <summary>
    ''' Folders and Exclusions default to empty arrays, so the Length checks in ProcessRecord never
    ''' see Nothing. ValidateNotNullOrEmpty rejects an empty array passed explicitly.
    ''' </summary>
    <Parameter(Mandatory:=False),
        ValidateNotNullOrEmpty> Public Property Folders As FolderSyncPair() = {}

    <Parameter(Mandatory:=False)> Public Property AppendToFolderList As SwitchParameter

    <Parameter(Mandatory:=False),
        ValidateNotNullOrEmpty> Public Property Exclusions As FolderFilter() = {}

    <Parameter(Mandatory:=False)> Public Property ExclusionsUseTokenizedPaths As SwitchParameter

    <Parameter(Mandatory:=False)> Public Property SourceItemFilter As ItemFilter
    <Parameter(Mandatory:=False)> Public Property TargetItemFilter As ItemFilter

    ''' <summary>
    ''' Nullable, so it is applied only when given; 0 has the special meaning handled in
    ''' ProcessRecord.
    ''' </summary>
    <Parameter(Mandatory:=False)> Public Property QueuePosition As Integer?

    <Parameter(Mandatory:=False)> Public Property AppendToExclusionsList As SwitchParameter

    ''' <summary>
    ''' Left at its default, this is ignored; use RemoveStartOnOrAfterDate to clear a stored date.
    ''' </summary>
    <Parameter(Mandatory:=False)> Public Property StartOnOrAfter As Date
    <Parameter(Mandatory:=False)> Public Property RemoveStartOnOrAfterDate As SwitchParameter

    <Parameter(Mandatory:=False)> Public Property DateRangeForItems As DateRangeOption

    ''' <summary>
    ''' ValidateNotNull rejects Nothing, but an empty collection still binds and is then ignored by
    ''' ProcessRecord.
    ''' </summary>
    <Parameter(Mandatory:=False),
        ValidateNotNull> Public Property FolderSpecificAllowedActions As AllowedActionsCollection

    ''' <summary>
    ''' Without this switch, a non-empty collection replaces the task's folder-specific rights
    ''' instead of adding to them.
    ''' </summary>
    <Parameter(Mandatory:=False)> Public Property AppendToFolderSpecificAllowedActions As SwitchParameter

    <Parameter(Mandatory:=False)> Public Property DisableMapiHttpForSource As Boolean?
    <Parameter(Mandatory:=False)> Public Property DisableMapiHttpForTarget As Boolean?

    <Parameter(Mandatory:=False)> Public Property UseAdminPrivilegeForSource As Boolean?
    <Parameter(Mandatory:=False)> Public Property UseAdminPrivilegeForTarget As Boolean?

    ''' <summary>
    ''' These belong only to the WithRights set; supplying either one selects that set.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="WithRights"),
        ValidateNotNull> Public Property AllowedFolderActions As AllowedFolderActions
    <Parameter(Mandatory:=False, ParameterSetName:="WithRights"),
        ValidateNotNull> Public Property AllowedItemActions As AllowedItemActions

    ''' <summary>
    ''' The values of these switches are never read. Their presence only selects a parameter set,
    ''' and that set picks the rights preset in ProcessRecord.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="OWSSTT")>
    Public Property OneWaySyncSourceToTarget As SwitchParameter

    <Parameter(Mandatory:=False, ParameterSetName:="OWSSTTND")>
    Public Property OneWaySyncSourceToTargetNoDeletes As SwitchParameter

    <Parameter(Mandatory:=False, ParameterSetName:="OWSTTS")>
    Public Property OneWaySyncTargetToSource As SwitchParameter

    <Parameter(Mandatory:=False, ParameterSetName:="OWSTTSND")>
    Public Property OneWaySyncTargetToSourceNoDeletes As SwitchParameter

    ''' <summary>
    ''' Selects the FS set, which applies FullSync to both folders and items.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="FS")>
    Public Property TwoWaySync As SwitchParameter
    ''' <summary>
    ''' Selects FSNSD: FullSync with source deletes turned off.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="FSNSD")>
    Public Property TwoWaySyncNoSourceDeletes As SwitchParameter
    ''' <summary>
    ''' Selects FSNTD: FullSync with target deletes turned off.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="FSNTD")>
    Public Property TwoWaySyncNoTargetDeletes As SwitchParameter
    ''' <summary>
    ''' Selects FSND, which applies the FullSyncNoDeletes presets.
    ''' </summary>
    <Parameter(Mandatory:=False, ParameterSetName:="FSND")>
    Public Property TwoWaySyncNoDeletes As SwitchParameter


End Class

' Two cmdlets turn switch parameters into rule objects from the MapiSyncTask library, one for
' folders and one for items, and write each object to the pipeline. Every switch left off arrives
' as False, so an omitted action is not allowed. The folder cmdlet also carries two restore
' switches and a property preference, while the item cmdlet has only the six create, modify and
' delete switches.
Imports System.Management.Automation
Imports MapiSyncTask

''' <summary>
''' Creates new folder allow rules.
''' </summary>
<Cmdlet(VerbsCommon.[New], "AllowedFolderActions")>
Public Class NewAllowedFolderActions
    Inherits PSCmdlet


    ''' <summary>
    ''' Each switch has a three-letter alias made from source or target plus the action, so -asc
    ''' means the same as -AllowSourceCreate.
    ''' </summary>
    <Parameter(Mandatory:=False)>
    <[Alias]("asc")>
    Public Property AllowSourceCreate As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("atc")>
    Public Property AllowTargetCreate As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("asd")>
    Public Property AllowSourceDelete As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("atd")>
    Public Property AllowTargetDelete As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("asm")>
    Public Property AllowSourceModify As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("atm")>
    Public Property AllowTargetModify As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("rsf")>
    Public Property RestoreSourceFolderIfDeleted As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("rtf")>
    Public Property RestoreTargetFolderIfDeleted As SwitchParameter


    ''' <summary>
    ''' When this is omitted it holds the enum's default value, and that value is copied to the rule
    ''' unchanged.
    ''' </summary>
    <Parameter(Mandatory:=False)>
    <[Alias]("fpp")>
    Public Property FolderPropertyPreference As AllowedFolderActions.EnvironmentPreference


    ''' <summary>
    ''' Runs once per input record and builds a fresh rule each time, so no state is shared between
    ''' records.
    ''' </summary>
    Protected Overrides Sub ProcessRecord()
        Dim o As New AllowedFolderActions()
        o.AllowSourceCreate = AllowSourceCreate
        o.AllowTargetCreate = AllowTargetCreate
        o.AllowSourceModify = AllowSourceModify
        o.AllowTargetModify = AllowTargetModify
        o.AllowSourceDelete = AllowSourceDelete
        o.AllowTargetDelete = AllowTargetDelete
        ' The parameter names differ from the rule's: RestoreSourceFolderIfDeleted sets
        ' RestoreSourceFromTargetIfDeleted, and the target switch is mapped the same way.
        o.RestoreSourceFromTargetIfDeleted = RestoreSourceFolderIfDeleted
        o.RestoreTargetFromSourceIfDeleted = RestoreTargetFolderIfDeleted
        o.PropertyPreference = FolderPropertyPreference

        MyBase.WriteObject(o)
    End Sub
End Class

''' <summary>
''' Creates new item allow rules.
''' </summary>
<Cmdlet(VerbsCommon.[New], "AllowedItemActions")>
Public Class NewAllowedItemActions
    Inherits PSCmdlet


    <Parameter(Mandatory:=False)>
    <[Alias]("asc")>
    Public Property AllowSourceCreate As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("atc")>
    Public Property AllowTargetCreate As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("asd")>
    Public Property AllowSourceDelete As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("atd")>
    Public Property AllowTargetDelete As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("asm")>
    Public Property AllowSourceModify As SwitchParameter


    <Parameter(Mandatory:=False)>
    <[Alias]("atm")>
    Public Property AllowTargetModify As SwitchParameter


    ''' <summary>
    ''' Does the same copy as the folder cmdlet, without the restore or preference settings, because
    ''' only the six allow flags are set on AllowedItemActions here.
    ''' </summary>
    Protected Overrides Sub ProcessRecord()
        Dim o As New AllowedItemActions()
        o.AllowSourceCreate = AllowSourceCreate
        o.AllowTargetCreate = AllowTargetCreate
        o.AllowSourceModify = AllowSourceModify
        o.AllowTargetModify = AllowTargetModify
        o.AllowSourceDelete = AllowSourceDelete
        o.AllowTargetDelete = AllowTargetDelete

        MyBase.WriteObject(o)
    End Sub
End Class

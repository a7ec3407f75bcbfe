' Builds a FolderSyncPair describing one folder to sync and writes it to the pipeline; it contacts
' no store itself. ProcessRecord takes the source and target paths from whichever parameter set
' was used and prefixes each with a backslash. It then settles the folder create option from
' whether the two paths match, and copies the remaining parameters onto the object.
Imports Microsoft.PowerShell.Commands
Imports System.Management.Automation
Imports System.Management.Automation.Provider
Imports System
Imports System.IO
Imports MapiSyncTask

''' <summary>
''' BothStores is the default set, so a single positional path binds to FolderPath and serves as
''' both source and target.
''' </summary>
<Cmdlet("New", "StartingFolder", DefaultParameterSetName:="BothStores")>
Public Class NewStartingFolder
    Inherits PSCmdlet
    <Parameter(Mandatory:=True, Position:=0, ParameterSetName:="BothStores")> _
    <ValidateNotNullOrEmpty> _
    Public Property FolderPath As String
    <Parameter(Mandatory:=True, Position:=0, ParameterSetName:="IndividualStores")> _
    <ValidateNotNullOrEmpty> _
    Public Property SourceFolderPath As String
    <Parameter(Mandatory:=True, Position:=1, ParameterSetName:="IndividualStores")> _
    <ValidateNotNullOrEmpty> _
    Public Property TargetFolderPath As String
    <Parameter(Mandatory:=False, Position:=1, ParameterSetName:="BothStores")> _
    <Parameter(Mandatory:=False, Position:=2, ParameterSetName:="IndividualStores")> _
    Public Property QueueOrder As Integer
    <Parameter(Mandatory:=False, Position:=2, ParameterSetName:="BothStores")> _
    <Parameter(Mandatory:=False, Position:=3, ParameterSetName:="IndividualStores")> _
    Public Property IncludeSubfolders As SwitchParameter
    <Parameter(Mandatory:=False)> _
    Public Property PathDelimiter As String = "\"
    <Parameter(Mandatory:=False)> _
    Public Property TargetFolderCreateOption As FolderSyncPair.FolderCreateOptions?
    Protected Overrides Sub ProcessRecord()
        'create the default object
        Dim sf As New FolderSyncPair

        ' Only the BothStores set leaves TargetFolderPath unset, so that set always ends in the
        ' branch further down that copies the source path to the target.
        If Me.ParameterSetName = "BothStores" Then
            SourceFolderPath = FolderPath
        End If

        'standardize the path names (add \ as prefix)

        If SourceFolderPath.StartsWith("\") = False Then
            ' The backslash prefix is added whatever PathDelimiter holds, so Inbox becomes \Inbox.
            SourceFolderPath = "\" & SourceFolderPath
        End If

        If Not String.IsNullOrEmpty(TargetFolderPath) AndAlso TargetFolderPath.StartsWith("\") = False Then
            TargetFolderPath = "\" & TargetFolderPath
        End If

        sf.SourceFolderPath = SourceFolderPath
        sf.TargetFolderPath = TargetFolderPath

        ' The comparison ignores case, so \Inbox and \inbox count as the same folder. In that case
        ' MergeWithTarget is applied when no option was given. Any other explicit option is
        ' switched to MergeWithTarget once the user agrees, or without asking when the session is
        ' not interactive.
        If sf.SourceFolderPath.Equals(sf.TargetFolderPath, StringComparison.OrdinalIgnoreCase) Then
            If TargetFolderCreateOption IsNot Nothing Then
                If TargetFolderCreateOption IsNot Nothing AndAlso TargetFolderCreateOption <> FolderSyncPair.FolderCreateOptions.MergeWithTarget Then
                    If Not Environment.UserInteractive OrElse ShouldContinue(String.Format("The source and target paths provided are the same, but the TargetFolderCreateOption is {0}.  Change option to MergeWithTarget?", TargetFolderCreateOption.ToString()), "Update folder create option?") Then
                        TargetFolderCreateOption = FolderSyncPair.FolderCreateOptions.MergeWithTarget
                    End If
                End If
            Else
                TargetFolderCreateOption = FolderSyncPair.FolderCreateOptions.MergeWithTarget
            End If
        Else
            'clean up default folder create arg
            If Not String.IsNullOrEmpty(SourceFolderPath) AndAlso Not String.IsNullOrEmpty(TargetFolderPath) Then
                If TargetFolderCreateOption Is Nothing Then
                    TargetFolderCreateOption = FolderSyncPair.FolderCreateOptions.MergeWithTarget
                End If
            Else
                ' Here the target is empty, so the pair points at the source folder itself and the
                ' option defaults to None rather than MergeWithTarget.
                If TargetFolderCreateOption Is Nothing Then
                    TargetFolderCreateOption = FolderSyncPair.FolderCreateOptions.None
                End If
                TargetFolderPath = SourceFolderPath
                sf.TargetFolderPath = TargetFolderPath
            End If
        End If

        ' Every branch above leaves TargetFolderCreateOption set, so Value never reads an empty
        ' nullable. An omitted QueueOrder goes through as 0 and an absent switch as False.
        sf.TargetFolderOption = TargetFolderCreateOption.Value
        sf.PathDelimiter = PathDelimiter
        sf.QueuePosition = QueueOrder
        sf.Subfolders = IncludeSubfolders.ToBool

        WriteObject(sf)
    End Sub
End Class

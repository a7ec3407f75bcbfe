' Lists tracking entries by reading ".!props.txt" files in the task queue's SyncTasks directory.
' Each entry is wrapped around a TrackingTablePropsConverter with three added notes:
' SyncTrackingID (the file name up to its first dot), the TrackingInfo text and the file's
' ModifiedDate. The "name" set matches on the converter's text and the "tracking" set on the file
' ID; a null or empty value in either set lists every file.
Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports System.Management.Automation
Imports MapiSyncTask

<Cmdlet(VerbsCommon.Get, "TrackingInfo", DefaultParameterSetName:="name")>
Public Class GetTrackingInfo
  Inherits PSCmdlet

  Private Settings As New ServiceSettings.SyncServiceSettings



#Region "Tracking Database Objects"
#End Region

  Protected Overrides Sub ProcessRecord()
    Dim SyncTasksPath = Path.Combine(Settings.TaskQueuePath, "SyncTasks")
    If ParameterSetName = "name" Then
      If String.IsNullOrEmpty(Me.TrackingInfoName) Then
        For Each propsFile In Directory.GetFiles(SyncTasksPath, "*.!props.txt")
          Try
            ' Errors in one file are swallowed, so a bad props file is skipped and does not stop
            ' the listing.
            Me.WriteObject(PropsToPSObject(propsFile))
          Catch ex As Exception
          End Try
        Next
        Return
      End If
      For Each propsFile In Directory.GetFiles(SyncTasksPath, "*.!props.txt")
        Try
          Dim props_raw = File.ReadAllText(propsFile)
          Dim propsConv As New TrackingTablePropsConverter(props_raw)

          ' An exact case-insensitive match wins; otherwise, only when the name contains "*", both
          ' sides are lowercased and compared with Like, so "Mailbox*" matches "MAILBOX-01".
          If propsConv.ToString.Equals(TrackingInfoName, StringComparison.OrdinalIgnoreCase) OrElse
           (Me.TrackingInfoName.Contains("*") AndAlso propsConv.ToString.ToLower Like Me.TrackingInfoName.ToLower) Then

            Dim polished As New PSObject(propsConv)
            ' This notes block repeats PropsToPSObject, so both places need the same changes.
            polished.Properties.Add(New PSNoteProperty("SyncTrackingID", Path.GetFileName(propsFile).Split("."c)(0)))
            polished.Properties.Add(New PSNoteProperty("TrackingInfo", propsConv.ToString))
            Dim fi As New FileInfo(propsFile)
            polished.AddNote("ModifiedDate", fi.LastWriteTime)
            polished.SetDefaultDisplayProps({"SyncTrackingID", "TrackingInfo", "ModifiedDate"})
            Me.WriteObject(polished)
            ' Only the first matching file is written, even when a wildcard would match more.
            Return
          End If
        Catch ex As Exception
        End Try
      Next
      Return
    End If

    'ParameterSetName -eq "tracking"

    If String.IsNullOrEmpty(Me.SyncTrackingID) Then
      For Each propsFile In Directory.GetFiles(SyncTasksPath, "*.!props.txt")
        Try
          Me.WriteObject(PropsToPSObject(propsFile))
        Catch ex As Exception
        End Try
      Next
      Return
    End If

    ' Unlike the listing loops, a read or parse error for this single file is not caught.
    Dim props_files = Directory.GetFiles(SyncTasksPath, $"{Me.SyncTrackingID}.!props.txt")
    If props_files.Length = 0 Then Return
    Me.WriteObject(PropsToPSObject(props_files.First))

  End Sub

  Private Function PropsToPSObject(propsFile As String) As PSObject
    Dim props_raw = File.ReadAllText(propsFile)
    Dim propsConv As New TrackingTablePropsConverter(props_raw)
    Dim polished As New PSObject(propsConv)
    polished.Properties.Add(New PSNoteProperty("SyncTrackingID", Path.GetFileName(propsFile).Split("."c)(0)))
    polished.Properties.Add(New PSNoteProperty("TrackingInfo", propsConv.ToString))
    Dim fi As New FileInfo(propsFile)
    polished.AddNote("ModifiedDate", fi.LastWriteTime)
    polished.SetDefaultDisplayProps({"SyncTrackingID", "TrackingInfo", "ModifiedDate"})
    Return polished
  End Function

  <Parameter(ParameterSetName:="tracking", Mandatory:=False, Position:=0)> Public Property SyncTrackingID As String
  <Parameter(ParameterSetName:="name", Mandatory:=False, Position:=0)>
  <[Alias]("Name", "TI", "TIN")> Public Property TrackingInfoName As String
End Class

' Writes the completion statistics of sync tasks to the pipeline, one PSObject per task.
' ProcessRecord either looks up the given TaskID in both the working table and the queue table, or
' walks both tables in that order, using -Skip and -First when they are set. Every task with
' statistics goes through the shared cr_Print lambda, which uses reflection to turn the statistics
' object's public fields into notes. BeginProcessing runs once before any record, so its host
' output comes first.
#Region "Imports"

Imports System.Management.Automation
Imports System.ServiceProcess
Imports System.Resources
Imports System.Reflection
Imports Ellerix.Common.Core
Imports Ellerix.Common.Utils
Imports MapiSyncTask
Imports Microsoft.Win32
Imports System.Security.Principal

#End Region

''' <summary>
''' SupportsPaging makes PowerShell add -First, -Skip and -IncludeTotalCount and fill
''' PagingParameters, which ProcessRecord reads to choose how it walks the tables.
''' </summary>
<Cmdlet(VerbsCommon.Show, "CompletedTaskStats", DefaultParameterSetName:="default", SupportsPaging:=True)>
Public Class ShowCompletedTaskStats
  Inherits BaseCmdlet

#Region "Private Fields"

  Private Shared _lastCheck As DateTime
  Private Shared _lastCountProcessed As Integer
  Private Shared _lastCountCompleted As Object

#End Region

#Region "Protected Methods"

  ''' <summary>
  ''' PowerShell calls this once per pipeline before any ProcessRecord call, so what
  ''' WriteTaskUtilization writes to the host appears ahead of the statistics objects.
  ''' </summary>
  Protected Overrides Sub BeginProcessing()

    WriteTaskUtilization(Host)

    MyBase.BeginProcessing()

  End Sub

  Protected Overrides Sub ProcessRecord()

    ' Shared formatter for every branch below. A task counts as having no statistics when
    ' CompletedStats is missing or its Timestamp is still the default DateTime; in that case only
    ' a warning is written.
    Dim cr_Print As Action(Of Guid, ServiceTaskItem) = Sub(TaskID, task)

                                                         If task.CompletedStats Is Nothing OrElse task.CompletedStats.Timestamp = Nothing Then

                                                           WriteWarning("This selected task does not contain any statistics.  Statistics are only created when a task completes, or is cancelled.")

                                                           Exit Sub

                                                         End If

                                                         Dim psObj As New PSObject

                                                         psObj.AddNote("TaskID", TaskID)
                                                         psObj.AddNote("TaskName", task.TaskName)

                                                         Try

                                                           ' The empty-valued note acts as a visual divider
                                                           ' between the identity notes and the reflected
                                                           ' statistic fields.
                                                           psObj.AddNote("-------------------------------", "")

                                                           ' Each public field becomes a note of the same name,
                                                           ' in the order reflection returns them, so a field
                                                           ' added to the statistics type shows up in the
                                                           ' output with no change here.
                                                           For Each fi In task.CompletedStats.GetType.GetFields

                                                             If fi.FieldType Is GetType(DateTime) Then
                                                               psObj.AddNote(fi.Name, CDate(fi.GetValue(task.CompletedStats)))
                                                             Else
                                                               ' The reported total leaves out skipped items: with
                                                               ' TotalItemsToProcess 120 and TotalItemsSkipped 20,
                                                               ' the note shows 100.
                                                               If fi.Name = "TotalItemsToProcess" Then
                                                                 psObj.AddNote(fi.Name, task.CompletedStats.TotalItemsToProcess - task.CompletedStats.TotalItemsSkipped)
                                                               Else
                                                                 ' Non-date fields are forced to Integer, so a field
                                                                 ' that cannot convert throws into the Catch below.
                                                                 psObj.AddNote(fi.Name, CInt(fi.GetValue(task.CompletedStats)))
                                                               End If

                                                             End If

                                                           Next

                                                         Catch ex As Exception

                                                           ' Notes added before the failing field stay on the
                                                           ' object, so the output is the partial set plus this
                                                           ' error note rather than nothing.
                                                           psObj.AddNote("Error", "Unable to get one or more stats for the task.")

                                                         End Try


                                                         WriteObject(psObj)

                                                         ' The blank lines go straight to the host UI, not
                                                         ' the pipeline, to separate tasks on screen; hosts
                                                         ' without a raw UI get none.
                                                         If Host.UI IsNot Nothing AndAlso Host.UI.RawUI IsNot Nothing Then

                                                           Host.UI.WriteLine(vbCrLf & vbCrLf)

                                                         End If

                                                       End Sub

    ' When no TaskID is given, the Guid stays at its empty value, which equals Nothing here, so
    ' every task in both tables is listed.
    If Me.TaskID = Nothing Then

      ' Get a specific set of objects

      If PagingParameters.First < Int32.MaxValue AndAlso PagingParameters.Skip > 0 Then

        ' Paging runs over the working table's tasks followed by the queue table's, so -First 5
        ' gives at most five tasks in all.
        _ostTaskWorkingTable.ProcessItemsWithLimits(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                                      ' Tasks without statistics are skipped silently here
                                                      ' instead of each producing the cr_Print warning.
                                                      If task.CompletedStats IsNot Nothing Then

                                                        cr_Print(TaskID, task)

                                                      End If

                                                    End Sub, (CType(PagingParameters.Skip, Integer), CType(PagingParameters.First, Integer)))

        ' The queue table's range comes from Loader.QueueTablePaging with the same Skip and First
        ' values, rather than from a literal tuple like the working table's.
        _ostTaskQueueTable.ProcessItemsWithLimits(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                                    If task.CompletedStats IsNot Nothing Then

                                                      cr_Print(TaskID, task)

                                                    End If

                                                  End Sub, Loader.QueueTablePaging(PagingParameters.Skip, PagingParameters.First))


      ElseIf PagingParameters.First < Int32.MaxValue Then

        ' Only -First was given, so -1 goes in the skip slot of the tuple. The First <
        ' Int32.MaxValue test keeps the CType to Integer from overflowing, since an unset First
        ' holds UInt64.MaxValue.
        _ostTaskWorkingTable.ProcessItemsWithLimits(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                                      If task.CompletedStats IsNot Nothing Then

                                                        cr_Print(TaskID, task)

                                                      End If

                                                    End Sub, (-1, CType(PagingParameters.First, Integer)))


        _ostTaskQueueTable.ProcessItemsWithLimits(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                                    If task.CompletedStats IsNot Nothing Then

                                                      cr_Print(TaskID, task)

                                                    End If

                                                  End Sub, Loader.QueueTablePaging(-1, PagingParameters.First))


      Else

        If PagingParameters.Skip > 0 Then

          ' Only -Skip was given, so -1 goes in the count slot of the tuple.
          _ostTaskWorkingTable.ProcessItemsWithLimits(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                                        If task.CompletedStats IsNot Nothing Then

                                                          cr_Print(TaskID, task)

                                                        End If

                                                      End Sub, (CType(PagingParameters.Skip, Integer), -1))

          _ostTaskQueueTable.ProcessItemsWithLimits(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                                      If task.CompletedStats IsNot Nothing Then

                                                        cr_Print(TaskID, task)

                                                      End If

                                                    End Sub, Loader.QueueTablePaging(PagingParameters.Skip, -1))


        Else

          ' No paging values are set, so both tables are walked in full with ProcessItems.
          _ostTaskWorkingTable.ProcessItems(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                              If task.CompletedStats IsNot Nothing Then

                                                cr_Print(TaskID, task)

                                              End If

                                            End Sub)

          _ostTaskQueueTable.ProcessItems(Sub(TaskID As Guid, task As ServiceTaskItem, tag As Object, ByRef cancel As Boolean)

                                            If task.CompletedStats IsNot Nothing Then

                                              cr_Print(TaskID, task)

                                            End If

                                          End Sub)

        End If

      End If

    Else

      ' Get a specific object

      Dim task As ServiceTaskItem = _ostTaskWorkingTable(Me.TaskID)

      ' The task is looked up in each table separately; if both hold it with statistics, two
      ' objects are written for the same TaskID.
      If task IsNot Nothing AndAlso task.CompletedStats IsNot Nothing Then

        cr_Print(Me.TaskID, task)

      End If

      Dim queueTask As ServiceTaskItem = _ostTaskQueueTable(Me.TaskID)

      If queueTask IsNot Nothing AndAlso queueTask.CompletedStats IsNot Nothing Then

        cr_Print(Me.TaskID, queueTask)

      End If

      ' The warning is written only when neither table yielded statistics, so a hit in either
      ' table suppresses it.
      If task Is Nothing OrElse task.CompletedStats Is Nothing Then

        If queueTask Is Nothing OrElse queueTask.CompletedStats Is Nothing Then

          WriteWarning("This selected task does not contain any statistics.  Statistics are only created when a task completes, or is cancelled.")

          Exit Sub

        End If

      End If


    End If

  End Sub

#End Region


#Region "Public Properties"


  ''' <summary>
  ''' Optional, at position 0; piped Guids or objects carrying a TaskID property bind here, and
  ''' ProcessRecord runs once per piped value.
  ''' </summary>
  <Parameter(Mandatory:=False, ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True, Position:=0, ParameterSetName:="default")>
  Public Property TaskID As Guid
#End Region

End Class

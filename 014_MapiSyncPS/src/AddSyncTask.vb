' Queues a synchronization task in the shared queue table and writes the new task's ID to the
' pipeline. The Task parameter accepts a SyncTask or a ServiceTaskItem, either bare or wrapped in
' a PSObject, and the nested transformer attribute unwraps it before ProcessRecord runs. A
' SyncTask is wrapped in a new ServiceTaskItem with a creation time, a not-started state, an
' optional start time and a name. A ServiceTaskItem is stored as given.
Imports System.Management.Automation
Imports MapiSyncTask

<Cmdlet(VerbsCommon.Add, "SyncTask")>
Partial Public Class AddSyncTask
    Inherits BaseCmdlet

    Protected Overrides Sub BeginProcessing()
        MyBase.BeginProcessing()
        ForceVerbose = True
        If settings.CheckServiceStatus Then CheckServiceStatus()
    End Sub

    Protected Overrides Sub ProcessRecord()
        ' Input of any other type falls through both branches, so nothing is stored and nothing is
        ' written.
        If TypeOf Task Is SyncTask Then
            Dim stti As New ServiceTaskItem
            stti.Created = Date.Now
            stti.State = ServiceTaskItem.WorkStatus.NotStarted
            stti.SyncTask = DirectCast(Task, SyncTask)
            ' Date.MinValue marks an unset start time, and in that case StartOnOrAfter keeps the
            ' item's default.
            If stti.SyncTask.SyncOptions.StartSyncOnOrAfter > Date.MinValue Then
                stti.StartOnOrAfter = stti.SyncTask.SyncOptions.StartSyncOnOrAfter
            End If
            ' Equal log file names, compared case-insensitively, are named once. For example,
            ' abbreviations S and T with logs box1 and box2 give "[S-to-T] box1 to box2".
            If String.IsNullOrEmpty(TaskName) Then
                If stti.SyncTask.Source.LogFileName.Equals(stti.SyncTask.Target.LogFileName, StringComparison.OrdinalIgnoreCase) Then
                    stti.TaskName = String.Format("[{0}-to-{1}] {2}", stti.SyncTask.SourceStoreTypeAbbreviated, stti.SyncTask.TargetStoreTypeAbbreviated, stti.SyncTask.Source.LogFileName)
                Else
                    stti.TaskName = String.Format("[{0}-to-{1}] {2} to {3}", stti.SyncTask.SourceStoreTypeAbbreviated, stti.SyncTask.TargetStoreTypeAbbreviated, stti.SyncTask.Source.LogFileName, stti.SyncTask.Target.LogFileName)
                End If
            Else
                stti.TaskName = TaskName
            End If
            ' Both licence notices are only warnings, and the task is still queued. An empty
            ' LicenseID marks the free-use licence, so the expiry check is reached only for any
            ' other licence.
            If Loader.CurrentLicense.LicenseID = Guid.Empty Then
                WriteWarning("The current license is a 'free-use' license that allows for a maximum of 10 GB to be processed before throttling occurs.")
            ElseIf Loader.IsExpired() Then
                WriteWarning(String.Format("The current license is expired (as of {0}) and has reverted to the 'free-use' licensing.", Loader.be.DateValue("ExpireDate", True).Date))
            End If
            Dim taskid = Loader._ostTaskQueueTable.AddOrUpdate(stti)
            Dim output As New PSObject
            output.Properties.Add(New PSNoteProperty("TaskID", taskid))
            WriteObject(output)
        ElseIf TypeOf Task Is ServiceTaskItem Then
            ' The item is stored as is, so the caller's name, creation time and state are kept and
            ' TaskName is ignored.
            Dim taskid = Loader._ostTaskQueueTable.AddOrUpdate(DirectCast(Task, ServiceTaskItem))
            Dim output As New PSObject
            output.Properties.Add(New PSNoteProperty("TaskID", taskid))
            WriteObject(output)
        End If
    End Sub

    <Parameter(Mandatory:=True, Position:=0, ParameterSetName:="servicetask", ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True), [Alias]("SyncTask"), TaskTransformer()> Public Property Task As Object
    Private Class TaskTransformerAttribute
        Inherits ArgumentTransformationAttribute
        ''' <summary>
        ''' The order of checks is the wrapped object itself, then a Task property, then a SyncTask
        ''' property, and the first SyncTask or ServiceTaskItem found wins. Anything else is
        ''' returned unchanged.
        ''' </summary>
        Public Overrides Function Transform(engineIntrinsics As System.Management.Automation.EngineIntrinsics, inputData As Object) As Object
            If TypeOf inputData Is PSObject Then
                Dim pso = DirectCast(inputData, PSObject)
                If TypeOf pso.BaseObject Is SyncTask Then
                    Return pso.BaseObject
                ElseIf TypeOf pso.BaseObject Is ServiceTaskItem Then
                    Return pso.BaseObject
                ElseIf pso.Properties.Match("Task").Count Then
                    If TypeOf pso.Properties("Task").Value Is SyncTask Then
                        Return pso.Properties("task").Value
                    ElseIf TypeOf pso.Properties("Task").Value Is ServiceTaskItem Then
                        Return pso.Properties("task").Value
                    End If
                End If
                If pso.Properties.Match("SyncTask").Count > 0 AndAlso TypeOf pso.Properties("SyncTask").Value Is SyncTask Then
                    Return pso.Properties("SyncTask").Value
                ElseIf pso.Properties.Match("SyncTask").Count > 0 AndAlso TypeOf pso.Properties("SyncTask").Value Is ServiceTaskItem Then
                    Return pso.Properties("SyncTask").Value
                End If
            End If
            Return inputData
        End Function
    End Class
    <Parameter(Position:=1, Mandatory:=False), [Alias]("TN", "Name")> Public Property TaskName As String
End Class

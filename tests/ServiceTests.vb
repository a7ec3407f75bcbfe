Imports System.Data.NoSQL.ObjectStore
Imports System.Threading
Imports HttpRPC
Imports MapiSyncTask
Imports ServiceSettings

''' <summary>
''' The sync service (010) through the real MapiSync. Its task queue store and its logs lie in a
''' folder of this test's own, set through the shared settings for the run and put back after it.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' A client such as the worker's RpcToSvc: the service's root and port from the settings.
    ''' </summary>
    Private Class ServiceClient
        Inherits HttpRpcClient
        Public Sub New(port As UShort)
            MyBase.New(".", port, "mapisyncsvc")
        End Sub
        Public Function IncrementDataProcessed(size As Long) As Object
            Return [Get]("IncrementDataProcessed", size)
        End Function
    End Class

    <Fact>
    Public Sub StartServesQueueAndRpcRecoversOrphansAndStopEndsIt()
        Dim settings As New SyncServiceSettings()
        Dim names = {"TaskQueuePath", "SyncLoggingPath"}
        Dim saved = names.Select(Function(n) settings.Value(n)).ToArray()
        Dim folder = Path.Combine(Path.GetTempPath(), "ServiceTests-" & Guid.NewGuid.ToString("N"))
        settings.TaskQueuePath = Path.Combine(folder, "TaskQueue")
        settings.SyncLoggingPath = Path.Combine(folder, "Logs")
        Try
            ' A task left in the working table without a worker, as after a crash.
            Dim task As New SyncTask(Of MailboxDescriptor, MailboxDescriptor)
            task.Source = New MailboxDescriptor With {.MailboxAddress = "a@example.test", .AutoDiscoverHost = "mail.example.test", .Creds = "NoEncryption:a@example.test:p"}
            task.Target = New MailboxDescriptor With {.MailboxAddress = "b@example.test", .AutoDiscoverHost = "mail.example.test", .Creds = "NoEncryption:b@example.test:p"}
            Dim orphanID As Guid
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                Dim working = store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                orphanID = working.AddOrUpdate(New ServiceTaskItem With {.TaskName = "orphan", .State = ServiceTaskItem.WorkStatus.InProcess, .SyncTask = task})
            End Using

            Dim service As New MapiSync.MapiSync
            Dim stopRequested As Boolean
            AddHandler service.StopRequested, Sub() stopRequested = True
            service.Start()
            Assert.True(service.Started)

            ' RPC: the worker's auth ID is the one the service publishes in its environment.
            Dim client As New ServiceClient(New SyncServiceSettings().RpcPort)
            Assert.True(client.Connect(Environment.GetEnvironmentVariable("AuthID"), True))
            Assert.IsType(Of Double)(client.IncrementDataProcessed(1024))
            Assert.False(New ServiceClient(New SyncServiceSettings().RpcPort).Connect("another ID", False))

            ' The orphan goes back to the queue under its own ID, Queued, its restart counted.
            Dim recovered As ServiceTaskItem = Nothing
            Dim waited = Diagnostics.Stopwatch.StartNew()
            Using store As New ObjectStore("TaskQueue", settings.TaskQueuePath, Nothing)
                Dim queue = store.CreateTable(Of ServiceTaskItem)(settings.TaskQueueTableName, ServiceTaskItem.Descriptor)
                Dim working = store.CreateTable(Of ServiceTaskItem)(settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
                Do Until queue.Contains(orphanID) OrElse waited.Elapsed.TotalSeconds > 20
                    Thread.Sleep(100)
                Loop
                recovered = queue(orphanID)
                Assert.False(working.Contains(orphanID))
            End Using
            Assert.NotNull(recovered)
            Assert.Equal(ServiceTaskItem.WorkStatus.Queued, recovered.State)
            Assert.Equal(1, recovered.ResetCount)
            Assert.Equal(orphanID, recovered.SyncTask.TaskID)

            service.Stop()
            Assert.True(stopRequested)
            Assert.True(service.StopEvent.WaitOne(0))
        Finally
            For i = 0 To names.Length - 1
                settings.Value(names(i)) = saved(i)
            Next
        End Try
    End Sub

End Class

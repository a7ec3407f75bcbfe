' Holds one queued sync task as the service tracks it and stores it in the object store: its work
' state, license state, timestamps, queue position, retry counters, the worker process running it
' and the SyncTask it carries. CancelIfActive reads the worker's environment to find its HTTP RPC
' port and sends it a cancel request on localhost. TaskCompleteStats packs the end-of-run counters
' into a fixed 168-byte block. _Serializer writes every field in a fixed order and reads it back
' in that same order, accepting older, shorter records. _Descriptor hands that serializer, the
' property names and the sort column to the store, and copies the stored object ID into the
' SyncTask.
Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports HttpRPC

Public Class ServiceTaskItem


    ''' <summary>
    ''' The underlying type is Byte because _Serializer stores the state as a single byte, so every
    ''' member must fit in 0–255. Stored records hold these numbers, so existing values must not be
    ''' renumbered. The comments below describe ranges by numeric order ("up to this one", "this
    ''' state and every later one"), so where a new value is placed decides which range it joins.
    ''' </summary>
    Public Enum WorkStatus As Byte

        Unknown = 0
        ' put in status that user wants it in
        [New] = 1
        ' not yet started
        NotStarted = 2
        ' re-running or ... ?
        Reset = 5
        ' put back in the queue by the service
        Queued = 6
        ' the service takes the next task from the states up to this one
        Created = 9
        ' working - stopping - confirming install...
        [Starting] = 10
        ' the worker is running the task
        InProcess = 20
        ' done processing
        Completing = 30
        ' the service requeues a task from Starting up to this state that has no worker
        Paused = 35

        ' below Complete: Reset-SyncTask resets them only on request or by name
        Complete_NoChanges = 37
        DeadException = 38
        ' Done processing: this state and every later one are finished states
        Complete = 40

        Canceled = 41
        ' the states the worker ends a task with
        CompletedSuccess = 42
        CompletedIncompleteUserCancelled = 43
        CompletedIncompleteTemporaryError = 44
        ' done working - error ?
        Exited = 45
        CompletedHasUnscannedContent = 46

        ' manually marked do not run
        Excluded = 50
        ' Removed ?
        Removed = 60

        ''' <summary>
        ''' Values from 200 up are error states. They sit well above the finished range that starts
        ''' at Complete, so an ordering test such as "State &gt;= Complete" counts them as finished
        ''' too.
        ''' </summary>
        [Error] = 200
        StartError = 201
        ErrorServiceUnreachable = 202
        MapiReconnect = 203
        ProcessingStalled = 204
        Failed = 205
        aborted_by_user = 206

    End Enum

    ''' <summary>
    ''' Like WorkStatus, this is stored as one byte by _Serializer, so its values must stay within
    ''' 0–255 and keep their numbers.
    ''' </summary>
    Public Enum LicenseStates As Byte
        None = 0

        Counted = 1
    End Enum

    Public Property TaskName As String

    Public Property State As WorkStatus

    Public Property LicenseState As LicenseStates

    ''' <summary>
    ''' Created, Started, Stopped and StartOnOrAfter are stored as Ticks only, so DateTimeKind is
    ''' lost and dates read back as Unspecified.
    ''' </summary>
    Public Property Created As Date

    Public Property Started As Date

    Public Property Stopped As Date

    Public Property StartOnOrAfter As Date

    Public Property QueuePosition As Integer

    Public Property SyncTask As SyncTask

    ''' <summary>
    ''' The Process object itself is never stored. _Serializer writes its Id and ProcessName, and
    ''' FromBytes restores it only when a process with that Id still runs under the same name.
    ''' </summary>
    Public Property Process As System.Diagnostics.Process

    ''' <summary>
    ''' Stored as its 16-byte array form.
    ''' </summary>
    Public Property SessionID As Guid

    Public Property CompletedStats As TaskCompleteStats

    ''' <summary>
    ''' These six counters are appended at the end of the record. Records written before they
    ''' existed read back with all six at zero.
    ''' </summary>
    Public Property ResetCount As Integer

    Public Property ReconnectCount As Integer

    Public Property CompletedCount As Integer

    Public Property ExitedCount As Integer

    Public Property CancelCount As Integer

    Public Property StalledRestartCount As Integer

    ''' <summary>
    ''' Minimal client for the worker's HTTP RPC endpoint. It always connects to localhost on the
    ''' port the worker advertises.
    ''' </summary>
    Private Class RPC
        Inherits HttpRpcClient
        Public Sub New(port As UShort)
            MyBase.New("localhost", port, "")
        End Sub

        Public Sub CancelRunningTask()
            ' Casting Nothing to the dictionary type selects the Do overload that takes a
            ' parameter dictionary, and it sends "cancel" with no arguments.
            MyBase.Do("cancel", CType(Nothing, Dictionary(Of String, Object)))
        End Sub
    End Class

    ''' <summary>
    ''' Has no effect unless the worker process's environment can be read and contains HttpRPCPort.
    ''' UShort.Parse is not guarded, so a non-numeric or out-of-range port value throws to the
    ''' caller.
    ''' </summary>
    Public Sub CancelIfActive()
        Dim vars = ProcessEnvironmentTable.TryReadEnvironmentVariables(Me.Process)
        If vars IsNot Nothing Then
            If vars.ContainsKey("HttpRPCPort") Then
                Dim rpcClient As New RPC(UShort.Parse(vars.Item("HttpRPCPort")))
                Try
                    ' If Connect returns False, no cancel is sent. The Finally block still calls
                    ' Disconnect in that case, and also if the cancel call throws.
                    If rpcClient.Connect("RPC-CONNECT-KEY-PLACEHOLDER", False) Then
                        rpcClient.CancelRunningTask()
                    End If
                Finally
                    rpcClient.Disconnect()
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Field declaration order does not matter for the byte layout. Only the explicit offsets in
    ''' ToBytes and New(Bytes) set it, and those two must match. Bytes 152–167 of the 168-byte block
    ''' are written as zero and never read.
    ''' </summary>
    Public Class TaskCompleteStats

        ' the serialized layout is a version history for backward
        ' compatibility: fields are only ever appended at the end.

        ' in the initial release there were 32 counters
        ' of 4 bytes each at position 0 - 127.

        ' We added a TimeStamp as a DateTime size 8 at position 128

        Public Timestamp As Date

        ' then 4 more counters were added at position 136 - 151;
        ' they are put at the end of the object as they were
        ' added after the original release


        Public SourceFoldersEnumerated As Integer

        Public SourceFoldersAnalyzed As Integer

        Public SourceFoldersCreated As Integer

        Public SourceFoldersDeleted As Integer

        Public SourceFoldersSkipped As Integer

        Public SourceFoldersSkippedUnsupported As Integer

        Public SourceFoldersUpdated As Integer

        Public TargetFoldersEnumerated As Integer

        Public TargetFoldersAnalyzed As Integer

        Public TargetFoldersCreated As Integer

        Public TargetFoldersDeleted As Integer

        Public TargetFoldersSkipped As Integer

        Public TargetFoldersSkippedUnsupported As Integer

        Public TargetFoldersUpdated As Integer

        Public SourceItemsEnumerated As Integer

        Public SourceItemsAnalyzed As Integer

        Public SourceItemsCopiedToTarget As Integer

        Public SourceItemsCopyVerified As Integer

        Public SourceItemsUpdatedInTarget As Integer

        Public TargetItemsDeletedDueToSourceDeletion As Integer

        Public TargetItemsEnumerated As Integer

        Public TargetItemsAnalyzed As Integer

        Public TargetItemsCopiedToSource As Integer

        Public TargetItemsCopyVerified As Integer

        Public TargetItemsUpdatedInSource As Integer

        Public SourceItemsDeletedDueToTargetDeletion As Integer

        Public TotalItemsToProcess As Integer

        Public TotalItemsProcessed As Integer

        Public TotalItemsWithNoChanges As Integer

        Public TotalItemsSkipped As Integer

        Public TotalItemsFailed As Integer

        Public TotalCalendarItemsFixed As Integer

        Public SourceItemCreateSkippedDeniedBySyncOption As Integer

        Public TargetItemCreateSkippedDeniedBySyncOption As Integer

        Public SourceItemModifySkippedDeniedBySyncOption As Integer

        Public TargetItemModifySkippedDeniedBySyncOption As Integer


        ''' <summary>
        ''' Reached only through FromBytes. The buffer needs at least 128 bytes, and the later
        ''' fields are read only when it is longer. A 136-byte record sets Timestamp and leaves the
        ''' four later counters at zero. A 128-byte record also leaves Timestamp at Date.MinValue.
        ''' BitConverter reads in the machine's byte order, the same order Buffer.BlockCopy writes
        ''' in ToBytes.
        ''' </summary>
        Private Sub New(Bytes As Byte())

            SourceFoldersEnumerated = BitConverter.ToInt32(Bytes, 0)
            SourceFoldersAnalyzed = BitConverter.ToInt32(Bytes, 4)
            SourceFoldersCreated = BitConverter.ToInt32(Bytes, 8)
            SourceFoldersDeleted = BitConverter.ToInt32(Bytes, 12)
            SourceFoldersSkipped = BitConverter.ToInt32(Bytes, 16)
            SourceFoldersSkippedUnsupported = BitConverter.ToInt32(Bytes, 20)
            SourceFoldersUpdated = BitConverter.ToInt32(Bytes, 24)
            TargetFoldersEnumerated = BitConverter.ToInt32(Bytes, 28)
            TargetFoldersAnalyzed = BitConverter.ToInt32(Bytes, 32)
            TargetFoldersCreated = BitConverter.ToInt32(Bytes, 36)
            TargetFoldersDeleted = BitConverter.ToInt32(Bytes, 40)
            TargetFoldersSkipped = BitConverter.ToInt32(Bytes, 44)
            TargetFoldersSkippedUnsupported = BitConverter.ToInt32(Bytes, 48)
            TargetFoldersUpdated = BitConverter.ToInt32(Bytes, 52)
            SourceItemsEnumerated = BitConverter.ToInt32(Bytes, 56)
            SourceItemsAnalyzed = BitConverter.ToInt32(Bytes, 60)
            SourceItemsCopiedToTarget = BitConverter.ToInt32(Bytes, 64)
            SourceItemsCopyVerified = BitConverter.ToInt32(Bytes, 68)
            SourceItemsUpdatedInTarget = BitConverter.ToInt32(Bytes, 72)
            TargetItemsDeletedDueToSourceDeletion = BitConverter.ToInt32(Bytes, 76)
            TargetItemsEnumerated = BitConverter.ToInt32(Bytes, 80)
            TargetItemsAnalyzed = BitConverter.ToInt32(Bytes, 84)
            TargetItemsCopiedToSource = BitConverter.ToInt32(Bytes, 88)
            TargetItemsCopyVerified = BitConverter.ToInt32(Bytes, 92)
            TargetItemsUpdatedInSource = BitConverter.ToInt32(Bytes, 96)
            SourceItemsDeletedDueToTargetDeletion = BitConverter.ToInt32(Bytes, 100)
            TotalItemsToProcess = BitConverter.ToInt32(Bytes, 104)
            TotalItemsProcessed = BitConverter.ToInt32(Bytes, 108)
            TotalItemsWithNoChanges = BitConverter.ToInt32(Bytes, 112)
            TotalItemsSkipped = BitConverter.ToInt32(Bytes, 116)
            TotalItemsFailed = BitConverter.ToInt32(Bytes, 120)
            TotalCalendarItemsFixed = BitConverter.ToInt32(Bytes, 124)
            ' A buffer of 129–135 bytes passes this test but holds fewer than the 8 bytes ToInt64
            ' needs, so ToInt64 throws. The same applies to 137–151 bytes for the four counters.
            If Bytes.Length > 128 Then
                Dim i64 As Long = BitConverter.ToInt64(Bytes, 128)
                Me.Timestamp = New Date(i64)
                If Bytes.Length > 136 Then
                    SourceItemCreateSkippedDeniedBySyncOption = BitConverter.ToInt32(Bytes, 136)
                    SourceItemModifySkippedDeniedBySyncOption = BitConverter.ToInt32(Bytes, 140)
                    TargetItemCreateSkippedDeniedBySyncOption = BitConverter.ToInt32(Bytes, 144)
                    TargetItemModifySkippedDeniedBySyncOption = BitConverter.ToInt32(Bytes, 148)
                End If
            End If


        End Sub


        ''' <summary>
        ''' With the default False, every counter stays zero and Timestamp stays Date.MinValue. With
        ''' True, it snapshots the live counters at this moment.
        ''' </summary>
        Public Sub New(Optional LoadCounters As Boolean = False)
            If LoadCounters Then
                ' Several counter names differ from the field names. For example,
                ' SourceItemsCopiedToTarget comes from ItemsCopiedSourceToTarget and
                ' TotalItemsFailed from ItemActionFailures. Check the mapping here when adding a
                ' counter.
                Dim pmcounters = New ProgressAndPerformanceManger.CounterAndMessengerManager
                Dim pmcount = pmcounters.GetCounter(Of MapiSyncInt32Counters)(True)

                ' Stamped in UTC, but the Ticks round trip through ToBytes and FromBytes returns
                ' an Unspecified kind.
                Me.Timestamp = DateTime.UtcNow
                Me.SourceFoldersEnumerated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersEnumerated)
                Me.SourceFoldersAnalyzed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersAnalyzed)
                Me.SourceFoldersCreated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersCreated)
                Me.SourceFoldersDeleted = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersDeleted)
                Me.SourceFoldersSkipped = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersSkipped)
                Me.SourceFoldersSkippedUnsupported = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersSkippedNotSupported)
                Me.SourceFoldersUpdated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceFoldersUpdated)
                Me.TargetFoldersEnumerated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersEnumerated)
                Me.TargetFoldersAnalyzed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersAnalyzed)
                Me.TargetFoldersCreated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersCreated)
                Me.TargetFoldersDeleted = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersDeleted)
                Me.TargetFoldersSkipped = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersSkipped)
                Me.TargetFoldersSkippedUnsupported = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersSkippedNotSupported)
                Me.TargetFoldersUpdated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetFoldersUpdated)
                Me.SourceItemsEnumerated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceItemsEnumerated)
                Me.SourceItemsAnalyzed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceItemsAnalyzed)
                Me.SourceItemsCopiedToTarget = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsCopiedSourceToTarget)
                Me.SourceItemsCopyVerified = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsCopiedVerifiedSourceToTarget)
                Me.SourceItemsUpdatedInTarget = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsUpdatedSourceToTarget)
                Me.TargetItemsDeletedDueToSourceDeletion = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsDeletedInTarget)
                Me.TargetItemsEnumerated = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetItemsEnumerated)
                Me.TargetItemsAnalyzed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetItemsAnalyzed)
                Me.TargetItemsCopiedToSource = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsCopiedTargetToSource)
                Me.TargetItemsCopyVerified = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsCopiedVerifiedTargetToSource)
                Me.TargetItemsUpdatedInSource = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsUpdatedTargetToSource)
                Me.SourceItemsDeletedDueToTargetDeletion = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsDeletedInSource)
                Me.TotalItemsToProcess = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TotalItemsToProcess)
                Me.TotalItemsProcessed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsProcessed)
                Me.TotalItemsWithNoChanges = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsNoChanges)
                Me.TotalItemsSkipped = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemsSkipped)
                Me.TotalItemsFailed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.ItemActionFailures)
                Me.TotalCalendarItemsFixed = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.CalendarFixesCompleted)

                Me.SourceItemCreateSkippedDeniedBySyncOption = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceItemCreateSkippedDeniedBySyncOption)
                Me.TargetItemCreateSkippedDeniedBySyncOption = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetItemCreateSkippedDeniedBySyncOption)
                Me.SourceItemModifySkippedDeniedBySyncOption = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.SourceItemModifySkippedDeniedBySyncOption)
                Me.TargetItemModifySkippedDeniedBySyncOption = pmcount.CounterOf(Of Integer)(MapiSyncInt32Counters.TargetItemModifySkippedDeniedBySyncOption)

            End If
        End Sub


        Public Function ToBytes() As Byte()
            ' The array is sized by SizeOf (168), so the four bytes after offset 148 and the
            ' unused tail stay zero.
            Dim a(SizeOf - 1) As Byte
            ' Wrapping the value in a one-element Integer array lets Buffer.BlockCopy copy its 4
            ' raw bytes to the given offset. Each counter is placed at its index times 4: the
            ' third counter, SourceFoldersCreated, goes to 2 × 4 = 8.
            Buffer.BlockCopy({Me.SourceFoldersEnumerated}, 0, a, 0, 4)
            Buffer.BlockCopy({Me.SourceFoldersAnalyzed}, 0, a, 4, 4)
            Buffer.BlockCopy({Me.SourceFoldersCreated}, 0, a, 8, 4)
            Buffer.BlockCopy({Me.SourceFoldersDeleted}, 0, a, 12, 4)
            Buffer.BlockCopy({Me.SourceFoldersSkipped}, 0, a, 16, 4)
            Buffer.BlockCopy({Me.SourceFoldersSkippedUnsupported}, 0, a, 20, 4)
            Buffer.BlockCopy({Me.SourceFoldersUpdated}, 0, a, 24, 4)
            Buffer.BlockCopy({Me.TargetFoldersEnumerated}, 0, a, 28, 4)
            Buffer.BlockCopy({Me.TargetFoldersAnalyzed}, 0, a, 32, 4)
            Buffer.BlockCopy({Me.TargetFoldersCreated}, 0, a, 36, 4)
            Buffer.BlockCopy({Me.TargetFoldersDeleted}, 0, a, 40, 4)
            Buffer.BlockCopy({Me.TargetFoldersSkipped}, 0, a, 44, 4)
            Buffer.BlockCopy({Me.TargetFoldersSkippedUnsupported}, 0, a, 48, 4)
            Buffer.BlockCopy({Me.TargetFoldersUpdated}, 0, a, 52, 4)
            Buffer.BlockCopy({Me.SourceItemsEnumerated}, 0, a, 56, 4)
            Buffer.BlockCopy({Me.SourceItemsAnalyzed}, 0, a, 60, 4)
            Buffer.BlockCopy({Me.SourceItemsCopiedToTarget}, 0, a, 64, 4)
            Buffer.BlockCopy({Me.SourceItemsCopyVerified}, 0, a, 68, 4)
            Buffer.BlockCopy({Me.SourceItemsUpdatedInTarget}, 0, a, 72, 4)
            Buffer.BlockCopy({Me.TargetItemsDeletedDueToSourceDeletion}, 0, a, 76, 4)
            Buffer.BlockCopy({Me.TargetItemsEnumerated}, 0, a, 80, 4)
            Buffer.BlockCopy({Me.TargetItemsAnalyzed}, 0, a, 84, 4)
            Buffer.BlockCopy({Me.TargetItemsCopiedToSource}, 0, a, 88, 4)
            Buffer.BlockCopy({Me.TargetItemsCopyVerified}, 0, a, 92, 4)
            Buffer.BlockCopy({Me.TargetItemsUpdatedInSource}, 0, a, 96, 4)
            Buffer.BlockCopy({Me.SourceItemsDeletedDueToTargetDeletion}, 0, a, 100, 4)
            Buffer.BlockCopy({Me.TotalItemsToProcess}, 0, a, 104, 4)
            Buffer.BlockCopy({Me.TotalItemsProcessed}, 0, a, 108, 4)
            Buffer.BlockCopy({Me.TotalItemsWithNoChanges}, 0, a, 112, 4)
            Buffer.BlockCopy({Me.TotalItemsSkipped}, 0, a, 116, 4)
            Buffer.BlockCopy({Me.TotalItemsFailed}, 0, a, 120, 4)
            Buffer.BlockCopy({Me.TotalCalendarItemsFixed}, 0, a, 124, 4)
            ' Ticks is a Long, so this copies 8 bytes, filling offsets 128–135.
            Buffer.BlockCopy({Me.Timestamp.Ticks}, 0, a, 128, 8)

            ' Offsets, not declaration order, set the layout. Source modify sits at 140 and target
            ' create at 144, and the reader in New(Bytes) must use the same offsets.
            Buffer.BlockCopy({Me.SourceItemCreateSkippedDeniedBySyncOption}, 0, a, 136, 4)
            Buffer.BlockCopy({Me.SourceItemModifySkippedDeniedBySyncOption}, 0, a, 140, 4)
            Buffer.BlockCopy({Me.TargetItemCreateSkippedDeniedBySyncOption}, 0, a, 144, 4)
            Buffer.BlockCopy({Me.TargetItemModifySkippedDeniedBySyncOption}, 0, a, 148, 4)
            Return a
        End Function

        ''' <summary>
        ''' Does not check the length. The buffer limits described on New(Bytes) apply.
        ''' </summary>
        Public Shared Function FromBytes(bytes As Byte()) As TaskCompleteStats
            Return New TaskCompleteStats(bytes)
        End Function

        ''' <summary>
        ''' Fixes how many bytes _Serializer writes and reads for a stats block. Changing it makes
        ''' stored records unreadable, because the reader takes exactly this many bytes.
        ''' </summary>
        Public Shared ReadOnly Property SizeOf As Integer
            Get
                Return 168
            End Get
        End Property
    End Class


    Public Class _Serializer
        Inherits ObjectSerializer(Of ServiceTaskItem)

        ''' <summary>
        ''' The write order here is the storage format, and FromBytes must read in exactly this
        ''' order. New fields can only go after StalledRestartCount, where older records simply end.
        ''' </summary>
        Public Overrides Function ToBytes(obj As ServiceTaskItem) As Byte()
            Using stream As New MemoryStream()
                Dim bw = New BinaryWriter(stream)
                ' Written length-prefixed. BinaryWriter throws on a Nothing string, so TaskName
                ' must be set before saving.
                bw.Write(obj.TaskName)
                bw.Write(CByte(obj.State))
                bw.Write(CByte(obj.LicenseState))
                bw.Write(obj.Created.Ticks)
                bw.Write(obj.Started.Ticks)
                bw.Write(obj.Stopped.Ticks)
                bw.Write(obj.StartOnOrAfter.Ticks)
                bw.Write(obj.QueuePosition)
                ' The literal 0 is an Integer, so it writes 4 bytes, matching the ReadInt32 the
                ' reader uses for the process Id.
                If obj.Process Is Nothing Then
                    bw.Write(0)
                Else
                    Try
                        ' Id and name are both read into locals before anything is written. If
                        ' either property throws, the catch writes only the 0 marker and never a
                        ' half entry.
                        Dim id As Integer = obj.Process.Id
                        Dim name As String = obj.Process.ProcessName
                        bw.Write(id)
                        bw.Write(name)
                    Catch ex As Exception
                        bw.Write(0)
                    End Try
                End If
                bw.Write(obj.SessionID.ToByteArray())
                ' SyncTask writes itself straight into the same MemoryStream, between the
                ' BinaryWriter fields. It must not be Nothing, since it is called without a check.
                obj.SyncTask.ToStream(stream)

                ' A one-byte flag, 0 for none and 1 for present, followed by exactly SizeOf bytes
                ' when present.
                If obj.CompletedStats Is Nothing Then
                    bw.Write(CByte(0))
                Else
                    bw.Write(CByte(1))
                    bw.Write(obj.CompletedStats.ToBytes)
                End If

                bw.Write(obj.ResetCount)
                bw.Write(obj.ReconnectCount)
                bw.Write(obj.CompletedCount)
                bw.Write(obj.ExitedCount)
                bw.Write(obj.CancelCount)
                bw.Write(obj.StalledRestartCount)

                ' ToArray returns only the bytes written, not the stream's whole internal buffer.
                Return stream.ToArray()

            End Using
        End Function

        Public Overrides Function FromBytes(bytes() As Byte) As ServiceTaskItem
            Dim obj As New ServiceTaskItem()

            ' Disposing the reader also closes the MemoryStream it wraps.
            Using stream = New BinaryReader(New MemoryStream(bytes))
                obj.TaskName = stream.ReadString()
                ' The byte is cast without checking that it is a defined WorkStatus member. The
                ' same holds for LicenseState.
                obj.State = CType(stream.ReadByte, WorkStatus)
                obj.LicenseState = CType(stream.ReadByte, LicenseStates)
                obj.Created = New Date(stream.ReadInt64())
                obj.Started = New Date(stream.ReadInt64())
                obj.Stopped = New Date(stream.ReadInt64())
                obj.StartOnOrAfter = New Date((stream.ReadInt64()))
                obj.QueuePosition = stream.ReadInt32()
                Dim id As Integer = stream.ReadInt32
                ' An Id of 0 means no process was saved, and in that case no name follows in the
                ' stream.
                If id <> 0 Then
                    Dim name As String = stream.ReadString()
                    Try
                        Dim p As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(id)
                        ' Comparing the name guards against a new, unrelated process that has been
                        ' given the recorded Id. If the names differ, or no process has that Id,
                        ' Process stays Nothing.
                        If p.ProcessName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                            obj.Process = p
                        End If
                    Catch ex As Exception
                        ' maybe the process has expired while we were preparing the object
                        ' otherwise unable to find it at the moment
                        ' possibly the id of a finished process is being reused
                    End Try
                End If
                obj.SessionID = New Guid(stream.ReadBytes(16))
                ' SyncTask reads from the underlying stream itself and leaves the position just
                ' past its own data, which is where the remaining fields begin.
                obj.SyncTask = MapiSyncTask.SyncTask.FromStream(stream.BaseStream)

                ' Records written before the stats flag end right after SyncTask. For them,
                ' CompletedStats stays Nothing and all six counters stay zero.
                If stream.BaseStream.Position < stream.BaseStream.Length Then
                    If stream.ReadByte <> 0 Then
                        ' Stats are loaded only when at least SizeOf (168) bytes remain. Otherwise
                        ' CompletedStats stays Nothing.
                        If stream.BaseStream.Length - stream.BaseStream.Position >= ServiceTaskItem.TaskCompleteStats.SizeOf Then
                            obj.CompletedStats = TaskCompleteStats.FromBytes(stream.ReadBytes(ServiceTaskItem.TaskCompleteStats.SizeOf))

                        End If
                    End If
                    ' Covers records that have the stats flag but end before the six retry
                    ' counters. Those counters keep their default of zero.
                    If stream.BaseStream.Position < stream.BaseStream.Length Then
                        obj.ResetCount = stream.ReadInt32
                        obj.ReconnectCount = stream.ReadInt32
                        obj.CompletedCount = stream.ReadInt32
                        obj.ExitedCount = stream.ReadInt32
                        obj.CancelCount = stream.ReadInt32
                        obj.StalledRestartCount = stream.ReadInt32
                    End If
                End If

                Return obj
            End Using
        End Function

    End Class

    Public Class _Descriptor
        Inherits ObjectDescriptor(Of ServiceTaskItem)

        Public Sub New()
            ' NameOf keeps these column strings in step with the property names if a property is
            ' renamed.
            MyBase.New({NameOf(State),
NameOf(QueuePosition),
NameOf(Started),
NameOf(Stopped),
NameOf(TaskName),
NameOf(StartOnOrAfter)})
            MyBase.Serializer = New _Serializer()
        End Sub

        Public Overrides ReadOnly Property DefaultSortColumn As String
            Get
                ' With QueuePosition as the default sort column, listings come back in queue order
                ' unless another column is asked for.
                Return NameOf(QueuePosition)
            End Get
        End Property

        Public Overrides Sub OnSetObjectID(objID As Guid, obj As ServiceTaskItem)
            ' Copies the store's ID into the task, so SyncTask.TaskID always equals the stored
            ' object's ID. SyncTask must already be set when the store assigns the ID.
            obj.SyncTask.TaskID = objID
        End Sub
    End Class

    ''' <summary>
    ''' Creates a new descriptor, and with it a new serializer, on every read of this property.
    ''' </summary>
    Public Shared ReadOnly Property Descriptor As _Descriptor
        Get
            Return New _Descriptor
        End Get
    End Property

End Class

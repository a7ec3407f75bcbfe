Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Runs queued delegates in FIFO order on a fixed set of background MTA threads. _blocker holds
''' back callers that are queueing work, and _idleEvent tracks when the queue is empty.
''' </summary>
Public Class MapiThreadPool
    Implements IDisposable

#Disable Warning IDE1006 ' Naming Styles
    Private _workQueue As New ConcurrentQueue(Of (d As [Delegate], args As Object()))
    Private _threads As New List(Of Thread)
    Private _exiting As Boolean
    Private disposedValue As Boolean   ' To detect redundant calls
#Enable Warning IDE1006 ' Naming Styles

    Private ReadOnly _workLocker As New Object
    ''' <summary>
    ''' Both events start set, so nothing is blocked and the pool counts as idle before any work
    ''' arrives.
    ''' </summary>
    Private ReadOnly _blocker As New ManualResetEventSlim(True, 100)
    Private ReadOnly _idleEvent As New ManualResetEventSlim(True, 100)
    Public Sub New(threadCount As Integer)
        For i = 1 To threadCount
            Dim newThread As New Thread(AddressOf threadWorker)
            With newThread
                .Name = $"Mapi.NET.MapiThreadPool.threadWorker.{i}"
                .IsBackground = True
                .SetApartmentState(ApartmentState.MTA)
                .Start()
            End With
            _threads.Add(newThread)
        Next
    End Sub
    Public Function WaitForQueueIdle(cancel As CancellationToken) As Boolean
        Do
            Try
                _idleEvent.Wait(cancel)
            Catch ex As OperationCanceledException
                Return False
            Catch ex As Exception

            End Try
            ' Joining the current thread never completes, so this always pauses the full 250 ms.
            ' The queue is then checked again, because the idle event can be set while another
            ' caller is adding work.
            Thread.CurrentThread.Join(250)
        Loop Until _workQueue.IsEmpty
        Return True
    End Function

    ''' <summary>
    ''' waits for the queue to be empty and the work threads to be idle. NOTE: 3/6/2020 CAUTION.. you can get hard to diagnose deadlocks by calling this method.
    ''' </summary>
    ''' <param name="timeoutMS">A timeout value in milliseconds or zero if no timeout</param>
    ''' <returns>True if the work queue is empty even after waiting for idle</returns>
    Public Function WaitForQueueIdle(Optional timeoutMS As UInt32 = 0) As Boolean
        Dim useTimeOut = timeoutMS <> 0
        Dim timeLeft As Int64 = timeoutMS
        Dim timer = Stopwatch.StartNew()
        Do
            If useTimeOut Then
                If Not _idleEvent.Wait(CInt(Math.Min(timeLeft, Integer.MaxValue))) Then Return False
            Else
                _idleEvent.Wait()
            End If
            Thread.CurrentThread.Join(250)
            If useTimeOut Then
                ' Both the 250 ms pauses and the time spent blocked in Wait count toward the
                ' timeout. For example, 600 ms returns False on the third pass, when the remaining
                ' time drops to about -150.
                timeLeft = timeoutMS - timer.ElapsedMilliseconds
                If timeLeft < 0 Then Return False
            End If
        Loop Until _workQueue.IsEmpty
        Return True
    End Function

    Public Property BlockNewWorkNow As Boolean
    ''' <summary>
    ''' Zero means no limit. Otherwise the caller whose item brings the count up to this value
    ''' blocks until a worker finishes an item and leaves fewer behind.
    ''' </summary>
    Public Property BlockWhenQueueAtOrOver As Integer
    Public Sub ShutdownPool()
        ' Work still in the queue is discarded, not run. This waits until every worker has
        ' stopped, including any worker in the middle of a long item.
        If _exiting Then Exit Sub
        _exiting = True
        SyncLock _workLocker
            Monitor.PulseAll(_workLocker)
        End SyncLock

#Disable Warning BC42016 ' Conversion from 'Boolean' to 'Long' is not allowed.
        Do While _workQueue.Count
#Enable Warning BC42016 ' Conversion from 'Boolean' to 'Long' is not allowed.
            _workQueue.TryDequeue(Nothing)
        Loop

#Disable Warning BC42016 ' Conversion from 'Boolean' to 'Long' is not allowed.
        Do While _threads.Count
#Enable Warning BC42016 ' Conversion from 'Boolean' to 'Long' is not allowed.
            If (_threads.First.ThreadState And Not ThreadState.Background) = ThreadState.Stopped Then _threads.Remove(_threads.First)
        Loop
        _blocker.Dispose()
        _idleEvent.Dispose()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _workQueue.Count
        End Get
    End Property
    Public Function Reset() As Boolean
        If Not _workQueue.IsEmpty Then Return False
        ' Idle workers are in WaitSleepJoin, so only a worker that is actually running an item
        ' makes this fail.
        If _threads.Any(Function(__) (__.ThreadState And Not ThreadState.Background) = ThreadState.Running) Then Return False
        _blocker.Set()
        _idleEvent.Set()
        Return True
    End Function

    Public Sub QueueWork(work As Action)
        QueueWork(work, Nothing)
    End Sub
    Public Sub QueueWork(work As Action, cancel As CancellationToken)
        ' Marks the pool not idle before anything is queued, so a waiter cannot see idle before
        ' this item is enqueued.
        _idleEvent.Reset()
        If BlockNewWorkNow Then
            Try
                _blocker.Wait(cancel)
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
            End Try
        End If
        If Not cancel = Nothing AndAlso cancel.IsCancellationRequested Then Exit Sub
        _workQueue.Enqueue((work, Nothing))
        If Not BlockWhenQueueAtOrOver = Nothing Then
            If _workQueue.Count >= BlockWhenQueueAtOrOver Then
                _blocker.Reset()
                SyncLock _workLocker
                    Monitor.PulseAll(_workLocker)
                End SyncLock
                ' This wait ignores the token, and the item is already queued by this point.
                _blocker.Wait()
            End If
        End If

        ' If cancelled here, the item stays queued and no further pulse is sent for it.
        If Not cancel = Nothing AndAlso cancel.IsCancellationRequested Then Exit Sub
        SyncLock _workLocker
            Monitor.PulseAll(_workLocker)
        End SyncLock
    End Sub

    Public Sub QueueWork(work As [Delegate], ParamArray Args() As Object)
        ' A leading CancellationToken becomes the cancel argument and is not passed to the
        ' delegate.
        If Args IsNot Nothing AndAlso Args.Length AndAlso TypeOf Args(0) Is CancellationToken Then
            QueueWork(work, CType(Args(0), CancellationToken), Args.Skip(1).ToArray)
        Else
            QueueWork(work, Nothing, Args)
        End If
    End Sub
    Public Sub QueueWork(work As [Delegate], cancel As CancellationToken, ParamArray Args() As Object)
        ' This count check applies only to work given as a Delegate; the Action overloads skip it.
        If Not Args.Length = work.Method.GetParameters.Length Then
            Throw New ArgumentOutOfRangeException("The count of Args does not match the number of method parameters for the delegated method.")
        End If
        _idleEvent.Reset()
        If BlockNewWorkNow Then
            Try
                _blocker.Wait(cancel)
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
            End Try
        End If
        If Not cancel = Nothing AndAlso cancel.IsCancellationRequested Then Exit Sub
        _workQueue.Enqueue((work, Args))

        If Not BlockWhenQueueAtOrOver = Nothing Then
            If _workQueue.Count >= BlockWhenQueueAtOrOver Then
                _blocker.Reset()
                SyncLock _workLocker
                    Monitor.PulseAll(_workLocker)
                End SyncLock
                _blocker.Wait()
            End If
        End If
        If Not cancel = Nothing AndAlso cancel.IsCancellationRequested Then Exit Sub
        SyncLock _workLocker
            Monitor.PulseAll(_workLocker)
        End SyncLock
    End Sub

    Private Sub threadWorker()
        Mapi.NET.Utils.Utils.Initialize(False)
        While Not _exiting
            Dim work As (d As [Delegate], args As Object())
            If _workQueue.TryDequeue(work) Then
                Try
                    If work.args Is Nothing Then
                        ' The Finally runs even when the work throws; the exception is not caught
                        ' here.
                        work.d.DynamicInvoke()
                    Else
                        work.d.DynamicInvoke(work.args)
                        work.args = Nothing
                    End If
                Finally
                    ' When the limit is zero, Count < 0 is never true, so callers held by
                    ' BlockNewWorkNow are released only by Reset.
                    If _workQueue.Count < BlockWhenQueueAtOrOver Then _blocker.Set()
                    ' Idle means only that the queue is empty; other workers may still be running
                    ' items.
                    If _workQueue.IsEmpty Then _idleEvent.Set()
                End Try
            Else
                SyncLock _workLocker
#Disable Warning BC42016 ' Conversion from 'Boolean' to 'Long' is not allowed.
                    ' Monitor.Wait returns False on its 5 s timeout. The loop exits only on a
                    ' pulse, or on shutdown, which is checked every 5 s.
                    Do While Not Monitor.Wait(_workLocker, 5000)
#Enable Warning BC42016 ' Conversion from 'Boolean' to 'Long' is not allowed.
                        If (_exiting) Then Exit Do
                    Loop
                End SyncLock
            End If
        End While
        Mapi.NET.Utils.Utils.Uninitialize(False)
    End Sub


    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' uninitialize
                ShutdownPool()
            End If
        End If
        Me.disposedValue = True
    End Sub
#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The caller gets no Task to await and cannot observe completion or exceptions, except that
    ''' the Delegate overload throws an argument-count mismatch to the caller.
    ''' </summary>
    Public Async Sub WaitForQueueIdleAsync(Optional cancel As CancellationToken = Nothing)
        Await Task.Run(Sub() WaitForQueueIdle(cancel))
    End Sub
    Public Async Sub QueueWorkAsync(work As Action, Optional cancel As CancellationToken = Nothing)
        ' The token only stops Task.Run from starting; QueueWork itself receives no token.
        Await Task.Run(Sub() QueueWork(work), cancel)
    End Sub
    Public Sub QueueWorkAsync(work As [Delegate], ParamArray args() As Object)
        Dim cancel As CancellationToken = Nothing
        If args IsNot Nothing AndAlso args.Length AndAlso TypeOf args(0) Is CancellationToken Then
            cancel = CType(args(0), CancellationToken)
            args = args.Skip(1).ToArray
        End If
        ' The count is checked on the caller's thread, so a mismatch is thrown to the caller.
        If Not args.Length = work.Method.GetParameters.Length Then
            Throw New ArgumentOutOfRangeException("The count of Args does not match the number of method parameters for the delegated method.")
        End If
        Task.Run(Sub() QueueWork(work, cancel, args))
    End Sub

End Class

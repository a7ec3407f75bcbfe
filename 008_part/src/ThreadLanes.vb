' Runs one action on a fixed pool of background threads called lanes, numbered 1 to
' MaximumLaneCount (at most 63). The constructor creates every lane thread and blocks until each
' has registered its number. Each lane then waits on its own monitor. Start, and later
' IncreaseLanes, wake lanes in ascending number. A woken lane runs the action once, retrying after
' exceptions unless a handler aborts it, and then waits again. A 64-bit mask records which lanes
' are running. Stop sets a flag and blocks until every lane thread has exited.
Imports System.Collections.Concurrent
Imports System.Threading

Public Class ThreadLanes
    ''' <summary>
    ''' Setting AbortThread to True ends the lane's thread; otherwise the action is retried at once.
    ''' </summary>
    Public Event LaneException(ByVal LaneNumber As Integer, ByVal Ex As Exception, ByRef AbortThread As Boolean)
    ''' <summary>
    ''' Setting CloseThread to True ends the lane's thread; otherwise the lane goes back to waiting.
    ''' </summary>
    Public Event LaneActionCompleted(ByVal LaneNumber As Integer, ByRef CloseThread As Boolean)

    Public Event AllLanesClosed()

    ''' <summary>
    ''' Shared by all instances; it maps each lane thread's id to its number so LaneNumber works
    ''' from inside the action.
    ''' </summary>
    Private Shared _laneNumbers As New ConcurrentDictionary(Of Guid, Integer)

    <ThreadStatic()>
    Private Shared _laneID As Guid
    ''' <summary>
    ''' Both arrays are indexed directly by lane number; element 0 is unused.
    ''' </summary>
    Private _laneLocks() As Object
    Private _laneWoken() As Boolean
    Private _threadLanes As List(Of Thread)
    ''' <summary>
    ''' Lanes are woken in ascending order, so lanes 1 to this value are the ones requested.
    ''' </summary>
    Private _requestedLaneCount As Integer
    Private _stopAll As Boolean


    Private _laneAction As Action
    Private _startRsvp As CountdownEvent
    Private _stoppingRsvp As CountdownEvent

    Private _allLanesCompleteRsvp As CountdownEvent

    Private _started As Boolean


    ''' <summary>
    ''' Bit n is set while lane n runs its action; the 63-lane cap keeps 1UL &lt;&lt; n inside 64
    ''' bits.
    ''' </summary>
    Private _activeLanes As UInt64


    Public Sub New(ByVal InitialActiveLanes As Integer, ByVal MinimumLaneCount As Integer, ByVal MaximumLaneCount As Integer,
                   ByVal ActionToRun As Action, Optional ByVal CreateMTAThreads As Boolean = False)
        If MaximumLaneCount > 63 Then
            Throw New ArgumentOutOfRangeException("MaximumLaneCount cannot be greater than 63")
        End If
        Me.InitialActiveLanes = InitialActiveLanes
        If InitialActiveLanes > MaximumLaneCount Then
            Throw New ArgumentOutOfRangeException("InitialActiveLanes", String.Format("{0} cannot be greater than {1}", NameOf(InitialActiveLanes), NameOf(MaximumLaneCount)))
        End If
        Me.MinimumLaneCount = MinimumLaneCount
        If MinimumLaneCount > MaximumLaneCount Then
            Throw New ArgumentOutOfRangeException("MinimumLaneCount", String.Format("{0} cannot be greater than {1}", NameOf(MinimumLaneCount), NameOf(MaximumLaneCount)))
        End If
        Me.MaximumLaneCount = MaximumLaneCount

        _laneAction = ActionToRun

        _threadLanes = New List(Of Thread)
        ' An upper bound of MaximumLaneCount gives MaximumLaneCount + 1 elements, so lane numbers
        ' need no offset.
        ReDim _laneLocks(MaximumLaneCount)
        ReDim _laneWoken(MaximumLaneCount)
        For i = 0 To MaximumLaneCount
            _laneLocks(i) = New Object()
        Next
        ' Each lane signals _startRsvp once after registering and _stoppingRsvp once as it exits.
        _startRsvp = New CountdownEvent(MaximumLaneCount)
        _stoppingRsvp = New CountdownEvent(MaximumLaneCount)
        For i = 1 To MaximumLaneCount
            With New Thread(AddressOf ThreadLane)
                .Name = $"MapiDataSync.ThreadLanes.ThreadLane.{i}"
                .IsBackground = True
                If CreateMTAThreads Then
                    .SetApartmentState(ApartmentState.MTA)
                End If
                .Start(i)
            End With

        Next
        ' After this, every lane has registered, though a lane may not yet be inside Monitor.Wait.
        _startRsvp.Wait()

    End Sub

    Property InitialActiveLanes As Integer
    Property MinimumLaneCount As Integer
    Property MaximumLaneCount As Integer
    ReadOnly Property ActiveLaneCount As Integer
        Get
            ' Returns the highest running lane number, not the count of set bits; with lanes 1 and
            ' 3 running it returns 3.
            For i = MaximumLaneCount To 1 Step -1
                If _activeLanes And (1UL << i) Then
                    Return i
                End If
            Next
            Return 0
        End Get
    End Property

    Property WaitMillisecondsBetweenLaneChanges As Integer

    Sub Start()
        If Not _started Then
            IncreaseLanes(MinimumLaneCount)
            _started = True
        End If
    End Sub
    Sub [Stop]()
        ' Lanes see the flag within their 5-second wait timeout or after finishing the current
        ' action.
        _stopAll = True
        _stoppingRsvp.Wait()
    End Sub


    Sub IncreaseLanes(Optional IncreaseBy As Integer = 1)
        For i = 1 To IncreaseBy
            ' With MaximumLaneCount 4, a requested count of 3 and IncreaseBy 2, only lane 4 is
            ' woken.
            If _requestedLaneCount + 1 > MaximumLaneCount Then
                Exit For
            Else
                Interlocked.Increment(_requestedLaneCount)
                'Don't try and increment a lane until the requested has started (if it wasn't previously active):
                Do While Not _laneWoken(_requestedLaneCount)
                    ' A pulse is lost if the lane is not yet inside Monitor.Wait, so it is
                    ' repeated until the lane reports that it woke.
                    SyncLock _laneLocks(_requestedLaneCount)
                        Monitor.Pulse(_laneLocks(_requestedLaneCount))
                    End SyncLock
                    ' Any nonzero value counts as True and paces the repeated pulses.
                    If WaitMillisecondsBetweenLaneChanges Then
                        Threading.Thread.Sleep(WaitMillisecondsBetweenLaneChanges)
                    End If

                Loop
            End If
        Next
    End Sub
    Sub DecreaseLanes(Optional DecreaseBy As Integer = 1)
        For i = 1 To DecreaseBy
            ' Never reduces the requested count below MinimumLaneCount.
            If _requestedLaneCount <= MinimumLaneCount Then
                Exit For
            End If
            ' Clears only the mask bit; the lane's thread is neither pulsed nor interrupted.
            _activeLanes = _activeLanes And Not (1UL << _requestedLaneCount)
            If Interlocked.Decrement(_requestedLaneCount) = 0 Then
                Exit For
            End If
        Next
    End Sub

    Shared ReadOnly Property LaneNumber As Integer
        Get
            ' Looks up the calling thread's number, so it is meaningful only on a lane thread.
            Return _laneNumbers(_laneID)
        End Get
    End Property

    Private Sub ThreadLane(ByVal laneNumber As Integer)
        _laneID = Guid.NewGuid()
        _laneNumbers(_laneID) = laneNumber
        _startRsvp.Signal()

        Do While Not _stopAll
            SyncLock _laneLocks(laneNumber)
                ' Wait returns False on a 5-second timeout and True on a pulse; timeouts loop
                ' unless Stop was called.
                Do While Not Monitor.Wait(_laneLocks(laneNumber), 5000)
                    If _stopAll Then
                        Exit Do
                    End If

                Loop
                _laneWoken(laneNumber) = True
                _activeLanes = _activeLanes Or (1UL << laneNumber)
            End SyncLock
            If _stopAll Then
                Exit Do
            End If
            While True
                Dim CloseThread As Boolean
                Dim Abort As Boolean
                Try
                    ' DynamicInvoke wraps exceptions thrown by the action in
                    ' TargetInvocationException before they reach the handler.
                    _laneAction.DynamicInvoke()
                    RaiseEvent LaneActionCompleted(laneNumber, CloseThread)

                    If CloseThread Then
                        Exit Do
                    End If
                Catch ex As Exception
                    RaiseEvent LaneException(laneNumber, ex, Abort)
                    If Abort Then
                        Exit Do
                    End If
                    Continue While
                End Try
                Exit While
            End While

            ' After a successful run the lane is marked idle, so IncreaseLanes will pulse it
            ' again.
            _activeLanes = _activeLanes And Not (1UL << laneNumber)
            _laneWoken(laneNumber) = False
        Loop
        _activeLanes = _activeLanes And Not (1UL << laneNumber)

        _stoppingRsvp.Signal()

        ' Whichever exiting lane sees an empty mask raises the event, possibly more than one lane.
        If _activeLanes = 0 Then
            RaiseEvent AllLanesClosed()
        End If

    End Sub


End Class

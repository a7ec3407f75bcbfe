' Measures TCP traffic between the running process (plus any extra process IDs) and two groups of
' server addresses, a source side and a target side, by listening to kernel TCP/IP send and
' receive events through a TraceEvent session. Host names are resolved to addresses when they are
' registered and then re-resolved in the background for about thirty seconds, and a binding hook
' adds addresses when it reports a server connection. Start launches a thread that opens the
' session, and that thread starts a second one that turns the byte counters into per-second bit
' rates and five-, thirty- and sixty-second rolling averages, exposed as read-only properties.
' Stop detaches the handlers and ends the session, which also ends the rate thread; Dispose
' releases the session and the hook.
Imports System.ComponentModel.Design
Imports System.Diagnostics.Eventing.Reader
Imports System.Linq.Expressions
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Diagnostics.Tracing
Imports Microsoft.Diagnostics.Tracing.Parsers
Imports Microsoft.Diagnostics.Tracing.Parsers.Kernel
Imports Microsoft.Diagnostics.Tracing.Session

Namespace Utils

    ''' <summary>
    ''' Each instance keeps its own counters and address sets, while session startup is coordinated
    ''' across instances and processes through one shared named mutex.
    ''' </summary>
    Public Class MapiEtwNetworkMonitor
        Implements IDisposable

        Private _etwStart As Date
        ''' <summary>
        ''' The live session, set only after the kernel provider has been enabled; Stop uses it to
        ''' detach handlers and end event processing.
        ''' </summary>
        Private _sess As TraceEventSession
        Private _eventThread As Threading.Thread
        Private _bpsThread As Threading.Thread
        ''' <summary>
        ''' ID of the running process, captured when the session thread starts; its events always
        ''' pass the process filter.
        ''' </summary>
        Private _procID As Integer
        ''' <summary>
        ''' Extra process IDs whose traffic also counts; AddProcess, RemoveProcess and
        ''' IsAdditionalPID lock this set itself, because event callbacks read it while callers
        ''' change it.
        ''' </summary>
        Private _additionalPIDs As New HashSet(Of Integer)
        ''' <summary>
        ''' Flat set of all source-side addresses that the event handlers match against. Writers and
        ''' AddrSetContains lock this set object, and the constructor replaces the instance before
        ''' any refresh work is queued, so later locks all use the same object.
        ''' </summary>
        Private _srcExchServerAddr As New HashSet(Of IPAddress)
        Private _dstExchServerAddr As New HashSet(Of IPAddress)
        ''' <summary>
        ''' Maps each registered source host name to the addresses gathered for it, so
        ''' RemoveSourceServer can take exactly those addresses out of the flat set; the presence of
        ''' a key also keeps that name's background refresh running.
        ''' </summary>
        Private _srcExchServerNames As New Concurrent.ConcurrentDictionary(Of String, HashSet(Of IPAddress))
        Private _dstExchServerNames As New Concurrent.ConcurrentDictionary(Of String, HashSet(Of IPAddress))
        ''' <summary>
        ''' Names given to the constructor; the source name also labels both worker threads.
        ''' </summary>
        Private _srcExchServerName, _dstExchServerName As String
        ''' <summary>
        ''' Cumulative byte counters, raised with Interlocked.Add by the event callbacks and sampled
        ''' once per second by the rate thread.
        ''' </summary>
        Private _srcBytesSent As Long
        Private _dstBytesSent As Long
        Private _srcBytesRecv As Long
        Private _dstBytesRecv As Long
        ''' <summary>
        ''' True from session creation until Stop. The rate thread polls it with Volatile.Read to
        ''' know when to exit, and StartEtwSession returns early if it is already set.
        ''' </summary>
        Private _sessStarted As Boolean
        Private _prevTs As Date
        ''' <summary>
        ''' Most recent one-second source-side bit rates, received and sent.
        ''' </summary>
        Private _srcBpsR, _srcBpsS As Double
        ''' <summary>
        ''' Ring buffers of per-second bit rates; their lengths of 5, 30 and 60 set the window
        ''' sizes, and the averaging properties take the mean of the whole array.
        ''' </summary>
        Private _src5secAvgR(4), _src30secAvgR(29), _src60secAvgR(59), _src5secAvgS(4), _src30secAvgS(29), _src60secAvgS(59) As Double
        Private _dstBpsR, _dstBpsS As Double
        ''' <summary>
        ''' Target-side counterparts, filled by the same loop using the same slot indices.
        ''' </summary>
        Private _dst5secAvgR(4), _dst30secAvgR(29), _dst60secAvgR(59), _dst5secAvgS(4), _dst30secAvgS(29), _dst60secAvgS(59) As Double
        ''' <summary>
        ''' Hook whose ServerConnect event is handled at the end of the class to pick up addresses
        ''' for names that are already registered.
        ''' </summary>
        Private WithEvents _bindingHook As MapiServerBindingHook
        ''' <summary>
        ''' Named mutex visible to every process on the machine; it is held while old sessions are
        ''' cleaned up and the new session is created, so these steps never run concurrently across
        ''' starters.
        ''' </summary>
        Private Shared __startupMutex As New Threading.Mutex(False, "Ellerix-KernelEtwTrace-Mutex")

        ''' <summary>
        ''' Adding a PID that is already present has no effect because the set ignores duplicates;
        ''' callbacks see the change from the next event on.
        ''' </summary>
        Public Sub AddProcess(PID As Integer)
            SyncLock _additionalPIDs
                _additionalPIDs.Add(PID)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removing a PID that is not present changes nothing.
        ''' </summary>
        Public Sub RemoveProcess(PID As Integer)
            SyncLock _additionalPIDs
                _additionalPIDs.Remove(PID)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Registers a source server from binding info. The host name gets an entry even when no
        ''' addresses are given, and the given addresses go into both the per-name set and the flat
        ''' match set. A pool thread then re-resolves the name once a second, up to 30 times, adding
        ''' only IPv4 results.
        ''' </summary>
        Public Sub AddSourceServerInfo(ByVal ServerInfo As ServerBindingInfo)
            If ServerInfo IsNot Nothing Then
                ' ContainsKey followed by TryAdd: if another thread adds the name in between,
                ' TryAdd just returns False and the existing set is kept.
                If Not _srcExchServerNames.ContainsKey(ServerInfo.Server.HostName) Then
                    _srcExchServerNames.TryAdd(ServerInfo.Server.HostName, New HashSet(Of IPAddress))
                End If

                If ServerInfo.Server.AddressList IsNot Nothing Then
                    If ServerInfo.Server.AddressList.Length > 0 Then
                        ' The lock on the flat set also guards the per-name HashSet, which has no
                        ' locking of its own.
                        SyncLock _srcExchServerAddr
                            For Each ip In ServerInfo.Server.AddressList
                                _srcExchServerNames(ServerInfo.Server.HostName).Add(ip)
                                ' HashSet.Add returns True only for an address not yet present, so
                                ' each address is logged once.
                                If _srcExchServerAddr.Add(ip) Then
                                    Debug.WriteLine($"Source Server Addr: {ip}")
                                End If
                            Next
                        End SyncLock

                        ' The lambda below captures this local string for its lookups and map
                        ' checks.
                        Dim serverName As String = ServerInfo.Server.HostName
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   ' Counts down from 30, so the refresh makes at most
                                                                   ' 30 lookups, each followed by a one-second sleep,
                                                                   ' and stops earlier if the name is removed.
                                                                   For updCntr As Integer = 30 To 1 Step -1
                                                                       ' The lookup runs outside the lock, so a slow DNS
                                                                       ' query does not hold up event callbacks that check
                                                                       ' the address set.
                                                                       Dim addrList As IPAddress() = LookUpForRefresh(serverName)
                                                                       SyncLock _srcExchServerAddr
                                                                           ' The refresh ends once the name has been removed.
                                                                           If Not _srcExchServerNames.ContainsKey(serverName) Then Exit For
                                                                           For Each ip In addrList
                                                                               ' Only IPv4 addresses from the refresh are added,
                                                                               ' whereas the initial address list is added whatever
                                                                               ' its family.
                                                                               If ip.AddressFamily = AddressFamily.InterNetwork Then
                                                                                   _srcExchServerNames(serverName).Add(ip)
                                                                                   If _srcExchServerAddr.Add(ip) Then
                                                                                       Debug.WriteLine($"Source Server Addr: {ip}")
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                       End SyncLock
                                                                       ' The sleep is outside the lock, and leaving the
                                                                       ' loop with Exit For inside the SyncLock still
                                                                       ' releases the lock.
                                                                       Threading.Thread.Sleep(1000)
                                                                   Next
                                                               End Sub)
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Target-side mirror of AddSourceServerInfo, using _dstExchServerNames and
        ''' _dstExchServerAddr with the same 30-round IPv4 refresh.
        ''' </summary>
        Public Sub AddTargetServerInfo(ByVal ServerInfo As ServerBindingInfo)
            If ServerInfo IsNot Nothing Then
                If Not _dstExchServerNames.ContainsKey(ServerInfo.Server.HostName) Then
                    _dstExchServerNames.TryAdd(ServerInfo.Server.HostName, New HashSet(Of IPAddress))
                End If
                If ServerInfo.Server.AddressList IsNot Nothing Then
                    If ServerInfo.Server.AddressList.Length > 0 Then
                        SyncLock _dstExchServerAddr
                            For Each ip In ServerInfo.Server.AddressList
                                _dstExchServerNames(ServerInfo.Server.HostName).Add(ip)
                                If _dstExchServerAddr.Add(ip) Then
                                    Debug.WriteLine($"Target Server Addr: {ip}")
                                End If
                            Next
                        End SyncLock

                        Dim serverName As String = ServerInfo.Server.HostName
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   For updCntr As Integer = 30 To 1 Step -1
                                                                       Dim addrList As IPAddress() = LookUpForRefresh(serverName)
                                                                       SyncLock _dstExchServerAddr
                                                                           If Not _dstExchServerNames.ContainsKey(serverName) Then Exit For
                                                                           For Each ip In addrList
                                                                               If ip.AddressFamily = AddressFamily.InterNetwork Then
                                                                                   _dstExchServerNames(serverName).Add(ip)
                                                                                   If _dstExchServerAddr.Add(ip) Then
                                                                                       Debug.WriteLine($"Target Server Addr: {ip}")
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                       End SyncLock
                                                                       Threading.Thread.Sleep(1000)
                                                                   Next
                                                               End Sub)
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Registers a source server by name. The name is entered first and then resolved with
        ''' Dns.GetHostEntry; if the lookup throws, the method returns with the empty entry already
        ''' in place, so the name stays registered and ServerConnect can still fill it, but no
        ''' refresh is queued.
        ''' </summary>
        Public Sub AddSourceServer(SourceExchangeServerName As String)
            If Not String.IsNullOrEmpty(SourceExchangeServerName) Then
                If Not _srcExchServerNames.ContainsKey(SourceExchangeServerName) Then
                    _srcExchServerNames.TryAdd(SourceExchangeServerName, New HashSet(Of IPAddress))
                End If
                Dim sourceExchangeServerAddr As IPHostEntry
                Try
                    sourceExchangeServerAddr = Dns.GetHostEntry(SourceExchangeServerName)
                Catch ex As System.Exception
                    Exit Sub
                End Try
                If sourceExchangeServerAddr.AddressList IsNot Nothing Then
                    If sourceExchangeServerAddr.AddressList.Length > 0 Then
                        SyncLock _srcExchServerAddr
                            For Each ip In sourceExchangeServerAddr.AddressList
                                _srcExchServerNames(SourceExchangeServerName).Add(ip)
                                If _srcExchServerAddr.Add(ip) Then
                                    Debug.WriteLine($"Source Server Addr: {ip}")
                                End If
                            Next
                        End SyncLock

                        ' Same 30-round background refresh as in AddSourceServerInfo, keyed by
                        ' this name.
                        Dim serverName As String = SourceExchangeServerName
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   For updCntr As Integer = 30 To 1 Step -1
                                                                       Dim addrList As IPAddress() = LookUpForRefresh(serverName)
                                                                       SyncLock _srcExchServerAddr
                                                                           If Not _srcExchServerNames.ContainsKey(serverName) Then Exit For
                                                                           For Each ip In addrList
                                                                               If ip.AddressFamily = AddressFamily.InterNetwork Then
                                                                                   _srcExchServerNames(serverName).Add(ip)
                                                                                   If _srcExchServerAddr.Add(ip) Then
                                                                                       Debug.WriteLine($"Source Server Addr: {ip}")
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                       End SyncLock
                                                                       Threading.Thread.Sleep(1000)
                                                                   Next
                                                               End Sub)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Target-side mirror of AddSourceServer, including the early return after a failed lookup
        ''' that leaves an empty registered entry.
        ''' </summary>
        Public Sub AddTargetServer(TargetExchangeServerName As String)
            If Not String.IsNullOrEmpty(TargetExchangeServerName) Then
                If Not _dstExchServerNames.ContainsKey(TargetExchangeServerName) Then
                    _dstExchServerNames.TryAdd(TargetExchangeServerName, New HashSet(Of IPAddress))
                End If
                Dim targetExchangeServerAddr As IPHostEntry
                Try
                    targetExchangeServerAddr = Dns.GetHostEntry(TargetExchangeServerName)
                Catch ex As System.Exception
                    Exit Sub
                End Try
                If targetExchangeServerAddr.AddressList IsNot Nothing Then
                    If targetExchangeServerAddr.AddressList.Length > 0 Then
                        SyncLock _dstExchServerAddr
                            For Each ip In targetExchangeServerAddr.AddressList
                                _dstExchServerNames(TargetExchangeServerName).Add(ip)
                                If _dstExchServerAddr.Add(ip) Then
                                    Debug.WriteLine($"Target Server Addr: {ip}")
                                End If
                            Next
                        End SyncLock

                        Dim serverName As String = TargetExchangeServerName
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   For updCntr As Integer = 30 To 1 Step -1
                                                                       Dim addrList As IPAddress() = LookUpForRefresh(serverName)
                                                                       SyncLock _dstExchServerAddr
                                                                           If Not _dstExchServerNames.ContainsKey(serverName) Then Exit For
                                                                           For Each ip In addrList
                                                                               If ip.AddressFamily = AddressFamily.InterNetwork Then
                                                                                   _dstExchServerNames(TargetExchangeServerName).Add(ip)
                                                                                   If _dstExchServerAddr.Add(ip) Then
                                                                                       Debug.WriteLine($"Target Server Addr: {ip}")
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                       End SyncLock
                                                                       Threading.Thread.Sleep(1000)
                                                                   Next
                                                               End Sub)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Takes each address recorded under the name out of the flat set and then drops the name.
        ''' An address that is also listed under another source name leaves the flat set as well.
        ''' Once the key is gone, that name's refresh loop exits at its next round. Passing Nothing
        ''' to TryRemove discards the removed value.
        ''' </summary>
        Public Sub RemoveSourceServer(SourceExchangeServerName As String)
            If Not String.IsNullOrEmpty(SourceExchangeServerName) Then
                SyncLock _srcExchServerAddr
                    If _srcExchServerNames.ContainsKey(SourceExchangeServerName) Then
                        For Each ip In _srcExchServerNames(SourceExchangeServerName)
                            _srcExchServerAddr.Remove(ip)
                        Next
                    End If
                    _srcExchServerNames.TryRemove(SourceExchangeServerName, Nothing)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Target-side mirror of RemoveSourceServer, under the target set's lock.
        ''' </summary>
        Public Sub RemoveTargetServer(TargetExchangeServerName As String)
            If Not String.IsNullOrEmpty(TargetExchangeServerName) Then
                SyncLock _dstExchServerAddr
                    If _dstExchServerNames.ContainsKey(TargetExchangeServerName) Then
                        For Each ip In _dstExchServerNames(TargetExchangeServerName)
                            _dstExchServerAddr.Remove(ip)
                        Next
                    End If
                    _dstExchServerNames.TryRemove(TargetExchangeServerName, Nothing)
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Builds the monitor with optional source and target names. Each non-empty name is
        ''' resolved once, its addresses seed the per-name entry and replace the flat set, and a
        ''' 30-round refresh is queued for it. An empty name leaves that side with an empty set.
        ''' </summary>
        Public Sub New(SourceExchangeServerName As String, TargetExchangeServerName As String)
            _bindingHook = New MapiServerBindingHook
            _srcExchServerAddr = New HashSet(Of IPAddress)
            _dstExchServerAddr = New HashSet(Of IPAddress)

            If Not String.IsNullOrEmpty(SourceExchangeServerName) Then
                _srcExchServerName = SourceExchangeServerName
                Dim sourceExchangeServerAddr As IPHostEntry
                ' If the source lookup throws, the constructor returns at once: the name is not
                ' added to the map, and the target name is never processed, so the target side
                ' stays empty.
                Try
                    sourceExchangeServerAddr = Dns.GetHostEntry(SourceExchangeServerName)
                Catch ex As System.Exception
                    Exit Sub
                End Try
                If sourceExchangeServerAddr.AddressList IsNot Nothing Then
                    If sourceExchangeServerAddr.AddressList.Length > 0 Then
                        If Not _srcExchServerNames.ContainsKey(SourceExchangeServerName) Then
                            _srcExchServerNames.TryAdd(SourceExchangeServerName, New HashSet(Of IPAddress)(sourceExchangeServerAddr.AddressList))
                        End If
                        Debug.WriteLine($"Source Servers Addrs: {String.Join(";", sourceExchangeServerAddr.AddressList.Select(Function(__) __.ToString))}")
                        ' Replaces the set with one holding exactly the resolved addresses; this
                        ' happens before the refresh is queued, so the refresh locks the same
                        ' instance the handlers later read.
                        _srcExchServerAddr = New HashSet(Of IPAddress)(sourceExchangeServerAddr.AddressList)

                        Dim serverName As String = SourceExchangeServerName
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   For updCntr As Integer = 30 To 1 Step -1
                                                                       Dim addrList As IPAddress() = LookUpForRefresh(serverName)
                                                                       ' Same refresh loop as in the Add methods; it also
                                                                       ' stops early if RemoveSourceServer drops the name.
                                                                       SyncLock _srcExchServerAddr
                                                                           If Not _srcExchServerNames.ContainsKey(serverName) Then Exit For
                                                                           For Each ip In addrList
                                                                               If ip.AddressFamily = AddressFamily.InterNetwork Then
                                                                                   _srcExchServerNames(serverName).Add(ip)
                                                                                   If _srcExchServerAddr.Add(ip) Then
                                                                                       Debug.WriteLine($"Source Server Addr: {ip}")
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                       End SyncLock
                                                                       Threading.Thread.Sleep(1000)
                                                                   Next
                                                               End Sub)
                    End If
                End If

            Else
                _srcExchServerAddr = New HashSet(Of IPAddress)
            End If

            If Not String.IsNullOrEmpty(TargetExchangeServerName) Then
                _dstExchServerName = TargetExchangeServerName
                Dim targetExchangeServerAddr As IPHostEntry
                Try
                    ' A failed target lookup returns here, leaving the target side empty while the
                    ' source side keeps whatever it already gathered.
                    targetExchangeServerAddr = Dns.GetHostEntry(TargetExchangeServerName)
                Catch ex As System.Exception
                    Exit Sub
                End Try
                If targetExchangeServerAddr.AddressList IsNot Nothing Then
                    If targetExchangeServerAddr.AddressList.Length > 0 Then
                        If Not _dstExchServerNames.ContainsKey(TargetExchangeServerName) Then
                            _dstExchServerNames.TryAdd(TargetExchangeServerName, New HashSet(Of IPAddress)(targetExchangeServerAddr.AddressList))
                        End If
                        Debug.WriteLine($"Target Servers Addrs: {String.Join(";", targetExchangeServerAddr.AddressList.Select(Function(__) __.ToString))}")
                        _dstExchServerAddr = New HashSet(Of IPAddress)(targetExchangeServerAddr.AddressList)

                        Dim serverName As String = TargetExchangeServerName
                        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                   For updCntr As Integer = 30 To 1 Step -1
                                                                       Dim addrList As IPAddress() = LookUpForRefresh(serverName)
                                                                       SyncLock _dstExchServerAddr
                                                                           If Not _dstExchServerNames.ContainsKey(serverName) Then Exit For
                                                                           For Each ip In addrList
                                                                               If ip.AddressFamily = AddressFamily.InterNetwork Then
                                                                                   _dstExchServerNames(TargetExchangeServerName).Add(ip)
                                                                                   If _dstExchServerAddr.Add(ip) Then
                                                                                       Debug.WriteLine($"Target Server Addr: {ip}")
                                                                                   End If
                                                                               End If
                                                                           Next
                                                                       End SyncLock
                                                                       Threading.Thread.Sleep(1000)
                                                                   Next
                                                               End Sub)
                    End If
                End If

            Else
                _dstExchServerAddr = New HashSet(Of IPAddress)
            End If

        End Sub

        ''' <summary>
        ''' Resets the rates and ring buffers so the averages start from zero, merges any given
        ''' process IDs, and starts the session thread. It returns at once; errors during startup
        ''' are appended to a log file rather than thrown to the caller.
        ''' </summary>
        Public Sub Start(Optional ProcessIDsToMonitor As IEnumerable(Of Integer) = Nothing)
            _srcBpsR = 0
            _srcBpsS = 0
            ' Fresh arrays drop samples from an earlier run.
            _src5secAvgR = New Double(4) {}
            _src30secAvgR = New Double(29) {}
            _src60secAvgR = New Double(59) {}
            _src5secAvgS = New Double(4) {}
            _src30secAvgS = New Double(29) {}
            _src60secAvgS = New Double(59) {}
            _dstBpsR = 0
            _dstBpsS = 0
            _dst5secAvgR = New Double(4) {}
            _dst30secAvgR = New Double(29) {}
            _dst60secAvgR = New Double(59) {}
            _dst5secAvgS = New Double(4) {}
            _dst30secAvgS = New Double(29) {}
            _dst60secAvgS = New Double(59) {}
            ' IDs are added to the existing set, so IDs from earlier runs or from AddProcess
            ' remain.
            If ProcessIDsToMonitor IsNot Nothing Then
                For Each procID In ProcessIDsToMonitor
                    _additionalPIDs.Add(procID)
                Next
            End If

            _bindingHook.NameResolutionEnabled = True

            ' StartEtwSession blocks in Source.Process for the whole life of the session, so it
            ' runs on its own thread; as a background thread it does not keep the process alive.
            _eventThread = New Threading.Thread(AddressOf StartEtwSession)
            With _eventThread
                .Name = $"Mapi.NET.MapiEtwNetworkMonitor.EwsSession-{_srcExchServerName}"
                .Priority = Threading.ThreadPriority.AboveNormal
                .IsBackground = True
                .Start()
            End With
        End Sub

        ''' <summary>
        ''' Detaches the handlers first so no further events are counted. Stopping the session makes
        ''' Source.Process return, which lets StartEtwSession leave its Using block and dispose the
        ''' session, and clearing _sessStarted ends the rate loop within about a second. If the
        ''' session never started, only the hook switch is changed.
        ''' </summary>
        Public Sub [Stop]()
            If _sess IsNot Nothing Then
                If _sessStarted Then
                    RemoveHandler _sess.Source.Kernel.TcpIpRecv, AddressOf kernelTcpIpRecv
                    RemoveHandler _sess.Source.Kernel.TcpIpSend, AddressOf kernelTcpIpSend
                    _sess.Stop()
                    _sessStarted = False
                End If
            End If

            _bindingHook.NameResolutionEnabled = False

        End Sub

        ''' <summary>
        ''' Latest one-second sample in bits per second; zero until the first second has passed.
        ''' </summary>
        Public ReadOnly Property SrcBitsPerSec_Recv As Double
            Get
                Return _srcBpsR
            End Get
        End Property

        Public ReadOnly Property SrcBitsPerSec_Sent As Double
            Get
                Return _srcBpsS
            End Get
        End Property

        ''' <summary>
        ''' Mean over all five slots. Until five samples exist, unwritten slots count as zero; for
        ''' example, after two seconds at 800 bits/s the value is 1600 / 5 = 320.
        ''' </summary>
        Public ReadOnly Property SrcBitsPerSec_5SecAvg_Recv As Double
            Get
                Return (_src5secAvgR.Average)
            End Get
        End Property

        ''' <summary>
        ''' Sum of the received and sent averages over the same five-second window.
        ''' </summary>
        Public ReadOnly Property SrcBitsPerSec_5SecAvg_Total As Double
            Get
                Return (_src5secAvgR.Average) + (_src5secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property SrcBitsPerSec_30SecAvg_Total As Double
            Get
                Return (_src30secAvgR.Average) + (_src30secAvgS.Average)
            End Get
        End Property
        Public ReadOnly Property SrcBitsPerSec_60SecAvg_Total As Double
            Get
                Return (_src60secAvgR.Average) + (_src60secAvgS.Average)
            End Get
        End Property


        Public ReadOnly Property SrcBitsPerSec_30SecAvg_Recv As Double
            Get
                Return (_src30secAvgR.Average)
            End Get
        End Property

        Public ReadOnly Property SrcBitsPerSec_60SecAvg_Recv As Double
            Get
                Return (_src60secAvgR.Average)
            End Get
        End Property

        Public ReadOnly Property SrcBitsPerSec_5SecAvg_Sent As Double
            Get
                Return (_src5secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property SrcBitsPerSec_30SecAvg_Sent As Double
            Get
                Return (_src30secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property SrcBitsPerSec_60SecAvg_Sent As Double
            Get
                Return (_src60secAvgS.Average)
            End Get
        End Property

        ''' <summary>
        ''' The target-side properties below mirror the source-side ones, reading the _dst arrays
        ''' and rates.
        ''' </summary>
        Public ReadOnly Property DstBitsPerSec_Recv As Double
            Get
                Return _dstBpsR
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_Sent As Double
            Get
                Return _dstBpsS
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_5SecAvg_Recv As Double
            Get
                Return (_dst5secAvgR.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_5SecAvg_Total As Double
            Get
                Return (_dst5secAvgR.Average) + (_dst5secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_30SecAvg_Total As Double
            Get
                Return (_dst30secAvgR.Average) + (_dst30secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_60SecAvg_Total As Double
            Get
                Return (_dst60secAvgR.Average) + (_dst60secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_30SecAvg_Recv As Double
            Get
                Return (_dst30secAvgR.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_60SecAvg_Recv As Double
            Get
                Return (_dst60secAvgR.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_5SecAvg_Sent As Double
            Get
                Return (_dst5secAvgS.Average)
            End Get
        End Property

        Public ReadOnly Property DstBitsPerSec_30SecAvg_Sent As Double
            Get
                Return (_dst30secAvgS.Average)
            End Get
        End Property
        Public ReadOnly Property DstBitsPerSec_60SecAvg_Sent As Double
            Get
                Return (_dst60secAvgS.Average)
            End Get
        End Property


        ''' <summary>
        ''' Runs on the session thread. It takes the startup mutex, clears out leftover sessions
        ''' that share the name prefix, creates a kernel session named after this process ID, starts
        ''' the rate thread, releases the mutex, and then blocks processing events until Stop.
        ''' </summary>
        Private Sub StartEtwSession()

            ' Prevents a second session from starting while one is live on this instance.
            If _sessStarted Then Exit Sub
            _procID = Process.GetCurrentProcess.Id

            Try
                ' An AbandonedMutexException still grants ownership, so it is caught and execution
                ' continues while holding the mutex.
                __startupMutex.WaitOne()
            Catch ex As Threading.AbandonedMutexException
            End Try

            Dim activeNames As List(Of String) = TraceEventSession.GetActiveSessionNames()
            For Each name In activeNames
                If name.StartsWith("Mapi.NET.Network.Tracing.ETL.") Then
                    Dim pid As Integer
                    ' For example, "Mapi.NET.Network.Tracing.ETL.4120" splits on dots into six
                    ' parts, and part 5 is "4120". The prefix alone has five dots, so part 5
                    ' always exists; a non-numeric suffix leaves pid at 0.
                    Integer.TryParse(name.Split(New Char() {"."c})(5), pid)
                    ' With pid 0, the owner check is skipped and the session is stopped.
                    If pid <> 0 Then
                        Dim proc As Process = Nothing
                        Try
                            ' GetProcessById throws when no process has that ID; proc then stays
                            ' Nothing and the session is stopped below.
                            proc = Process.GetProcessById(pid)
                        Catch ex As Exception
                        End Try
                        ' A session whose owning process is running and whose main module name
                        ' starts with "PF" is left alone; every other matching session is stopped
                        ' and disposed.
                        If proc IsNot Nothing AndAlso proc.MainModule.ModuleName.StartsWith("PF") Then
                            Continue For
                        End If
                    End If
                    Try
                        ' A failure to attach to or stop an old session is appended to
                        ' UnhandledExceptions.txt in the application folder, and the scan moves on
                        ' to the next name.
                        Dim oldSess As TraceEventSession = TraceEventSession.GetActiveSession(name)
                        oldSess.Stop(True)
                        oldSess.Dispose()
                    Catch ex As System.Exception
                        IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt", $"{Now:s}:: {Process.GetCurrentProcess.ProcessName} - Current Method: MapiEtwNetworkMonitor.StartEtwSession{vbCrLf}{vbTab}{ex.ToString}{vbCrLf}{vbCrLf}{vbCrLf}")
                    End Try
                End If
            Next
            ' The name ends with this process ID, which is the part later starters parse to find
            ' the session's owner.
            Using sess As TraceEventSession = New Microsoft.Diagnostics.Tracing.Session.TraceEventSession("Mapi.NET.Network.Tracing.ETL." & Process.GetCurrentProcess.Id, TraceEventSessionOptions.Create)
                Try
                    ' Only the TCP/IP keyword is enabled. If enabling fails, the error is logged
                    ' and the mutex is released before returning, so other starters waiting on it
                    ' can go ahead; _sessStarted stays False and the Using block disposes the
                    ' session.
                    sess.EnableKernelProvider(KernelTraceEventParser.Keywords.NetworkTCPIP)
                Catch ex As System.Exception
                    IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt", $"{Now:s}:: {Process.GetCurrentProcess.ProcessName} - Current Method: MapiEtwNetworkMonitor.StartEtwSession{vbCrLf}{vbTab}{ex.ToString}{vbCrLf}{vbCrLf}{vbCrLf}")
                    __startupMutex.ReleaseMutex()
                    Exit Sub
                End Try
                ' Handlers are attached before Source.Process starts delivering events.
                AddHandler sess.Source.Kernel.TcpIpRecv, AddressOf kernelTcpIpRecv
                AddHandler sess.Source.Kernel.TcpIpSend, AddressOf kernelTcpIpSend

                _prevTs = DateTime.Now
                ' The session is published before the rate thread starts, so Stop can reach it
                ' from then on.
                _sess = sess
                _sessStarted = True

                Dim bpsThread As New Threading.Thread(Sub()

                                                          ' offset walks through 0..59 and wraps, one slot per
                                                          ' second.
                                                          Dim offset As Integer = 0

                                                          Do While Threading.Volatile.Read(_sessStarted)

                                                              ' Snapshot the counters, sleep, then subtract: the
                                                              ' difference is the bytes moved in the last second,
                                                              ' and multiplying by 8 gives bits. For example,
                                                              ' 125,000 bytes between snapshots gives 1,000,000
                                                              ' bits/s. The interval also includes loop overhead,
                                                              ' so it is slightly longer than one second.
                                                              Dim prevSrcBytesRecv As Long = _srcBytesRecv
                                                              Dim prevSrcBytesSent As Long = _srcBytesSent
                                                              Dim prevDstBytesRecv As Long = _dstBytesRecv
                                                              Dim prevDstBytesSent As Long = _dstBytesSent

                                                              Threading.Thread.Sleep(1000)

                                                              _srcBpsR = ((_srcBytesRecv - prevSrcBytesRecv) * 8)
                                                              _srcBpsS = ((_srcBytesSent - prevSrcBytesSent) * 8)

                                                              ' The same offset feeds all three windows. At offset
                                                              ' 37 the 5-second slot is 2, the 30-second slot is 7
                                                              ' and the 60-second slot is 37, and each write
                                                              ' overwrites the value from one window length
                                                              ' earlier.
                                                              _src5secAvgR(offset Mod 5) = _srcBpsR
                                                              _src30secAvgR(offset Mod 30) = _srcBpsR
                                                              ' offset itself indexes the 60-slot arrays, since it
                                                              ' never exceeds 59.
                                                              _src60secAvgR(offset) = _srcBpsR

                                                              _src5secAvgS(offset Mod 5) = _srcBpsS
                                                              _src30secAvgS(offset Mod 30) = _srcBpsS
                                                              _src60secAvgS(offset) = _srcBpsS

                                                              _dstBpsR = ((_dstBytesRecv - prevDstBytesRecv) * 8)
                                                              _dstBpsS = ((_dstBytesSent - prevDstBytesSent) * 8)

                                                              _dst5secAvgR(offset Mod 5) = _dstBpsR
                                                              _dst30secAvgR(offset Mod 30) = _dstBpsR
                                                              _dst60secAvgR(offset) = _dstBpsR

                                                              _dst5secAvgS(offset Mod 5) = _dstBpsS
                                                              _dst30secAvgS(offset Mod 30) = _dstBpsS
                                                              _dst60secAvgS(offset) = _dstBpsS


                                                              offset += 1

                                                              ' Wrapping at 60 keeps offset within 0..59, and
                                                              ' because 60 is a multiple of both 5 and 30, the
                                                              ' smaller rings stay in step.
                                                              If offset = 60 Then offset = 0
                                                          Loop

                                                      End Sub)
                With bpsThread
                    .Name = $"BpsThread-{_srcExchServerName}"
                    .IsBackground = True
                    .Start()
                End With

                ' The mutex is released once the session and the rate thread are running, before
                ' the long blocking call.
                __startupMutex.ReleaseMutex()
                Try
                    ' Returns when the session is stopped. An exception here is logged, and the
                    ' Using block then disposes the session.
                    sess.Source.Process() 'Blocking call...
                Catch ex As Exception
                    IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt", $"{Now:s}:: {Process.GetCurrentProcess.ProcessName} - Current Method: MapiEtwNetworkMonitor.StartEtwSession{vbCrLf}{vbTab}{ex.ToString}{vbCrLf}{vbCrLf}{vbCrLf}")
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Counts received bytes. The event must come from this process or an added PID, and its
        ''' daddr must be in one of the two address sets; an address found in both sets counts for
        ''' the source side only, because the source set is checked first.
        ''' </summary>
        Private Sub kernelTcpIpRecv(data As TcpIpTraceData)
            If data.ProcessID <> _procID AndAlso Not IsAdditionalPID(data.ProcessID) Then Exit Sub
            If Not AddrSetContains(_srcExchServerAddr, data.daddr) AndAlso Not AddrSetContains(_dstExchServerAddr, data.daddr) Then Exit Sub

            If AddrSetContains(_srcExchServerAddr, data.daddr) Then
                ' Interlocked keeps the 64-bit add atomic with respect to the rate thread reading
                ' the counter.
                Threading.Interlocked.Add(_srcBytesRecv, data.size)
            ElseIf AddrSetContains(_dstExchServerAddr, data.daddr) Then
                Threading.Interlocked.Add(_dstBytesRecv, data.size)
            End If

        End Sub

        ''' <summary>
        ''' Same process filter and source-first precedence as kernelTcpIpRecv, applied to sent
        ''' bytes.
        ''' </summary>
        Private Sub kernelTcpIpSend(data As TcpIpSendTraceData)
            If data.ProcessID <> _procID AndAlso Not IsAdditionalPID(data.ProcessID) Then Exit Sub
            If Not AddrSetContains(_srcExchServerAddr, data.daddr) AndAlso Not AddrSetContains(_dstExchServerAddr, data.daddr) Then Exit Sub

            If AddrSetContains(_srcExchServerAddr, data.daddr) Then
                Threading.Interlocked.Add(_srcBytesSent, data.size)
            ElseIf AddrSetContains(_dstExchServerAddr, data.daddr) Then
                Threading.Interlocked.Add(_dstBytesSent, data.size)
            End If

        End Sub

        ''' <summary>
        ''' A failed lookup during a background refresh adds nothing that round.
        ''' </summary>
        Private Shared Function LookUpForRefresh(serverName As String) As IPAddress()
            Try
                ' GetHostAddresses returns addresses of every family; the refresh loops keep only
                ' the IPv4 entries.
                Return Dns.GetHostAddresses(serverName)
            Catch ex As System.Exception
                Return New IPAddress() {}
            End Try
        End Function

        ''' <summary>
        ''' Locks the same set that AddProcess and RemoveProcess lock, so the check never overlaps
        ''' one of their changes.
        ''' </summary>
        Private Function IsAdditionalPID(pid As Integer) As Boolean
            SyncLock _additionalPIDs
                Return _additionalPIDs.Contains(pid)
            End SyncLock
        End Function

        ''' <summary>
        ''' Locks the set that is passed in, which is the same object the writers lock, so a lookup
        ''' never overlaps an Add or Remove on it.
        ''' </summary>
        Private Function AddrSetContains(addrSet As HashSet(Of IPAddress), addr As IPAddress) As Boolean
            SyncLock addrSet
                Return addrSet.Contains(addr)
            End SyncLock
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Disposes the session, switches off both hook flags and disposes the hook; any later
            ' call finds disposedValue set and does nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    _sess?.Dispose()
                    _bindingHook.Enabled = False
                    _bindingHook.NameResolutionEnabled = False
                    _bindingHook.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

        ''' <summary>
        ''' Runs when the hook reports a server connection. Addresses are added only when the host
        ''' name is already registered, with the source map checked first, so a name present in both
        ''' maps updates only the source side. Both locks are taken in source-then-target order;
        ''' this is the only place that holds two, and other code takes one at a time, so no lock
        ''' cycle can form.
        ''' </summary>
        Private Sub _bindingHook_ServerConnect(info As ServerBindingInfo) Handles _bindingHook.ServerConnect
            ' A connection with no address list changes nothing, and a host name that is not
            ' registered on either side is ignored.
            If info.Server.AddressList IsNot Nothing Then
                SyncLock _srcExchServerAddr
                    SyncLock _dstExchServerAddr
                        If _srcExchServerNames.ContainsKey(info.Server.HostName) Then
                            For Each ip In info.Server.AddressList
                                _srcExchServerNames(info.Server.HostName).Add(ip)
                                If _srcExchServerAddr.Add(ip) Then
                                    Debug.WriteLine($"Added new source IP: {ip}")
                                End If
                            Next
                        ElseIf _dstExchServerNames.ContainsKey(info.Server.HostName) Then
                            For Each ip In info.Server.AddressList
                                _dstExchServerNames(info.Server.HostName).Add(ip)
                                If _dstExchServerAddr.Add(ip) Then
                                    Debug.WriteLine($"Added new target IP: {ip}")
                                End If
                            Next
                        End If
                    End SyncLock
                End SyncLock
            End If
        End Sub

    End Class

End Namespace

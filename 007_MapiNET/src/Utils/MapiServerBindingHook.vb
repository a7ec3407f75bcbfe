' Watches the current process for connections to mail servers by detouring three native functions
' with EasyHook: RPC string binding composition, WinHTTP URL parsing and wide-character name
' resolution. Each detour reads a host from the call's arguments and moves or adds a
' ServerBindingInfo at the front of a shared list, so the newest server comes first. It raises
' ServerConnect and lets the real function run; name resolution runs the real lookup first and
' records afterwards. The constructor installs the detours through SetHook, Enabled gates RPC and
' WinHTTP recording and clears the list when switched on, NameResolutionEnabled gates lookup
' recording, and Dispose removes the detours.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text.RegularExpressions
Imports EasyHook

Namespace Utils
    ''' <summary>
    ''' Gathers ServerBindingInfo records from intercepted calls; a record's ConnectionType shows
    ''' which detour first created it.
    ''' </summary>
    Public Class MapiServerBindingHook
        Implements IDisposable

        Public Event ServerConnect(info As ServerBindingInfo)

        Private _servers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private Const Ws2_32 As String = "ws2_32.dll"

        <DllImport("ws2_32.dll", EntryPoint:="GetAddrInfoW", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function GetAddrInfoW(<[In]> ByVal nodename As String, <[In]> ByVal servicename As String, <[In]> ByRef hints As IntPtr, <Out> ByRef handle As IntPtr) As Integer
        End Function

        <DllImport("kernel32.dll", EntryPoint:="LoadLibrary", CharSet:=CharSet.Unicode)>
        <SecurityCritical>
        <SuppressUnmanagedCodeSecurity>
        Private Shared Function LoadLibrary(lpFileName As String) As IntPtr
        End Function

        Private Shared procAddr_RpcStringBindingCompose As IntPtr
        Private Shared procAddr_WinHttpCrackUrl As IntPtr
        Private Shared procAddr_GetAddrInfoW As IntPtr

        ''' <summary>
        ''' Loads the three DLLs so their exports can be located, then caches each export address
        ''' once per process in shared fields that every instance's SetHook uses.
        ''' </summary>
        Shared Sub New()
            LoadLibrary("rpcrt4.dll")
            LoadLibrary("winhttp.dll")
            LoadLibrary(Ws2_32)

            ' InitializeBindings
            If procAddr_RpcStringBindingCompose = 0 Then procAddr_RpcStringBindingCompose = LocalHook.GetProcAddress("rpcrt4.dll", RpcStringBindingComposeW)
            If procAddr_WinHttpCrackUrl = 0 Then procAddr_WinHttpCrackUrl = LocalHook.GetProcAddress("winhttp.dll", WinHttpCrackUrl)
            If procAddr_GetAddrInfoW = 0 Then procAddr_GetAddrInfoW = LocalHook.GetProcAddress(Ws2_32, "GetAddrInfoW")
        End Sub

        ''' <summary>
        ''' Shared by all instances, so installing and removing detours never overlap across
        ''' instances.
        ''' </summary>
        Private Shared ReadOnly hookLocker As New Object

        ''' <summary>
        ''' Returns only after the detours are in place, because SetHook waits for the worker that
        ''' installs them.
        ''' </summary>
        Sub New()
            SetHook()
        End Sub

        Private Const RpcStringBindingComposeW As String = "RpcStringBindingComposeW"
        Private Const WinHttpCrackUrl As String = "WinHttpCrackUrl"

        ''' <summary>
        ''' Filled by SetHook before the detours go live; the RPC and WinHTTP detours forward every
        ''' call through these.
        ''' </summary>
        Private _real_RpcStringBindingCompose As d_RpcStringBindingCompose
        Private _real_WinHttpCrackUrl As d_WinHttpCrackUrl

        Private _enabled As Boolean

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                ' Switching on starts an empty list, so ServerInfo afterwards holds only servers
                ' seen in this session; switching off keeps what was gathered.
                If value Then
                    SyncLock _serverInfoLocker
                        _serverInfo.Clear()
                    End SyncLock
                End If
                _enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Independent of Enabled: lookups are recorded whenever this is set, even while Enabled is
        ''' off.
        ''' </summary>
        Public Property NameResolutionEnabled As Boolean

        Public ReadOnly SyncLocker As New Object

        ''' <summary>
        ''' Ordered most recent first; each detour removes an existing entry and reinserts it at
        ''' index 0, e.g. list [A, B] and a new binding to B gives [B, A].
        ''' </summary>
        Private _serverInfo As New List(Of ServerBindingInfo)
        Private ReadOnly _serverInfoLocker As New Object

        Public ReadOnly Property ServerInfo As ServerBindingInfo()
            Get
                SyncLock _serverInfoLocker
                    ' Returns a copy, so callers can enumerate while detours on other threads
                    ' change the list.
                    Return _serverInfo.ToArray
                End SyncLock
            End Get
        End Property

        Private Function Hooked_GetAddrInfoW(<[In]> ByVal nodename As String, <[In]> ByVal servicename As String, <[In]> ByRef hints As IntPtr, <Out> ByRef handle As IntPtr) As Integer
            ' Runs the real lookup first; on a nonzero error code the caller gets it unchanged and
            ' nothing is recorded.
            Dim rtnVal As Integer = LocalHook.GetProcDelegate(Of d_GetAddrInfoW)(Ws2_32, "GetAddrInfoW")(nodename, servicename, hints, handle)
            If rtnVal <> 0 Then Return rtnVal
            Debug.WriteLine($"Hooked_GetAddrInfoW: hostName = {nodename}")

            If Not NameResolutionEnabled Then Return rtnVal

            ' One instance is reused for every node; PtrToStructure overwrites its fields on each
            ' pass.
            Dim addrInfo As New AddressInfo

            Try
                Dim ptr As IntPtr = handle
                Dim ips As New List(Of IPAddress)

                ' Walks the ADDRINFOW linked list returned by the real call until ai_next is zero.
                Do While ptr <> 0
                    Marshal.PtrToStructure(ptr, addrInfo)

                    ' Only IPv4 entries are gathered; other families are passed over.
                    If addrInfo.ai_family = AddressFamily.InterNetwork AndAlso Socket.OSSupportsIPv4 Then
                        ' Offset 4 skips the 2-byte family and 2-byte port of a sockaddr_in to
                        ' reach the address; the bytes after it are the structure's zero padding.
                        Dim longAddr As Long = Marshal.ReadInt64(addrInfo.ai_addr, 4)
                        ips.Add(New IPAddress(longAddr))
                    End If

                    ptr = addrInfo.ai_next
                Loop

                Dim info As ServerBindingInfo
                SyncLock _serverInfoLocker
                    ' Host names are matched case-insensitively, so "Host" and "host" share one
                    ' record.
                    info = _serverInfo.FirstOrDefault(Function(__) __.Server.HostName.Equals(nodename, StringComparison.OrdinalIgnoreCase))
                End SyncLock

                If info IsNot Nothing Then
                    SyncLock _serverInfoLocker
                        _serverInfo.Remove(info)
                    End SyncLock
                    If info.Server.AddressList IsNot Nothing Then
                        ' The union removes duplicate addresses, fresh ones first: a lookup
                        ' yielding P and Q merged with stored Q and R gives P, Q, R.
                        Dim ipList As New HashSet(Of IPAddress)(ips)
                        For Each ip In info.Server.AddressList
                            ipList.Add(ip)
                        Next
                        info.Server.AddressList = ipList.ToArray
                    Else
                        info.Server.AddressList = ips.ToArray
                    End If
                Else
                    ' A host first seen by name resolution gets type Unknown; later RPC or WinHTTP
                    ' calls for it reuse this record and keep that type.
                    info = New ServerBindingInfo(New IPHostEntry With {.HostName = nodename, .AddressList = ips.ToArray}, ConnectionType.Unknown)
                End If

                SyncLock _serverInfoLocker
                    _serverInfo.Insert(0, info)
                End SyncLock

                ' Raised outside the lock, on whatever thread made the lookup.
                RaiseEvent ServerConnect(info)

            Finally
                If handle <> 0 Then

                End If
            End Try

            Return rtnVal
        End Function

        Private Function Hooked_WinHttpCrackUrl(lpUrl As IntPtr, length As Integer, flags As UInteger, components As IntPtr) As Boolean
            If Enabled Then
                If lpUrl <> IntPtr.Zero Then
                    Dim urlString As String = Marshal.PtrToStringUni(lpUrl)
                    Debug.WriteLine($"Hooked_WinHttpCrackUrl: lpUrl = {urlString}")
                    Dim hostMatch As Match = Regex.Match(urlString, "[^/]+(?=/mapi/emsmdb)", RegexOptions.IgnoreCase)
                    If hostMatch.Success Then

                        ' The event is raised while holding the lock; Monitor is reentrant, so a
                        ' handler on this thread can read ServerInfo, but other threads wait until
                        ' it returns.
                        SyncLock _serverInfoLocker
                            Dim info As ServerBindingInfo = _serverInfo.FirstOrDefault(Function(__) __.Server.HostName.Equals(hostMatch.Value, StringComparison.OrdinalIgnoreCase))
                            If info IsNot Nothing Then
                                _serverInfo.Remove(info)
                            Else
                                info = New ServerBindingInfo(New IPHostEntry With {.HostName = hostMatch.Value}, ConnectionType.MapiHttp)
                            End If
                            _serverInfo.Insert(0, info)
                            RaiseEvent ServerConnect(info)
                        End SyncLock

                    End If
                End If
            End If
            ' The real function always runs, whether or not anything was recorded.
            Return _real_WinHttpCrackUrl(lpUrl, length, flags, components)
        End Function

        Private Function Hooked_RpcStringBindingCompose(lpszObjUuid As IntPtr, lpszProtoSeq As IntPtr, lpszNetAddr As IntPtr, lpszEndpoint As IntPtr, lpszOptions As IntPtr, lppszBindingString As IntPtr) As Integer
            If Enabled Then
                ' The RPC pointers are read as UTF-16 strings.
                Dim protoSeqString As String = Marshal.PtrToStringUni(lpszProtoSeq)
                Dim netAddrString As String = Marshal.PtrToStringUni(lpszNetAddr)
                Dim endpointString As String = Marshal.PtrToStringUni(lpszEndpoint)
                Dim optionsString As String = Marshal.PtrToStringUni(lpszOptions)
                Debug.WriteLine($"Hooked_RpcStringBindingCompose: proto = {protoSeqString}; addr = {netAddrString}; port = {endpointString}; opts = {optionsString}")
                ' Direct TCP bindings: ServerConnect is raised only when the host is new; a known
                ' host is just moved to the front.
                If protoSeqString.Equals("ncacn_ip_tcp", StringComparison.OrdinalIgnoreCase) Then

                    Dim info As ServerBindingInfo
                    SyncLock _serverInfoLocker
                        info = _serverInfo.FirstOrDefault(Function(__) __.Server.HostName.Equals(netAddrString, StringComparison.OrdinalIgnoreCase))
                    End SyncLock

                    If info IsNot Nothing Then
                        SyncLock _serverInfoLocker
                            _serverInfo.Remove(info)
                        End SyncLock
                    Else
                        info = New ServerBindingInfo(New IPHostEntry With {.HostName = netAddrString}, ConnectionType.RPC)
                        RaiseEvent ServerConnect(info)
                    End If

                    SyncLock _serverInfoLocker
                        _serverInfo.Insert(0, info)
                    End SyncLock

                    Debug.WriteLine($"Hooked_RpcStringBindingCompose: proto = {protoSeqString}; addr = {netAddrString}; port = {endpointString}; opts = {optionsString}")

                ElseIf protoSeqString.Equals("ncacn_http") Then

                    ' For HTTP bindings (protocol compared case-sensitively) an RPCPROXY option
                    ' replaces the network address as the recorded host.
                    If Not String.IsNullOrEmpty(optionsString) Then
                        If optionsString.StartsWith("RPCPROXY=", StringComparison.OrdinalIgnoreCase) Then
                            ' Takes the first run of non-space characters after "rpcproxy=", e.g.
                            ' options "RPCPROXY= x y" give "x".
                            netAddrString = Regex.Match(optionsString, "(?<=rpcproxy=\s*)\S+", RegexOptions.IgnoreCase Or RegexOptions.Compiled).Value
                        End If
                    End If

                    Dim info As ServerBindingInfo
                    SyncLock _serverInfoLocker
                        info = _serverInfo.FirstOrDefault(Function(__) __.Server.HostName.Equals(netAddrString, StringComparison.OrdinalIgnoreCase))
                    End SyncLock

                    If info IsNot Nothing Then
                        SyncLock _serverInfoLocker
                            _serverInfo.Remove(info)
                        End SyncLock
                    Else
                        info = New ServerBindingInfo(New IPHostEntry With {.HostName = netAddrString}, ConnectionType.OutlookAnywhere)
                    End If

                    SyncLock _serverInfoLocker
                        _serverInfo.Insert(0, info)
                    End SyncLock

                    ' Unlike the TCP branch, this branch raises the event for known hosts as well.
                    RaiseEvent ServerConnect(info)

                    Debug.WriteLine($"Hooked_RpcStringBindingCompose: proto = {protoSeqString}; addr = {netAddrString}; port = {endpointString}; opts = {optionsString}")

                End If
            End If

            ' Forwards to the real export with the original pointers, so the binding string is
            ' built as if no detour existed.
            Return _real_RpcStringBindingCompose(lpszObjUuid, lpszProtoSeq, lpszNetAddr, lpszEndpoint, lpszOptions, lppszBindingString)
        End Function

        ''' <summary>
        ''' Each new hook is inserted at index 0, so _hooks(0) always refers to the one just
        ''' created.
        ''' </summary>
        Private ReadOnly _hooks As New List(Of LocalHook)

        Private _hooking As Boolean

        Public Sub SetHook()

            ' _hooking stops a second call from starting another install while one is waiting for
            ' its worker.
            If _hooked OrElse _hooking Then Return

            _hooking = True

            SyncLock hookLocker

                ' Delegates to the real exports are taken before any detour is installed.
                _real_RpcStringBindingCompose = LocalHook.GetProcDelegate(Of d_RpcStringBindingCompose)("rpcrt4.dll", RpcStringBindingComposeW)
                _real_WinHttpCrackUrl = LocalHook.GetProcDelegate(Of d_WinHttpCrackUrl)("winhttp.dll", WinHttpCrackUrl)

                ' The detours are created on a thread-pool thread; this thread waits for it to
                ' finish.
                Threading.ThreadPool.QueueUserWorkItem(
                Sub()

                    _hooks.Insert(0, LocalHook.Create(procAddr_RpcStringBindingCompose, New d_RpcStringBindingCompose(AddressOf Hooked_RpcStringBindingCompose), RpcStringBindingComposeW))
                    ' An exclusive ACL listing 0 leaves out the creating thread, the pool worker,
                    ' and intercepts calls on the other threads.
                    _hooks(0).ThreadACL.SetExclusiveACL({0})

                    _hooks.Insert(0, LocalHook.Create(procAddr_WinHttpCrackUrl, New d_WinHttpCrackUrl(AddressOf Hooked_WinHttpCrackUrl), WinHttpCrackUrl))
                    _hooks(0).ThreadACL.SetExclusiveACL({0})

                    _hooks.Insert(0, LocalHook.Create(procAddr_GetAddrInfoW, New d_GetAddrInfoW(AddressOf Hooked_GetAddrInfoW), "GetAddrInfoW"))
                    _hooks(0).ThreadACL.SetExclusiveACL({0})

                    _hooked = True

                End Sub)

                ' Polls every 100 ms until the worker sets _hooked.
                Do Until _hooked
                    Threading.Thread.Sleep(100)
                Loop

            End SyncLock

            _hooking = False
            _hooked = True
        End Sub

        Private _hooked As Boolean

        Private Sub Unhook()

            ' Removal runs only after a completed install.
            If Not _hooked Then Return

            SyncLock hookLocker
                For Each hook In _hooks
                    ' Disposing a LocalHook removes its detour, restoring the original function.
                    hook.Dispose()
                Next
            End SyncLock

            _hooked = False

        End Sub

        ''' <summary>
        ''' This structure is passed to the GetAddrInfo function. GetAddrInfo
        ''' fills in a linked list of these structures.
        ''' Note that this is declared MarshalAs.Sequential because it
        ''' contains pointers to memory allocated by the unmanaged code.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Class AddressInfo
            Friend ai_flags As AddressInfoFlags ' Input flags.
            Friend ai_family As AddressFamily ' Address family.
            Friend ai_socktype As SocketType
            Friend ai_protocol As ProtocolFamily
            Friend ai_addrlen As Integer ' Length of socket address.
            Friend ai_canonname As IntPtr ' Canonical name.
            Friend ai_addr As IntPtr ' Address.
            Friend ai_next As IntPtr ' Next structure in linked list.
        End Class

        ''' <summary>
        ''' Indicates which fields in the AddressInfo structure are
        ''' set on input.
        ''' </summary>
        <Flags>
        Friend Enum AddressInfoFlags
            PASSIVE = &H1
            CANONNAME = &H2
            NUMERICHOST = &H4
            ADDRCONFIG = &H400
            NON_AUTHORITATIVE = &H4000
            SECURE = &H8000
            RETURN_PREFERRED_NAMES = &H10000
            FQDN = &H20000
            FILESERVER = &H40000
            DISABLE_IDN_ENCODING = &H80000
        End Enum

        ''' <summary>
        ''' Unknown comes from name resolution, RPC from ncacn_ip_tcp, OutlookAnywhere from
        ''' ncacn_http and MapiHttp from WinHttpCrackUrl.
        ''' </summary>
        Public Enum ConnectionType
            Unknown
            RPC
            OutlookAnywhere
            MapiHttp
        End Enum

#Region "delegates"

        ''' <summary>
        ''' Signatures use StdCall to match the Win32 exports they stand in for and call through.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Delegate Function d_GetAddrInfoW(<[In]> ByVal nodename As String, <[In]> ByVal servicename As String, <[In]> ByRef hints As IntPtr, <Out> ByRef handle As IntPtr) As Integer

        ''' <summary>
        ''' All parameters are raw pointers, so the Ansi setting does not affect marshaling; the
        ''' detour reads them as UTF-16.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Ansi, SetLastError:=True)>
        Private Delegate Function d_RpcStringBindingCompose(lpszObjUuid As IntPtr, lpszProtoSeq As IntPtr, lpszNetAddr As IntPtr, lpszEndpoint As IntPtr, lpszOptions As IntPtr, <[In], Out> lppszBindingString As IntPtr) As Integer

        <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Delegate Function d_WinHttpCrackUrl(lpUrl As IntPtr, length As Integer, flags As UInteger, <[In], Out> components As IntPtr) As Integer

#End Region

        Private disposedValue As Boolean

        ''' <summary>
        ''' Detours are removed whether called from Dispose or otherwise; disposedValue makes later
        ''' calls do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                End If

                Unhook()

            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Не изменяйте этот код. Разместите код очистки в методе "Dispose(disposing As Boolean)".
            Dispose(True)
        End Sub
    End Class

End Namespace

' Acts as the module's PowerShell provider, whose Start runs at import and prepares the shared
' state that the cmdlets reach through this class's shared members. Start checks the installed
' MAPI library's presence, version and bitness, looks online for a newer release and probes for
' elevation. It then builds the licence state, opens the task store with its queue and working
' tables, and reports the data budget and service status. A stage that fails leaves the later
' fields unset, and bf turns that into a clear error. The data budget is a byte counter that
' shrinks by a fixed amount per elapsed minute, timed by network time when available, against a
' limit in megabytes.
Imports System.IO
Imports System.Management.Automation
Imports System.Management.Automation.Host
Imports System.Management.Automation.Provider
Imports System.Data.NoSQL.ObjectStore
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports ServiceSettings
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32
Imports Mapi.NET
Imports Almevan
Imports MapiSyncTask
Imports System.Net

<CmdletProvider("SuperExMerge", ProviderCapabilities.None)>
Public Class Loader
    Inherits CmdletProvider

    ''' <summary>
    ''' These shared fields serve every cmdlet in the session and are set by Start. Each one stays
    ''' Nothing when Start returns before reaching it.
    ''' </summary>
    Friend Shared be As Dmett
    Friend Shared _ostTaskQueue As ObjectStore
    ''' <summary>
    ''' AddSyncTask adds new items here. The working table lives in the same store and uses the same
    ''' descriptor.
    ''' </summary>
    Friend Shared _ostTaskQueueTable As ObjectTable(Of ServiceTaskItem)
    Friend Shared _ostTaskWorkingTable As ObjectTable(Of ServiceTaskItem)
    Friend Shared _settings As SyncServiceSettings

    ''' <summary>
    ''' Task listings walk the working table, then the queue table, as one list. From the paging of
    ''' that list (-1 for no skip or no count, as TableLimiter reads it), this gives the skip and
    ''' count left for the queue table once the working table's rows are passed.
    ''' </summary>
    Friend Shared Function QueueTablePaging(skip As Long, first As Long) As (Integer, Integer)
        ' Example with 5 working rows: skip 3 and first 10 give skipped 3, so the queue gets (0,
        ' 8). Skip 7 gives skipped 5, so the queue gets (2, 10). Skip -1 with first 10 gives (-1,
        ' 5).
        Dim working = _ostTaskWorkingTable.Count
        Dim skipped = Math.Min(Math.Max(skip, 0), working)
        Return (If(skip < 0, -1, CInt(skip - skipped)), If(first < 0, -1, CInt(Math.Max(0, first - (working - skipped)))))
    End Function

    ''' <summary>
    ''' Gets the maximum number of megabytes of data that the current license allows to be processed before throttling occurs.
    ''' This is in megabytes because that is how the data processing limit is stored in the license.
    ''' </summary>
    Public Shared ReadOnly Property DataProcessingLimit As Long
        Get
            ' Expiry is checked first, so an expired licence falls back to 10240 MB (10 GB)
            ' whatever its stored MaxCount.
            If IsExpired() OrElse CurrentLicense.LicenseID = Guid.Empty Then
                Return 10240
            Else
                Return CLng(be.ULongValue("MaxCount", True))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reading this property changes state. Each read subtracts what has drained since the stored
    ''' timestamp and then moves that timestamp forward.
    ''' </summary>
    Public Shared ReadOnly Property DataProcessed As Double
        Get

            'Timing may be off due to local PC clock issues, so get lan server time if we can
            Dim DT = Utils.GetNetworkTimeUTC("time.windows.com")
            ' Date.MinValue is treated as no answer, so the fallback order is the logon server
            ' named in the environment, then the local clock.
            If Date.Compare(DT, Date.MinValue) = 0 Then
                Dim LogonServer As String = Environment.GetEnvironmentVariable("logonserver")
                'trim the leading \\ 
                If Not String.IsNullOrEmpty(LogonServer) Then LogonServer = LogonServer.Substring(2)
                DT = Utils.GetNetworkTimeUTC(LogonServer)
                If Date.Compare(DT, Date.MinValue) = 0 Then
                    DT = Date.Now
                End If
            End If

            ' Elapsed minutes are turned into bytes at a fixed rate per minute. For example, 90
            ' minutes gives 90 * 745655 = 67,108,950 bytes off the counter.
            Dim Minutes = DT.Subtract(be.DateValue("LastDecrementOfDataProcessed", True)).TotalMinutes
            Minutes *= 745655 '(Bytes)
            be.DoubleValue("DataProcessed", True, True) -= Minutes
            ' The timestamp is written right after the subtraction, so the same span is not
            ' subtracted again on the next read.
            be.DateValue("LastDecrementOfDataProcessed", True) = DT
            Return be.DoubleValue("DataProcessed", True, False)
        End Get
    End Property

    ''' <summary>
    ''' Unlike DataProcessed, this only reads the stored counter and leaves both the counter and the
    ''' timestamp untouched.
    ''' </summary>
    Public Shared ReadOnly Property BytesProcessed As Double
        Get
            Return be.DoubleValue("DataProcessed", True, False)
        End Get
    End Property

    Private Shared _hostKey As String
    Public Shared ReadOnly Property HostKey As String
        Get
            ' The key is fetched once and cached, and an empty result is fetched again on the next
            ' read.
            If String.IsNullOrEmpty(_hostKey) Then
                _hostKey = be.GetHostKey
            End If
            Return _hostKey
        End Get
    End Property

    ''' <summary>
    ''' Returns (check succeeded, local copy is current, published version, change notes). Start
    ''' warns only when Item1 is True and Item2 is False.
    ''' </summary>
    Public Shared Function DoVersionCheck() As (Boolean, Boolean, Version, String)
        ' Every failure is swallowed, so the check can only return a default tuple and never stops
        ' Start.
        Try
            Using ps = PowerShell.Create(RunspaceMode.NewRunspace)
                ' Runs in its own runspace, so $jsonver exists only there. The request gives up
                ' after five seconds.
                ps.AddScript($"[Net.ServicePointManager]::SecurityProtocol = [Net.SecurityProtocolType]::Tls12;$jsonver = invoke-RestMethod -uri 'https://www.ellerix.com/SuperExMerge-Version/' -UserAgent '{Date.Now.Ticks}/1.0 SuperExMerge' -TimeOutSec 5")
                ps.Invoke()
                ' A failed request leaves error records, and the method then ends with the default
                ' tuple (False, False, Nothing, Nothing).
                If ps.Streams.Error.Count = 0 Then
                    ps.Commands.Clear()
                    ps.AddScript("$jsonVer.versions | select @{N='version'; E={[version]$_.ver}}, changes, date|sort version -Descending|select -first 1")

                    Dim objects = ps.Invoke()
                    If objects IsNot Nothing AndAlso objects.Count Then
                        ' This reads Version.ini two directories above the assembly, as Start
                        ' does.
                        Dim VerTxtFullName As String = Path.Combine(New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory.Parent.Parent.FullName, "Version.ini")
                        If File.Exists(VerTxtFullName) Then
                            Dim verMatch As Match = Regex.Match(File.ReadAllText(VerTxtFullName), "[0-9]{1,5}\.[0-9]{1,5}\.[0-9]{1,5}\.[0-9]{1,5}")
                            If verMatch.Success Then
                                Dim ver As PSObject = DirectCast(objects.First.Properties("version").Value, PSObject)
                                If DirectCast(ver.BaseObject, Version) > Version.Parse(verMatch.Value) Then
                                    Return (True, False, DirectCast(ver.BaseObject, Version), CStr(objects.First.Properties("changes").Value))
                                Else
                                    Return (True, True, DirectCast(ver.BaseObject, Version), CStr(objects.First.Properties("changes").Value))
                                End If
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Repeats the decrement that DataProcessed performs and then prints the budget. The counter is
    ''' updated even when the host has no UI.
    ''' </summary>
    Public Shared Sub WriteTaskUtilization(ByVal host As PSHost)
        Dim DT = Utils.GetNetworkTimeUTC("time.windows.com")
        If Date.Compare(DT, Date.MinValue) = 0 Then
            Dim LogonServer As String = Environment.GetEnvironmentVariable("logonserver")
            'trim the leading \\ 
            If Not String.IsNullOrEmpty(LogonServer) Then LogonServer = LogonServer.Substring(2)
            DT = Utils.GetNetworkTimeUTC(LogonServer)
            If Date.Compare(DT, Date.MinValue) = 0 Then
                DT = Date.Now
            End If
        End If

        Dim Minutes = DT.Subtract(be.DateValue("LastDecrementOfDataProcessed", True)).TotalMinutes
        Minutes *= 745655 '(Bytes)
        be.DoubleValue("DataProcessed", True, True) -= Minutes
        be.DateValue("LastDecrementOfDataProcessed", True) = DT
        ' dp is in bytes while dpl is in megabytes, hence the 1024 * 1024 factors below.
        Dim dp = be.DoubleValue("DataProcessed", True, False)
        Dim dpl = DataProcessingLimit

        If Not host.UI Is Nothing Then
            ' Formatting and write failures are swallowed, so the report never stops Start.
            Try
                Dim processed = If(dp > (1024 * 1024 * 1024), $"{(dp / (1024 * 1024 * 1024)):N2} GB", $"{(dp / (1024 * 1024)):N2} MB")
                ' For example, dpl 10240 and dp 5,368,709,120 give 10,737,418,240 - 5,368,709,120
                ' = 5,368,709,120 available, shown as 5.00 GB. A negative result is clamped to
                ' zero, which selects the throttling message.
                Dim available As Long = (dpl * 1024 * 1024) - dp
                If available < 0 Then available = 0
                ' Limits above 1024 MB are shown in GB, so 10240 is shown as 10.00 GB.
                Dim limit = If(dpl > 1024, $"{(dpl / 1024):N2} GB", $"{dpl:n2} MB")
                Dim ava = If(available > (1024 * 1024 * 1024), $"{(available / (1024 * 1024 * 1024)):N2} GB", $"{(available / 1024 / 1024):N2} MB")
                If available = 0 Then
                    host.UI.WriteLine($"A total of {processed} has been processed against the {limit} budget. Throttling is occurring and limits processing to 1GB per 24 hours.")
                Else
                    host.UI.WriteLine($"A total of {processed} has been processed against the {limit} budget, with {ava} remaining until throttling occurs.")
                End If
                Dim ResetPeriod As String
                ' dp / 745655 is the number of minutes needed to drain the counter. For example,
                ' 5,368,709,120 bytes takes about 7,200 minutes, which is shown as 5.00 days.
                If (dp / 745655) > (1440) Then
                    ResetPeriod = $"{((dp / 745655) / 1440):N2} days"
                ElseIf (dp / 745655) > 60 Then
                    ResetPeriod = $"{((dp / 745655) / 60):N2} hours"
                Else
                    ResetPeriod = $"{(dp / 745655):N2} minutes"
                End If

                If dp > 0 Then
                    host.UI.WriteLine($"If no data were processed from this point in time, the budget would reset to the license maximum in {ResetPeriod}.")
                    If available = 0 Then
                        ' When throttled, only the part above the limit has to drain, so the limit
                        ' in bytes is removed and the time is worked out again. For example, 12
                        ' GiB against 10240 MB leaves 2.00 GB, about 2,880 minutes or 2.00 days.
                        dp -= (dpl * 1024 * 1024)
                        If (dp / 745655) > (1440) Then
                            ResetPeriod = $"{((dp / 745655) / 1440):N2} days"
                        ElseIf (dp / 745655) > 60 Then
                            ResetPeriod = $"{((dp / 745655) / 60):N2} hours"
                        Else
                            ResetPeriod = $"{(dp / 745655):N2} minutes"
                        End If
                        processed = If(dp > (1024 * 1024 * 1024), $"{(dp / (1024 * 1024 * 1024)):N2} GB", $"{(dp / (1024 * 1024)):N2} MB")
                        host.UI.WriteLine($"The data processed overage of {processed} will reach zero in approximately {ResetPeriod}.")
                    End If
                End If
                host.UI.WriteLine($"The data processing budget decrements at a rate of 7.45kb per minute; 1GB is decremented every 24 hours.")
                host.UI.WriteLine()
                ' Start sets _settings before it calls this method.
                host.UI.WriteLine($"The SuperExMerge service is current set to process {_settings.MaxTaskConcurrency} tasks concurrently.")
                host.UI.WriteLine("This setting can be managed with Get-MaxConcurrency and Set-MaxConcurrency")
                host.UI.WriteLine()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called first by every BaseCmdlet. When the provider's start did not make the licence object
    ''' (a load without MAPI or without elevation, whose warning says the cmdlets will fail), the
    ''' cmdlet stops here with that reason instead of a NullReferenceException further on; with
    ''' requireTaskQueue the task queue must be open too.
    ''' </summary>
    Friend Shared Sub bf(requireTaskQueue As Boolean)
        If be Is Nothing OrElse (requireTaskQueue AndAlso _ostTaskQueueTable Is Nothing) Then
            Throw New InvalidOperationException("The module's provider did not start (see the warnings of Import-Module), so its cmdlets cannot be used.")
        End If
    End Sub

    Public Shared Function IsExpired() As Boolean
        ' Date.MaxValue in ExpireDate means no expiry. Otherwise the licence counts as expired
        ' once that date is earlier than the validated current date.
        If Not Date.Compare(be.DateValue("ExpireDate", True), Date.MaxValue) = 0 AndAlso
       Date.Compare(be.DateValue("ExpireDate", True), Utils.GetValidatedCurrentDate) < 0 Then

            Return True
        End If
        Return False
    End Function

    Public Shared ReadOnly Property CurrentLicense As LicenseResponse
        Get
            Return be.GetCurrentLicense
        End Get
    End Property

    ''' <summary>
    ''' Only the locks throw by default, because expiry throws only with FailOnExpire and Start
    ''' calls this method without it.
    ''' </summary>
    Public Shared Sub ValidateLicense(Optional ByVal FailOnExpire As Boolean = False)
        Dim x = be.GetCurrentLicense

        'check expire
        If Not Date.Compare(be.DateValue("ExpireDate", True), Date.MaxValue) >= 0 AndAlso
        Date.Compare(be.DateValue("ExpireDate", True), Utils.GetValidatedCurrentDate) < 0 Then
            If FailOnExpire Then
                Throw New LicenseExpiredException("The license for SuperExMerge has expired.")
            End If
        End If
        ' An empty lock means no restriction. Otherwise the computer name followed by • must
        ' appear in the lock text, matched case-insensitively, so a HostLock of "PC1•PC2•" admits
        ' a computer named pc2.
        If Not String.IsNullOrEmpty(be.StringValue("HostLock", True)) AndAlso be.StringValue("HostLock", True).IndexOf(My.Computer.Name & "•", StringComparison.OrdinalIgnoreCase) = -1 Then
            Throw New LicenseExpiredException("The current license for SuperExMerge is HostLocked to a different host than the current host and cannot be used here.")
        End If
        ' The same rule is applied to the UserDomain environment variable.
        If Not String.IsNullOrEmpty(be.StringValue("DomainLock", True)) AndAlso be.StringValue("DomainLock", True).IndexOf(Environment.GetEnvironmentVariable("UserDomain") & "•", StringComparison.OrdinalIgnoreCase) = -1 Then
            Throw New LicenseExpiredException("The current license for SuperExMerge is DomainLocked to a different domain than the current host's domain and cannot be used here.")
        End If
    End Sub

    Private Declare Function SetConsoleScreenBufferInfoEx Lib "kernel32" (hConsoleOutput As IntPtr, ByRef lpConsoleScreenBufferInfoEx As InfoEx) As Boolean

    Private Declare Function GetConsoleScreenBufferInfoEx Lib "kernel32" (hConsoleOutput As IntPtr, ByRef lpConsoleScreenBufferInfoEx As InfoEx) As Boolean

    Private Declare Function GetStdHandle Lib "kernel32" (index As StdHandle) As Integer

#Disable Warning BC0001 ' Type conflicts with CoClass type in IDL.
    ''' <summary>
    ''' Passed by reference to the two console buffer declarations, so the fields are laid out
    ''' sequentially in declaration order, the total size is fixed at 93 bytes, and the colour table
    ''' is marshalled inline as 16 integers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Size:=93)>
    Private Structure InfoEx
        Public cbSize As UInt32
        Public dwSizeX As Short
        Public dwSizeY As Short
        Public dwCursorPositionX As Short
        Public dwCursorPositionY As Short
        Public wAttributes As Short
        Public srWindowLeft As Short
        Public srWindowTop As Short
        Public srWindowRight As Short
        Public srWindowBottom As Short
        Public dwMaximumWindowSizeX As Short
        Public dwMaximumWindowSizeY As Short
        Public wPopupAttributes As Short
        Public bFullscreenSupported As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public ColorTable() As Integer
    End Structure
#Enable Warning BC0001 ' Type conflicts with CoClass type in IDL.

    Private Enum StdHandle As Integer
        ''' <summary>
        ''' -11 is the value GetStdHandle takes for standard output.
        ''' </summary>
        OutputHandle = -11
    End Enum

    ''' <summary>
    ''' SetLastError makes Marshal.GetLastWin32Error report this call's own error code, which Start
    ''' relies on.
    ''' </summary>
    <System.Security.SecurityCritical, System.Security.SuppressUnmanagedCodeSecurity(), DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> Private Shared Function LoadLibrary(lpFileName As String) As IntPtr : End Function

    Protected Overrides Sub [Stop]()
        ' The tables were created from _ostTaskQueue, so they are disposed before it. The
        ' null-conditional calls cover a Start that never opened them.
        _ostTaskWorkingTable?.Dispose()
        _ostTaskQueueTable?.Dispose()
        _ostTaskQueue?.Dispose()
        MyBase.Stop()
    End Sub

    Protected Overrides Function Start(providerInfo As ProviderInfo) As ProviderInfo
        ' The banner and product version are written only to a host that has an interactive UI.
        If Not Me.Host.UI Is Nothing AndAlso Not Me.Host.UI.RawUI Is Nothing Then
            Me.Host.UI.WriteLine(My.Resources.ascii)
            Me.Host.UI.WriteLine()

            Dim VerTxt = New FileInfo(Me.GetType().Assembly.Location).Directory.Parent.Parent.GetFiles("Version.ini").FirstOrDefault
            Dim psT As New PSObject
            If VerTxt IsNot Nothing Then
                Dim verStr As String = File.ReadAllText(VerTxt.FullName)
                Me.Host.UI.WriteLine($"Product Version: {New Version(Regex.Match(verStr, "[0-9]+\.[0-9]+\.[0-9]+\.[0-9]+").Value)}")
            End If
            Me.Host.UI.WriteLine($"Copyright {"2019"}, Ellerix Inc. - All rights reserved.")
            Me.Host.UI.WriteLine()
        End If

        Dim mapi32Info = AutoDiscoverUtils.OLMapi32DLL
        If Not mapi32Info.File Is Nothing Then

            ' WriteError reports an old or unpatched library without stopping the import, and only
            ' a missing library throws. For example, 15.0.4700 is reported, while any 16.x passes
            ' whatever its build.
            If mapi32Info.Version.Major < 14 Then
                WriteError(New Exception("SuperExMerge is designed to work with MAPI from Outlook 2010 or later.  The installed MAPI subsystem is incompatible.").AsErrorRecord(Nothing, Nothing, ErrorCategory.NotSpecified))
            ElseIf mapi32Info.Version.Major = 14 AndAlso mapi32Info.Version.Build < 7147 Then
                WriteError(New Exception($"The installed MAPI subsystem is missing necessary updates.  Installed version is {mapi32Info.Version.ToString}.  Expected version must be 14.0.7147.0 or higher.").AsErrorRecord(Nothing, Nothing, ErrorCategory.NotSpecified))
            ElseIf mapi32Info.Version.Major = 15 AndAlso mapi32Info.Version.Build < 4779 Then
                WriteError(New Exception($"The installed MAPI subsystem is missing necessary updates.  Installed version is {mapi32Info.Version.ToString}.  Expected version must be 15.0.4779.0 or higher.").AsErrorRecord(Nothing, Nothing, ErrorCategory.NotSpecified))
            End If
        Else
            Throw New Exception("There is no version of a MAPI subsystem installed, or that could be detected.  Please install a compatible version of Microsoft Outlook.  Note that Outlook does not need to be licensed.")
        End If

        'LoadLibrary verifies the version of the dll enforcing a 32bit to 64bit separation.
        Try
            ' A failed load with that one error code is reported as a 32/64-bit mismatch, naming
            ' the bitness opposite to this process. A failed load with any other code passes
            ' silently.
            If LoadLibrary(AutoDiscoverUtils.OLMapi32DLL.File.FullName) = IntPtr.Zero AndAlso Runtime.InteropServices.Marshal.GetLastWin32Error() = 193 Then
                If Environment.Is64BitProcess Then
                    Dim psi = New ProcessStartInfo("MapiConnectionTester32.exe")
                    Throw New BadImageFormatException("The installed version of MAPI is 32bit.  You must run SuperExMerge in a 32bit instance of powershell.  There should be a start menu item for this as well.")
                Else
                    Dim psi = New ProcessStartInfo("MapiConnectionTester64.exe")
                    Throw New BadImageFormatException("The installed version of MAPI is 64bit.  You must run SuperExMerge in a 64bit instance of powershell.  There should be a start menu item for this as well.")
                End If
            ElseIf Environment.Is64BitProcess Then
                Dim psi = New ProcessStartInfo("MapiConnectionTester64.exe")
            Else
                Dim psi = New ProcessStartInfo("MapiConnectionTester32.exe")
            End If
        Catch ex As BadImageFormatException
            ' The bitness message is rethrown unchanged, while any other failure in this block
            ' becomes the missing-library error.
            Throw
        Catch ex As Exception
            Throw New FileNotFoundException("Could not find a core mapi library, OLMAPI32.dll.  Validate that a version of Outlook is installed on this host.")
        End Try

        ' Only a successful check that finds a newer release warns, and a failed check stays
        ' silent.
        Dim update = DoVersionCheck()
        If update.Item1 AndAlso Not update.Item2 Then
            WriteWarning("An update for SuperExMerge exists.  Visit https://www.ellerix.com/downloads/applications to get the updated version.")
        End If

        Try
            ' Opening HKLM\Software\Microsoft for write throws when the process is not elevated.
            ' The provider then starts without be, the task store or the settings being set. Where
            ' the platform has no registry (LocalMachine is Nothing), the probe does not apply.
            Using stub = Registry.LocalMachine?.OpenSubKey("Software\Microsoft", True)
            End Using
        Catch ex As Exception
            WriteWarning("SuperExMerge must be loaded into powershell from an instance that is running with elevated (administrative) privileges.  Attempting to use any loaded cmdlets will fail.")
            Return MyBase.Start(providerInfo)
        End Try

        Try
            ' ValidateLicense throws on a host or domain lock mismatch. The catch below then warns
            ' and returns before the task store is opened.
            be = New Dmett("Ellerix", "SuperExMerge")
            Dim license = be.GetCurrentLicense
            ValidateLicense()

            _settings = New SyncServiceSettings
            Try
                ' The first open assumes no password. The fallback reopens with the licence ID and
                ' then clears the password, so later opens succeed on the first try.
                _ostTaskQueue = New ObjectStore("TaskQueue", _settings.TaskQueuePath, Nothing)
            Catch ex As Exception
                Try
                    ' If we fail to open, the store was created with a password.
                    _ostTaskQueue = New ObjectStore("TaskQueue", _settings.TaskQueuePath, license.LicenseID.ToString)
                    _ostTaskQueue.ChangePassword("")
                Catch ex2 As Exception
                    Throw New ValidationMetadataException("There is a license issue that prevents the opening of the task queue.  Please contact support.  The module load has failed.")
                End Try
            End Try

            ' Table names come from the settings, and both tables share ServiceTaskItem's
            ' descriptor.
            _ostTaskQueueTable = _ostTaskQueue.CreateTable(Of ServiceTaskItem)(_settings.TaskQueueTableName, ServiceTaskItem.Descriptor)
            _ostTaskWorkingTable = _ostTaskQueue.CreateTable(Of ServiceTaskItem)(_settings.TaskWorkingTableName, ServiceTaskItem.Descriptor)
            WriteTaskUtilization(Me.Host)
            CheckServiceStatus()

        Catch ex As Exception
            ' Any failure in this block appears only as a warning, and Start returns Nothing
            ' instead of the provider info. Fields set before the failure keep their values.
            WriteWarning(ex.Message)
            Return Nothing
        End Try

        Return MyBase.Start(providerInfo)
    End Function

    Private Sub CheckServiceStatus()
        ' A running UserModeSyncEngine process skips the service check entirely, with no warning.
        If Not Process.GetProcessesByName("UserModeSyncEngine").Any Then
            Using ps = PowerShell.Create(RunspaceMode.NewRunspace)
                ps.AddScript("get-service superexmerge")
                Dim results = ps.Invoke()
                ' An error from Get-Service and an empty result are both reported as a missing
                ' service.
                If ps.Streams.Error.Count = 0 AndAlso results.Count <> 0 Then
                    If Not Convert.ToString(results.First.Properties("Status").Value).Equals("Running", StringComparison.OrdinalIgnoreCase) Then
                        WriteWarning("The SuperExMerge service is not currently running.  Tasks added to the task queue will not be processed until the service is started.")
                        WriteWarning("Use Start-SyncService to start the SuperExMerge service")
                    End If
                Else
                    WriteWarning("The SuperExMerge service could not be found.  A re-install may be necessary.  Tasks added to the task queue will not start unless the service is installed and running.")
                End If
            End Using
        End If
    End Sub

End Class

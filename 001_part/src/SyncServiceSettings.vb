Imports System.IO

Namespace ServiceSettings

    ''' <summary>
    ''' The settings that the sync service, its workers and the PowerShell module share: the
    ''' section SyncService of the machine-wide settings file (SettingsManager.CustomSettings), so
    ''' a value written here is read at once through any other instance in any process. Each
    ''' setting has a default, given where nothing is stored.
    ''' </summary>
    Public Class SyncServiceSettings
        Inherits SettingsManager.CustomSettings

        ''' <summary>
        ''' Each member's ToString is the name stored in the file, so a value lands under the key
        ''' SyncService\ followed by the member name. Renaming a member leaves any value stored
        ''' under the old key unread, and the default comes back. Every member needs an entry in
        ''' Defaults, because the indexer looks it up with no fallback and would throw
        ''' KeyNotFoundException.
        ''' </summary>
        Public Enum SettingNames
            AutoRestartCount
            ''' <summary>
            ''' BPSToLaneAddThreshHold and MaxSerializedTaskMMFSize have no typed property below.
            ''' They are read and written only through the indexer or Value, which return them as
            ''' boxed Integers because their defaults are 50 and 65535.
            ''' </summary>
            BPSToLaneAddThreshHold
            CheckServiceStatus
            MaxFolderThreadLanes
            MaxItemThreadLanes
            MaxSerializedTaskMMFSize
            MaxSyncLogsPerTask
            MaxTaskConcurrency
            NewTaskWaitTimeout
            ProcessingQueueCleanupAgeDays
            ProgressLoggingIntervalSeconds
            RpcPort
            ShowNewConnectionTestWarning
            StalledProcessingRestartMinutes
            SyncLoggingPath
            SyncLogMaxSizeMB
            SyncTaskLoggingLevel
            TaskQueuePath
            TaskQueueTableName
            TaskWorkingTableName
            WorkerProcessName
            WorkerProcessStartupTimeoutMS
        End Enum

        ''' <summary>
        ''' The default of every setting; its type is the setting's type. Paths lie beside the
        ''' settings file. The worker program is MapiDataSync32.exe or MapiDataSync64.exe.
        ''' </summary>
        Private Shared ReadOnly Defaults As New Dictionary(Of SettingNames, Object) From {
            {SettingNames.AutoRestartCount, 3},
            {SettingNames.BPSToLaneAddThreshHold, 50},
            {SettingNames.CheckServiceStatus, True},
            {SettingNames.MaxFolderThreadLanes, 4},
            {SettingNames.MaxItemThreadLanes, 8},
            {SettingNames.MaxSerializedTaskMMFSize, 65535},
            {SettingNames.MaxSyncLogsPerTask, 10},
            {SettingNames.MaxTaskConcurrency, 2},
            {SettingNames.NewTaskWaitTimeout, 5000},
            {SettingNames.ProcessingQueueCleanupAgeDays, 7},
            {SettingNames.ProgressLoggingIntervalSeconds, 60},
            {SettingNames.RpcPort, 0US},
            {SettingNames.ShowNewConnectionTestWarning, True},
            {SettingNames.StalledProcessingRestartMinutes, 30},
            {SettingNames.SyncLoggingPath, Path.Combine(SettingsFolder, "Logs")},
            {SettingNames.SyncLogMaxSizeMB, 10},
            {SettingNames.SyncTaskLoggingLevel, 1},
            {SettingNames.TaskQueuePath, Path.Combine(SettingsFolder, "TaskQueue")},
            {SettingNames.TaskQueueTableName, "TaskQueue"},
            {SettingNames.TaskWorkingTableName, "TaskWorking"},
            {SettingNames.WorkerProcessName, "MapiDataSync"},
            {SettingNames.WorkerProcessStartupTimeoutMS, 30000}}

        ''' <summary>
        ''' Every instance reads and writes the section SyncService of the shared settings file. An
        ''' instance holds nothing but that section name, so separate instances always see the same
        ''' stored values.
        ''' </summary>
        Public Sub New()
            MyBase.New("SyncService")
        End Sub

        ''' <summary>
        ''' A setting in the type of its default.
        ''' </summary>
        Default Public Property Item(name As SettingNames) As Object
            Get
                ' T is Object here, so GetValue converts the stored text to the runtime type of
                ' the default. For RpcPort, a stored "8080" becomes the UShort 8080, while "70000"
                ' overflows UInt16 and "abc" fails to parse; both give back the default 0, as does
                ' no stored value at all. Each read goes through Load, which first checks the
                ' file's time stamp and length, so two reads in a row can differ if another
                ' process writes in between.
                Return GetValue(name.ToString, Defaults(name))
            End Get
            Set(value As Object)
                ' The value is stored as its invariant-culture text, with no check against the
                ' default's type, and the whole file is rewritten. Setting AutoRestartCount
                ' through this indexer to "many" stores "many", and every later read then returns
                ' the default 3. Setting Nothing removes the entry, so the default applies again.
                MyBase.Value(name.ToString) = value
            End Set
        End Property

        ''' <summary>
        ''' SettingNames is more specific than [Enum], so a call with a SettingNames picks this
        ''' overload and gets the typed value or its default. The inherited Value([Enum]) returns
        ''' only the stored text or Nothing.
        ''' </summary>
        Public Overloads Property Value(name As SettingNames) As Object
            Get
                Return Me(name)
            End Get
            Set(value As Object)
                Me(name) = value
            End Set
        End Property

        ''' <summary>
        ''' Each typed getter narrows the boxed value from the indexer to the property's type. This
        ''' works because the default's type matches that type: Defaults holds an Integer for this
        ''' setting, so the indexer returns a boxed Integer.
        ''' </summary>
        Public Property AutoRestartCount As Integer
            Get
                Return Me(SettingNames.AutoRestartCount)
            End Get
            Set(value As Integer)
                ' Stored as the text of the number, so 5 becomes "5". Any Integer is accepted,
                ' negative ones included.
                Me(SettingNames.AutoRestartCount) = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as "True" or "False" and read back through Boolean parsing, which ignores case. A
        ''' hand-edited "false" therefore works, while "0" or "yes" fail and read as the default
        ''' True.
        ''' </summary>
        Public Property CheckServiceStatus As Boolean
            Get
                Return Me(SettingNames.CheckServiceStatus)
            End Get
            Set(value As Boolean)
                Me(SettingNames.CheckServiceStatus) = value
            End Set
        End Property

        Public Property MaxFolderThreadLanes As Integer
            Get
                Return Me(SettingNames.MaxFolderThreadLanes)
            End Get
            Set(value As Integer)
                Me(SettingNames.MaxFolderThreadLanes) = value
            End Set
        End Property

        Public Property MaxItemThreadLanes As Integer
            Get
                Return Me(SettingNames.MaxItemThreadLanes)
            End Get
            Set(value As Integer)
                Me(SettingNames.MaxItemThreadLanes) = value
            End Set
        End Property

        ''' <summary>
        ''' Log files kept per task; 0 keeps every one.
        ''' </summary>
        Public Property MaxSyncLogsPerTask As Integer
            Get
                Return Me(SettingNames.MaxSyncLogsPerTask)
            End Get
            Set(value As Integer)
                Me(SettingNames.MaxSyncLogsPerTask) = value
            End Set
        End Property

        ''' <summary>
        ''' Most workers running at once.
        ''' </summary>
        Public Property MaxTaskConcurrency As Integer
            Get
                Return Me(SettingNames.MaxTaskConcurrency)
            End Get
            Set(value As Integer)
                Me(SettingNames.MaxTaskConcurrency) = value
            End Set
        End Property

        ''' <summary>
        ''' Milliseconds the service waits for a new task or a worker's exit.
        ''' </summary>
        Public Property NewTaskWaitTimeout As Integer
            Get
                ' Milliseconds, so the default 5000 is five seconds.
                Return Me(SettingNames.NewTaskWaitTimeout)
            End Get
            Set(value As Integer)
                Me(SettingNames.NewTaskWaitTimeout) = value
            End Set
        End Property

        Public Property ProcessingQueueCleanupAgeDays As Integer
            Get
                Return Me(SettingNames.ProcessingQueueCleanupAgeDays)
            End Get
            Set(value As Integer)
                Me(SettingNames.ProcessingQueueCleanupAgeDays) = value
            End Set
        End Property

        Public Property ProgressLoggingIntervalSeconds As Integer
            Get
                Return Me(SettingNames.ProgressLoggingIntervalSeconds)
            End Get
            Set(value As Integer)
                Me(SettingNames.ProgressLoggingIntervalSeconds) = value
            End Set
        End Property

        ''' <summary>
        ''' The port of the service's RPC server, written by the service when it starts.
        ''' </summary>
        Public Property RpcPort As UShort
            Get
                ' The default is the UShort 0US rather than the Integer 0, so the indexer converts
                ' stored text to UInt16 and this getter receives a boxed UShort. Any stored number
                ' outside 0 to 65535 reads as 0.
                Return Me(SettingNames.RpcPort)
            End Get
            Set(value As UShort)
                Me(SettingNames.RpcPort) = value
            End Set
        End Property

        Public Property ShowNewConnectionTestWarning As Boolean
            Get
                Return Me(SettingNames.ShowNewConnectionTestWarning)
            End Get
            Set(value As Boolean)
                Me(SettingNames.ShowNewConnectionTestWarning) = value
            End Set
        End Property

        Public Property StalledProcessingRestartMinutes As Integer
            Get
                Return Me(SettingNames.StalledProcessingRestartMinutes)
            End Get
            Set(value As Integer)
                Me(SettingNames.StalledProcessingRestartMinutes) = value
            End Set
        End Property

        ''' <summary>
        ''' The root folder of every log.
        ''' </summary>
        Public Property SyncLoggingPath As String
            Get
                ' Strings come back exactly as stored. An empty string that was set stays empty
                ' and does not fall back to the default folder; only setting Nothing brings the
                ' default back.
                Return Me(SettingNames.SyncLoggingPath)
            End Get
            Set(value As String)
                Me(SettingNames.SyncLoggingPath) = value
            End Set
        End Property

        Public Property SyncLogMaxSizeMB As Integer
            Get
                ' Megabytes by its name, default 10. No lower or upper bound is applied here, so 0
                ' or a negative number is stored and read as given.
                Return Me(SettingNames.SyncLogMaxSizeMB)
            End Get
            Set(value As Integer)
                Me(SettingNames.SyncLogMaxSizeMB) = value
            End Set
        End Property

        Public Property SyncTaskLoggingLevel As Integer
            Get
                Return Me(SettingNames.SyncTaskLoggingLevel)
            End Get
            Set(value As Integer)
                Me(SettingNames.SyncTaskLoggingLevel) = value
            End Set
        End Property

        ''' <summary>
        ''' The folder of the task queue store.
        ''' </summary>
        Public Property TaskQueuePath As String
            Get
                ' The default is TaskQueue under SettingsFolder. It is computed once, when the
                ' shared Defaults field is first initialised, and is not recomputed on later
                ' reads.
                Return Me(SettingNames.TaskQueuePath)
            End Get
            Set(value As String)
                Me(SettingNames.TaskQueuePath) = value
            End Set
        End Property

        Public Property TaskQueueTableName As String
            Get
                Return Me(SettingNames.TaskQueueTableName)
            End Get
            Set(value As String)
                Me(SettingNames.TaskQueueTableName) = value
            End Set
        End Property

        Public Property TaskWorkingTableName As String
            Get
                Return Me(SettingNames.TaskWorkingTableName)
            End Get
            Set(value As String)
                Me(SettingNames.TaskWorkingTableName) = value
            End Set
        End Property

        ''' <summary>
        ''' The worker's name without bitness or extension; the service starts
        ''' {WorkerProcessName}32.exe or {WorkerProcessName}64.exe.
        ''' </summary>
        Public Property WorkerProcessName As String
            Get
                Return Me(SettingNames.WorkerProcessName)
            End Get
            Set(value As String)
                Me(SettingNames.WorkerProcessName) = value
            End Set
        End Property

        Public Property WorkerProcessStartupTimeoutMS As Integer
            Get
                ' Milliseconds like NewTaskWaitTimeout, so the default 30000 is thirty seconds.
                Return Me(SettingNames.WorkerProcessStartupTimeoutMS)
            End Get
            Set(value As Integer)
                Me(SettingNames.WorkerProcessStartupTimeoutMS) = value
            End Set
        End Property
    End Class
End Namespace

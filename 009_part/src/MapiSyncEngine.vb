' Holds the engine's shared state: counters, events and thread pools, MAPI connections and folder
' and table caches for the source and target, and two object stores of processing and tracking
' tables. It declares fields only, with no methods or initializers, so every field starts as
' Nothing, zero or False until assigned.
Imports System.Management.Automation
Imports System.Threading
Imports Mapi.NET
Imports System.Data.NoSQL.ObjectStore
Imports System.ComponentModel
Imports Mapi.NET.Utils
Imports ServiceSettings
Imports XmlEventLogger
Imports ProgressAndPerformanceManger


Partial Public Class MapiSyncEngine

#Region "Contents Processing"

    Private _contentsEnumerationBarrier As CountdownEvent ' this calculation is done entirely by the thread pool

    Private _itemProcessQueueCount As Integer
    Private _calendarFixQueueCount As Integer


    Private _itemProcessorBusyState As Integer

    ''' <summary>
    ''' ThreadStatic applies only to Shared fields and gives each thread its own copy, so a
    ''' PowerShell instance assigned on one thread is not visible on another and starts as Nothing
    ''' on each new thread.
    ''' </summary>
    <ThreadStatic> Private Shared _ps As PowerShell


    Private _contentsProcessorsActiveCount As Integer

    Private _calendarProcessorBusyState As Integer

#End Region


#Region "Folder Analyzer"

    Private _folderEnumerationBarrier As Threading.CountdownEvent ' this calculation is done entirely by the thread pool on the source

#End Region

#Region "TABLES IN OST TO TRACK CHANGES"

    ''' <summary>
    ''' The processing store and the tracking store each hold typed ObjectTable instances, and both
    ''' stores have a folders table and a messages table built on the same item types.
    ''' </summary>
    Private _ostProcessing As ObjectStore
    '"TablePropSet_ProcessingTable"
    Private _ostProcessingTableFolders As ObjectTable(Of FolderTrackingItem)
    '"TableStreams_ProcessingTable"
    Private _ostProcessingTableContents As ObjectTable(Of ContentsProcessingItem)
    '"TableMessageBase_ProcessingTable"
    Private _ostProcessingTableMessages As ObjectTable(Of MessageTrackingItem)
    '"TableCalendarResetChangeNumbers_ProcessingTable" Primary Key: [SourceItemKey]
    Private _ostProcessingTableCalendarResets As ObjectTable(Of MessageTrackingItem)

    Private _ostTracking As ObjectStore
    '"TablePropSet_TrackingTable"
    Private _ostTrackingTableFolders As ObjectTable(Of FolderTrackingItem)
    '"TableMessageBase_TrackingTable"
    Private _ostTrackingTableMessages As ObjectTable(Of MessageTrackingItem)

#End Region

#Region "RUNTIME TRACKING FOLDERS"

    Private _folderProcessQueueCount As Integer
    Private _contentsProcessQueueCount As Integer

#End Region

#Region "RUNTIME EVENTS"

    ''' <summary>
    ''' A ManualResetEvent stays signaled until Reset is called, so one Set releases every thread
    ''' waiting on it rather than just one.
    ''' </summary>
    Private _folderProcessingEvent As ManualResetEvent
    Private _contentsProcessingEvent As ManualResetEvent
    Private _itemsProcessingEvent As ManualResetEvent
    Private _processingDupe As Integer

#End Region

#Region "LOCKING OBJECTS NEEDED"
#End Region

    Private Logger As EventLogger(Of EventSources)
    Private FailedItemsLogger As EventLogger(Of EventSources)
    Private Settings As SyncServiceSettings

    Private _maxData As ULong

    Private _task As MapiSyncTask.SyncTask

    Private _contentsThreadPool As MapiThreadPool

    Private _folderProcessingThreadPool As MapiThreadPool

    ''' <summary>
    ''' Thread lanes object, 
    ''' used for analyzing and collecting different values from source and target mailboxes with Equalizer;
    ''' it is forced on separate threads.
    ''' </summary>
    Private WithEvents _threadLanesFolderProcessor As ThreadLanes

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to whichever ThreadLanes instance is assigned, and
    ''' assigning a new instance moves those handlers to it.
    ''' </summary>
    Private WithEvents _threadLanesItemProcessor As ThreadLanes


    Private _sourceMapiConnection As MapiConnection

    Private _targetMapiConnection As MapiConnection


    Private _folderCacheSource As OpenFolderCache

    Private _folderCacheTarget As OpenFolderCache

    ''' <summary>
    ''' There is one table cache for each side, both keyed by PR_SOURCE_KEY, matching the separate
    ''' source and target folder caches above.
    ''' </summary>
    Private _tableCacheSource As OpenTableCache(Of PR_SOURCE_KEY)
    Private _tableCacheTarget As OpenTableCache(Of PR_SOURCE_KEY)

    ''' <summary>
    ''' The four TimeSpan fields pair the Src and Dst sides, both with each other and with the local
    ''' machine.
    ''' </summary>
    Private _timeDriftDst As TimeSpan
    Private _timeDriftSrc As TimeSpan
    Private _timeDriftSelfToSrc As TimeSpan
    Private _timeDriftSelfToDst As TimeSpan

    Private _sourceStore As Store

    Private _targetStore As Store

    Private _mapiReconnect As Boolean

    Private _exiting As Boolean
    Private _stopRequested As Boolean
    Private _cancelRequested As Boolean
    ''' <summary>
    ''' ManualResetEventSlim offers the same Set and Reset signaling as ManualResetEvent, but as a
    ''' lighter in-process object.
    ''' </summary>
    Private _engineStopEvent As ManualResetEventSlim

    Private _counterMgr As CounterAndMessengerManager
    Private _numCounters As SharedMemoryCounter(Of MapiSyncInt32Counters)
    Private _floatCounters As SharedMemoryCounter(Of MapiSyncFloatCounters)
    Private _messenger As SharedMemoryMessenger(Of MapiSyncMessages)

    ''' <summary>
    ''' This is a dedicated Thread, separate from the two MapiThreadPool fields.
    ''' </summary>
    Private _thCalendarFix As Threading.Thread

    Private _netMon As MapiEtwNetworkMonitor

    Private _taskID As Guid
    Private _taskName As String

    Private _modi As Almevan.Dmett

    Private _lastProgressLogWritten As DateTime

    Private _processingStalledTime As Date

    Private WithEvents _rpc As HttpRPC.HttpRpc

    Private _serviceRPC As RpcToSvc

    Private _stalledRequeue As Boolean

    Private _startTime As Date
    Private _started As Boolean

    Private _currentFolderPair As MapiSyncTask.FolderSyncPair
    Private _status As MapiSyncTask.ServiceTaskItem.WorkStatus
End Class

' Keeps a bounded, keyed set of open MAPI folders from a store so callers can reuse them instead
' of reopening them, and disposes folders that sit idle. The Folder property opens a missing
' folder through the store. Before it does, it evicts least-recently-used entries if the count has
' reached the maximum. A background thread calls Cleanup every five seconds to dispose folders
' idle longer than the configured age. StartChangeNotification subscribes to a cached folder's
' content events, and OnContentsChanged files matching notifications into that folder's Changes
' dictionary. Eviction and notification toggling run under one lock object, and Dispose stops
' notifications, disposes the cached folders and ends the background loop.
Imports Mapi.NET.Structs

Namespace Utils
    Public Class OpenFolderCache
        Implements IDisposable
        Private Delegate Sub D_FolderNotify(notif As NOTIFICATION_TABLE, tag As Object)

        Private _cacheMax As Integer
        Private _ageBeforeDispose As Integer = 60
        Private _cache As New Concurrent.ConcurrentDictionary(Of PR_SOURCE_KEY, FolderCacheObject)
        Private ReadOnly _cacheLocker As New Object
        Private ReadOnly _store As Mapi.NET.Store
        Private _enableChangeNotifications As Boolean
        ''' <summary>
        ''' Starts a background thread that loops until disposal. Each pass waits five seconds with
        ''' Join on its own thread, which can only time out, and then runs Cleanup. Because it is a
        ''' background thread, it does not keep the process alive.
        ''' </summary>
        Friend Sub New(store As Mapi.NET.Store, maxFolders As Integer, Optional disposeAfterNoUseSeconds As Integer = 60)
            _cacheMax = maxFolders
            _ageBeforeDispose = disposeAfterNoUseSeconds
            _store = store
            Dim tDisposer As New Threading.Thread(
            Sub()
                While disposedValue = False
                    Threading.Thread.CurrentThread.Join(5000)
                    Cleanup()
                End While
            End Sub)
            With tDisposer
                .Name = "MapiDataSync.OpenFolderCache.Disposer"
                .IsBackground = True
                .Start()
            End With
        End Sub
        ''' <summary>
        ''' Disposes idle folders one at a time. An entry qualifies when its folder is not in a call
        ''' and was last used more than ageInSeconds ago; zero means use DisposeAfterNoUseSeconds.
        ''' Example: with the default of 60, a folder last used 61 seconds ago and not in a call is
        ''' disposed and removed.
        ''' </summary>
        Private Sub Cleanup(Optional ageInSeconds As Integer = 0)
            If disposedValue Then Return
            If ageInSeconds = 0 Then ageInSeconds = _ageBeforeDispose
            SyncLock _cacheLocker
                Dim oneToDispose As KeyValuePair(Of PR_SOURCE_KEY, FolderCacheObject) = _cache.FirstOrDefault(Function(kv) kv.Value?.Folder IsNot Nothing AndAlso kv.Value.Folder.InCall = False AndAlso Now.Subtract(kv.Value.Folder.LastUseOfInterface).TotalSeconds > ageInSeconds)
                Do While Not oneToDispose.Value Is Nothing
                    ' A candidate is disposed only if its interface's in-use lock can be taken
                    ' within 100 ms. Otherwise the whole pass stops, and the remaining idle
                    ' folders wait for the next pass.
                    Dim inUseLock As Object = oneToDispose.Value.Folder.IMapiFolder.InUseSyncObject
                    If Threading.Monitor.TryEnter(inUseLock, 100) Then
                        ' Notifications are stopped before disposal, so the handler is detached
                        ' and contents notification is ended while the folder is still usable.
                        If oneToDispose.Value.NotificationsEnabled Then StopChangeNotification(oneToDispose.Key)
                        oneToDispose.Value.Folder.Dispose()
                        _cache.TryRemove(oneToDispose.Key, Nothing)
                        ' The next candidate is found while the current in-use lock is still held,
                        ' and any exception from releasing that lock is swallowed.
                        oneToDispose = _cache.FirstOrDefault(Function(kv) kv.Value?.Folder IsNot Nothing AndAlso kv.Value.Folder.InCall = False AndAlso Now.Subtract(kv.Value.Folder.LastUseOfInterface).TotalSeconds > ageInSeconds)
                        Try
                            Threading.Monitor.Exit(inUseLock)
                        Catch ex As Exception
                        End Try
                    Else
                        Exit Do
                    End If
                Loop
            End SyncLock
        End Sub
        ''' <summary>
        ''' Evicts the single least-recently-used entry, unless that folder is in a call, in which
        ''' case nothing is removed. Exceptions are swallowed, so callers compare counts to learn
        ''' whether an eviction happened.
        ''' </summary>
        Private Sub RemoveOldest()
            If disposedValue Then Return
            SyncLock _cacheLocker
                Try
                    With _cache.OrderBy(Function(x) x.Value.Folder.LastUseOfInterface).FirstOrDefault
                        If Not .Value Is Nothing AndAlso .Value.Folder.InCall = False Then
                            If .Value.NotificationsEnabled Then StopChangeNotification(.Key)
                            .Value.Folder.Dispose()
                            _cache.TryRemove(.Key, Nothing)
                        End If
                    End With
                Catch
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Counts cached folders last used fewer than ageLessThan seconds ago. For example, 30
        ''' counts the folders touched in the last half minute.
        ''' </summary>
        Default Public ReadOnly Property FolderCount(ageLessThan As Integer) As Integer
            Get
                Return _cache.LongCount(Function(c) (Now.Subtract(c.Value.Folder.LastUseOfInterface).TotalSeconds) < ageLessThan)
            End Get
        End Property
        ''' <summary>
        ''' Handles a folder's ContentsChanged event, with the folder key as the tag. A
        ''' TrackedChanges value of zero accepts every event; otherwise all of the event's bits must
        ''' be set in the tracked flags. Accepted notifications are keyed by a shared counter, so
        ''' the keys increase in the order the notifications are filed.
        ''' </summary>
        Private Sub OnContentsChanged(notif As NOTIFICATION_TABLE, tag As Object)
            If TypeOf tag Is PR_SOURCE_KEY Then
                If (_cache(tag).TrackedChanges = 0) OrElse (_cache(tag).TrackedChanges And notif.TableEvent) = notif.TableEvent Then
                    _cache(tag).Changes.TryAdd(Threading.Interlocked.Increment(_incrementer), notif)
                End If
            End If
        End Sub
        ''' <summary>
        ''' True when the folder has at least one stored notification, because the count converts to
        ''' Boolean. It throws if the key is not cached.
        ''' </summary>
        Public ReadOnly Property HasChanges(folderKey As PR_SOURCE_KEY) As Boolean
            Get
                Return _cache(folderKey).Changes.Count
            End Get
        End Property
        Public ReadOnly Property Changes(folderKey As PR_SOURCE_KEY) As Concurrent.ConcurrentDictionary(Of Long, NOTIFICATION_TABLE)
            Get
                ' For an uncached key this returns a new empty dictionary, so anything added to it
                ' is not kept.
                If Not _cache.ContainsKey(folderKey) Then Return New Concurrent.ConcurrentDictionary(Of Long, NOTIFICATION_TABLE)
                Return _cache(folderKey).Changes
            End Get
        End Property
        ''' <summary>
        ''' Does nothing if the folder is not cached or already has notifications enabled. The tags
        ''' argument may be Nothing and is then passed on as a null array.
        ''' </summary>
        Public Sub StartChangeNotification(folderKey As PR_SOURCE_KEY, TrackedEvents As Enums.TableChangedEvents, tags As IEnumerable(Of Tags))
            SyncLock _cacheLocker
                Dim fco As FolderCacheObject = Nothing
                If _cache.TryGetValue(folderKey, fco) Then
                    If fco.NotificationsEnabled Then Return
                    fco.NotificationsEnabled = True
                    fco.TrackedChanges = TrackedEvents
                    AddHandler fco.Folder.ContentsChanged, AddressOf OnContentsChanged
                    fco.Folder.BeginContentsNotify(folderKey, If(tags Is Nothing, Nothing, tags.ToArray))
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' Called by eviction and Dispose. It is a no-op for uncached keys and for folders whose
        ''' notifications are already off.
        ''' </summary>
        Private Sub StopChangeNotification(folderKey As PR_SOURCE_KEY)
            SyncLock _cacheLocker
                Dim fco As FolderCacheObject = Nothing
                If _cache.TryGetValue(folderKey, fco) Then
                    If fco.NotificationsEnabled = False Then Return
                    fco.NotificationsEnabled = False
                    RemoveHandler fco.Folder.ContentsChanged, AddressOf OnContentsChanged
                    fco.Folder.EndContentsNotify()
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' A hit also refreshes the folder's last-use time, which keeps it from idle cleanup and
        ''' eviction for longer.
        ''' </summary>
        Public Function ContainsFolder(folderKey As PR_SOURCE_KEY) As Boolean
            Dim fco As FolderCacheObject = Nothing
            If _cache.TryGetValue(folderKey, fco) Then
                fco.Folder.UpdateLastUseOfInterface()
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' The key comes from the folder's entry ID as a source key. A duplicate key keeps the
        ''' existing entry, although the passed folder's last-use time is still refreshed.
        ''' </summary>
        Public Sub AddFolder(folder As Folder)
            folder.UpdateLastUseOfInterface()
            If _cache.ContainsKey(folder.EntryID.AsSourceKey) Then Return
            _cache.TryAdd(folder.EntryID.AsSourceKey, New FolderCacheObject With {.Folder = folder})
        End Sub
        Public Property Folder(folderKey As PR_SOURCE_KEY) As Folder
            Get
                SyncLock _cacheLocker
                    If Not _cache.ContainsKey(folderKey) OrElse _cache(folderKey) Is Nothing Then
                        ' Evicts until the count is below the maximum. The loop also exits when an
                        ' eviction removes nothing, so the cache can grow past MaximumFolderCount
                        ' when the oldest folder is in a call.
                        Do While _cache.Count >= Me.MaximumFolderCount
                            Dim countBefore As Integer = _cache.Count
                            RemoveOldest()
                            If _cache.Count >= countBefore Then Exit Do
                        Loop
                        _cache(folderKey) = New FolderCacheObject
                        ' The folder is opened with the best-access and open-where-processed flags
                        ' combined.
                        _cache(folderKey).Folder = _store.FolderFromID(folderKey, Flags.StoreOpenEntryFlags.OpenWhereFolderIsProcessed + Flags.StoreOpenEntryFlags.BestAccess)
                        _cache(folderKey).NotificationsEnabled = False
                    End If
                    _cache(folderKey).Folder?.UpdateLastUseOfInterface()
                    Return _cache(folderKey).Folder
                End SyncLock
            End Get
            Set(value As Folder)
                ' The setter adds an entry only when the key is absent. For an existing key, the
                ' cached folder is kept and only its last-use time is refreshed.
                _cache.TryAdd(folderKey, New FolderCacheObject With {.Folder = value, .NotificationsEnabled = False})
                _cache(folderKey).Folder.UpdateLastUseOfInterface()
            End Set
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return _cache.Count
            End Get
        End Property
        Public ReadOnly Property MaximumFolderCount As Integer
            Get
                Return _cacheMax
            End Get
        End Property
        Public Property DisposeAfterNoUseSeconds As Integer
            Get
                Return _ageBeforeDispose
            End Get
            Set(value As Integer)
                _ageBeforeDispose = value
            End Set
        End Property
        ''' <summary>
        ''' One entry per folder: the open folder, whether content notifications are active, the
        ''' event flags to keep, and the notifications collected so far.
        ''' </summary>
        Private Class FolderCacheObject
            Public Folder As Folder
            Public NotificationsEnabled As Boolean
            Public TrackedChanges As Enums.TableChangedEvents
            Public Changes As New Concurrent.ConcurrentDictionary(Of Long, NOTIFICATION_TABLE)
        End Class
        ''' <summary>
        ''' Shared by all cache instances, so change keys are unique across the process.
        ''' </summary>
        Private Shared _incrementer As Long
#Region " IDisposable Support "
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Only the first call does any work. Setting disposedValue also ends the background
            ' loop and makes Cleanup and RemoveOldest return immediately.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Iterates over a snapshot of the keys so entries can be removed during the
                    ' loop. Failures while disposing a folder are ignored so the remaining folders
                    ' still get disposed.
                    Dim keys As PR_SOURCE_KEY() = _cache.Keys.ToArray
                    If keys IsNot Nothing AndAlso keys.Length <> 0 Then
                        For Each key As PR_SOURCE_KEY In keys
                            StopChangeNotification(key)
                            Dim tKill As FolderCacheObject = Nothing
                            If _cache.TryRemove(key, tKill) Then
                                Try
                                    tKill.Folder.Dispose()
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                    End If
                End If
                _cache.Clear()
            End If
            disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region
    End Class
End Namespace

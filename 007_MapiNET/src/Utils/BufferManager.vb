' Tracks unmanaged MAPI memory and COM interface pointers in dictionaries keyed by the pointer
' value stored as a Long. Each entry records whether the pointer has been released, along with a
' timestamp and a stack trace. Add and Release update entries under a class-wide shared lock and
' reset an idle countdown. A background thread per instance lowers that countdown by 500 each
' second; once it hits zero, Compact removes released entries, but only when the dictionary is
' past a size threshold. BufferManager.Release also does the actual freeing through the 32- or
' 64-bit MAPI bindings, and frees the inner buffers of address and row lists before the outer
' block.
Imports System.Runtime.InteropServices
Imports Mapi.NET.COM.Interface
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils

Namespace Utils
Friend Class MapiInterfaceManager
    Inherits Dictionary(Of Long, MapiInterfaceInfo)

    ''' <summary>
    ''' Shared by every instance and set by the ProcessExit handler, so every compactor loop of this
    ''' class stops at process exit.
    ''' </summary>
    Private Shared _exiting As Boolean
    ''' <summary>
    ''' Shared across instances, so one lock serializes all MapiInterfaceManager dictionaries even
    ''' though each instance holds its own entries.
    ''' </summary>
    Private Shared ReadOnly BufferLocker As New Object()
    ''' <summary>
    ''' Idle countdown in milliseconds. Add, Release and GetActive reset it to 1000 and the
    ''' compactor subtracts 500 per tick, so compaction is tried on the third one-second tick after
    ''' the last activity (1000, 500, 0).
    ''' </summary>
    Private _compactTimer As Integer = 1000

    Public Class MapiInterfaceManagerException
        Inherits Exception
        Public Sub New()
        End Sub

        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(Message As String, Inner As Exception)
            MyBase.New(Message, Inner)
        End Sub
    End Class

    Public Sub New()
        AddHandler System.AppDomain.CurrentDomain.ProcessExit, Sub(s, e) _exiting = True
        Dim compactor As New Threading.Thread(
            Sub()
                While Not _exiting
                    ' Any exception in a tick is swallowed so the loop keeps running.
                    Try
                        Threading.Thread.Sleep(1000)
                        If _compactTimer > 0 Then
                            Threading.Interlocked.Add(_compactTimer, -500)
                            Continue While
                        End If
                        ' Rechecked after the sleep so that a tick begun before process exit does
                        ' not go on to compact.
                        If _exiting Then Return
                        SyncLock BufferLocker
                            ' Below 21 entries, released entries are kept and nothing is removed.
                            If Count > 20 Then
                                Compact()
                                Debug.WriteLine($"Compacted MapiObjects: {GetActiveCount}/{Count}")
                            End If
                        End SyncLock
                    Catch ex As Exception
                    End Try

                End While
            End Sub)
        compactor.Name = "Mapi Buffer Compactor"
        ' Background, so this endless loop does not keep the process alive.
        compactor.IsBackground = True
        compactor.SetApartmentState(Threading.ApartmentState.MTA)
        compactor.Start()
        compactor = Nothing
    End Sub

    ''' <summary>
    ''' Registering a pointer that is already present adds the object's reported RefCount to the
    ''' stored count. It also replaces the stored stack trace with the caller's, skipping this
    ''' method's own frame.
    ''' </summary>
    Public Overloads Sub Add(obj As COM.IUnknown)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        SyncLock BufferLocker
            Dim ptr = obj.ToPointer(False)
            If ContainsKey(CLng(ptr)) Then
                Me(CLng(ptr)).RefCount += obj.RefCount
                Me(CLng(ptr)).StackTrace = New StackTrace(1, True).ToString()
            Else
                Me(CLng(ptr)) = New MapiInterfaceInfo(obj)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each call lowers the stored count by exactly one. The entry is flagged Released only when
    ''' the object itself reports a RefCount of zero, whatever the stored count is. Pointers that
    ''' were never added are ignored.
    ''' </summary>
    Public Overloads Sub Release(obj As COM.IUnknown)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        SyncLock BufferLocker
            Dim ptr = obj.ToPointer(False)
            If ContainsKey(CLng(ptr)) Then
                Me(CLng(ptr)).RefCount -= 1
                If obj.RefCount = 0 Then Me(CLng(ptr)).Released = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes no lock of its own; every call to it in this file runs while BufferLocker is held.
    ''' </summary>
    Public Function GetActiveCount() As Integer
        Return CInt(Aggregate creestore In Me Where Not creestore.Value.Released Into LongCount())
    End Function

    ''' <summary>
    ''' Returns a copy with keys converted back to IntPtr, so the caller can enumerate unreleased
    ''' entries after the lock is dropped.
    ''' </summary>
    Public Function GetActive() As Dictionary(Of IntPtr, MapiInterfaceInfo)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        Dim dict = New Dictionary(Of IntPtr, MapiInterfaceInfo)
        SyncLock BufferLocker
            For Each storeToContainer In From creestore In Me Where Not creestore.Value.Released
                dict.Add(storeToContainer.Key, storeToContainer.Value)
            Next
        End SyncLock
        Return dict
    End Function

    ''' <summary>
    ''' The query is materialized with ToArray first because removing from a Dictionary while
    ''' enumerating it throws; the compactor calls this while holding BufferLocker.
    ''' </summary>
    Public Sub Compact()
        For Each key As KeyValuePair(Of Long, MapiInterfaceInfo) In (From releasedPtr In Me Where releasedPtr.Value.Released).ToArray
            Remove(key.Key)
        Next
    End Sub
End Class

Friend Class MapiInterfaceInfo
    Public StackTrace As String
    Public Released As Boolean
    Public RefCount As Integer
    Public ReadOnly TimeStamp As DateTime
    Public ObjTypeName As String

    Public Sub New(obj As COM.IUnknown)
        ' Skips two frames, this constructor and Add, so the trace starts at the code that
        ' registered the object.
        StackTrace = New StackTrace(2, True).ToString()
        TimeStamp = DateTime.Now
        RefCount = obj.RefCount
        ObjTypeName = obj.GetType.FullName
    End Sub

    Public Overrides Function ToString() As String
        Return $"Released = {Released}" &
                $"; ObjType = '{ObjTypeName}'; RefCount = {RefCount}" &
               vbCrLf &
                StackTrace
    End Function
End Class

Friend Class BufferManager
    Inherits Dictionary(Of Long, BufferInfo)

    ''' <summary>
    ''' Shared per class; set on process exit to end every compactor loop.
    ''' </summary>
    Private Shared _exiting As Boolean
    Private Shared ReadOnly BufferLocker As New Object()
    ''' <summary>
    ''' Same idle countdown as in MapiInterfaceManager: reset to 1000 on activity, decremented by
    ''' 500 per tick.
    ''' </summary>
    Private _compactTimer As Integer = 1000

    Public Class MapiBufferException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(Message As String, Inner As Exception)
            MyBase.New(Message, Inner)
        End Sub
    End Class

    Public Sub New()
        AddHandler System.AppDomain.CurrentDomain.ProcessExit, Sub(s, e) _exiting = True
        Dim compactor As New Threading.Thread(
            Sub()
                Dim lastNotification = DateTime.Now
                While Not _exiting
                    Try
                        Threading.Thread.Sleep(1000)
                        ' With more than 1000 buffers tracked, at most one tick per minute is
                        ' skipped outright, without counting down or compacting.
                        If Count > 1000 AndAlso DateTime.Now.Subtract(lastNotification).TotalMinutes > 1 Then
                            lastNotification = DateTime.Now
                            Continue While
                        ElseIf _compactTimer > 0 Then
                            Threading.Interlocked.Add(_compactTimer, -500)
                            Continue While
                        End If
                        If _exiting Then Return
                        SyncLock BufferLocker
                            ' Compaction runs only past 100 entries here.
                            If Count > 100 Then
                                Compact()
                                Debug.WriteLine($"Compacted MapiBuffers: {GetActiveCount()}/{Count}")
                            End If
                        End SyncLock
                    Catch ex As Exception
                    End Try

                End While
            End Sub)
        compactor.Name = "Mapi Buffer Compactor"
        compactor.IsBackground = True
        ' TrySetApartmentState returns False rather than throwing when the state cannot be set.
        compactor.TrySetApartmentState(Threading.ApartmentState.MTA)
        compactor.Start()
        compactor = Nothing
    End Sub

    ''' <summary>
    ''' Always installs a fresh entry for the pointer. A still-unreleased previous entry is flagged
    ''' Released first, and then that entry object is replaced.
    ''' </summary>
    Public Sub Add(ptr As IntPtr)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        SyncLock BufferLocker
            If ContainsKey(CLng(ptr)) AndAlso Not Me(CLng(ptr)).Released Then
                'Previous mapibuffer hasn't been released...release it now
                Me(CLng(ptr)).Released = True
            End If
            Me(CLng(ptr)) = New BufferInfo()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlike the one-argument overload, this refuses to overwrite a live entry and throws instead.
    ''' </summary>
    Public Sub Add(ptr As IntPtr, info As BufferInfo)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        SyncLock BufferLocker
            ' A released entry for this pointer that has not yet been compacted away is replaced.
            If ContainsKey(CLng(ptr)) AndAlso Not Me(CLng(ptr)).Released Then
                Throw New MapiBufferException("A previous pointer exists but was not released")
            End If
            Me(CLng(ptr)) = info
        End SyncLock
    End Sub

    ''' <summary>
    ''' An unknown pointer throws unless throwExceptionOnNonExistentBuffer is False. An entry
    ''' already marked Released returns at once, so repeated releases of one pointer free it only
    ''' once.
    ''' </summary>
    Public Sub Release(ptr As IntPtr, ReleaseMethod As ReleaseType, Optional throwExceptionOnNonExistentBuffer As Boolean = True)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        SyncLock BufferLocker
            If Not ContainsKey(CLng(ptr)) Then
                If throwExceptionOnNonExistentBuffer Then Throw New MapiBufferException("Cannot release a non-existent buffer!")
                Return
            End If
            If Me(CLng(ptr)).Released Then Return
            Select Case ReleaseMethod
                Case ReleaseType.FreeBuffer
                    Try
                        ' IntPtr.Size of 8 means a 64-bit process, which selects the matching
                        ' native binding.
                        If IntPtr.Size = 8 Then
                            WIN64.Functions.MAPIFreeBuffer(ptr)
                        Else
                            WIN32.Functions.MAPIFreeBuffer(ptr)
                        End If
                    Catch ex As Exception
                        Debug.WriteLine($"Error at MapiFreeBuffer: {ex.ToString()}")
                    End Try
                    Me(CLng(ptr)).Released = True
                Case ReleaseType.FreeAddrList
                    ' Each address's property array is freed before the list block. An untracked
                    ' property pointer is freed and then recorded as an already-released entry, so
                    ' a later Release of it returns without freeing again.
                    For Each addr In CType(ptr, LPADRList).AddrList.Addresses
                        If ContainsKey(CLng(addr.Props._props)) Then
                            If Not Me(CLng(addr.Props._props)).Released Then
                                If IntPtr.Size = 8 Then
                                    WIN64.Functions.MAPIFreeBuffer(addr.Props._props)
                                Else
                                    WIN32.Functions.MAPIFreeBuffer(addr.Props._props)
                                End If
                                Me(CLng(addr.Props._props)).Released = True
                            End If
                        Else
                            If IntPtr.Size = 8 Then
                                WIN64.Functions.MAPIFreeBuffer(addr.Props._props)
                            Else
                                WIN32.Functions.MAPIFreeBuffer(addr.Props._props)
                            End If
                            ' Add takes BufferLocker again on the same thread, which the
                            ' Monitor-based SyncLock allows.
                            Add(addr.Props._props, New BufferInfo() With {.Released = True})
                            Debug.WriteLine($"Released mapi allocated buffer: {GetActiveCount()}/{Count}", "-Mapi Buffer: " & addr.Props._props.ToString("X"))
                        End If
                    Next
                    ' Re-enters Release under the reentrant lock; the FreeBuffer case frees the
                    ' list block itself and marks it.
                    Release(ptr, ReleaseType.FreeBuffer)
                Case ReleaseType.FreeRowList
                    Dim RowList = CType(ptr, LPRowList)
                    ' Entry i's pointer is read at SizeOf(RowEntry)*i + 8; with 16-byte entries, i
                    ' = 2 reads offset 40. Passing False skips untracked pointers silently. An
                    ' EntryCount of 0 makes the range 0 To -1, so only the outer block is freed.
                    For i = 0 To RowList.RowList.EntryCount - 1
                        ' Each entry's own property array (its pointer sits 8 bytes into the entry) is a
                        ' separate buffer; the entries themselves live inside the list block.
                        Release(Marshal.ReadIntPtr(RowList.RowList.FirstEntryPtr, Marshal.SizeOf(GetType(RowEntry)) * i + 8), ReleaseType.FreeBuffer, False)
                    Next
                    ' The list block is freed last, after every entry's property array.
                    Release(ptr, ReleaseType.FreeBuffer)
                Case ReleaseType.FreeSRows
                    ' This call is not wrapped in Try, so a failure propagates out of Release
                    ' before the entry is marked Released.
                    If IntPtr.Size = 8 Then
                        WIN64.Functions.FreeLPSRowSet(ptr)
                    Else
                        WIN32.Functions.FreeLPSRowSet(ptr)
                    End If
                    Me(CLng(ptr)).Released = True
                    Debug.WriteLine($"Released SRows: {GetActiveCount()}/{Count}", "-Mapi Buffer: " & ptr.ToString("X"))
            End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' Counts entries not yet flagged Released; it takes no lock itself and is only called here
    ''' with BufferLocker held.
    ''' </summary>
    Public Function GetActiveCount() As Integer
        Return CInt(Aggregate creestore In Me Where Not creestore.Value.Released Into LongCount())
    End Function

    ''' <summary>
    ''' Snapshot of live buffers, copied under the lock so the result can be read after it is
    ''' released.
    ''' </summary>
    Public Function GetActive() As Dictionary(Of IntPtr, BufferInfo)
        Threading.Interlocked.Exchange(_compactTimer, 1000)
        Dim dict = New Dictionary(Of IntPtr, BufferInfo)
        SyncLock BufferLocker
            For Each storeToContainer In From creestore In Me Where Not creestore.Value.Released
                dict.Add(storeToContainer.Key, storeToContainer.Value)
            Next
        End SyncLock
        Return dict
    End Function

    ''' <summary>
    ''' ToArray avoids modifying the Dictionary while enumerating it.
    ''' </summary>
    Public Sub Compact()
        For Each key As KeyValuePair(Of Long, BufferInfo) In (From releasedPtr In Me Where releasedPtr.Value.Released).ToArray
            Remove(key.Key)
        Next
    End Sub

    ''' <summary>
    ''' Chooses how Release frees a pointer. The options are a single MAPIFreeBuffer, FreeLPSRowSet,
    ''' or freeing the inner buffers of an address list or row list before the list block.
    ''' </summary>
    Public Enum ReleaseType
        FreeBuffer
        FreeSRows
        FreeAddrList
        FreeRowList
    End Enum

End Class

''' <summary>
''' A Released record is kept in BufferManager until Compact removes it.
''' </summary>
Friend Class BufferInfo
    Public ReadOnly StackTrace As String
    Public Released As Boolean
    Public ReadOnly TimeStamp As DateTime

    Public Sub New()
        ' Records when the tracking entry was created, not when the native allocation was made.
        TimeStamp = DateTime.Now
    End Sub

    Public Overrides Function ToString() As String
        Return $"Released = {Released}" & vbCrLf &
                StackTrace
    End Function
End Class
End Namespace

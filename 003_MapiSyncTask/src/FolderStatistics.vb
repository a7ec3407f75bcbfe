Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Item counters per folder path of a folder pair. The sync engine updates them from several
''' threads, so every change is atomic.
''' </summary>
Public Class FolderStatistics

    Public Enum ItemStats
        ItemsInProgress
        ItemsSourceFolder
        ItemsTargetFolder
        ItemsErrorOrNoRetry
    End Enum

    Private ReadOnly _stats As New ConcurrentDictionary(Of String, FolderStat)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The statistics of one folder, created empty on first use.
    ''' </summary>
    Public Function Stat(folderPath As String) As FolderStat
        Return _stats.GetOrAdd(If(folderPath, ""), Function(__) New FolderStat)
    End Function

    ''' <summary>
    ''' The folder paths that have statistics.
    ''' </summary>
    Public ReadOnly Property FolderPaths As ICollection(Of String)
        Get
            Return _stats.Keys
        End Get
    End Property

    Public Class FolderStat
        Public ReadOnly Property ItemCounters As New Counters
    End Class

    Public Class Counters
        Private ReadOnly _values([Enum].GetValues(GetType(ItemStats)).Length - 1) As Integer

        Public Function Counter(stat As ItemStats) As Integer
            Return Volatile.Read(_values(stat))
        End Function

        Public Sub SetCounter(stat As ItemStats, value As Integer)
            Interlocked.Exchange(_values(stat), value)
        End Sub

        Public Sub Increment(stat As ItemStats)
            Interlocked.Increment(_values(stat))
        End Sub

        ''' <summary>
        ''' Decrements, but never below zero.
        ''' </summary>
        Public Sub DecrementToZero(stat As ItemStats)
            Dim current As Integer
            Do
                current = Volatile.Read(_values(stat))
                If current <= 0 Then Return
            Loop While Interlocked.CompareExchange(_values(stat), current - 1, current) <> current
        End Sub
    End Class

End Class

' Supplies a two-argument SQL scalar function REGEX(input, pattern) that returns whether input
' matches pattern. Compiled Regex objects are cached per pattern in a shared dictionary under one
' lock. A background thread drops patterns unused for over an hour.
Imports System.Text.RegularExpressions
Imports System.Data.SQLite

<SQLiteFunction(Name:="REGEX", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class RegexComparer
  Inherits SQLiteFunctionEx

  Public Sub New()

  End Sub
  Private Class _cache
    Public RX As Regex
    Public TS As DateTime
    Public Sub New(rX As Regex, tS As DateTime)
      Me.RX = rX
      Me.TS = tS
    End Sub
  End Class
  Shared _rxCache As New Dictionary(Of String, _cache)

  Shared _rxLocker As New Object
  ''' <summary>
  ''' The cleaner wakes every 15 seconds and removes entries whose last use is more than 60 minutes
  ''' old; it iterates over a ToArray copy so removal doesn't break enumeration.
  ''' </summary>
  Shared Sub New()
    Dim t As New System.Threading.Thread(
      Sub()
        Do
          Threading.Thread.Sleep(15000)
          SyncLock _rxLocker
            For Each cache In _rxCache.ToArray
              If Now.Subtract(cache.Value.TS).TotalMinutes > 60 Then
                _rxCache.Remove(cache.Key)
              End If
            Next
          End SyncLock
        Loop
      End Sub)
    With t
      .Name = "SQLiteDBOFramework.RegexComparer.CacheCleaner"
      .IsBackground = True
      .Start()
    End With
  End Sub

  Public Overrides Function Invoke(args() As Object) As Object
    Dim rx As Regex
    SyncLock _rxLocker
      ' args(1) is the pattern and the cache key; a hit refreshes its timestamp so the cleaner
      ' keeps it.
      If Not _rxCache.ContainsKey(args(1)) Then
        _rxCache(args(1)) = New _cache(New Regex(args(1), RegexOptions.Compiled), Now)
      Else
        _rxCache(args(1)).TS = Now
      End If
      rx = _rxCache(args(1)).RX
    End SyncLock

    ' Matching happens outside the lock; a Nothing input becomes an empty string through
    ' Convert.ToString.
    Return rx.IsMatch(Convert.ToString(args(0)))
  End Function
End Class

Imports System.Data.SQLite
Imports System.Threading

''' <summary>
''' Keeps one open connection per thread, a per-connection copy of the store's common commands,
''' and binds the table functions on every connection.
''' </summary>
Friend Class ConnectionManager
  Implements IDisposable

  Private ReadOnly _connectionString As String
  ''' <summary>
  ''' Created with trackAllValues True, so Values lists every thread's connection; AddFunction,
  ''' RemoveFunction and Dispose use that to reach all open connections.
  ''' </summary>
  Private ReadOnly _connections As New ThreadLocal(Of SQLiteConnection)(True)
  Private ReadOnly _commands As New Dictionary(Of SQLiteConnection, Dictionary(Of String, SQLiteCommand))
  ''' <summary>
  ''' Maps each clone to the common command it was copied from; Item compares against it by
  ''' reference to spot a common command replaced under the same name.
  ''' </summary>
  Private ReadOnly _commandSources As New Dictionary(Of SQLiteCommand, SQLiteCommand)
  Private ReadOnly _functions As New Dictionary(Of String, (FunctionDelegate As [Delegate], Converters As Dictionary(Of Integer, TableFunction.ParameterConverter)))
  Private ReadOnly _locker As New Object

  Public ReadOnly Property CommonCommands As New Dictionary(Of String, SQLiteCommand)

  Public Sub New(connectionString As String)
    _connectionString = connectionString
  End Sub

  ''' <summary>
  ''' Returns the calling thread's own connection, opening it and binding every registered function
  ''' on that thread's first call.
  ''' </summary>
  Public Function GetConnection() As SQLiteConnection
    Dim cn = _connections.Value
    If cn IsNot Nothing Then Return cn
    cn = New SQLiteConnection(_connectionString)
    Try
      cn.Open()
      ' Held while binding so AddFunction and RemoveFunction cannot change the registry partway
      ' through the loop.
      SyncLock _locker
        For Each fn In _functions
          BindOne(cn, fn.Key, fn.Value.FunctionDelegate, fn.Value.Converters)
        Next
      End SyncLock
    Catch
      ' A connection that fails to open or bind is disposed and never stored, so the thread's next
      ' call starts with a fresh one.
      cn.Dispose()
      Throw
    End Try
    _connections.Value = cn
    Return cn
  End Function

  ''' <summary>
  ''' The common commands, cloned onto the given connection; a clone is renewed when its common
  ''' command was replaced, and dropped when it was removed.
  ''' </summary>
  Default Public ReadOnly Property Item(cn As SQLiteConnection) As Dictionary(Of String, SQLiteCommand)
    Get
      SyncLock _locker
        Dim cmds As Dictionary(Of String, SQLiteCommand) = Nothing
        If Not _commands.TryGetValue(cn, cmds) Then
          cmds = New Dictionary(Of String, SQLiteCommand)
          _commands(cn) = cmds
        End If
        Dim common = CommonCommands.ToArray
        For Each kv In common
          Dim clone As SQLiteCommand = Nothing
          ' A clone is kept only while its source is the very same object; if CommonCommands("x")
          ' is set to a new command, the reference differs, so the old clone is disposed and a
          ' fresh one is made.
          If cmds.TryGetValue(kv.Key, clone) AndAlso _commandSources(clone) Is kv.Value Then Continue For
          If clone IsNot Nothing Then DropClone(clone)
          clone = CType(kv.Value.Clone(), SQLiteCommand)
          clone.Connection = cn
          _commandSources(clone) = kv.Value
          cmds(kv.Key) = clone
        Next
        For Each name In cmds.Keys.Except(common.Select(Function(__) __.Key)).ToArray
          DropClone(cmds(name))
          cmds.Remove(name)
        Next
        ' The caller gets the stored dictionary itself, which the next read for the same
        ' connection updates in place.
        Return cmds
      End SyncLock
    End Get
  End Property

  Private Sub DropClone(clone As SQLiteCommand)
    _commandSources.Remove(clone)
    clone.Dispose()
  End Sub

  Public Sub AddFunction(name As String, functionDelegate As [Delegate])
    AddFunction(name, functionDelegate, New Dictionary(Of Integer, TableFunction.ParameterConverter))
  End Sub

  Public Sub AddFunction(name As String, functionDelegate As [Delegate], converters As (ArgumentNumber As Integer, Converter As TableFunction.ParameterConverter)())
    AddFunction(name, functionDelegate, converters.ToDictionary(Function(__) __.ArgumentNumber, Function(__) __.Converter))
  End Sub

  Public Sub AddFunction(name As String, functionDelegate As [Delegate], converters As Dictionary(Of Integer, TableFunction.ParameterConverter))
    SyncLock _locker
      If _functions.ContainsKey(name) Then RemoveFunction(name)
      _functions(name) = (functionDelegate, converters)
      ' Only connections already open are bound here; connections opened later get the function in
      ' GetConnection.
      For Each cn In _connections.Values.Where(Function(__) __ IsNot Nothing)
        BindOne(cn, name, functionDelegate, converters)
      Next
    End SyncLock
  End Sub

  Public Sub RemoveFunction(name As String)
    SyncLock _locker
      Dim fn As (FunctionDelegate As [Delegate], Converters As Dictionary(Of Integer, TableFunction.ParameterConverter)) = Nothing
      If Not _functions.TryGetValue(name, fn) Then Return
      _functions.Remove(name)
      For Each cn In _connections.Values.Where(Function(__) __ IsNot Nothing)
        ' The attribute is rebuilt from the stored delegate, so its name and argument count match
        ' those used when binding.
        cn.UnbindFunction(Attribute(name, fn.FunctionDelegate))
      Next
    End SyncLock
  End Sub

  ' Each connection gets its own function object, since a bound function keeps its connection.
  Private Shared Sub BindOne(cn As SQLiteConnection, name As String, functionDelegate As [Delegate], converters As Dictionary(Of Integer, TableFunction.ParameterConverter))
    Dim fn As New TableFunction(name, functionDelegate)
    For Each conv In converters
      fn.AddParameterConverter(conv.Key, conv.Value)
    Next
    cn.BindFunction(Attribute(name, functionDelegate), fn)
  End Sub

  Private Shared Function Attribute(name As String, functionDelegate As [Delegate]) As SQLiteFunctionAttribute
    ' The argument count is the delegate method's parameter count; a delegate with three
    ' parameters registers a three-argument scalar function.
    Return New SQLiteFunctionAttribute(name, functionDelegate.Method.GetParameters.Length, FunctionType.Scalar)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    SyncLock _locker
      ' Clones are disposed before the connections they point at, and the ThreadLocal is disposed
      ' last.
      For Each clone In _commandSources.Keys.ToArray
        clone.Dispose()
      Next
      _commandSources.Clear()
      _commands.Clear()
      For Each cn In _connections.Values.Where(Function(__) __ IsNot Nothing)
        cn.Dispose()
      Next
      _connections.Dispose()
    End SyncLock
  End Sub
End Class

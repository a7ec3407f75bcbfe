' Stores objects of type T as serialized blobs in a SQLite table named OBJTBL_ plus the table
' name, and offers counts, sums, keyed get and set, filtered temp-table copies and SQL triggers
' that call back into managed delegates. Every operation runs on the store's shared connection,
' usually inside its own transaction. The descriptor supplies the serializer, the value converters
' used when binding query parameters, and the row-ID member that is filled with the key after each
' get or set. The indexer clones the store's registered "{table}_get" and "{table}_set" commands
' rather than running them directly. When ConcurrentWrites is on, a file watcher and a background
' thread watch a per-table folder of ".add" files, and the getter falls back to those files for
' keys not yet in the table.
Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.Data.SQLite.SQLiteCommand
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading


Partial Public Class ObjectTable(Of T)
  Implements IObjectTable, IDisposable

  ''' <summary>
  ''' All constructors funnel into the four-argument one; omitted arguments arrive as Nothing.
  ''' </summary>
  Friend Sub New(ByVal store As ObjectStore)
    Me.New(store, Nothing, Nothing)
  End Sub

  Friend Sub New(ByVal store As ObjectStore, ByVal descriptor As ObjectDescriptor(Of T))
    Me.New(store, Nothing, descriptor)
  End Sub

  Friend Sub New(ByVal store As ObjectStore, ByVal tableName As String)
    Me.New(store, tableName, Nothing)
  End Sub

  ''' <summary>
  ''' A null or empty name falls back to the type name, so ObjectTable(Of Customer) uses table
  ''' OBJTBL_Customer. Init runs only when a descriptor is supplied; assigning Descriptor later does
  ''' not call it.
  ''' </summary>
  Friend Sub New(ByVal store As ObjectStore, ByVal tableName As String, ByVal descriptor As ObjectDescriptor(Of T))
    _store = store
    _tableName = tableName
    If String.IsNullOrEmpty(_tableName) Then
      _tableName = GetType(T).Name
    End If
    Me.Descriptor = descriptor
    If descriptor IsNot Nothing Then
      Init()
    End If
  End Sub

#Region "Standard Methods"

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

  ''' <summary>
  ''' Managed cleanup happens only when disposing is True. It stops the watcher, with any error
  ''' swallowed, disposes the five commands and removes their "{table}_xxx" keys from the store's
  ''' CommonCommands. The flag is set on every path, so a second call does nothing.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If _ccFsw IsNot Nothing Then
          Try
            _ccFsw.EnableRaisingEvents = False
            RemoveHandler _ccFsw.Created, AddressOf ConcurrentWriteNotification
            _ccFsw.Dispose()
            _ccFsw = Nothing
          Catch ex As Exception

          End Try
        End If
        _cmdAdd.Dispose()
        _cmdAddUpdate.Dispose()
        _cmdContains.Dispose()
        _cmdGet.Dispose()
        _cmdSet.Dispose()
        _store.CommonCommands.Remove($"{_tableName}_add")
        _store.CommonCommands.Remove($"{_tableName}_addupdate")
        _store.CommonCommands.Remove($"{_tableName}_get")
        _store.CommonCommands.Remove($"{_tableName}_contains")
        _store.CommonCommands.Remove($"{_tableName}_set")
      End If
      Me.disposedValue = True
    End If
  End Sub

  ''' <summary>
  ''' The commit sits in Finally, so it runs even when the DROP throws. The result is True only when
  ''' the provider reports a nonzero affected count for the statement.
  ''' </summary>
  Public Function Drop() As Boolean
    Using t = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
      Using cmd As SQLiteCommand = _store.CN.CreateCommand()
        Try
          cmd.Transaction = t
          cmd.CommandText = $"DROP TABLE IF EXISTS OBJTBL_{_tableName}"
          Return cmd.ExecuteNonQuery <> 0
        Finally
          t.Commit()
        End Try
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Set once Dispose has run, so repeated calls skip the cleanup.
  ''' </summary>
  Private disposedValue As Boolean ' To detect redundant calls
  Private _store As ObjectStore
  Private _tableName As String
  Private _initialized As Boolean
  Private _descriptor As ObjectDescriptor(Of T)
  ''' <summary>
  ''' The delegates last installed through OnInsert and OnRemove; the setters use them to tell
  ''' whether an older trigger must be dropped first.
  ''' </summary>
  Private _onAddTrigger As ObjectTable(Of T).InsertTrigger
  Private _onRemoveTrigger As ObjectTable(Of T).DeleteTrigger
  Private _onUpdateTrigger As ObjectTable(Of T).UpdateTrigger

  ''' <summary>
  ''' Commands for the five basic operations; Dispose releases each one and unregisters the matching
  ''' names from the store.
  ''' </summary>
  Private _cmdAdd As SQLiteCommand
  Private _cmdAddUpdate As SQLiteCommand
  Private _cmdContains As SQLiteCommand
  Private _cmdGet As SQLiteCommand
  Private _cmdSet As SQLiteCommand

  ''' <summary>
  ''' Concurrent-write state: the watcher on the cache folder, that folder, and the background
  ''' processor thread started when ConcurrentWrites turns on.
  ''' </summary>
  Private _ccFsw As FileSystemWatcher
  Private _concurrentWriteProcessorWaiting As Boolean
  Private _concurrentCachePath As DirectoryInfo
  Private _ccwThread As Thread
  Private ReadOnly _ccwLocker As New Object
#End Region

  Public ReadOnly Property IsTemporaryTable As Boolean
    Get
      ' Case-insensitive check for the TEMP_ prefix that AsTemp gives its copies, so
      ' "TEMP_Order_08D..." gives True.
      Return _tableName.StartsWith("TEMP_", StringComparison.OrdinalIgnoreCase)
    End Get
  End Property

  ''' <summary>
  ''' Passing -1 for both skip and return means no LIMIT or OFFSET clause is added.
  ''' </summary>
  Public Function AsTemp(WhereClause As String, ParamArray Parameters() As (ParamName As String, ParamValue As Object)) As ObjectTable(Of T)
    Return AsTemp(WhereClause, -1, -1, Parameters)
  End Function

  ''' <summary>
  ''' Copies the matching rows into a new SQLite temp table and returns a table object over it. The
  ''' copy shares this store and descriptor, so the constructor runs Init for it. A clause that does
  ''' not already start with "where" gets one prepended; an empty or null clause copies every row.
  ''' </summary>
  Public Function AsTemp(WhereClause As String, SkipCount As Integer, ReturnCount As Integer, ParamArray Parameters() As (ParamName As String, ParamValue As Object)) As ObjectTable(Of T)
    Using cmd As SQLiteCommand = _store.CN.CreateCommand()
      If Not String.IsNullOrEmpty(WhereClause) Then
        If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
          WhereClause = $" WHERE {WhereClause}"
        End If
      Else
        WhereClause = ""
      End If
      ' The lookbehind captures each name after "@" without the sign, so "Age > @minAge" yields
      ' "minAge", which becomes the bound parameter name.
      Dim matches As MatchCollection = Text.RegularExpressions.Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", Text.RegularExpressions.RegexOptions.IgnoreCase)
      If Parameters Is Nothing Then Parameters = {}
      For Each a As Text.RegularExpressions.Match In matches
        ' FirstOrDefault on the tuple array returns a default tuple with a Nothing name when no
        ' supplied parameter matches, hence the empty-name test. Unmatched placeholders are left
        ' unbound and extra parameters are ignored.
        With Parameters.FirstOrDefault(Function(pv) a.Value.Equals(pv.ParamName, StringComparison.OrdinalIgnoreCase))
          If Not String.IsNullOrEmpty(.ParamName) Then
            ' Converter priority: a member converter whose member name equals the parameter name,
            ' then a converter for the value's runtime type, else the raw value. A null value
            ' skips the type lookup.
            If Descriptor.MemberConverterExists(a.Value) Then
              cmd.Parameters.AddWithValue(a.Value, Descriptor.GetMemberConverter(a.Value).ConvertToDatabaseType(.ParamValue))
            ElseIf .ParamValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(.ParamValue.GetType) Then
              cmd.Parameters.AddWithValue(a.Value, Descriptor.GetTypeConverter(.ParamValue.GetType).ConvertToDatabaseType(.ParamValue))
            Else
              cmd.Parameters.AddWithValue(a.Value, .ParamValue)
            End If
          End If
        End With
      Next

      ' Current ticks as 16 hex digits keep repeated calls from reusing one temp table name, which
      ' "if not exists" would otherwise silently keep.
      Dim tempTableName As String = $"TEMP_{_tableName}_{Date.Now.Ticks.ToString("X16")}"
      cmd.CommandText = $"create temp table if not exists OBJTBL_{tempTableName} as select * from OBJTBL_{_tableName} {WhereClause}"
      ' For example, skip 10 and return 5 gives "LIMIT 5 OFFSET 10". Skip 10 alone gives "LIMIT -1
      ' OFFSET 10", because SQLite accepts OFFSET only after LIMIT and -1 means no upper bound.
      If SkipCount >= 0 AndAlso ReturnCount >= 0 Then
        cmd.CommandText &= $" LIMIT {ReturnCount} OFFSET {SkipCount}"
      ElseIf SkipCount >= 0 Then
        cmd.CommandText &= $" LIMIT -1 OFFSET {SkipCount}"
      ElseIf ReturnCount >= 0 Then
        cmd.CommandText &= $" LIMIT {ReturnCount}"
      End If
      cmd.ExecuteNonQuery
      Return New ObjectTable(Of T)(_store, tempTableName, Descriptor)
    End Using
  End Function

#Region "Concurrent Write Properties"
  Private _concurrentWrites As Boolean

  ''' <summary>
  ''' Turning this on creates "{cache path}\{table}", watches it for new ".add" files and starts a
  ''' background processor thread that does not keep the process alive. Turning it off unhooks and
  ''' disposes the watcher.
  ''' </summary>
  Public Property ConcurrentWrites As Boolean
    Get
      Return _concurrentWrites
    End Get
    Set(value As Boolean)
      ' Both branches require a real change of state, so setting True twice does not create a
      ' second watcher or thread.
      If value And Not _concurrentWrites = value Then
        '  Turn On Concurrent Writes
        _concurrentCachePath = New DirectoryInfo($"{_store.ConcurrentWriteCachePath}\{_tableName}")
        If Not _concurrentCachePath.Exists Then _concurrentCachePath.Create
        _ccFsw = New FileSystemWatcher(_concurrentCachePath.FullName, "*.add")
        ' A FileName filter raises events only for name changes such as creation, and only Created
        ' is handled.
        _ccFsw.NotifyFilter = NotifyFilters.FileName
        _ccFsw.EnableRaisingEvents = True
        AddHandler _ccFsw.Created, AddressOf ConcurrentWriteNotification

        '   Spin the concurrent write queue processor thread
        _ccwThread = New Thread(AddressOf ConcurrentWriteProcessor)
        ' The name "{store}.{table}.ConcurrentWriteProcessor" identifies the thread in a debugger.
        _ccwThread.Name = $"{_store.StoreName}.{_tableName}.ConcurrentWriteProcessor"
        _ccwThread.IsBackground = True
        _ccwThread.Start()
      ElseIf Not value And Not _concurrentWrites = value Then
        If (_ccFsw IsNot Nothing) Then
          _ccFsw.EnableRaisingEvents = False
          RemoveHandler _ccFsw.Created, AddressOf ConcurrentWriteNotification
          _ccFsw.Dispose()
          _ccFsw = Nothing
        End If
      End If
      _concurrentWrites = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Sums a member over the whole table, with no filter and no parameters.
  ''' </summary>
  Public Function SumOf(PropName As String) As Long
    Return SumOf(PropName, "", {})
  End Function

  ''' <summary>
  ''' PropName is spliced straight into the SQL, and only names of indexed members pass the check.
  ''' The filter and parameter binding follow the same rules as AsTemp.
  ''' </summary>
  Public Function SumOf(PropName As String, WhereClause As String, Parameters As IEnumerable(Of (ParamName As String, ParamValue As Object))) As Long
    Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
      Using cmd As SQLiteCommand = _store.CN.CreateCommand()
        cmd.Transaction = t
        If Not Descriptor.IndexedMembers.Any(Function(p) p.Name.Equals(PropName, StringComparison.OrdinalIgnoreCase)) Then
          Throw New FormatException("The PropName provided does not match any of the indexed properties of the object.")
        End If
        If Not String.IsNullOrEmpty(WhereClause) Then
          If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
            WhereClause = $" WHERE {WhereClause}"
          End If
        Else
          WhereClause = ""
        End If
        Dim matches As MatchCollection = Text.RegularExpressions.Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' A Nothing sequence is replaced with an empty one so FirstOrDefault has something to
        ' enumerate.
        If Parameters Is Nothing Then Parameters = {}
        For Each a As Text.RegularExpressions.Match In matches
          With Parameters.FirstOrDefault(Function(pv) a.Value.Equals(pv.ParamName, StringComparison.OrdinalIgnoreCase))
            If Not String.IsNullOrEmpty(.ParamName) Then
              If Descriptor.MemberConverterExists(a.Value) Then
                cmd.Parameters.AddWithValue(a.Value, Descriptor.GetMemberConverter(a.Value).ConvertToDatabaseType(.ParamValue))
              ElseIf .ParamValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(.ParamValue.GetType) Then
                cmd.Parameters.AddWithValue(a.Value, Descriptor.GetTypeConverter(.ParamValue.GetType).ConvertToDatabaseType(.ParamValue))
              Else
                cmd.Parameters.AddWithValue(a.Value, .ParamValue)
              End If
            End If
          End With
        Next

        cmd.CommandText = $"select sum({PropName}) from OBJTBL_{_tableName} {WhereClause}"
        Dim res = cmd.ExecuteScalar
        ' SQLite's sum returns NULL when no row matches, which becomes 0. A real result goes
        ' through CLng, which rounds half to even, so 2.5 gives 2.
        If res Is DBNull.Value Then
          Return 0
        Else
          Return CLng(res)
        End If
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Counts distinct values of an indexed member. SQL count(distinct) skips NULLs, so rows where
  ''' the member is null add nothing.
  ''' </summary>
  Public ReadOnly Property DistinctCount(PropName As String) As Long
    Get
      Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
        Using cmd As SQLiteCommand = _store.CN.CreateCommand()
          cmd.Transaction = t
          If Not Descriptor.IndexedMembers.Any(Function(p) p.Name.Equals(PropName, StringComparison.OrdinalIgnoreCase)) Then
            Throw New FormatException("The PropName provided does not match any of the indexed properties of the object.")
          End If
          cmd.CommandText = $"select count(distinct {PropName}) from OBJTBL_{_tableName}"
          Dim res = cmd.ExecuteScalar
          If res Is DBNull.Value Then
            Return 0
          Else
            Return CLng(res)
          End If
        End Using
      End Using
    End Get
  End Property

  Public ReadOnly Property Count() As Long
    Get
      Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
        Using cmd As SQLiteCommand = _store.CN.CreateCommand()
          cmd.Transaction = t
          ' count(ObjID) counts rows whose key is not null.
          cmd.CommandText = $"select count(ObjID) from OBJTBL_{_tableName}"
          Dim res = cmd.ExecuteScalar
          If res Is DBNull.Value Then
            Return 0
          Else
            Return CLng(res)
          End If
        End Using
      End Using
    End Get
  End Property

  ''' <summary>
  ''' Wraps any SELECT as a subquery and counts its rows. The statement therefore must not end in a
  ''' semicolon. Parameters are found in and bound for the statement the same way as in AsTemp; an
  ''' omitted ParamArray arrives as an empty array.
  ''' </summary>
  Public ReadOnly Property RowCount(sqlStatement As String, ParamArray Parameters() As (ParamName As String, ParamValue As Object)) As Long
    Get
      Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
        Using cmd As SQLiteCommand = _store.CN.CreateCommand()
          cmd.Transaction = t
          cmd.CommandText = $"select count(*) from ({sqlStatement})"

          Dim matches As MatchCollection = Text.RegularExpressions.Regex.Matches(sqlStatement, "(?<=@)[a-z0-9_]+", Text.RegularExpressions.RegexOptions.IgnoreCase)
          For Each a As Text.RegularExpressions.Match In matches
            With Parameters.FirstOrDefault(Function(pv) a.Value.Equals(pv.ParamName, StringComparison.OrdinalIgnoreCase))
              If Not String.IsNullOrEmpty(.ParamName) Then
                If Descriptor.MemberConverterExists(a.Value) Then
                  cmd.Parameters.AddWithValue(a.Value, Descriptor.GetMemberConverter(a.Value).ConvertToDatabaseType(.ParamValue))
                ElseIf .ParamValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(.ParamValue.GetType) Then
                  cmd.Parameters.AddWithValue(a.Value, Descriptor.GetTypeConverter(.ParamValue.GetType).ConvertToDatabaseType(.ParamValue))
                Else
                  cmd.Parameters.AddWithValue(a.Value, .ParamValue)
                End If
              End If
            End With
          Next

          Dim res = cmd.ExecuteScalar
          If res Is DBNull.Value Then
            Return 0
          Else
            Return CLng(res)
          End If
        End Using
      End Using
    End Get
  End Property

  ''' <summary>
  ''' The filter may be given with or without a leading "where". The regex then scans the raw
  ''' whereClause, and Regex.Matches rejects Nothing, so pass an empty string to count every row.
  ''' </summary>
  Public ReadOnly Property Count(whereClause As String, ParamArray Parameters() As (ParamName As String, ParamValue As Object)) As Long
    Get
      Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
        Using cmd As SQLiteCommand = _store.CN.CreateCommand()
          cmd.Transaction = t
          cmd.CommandText = $"select count(ObjID) from OBJTBL_{_tableName}"
          If Not String.IsNullOrEmpty(whereClause) Then
            If Not whereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
              cmd.CommandText &= $" WHERE {whereClause}"
            Else
              cmd.CommandText &= $" {whereClause}"
            End If
          End If

          Dim matches As MatchCollection = Text.RegularExpressions.Regex.Matches(whereClause, "(?<=@)[a-z0-9_]+", Text.RegularExpressions.RegexOptions.IgnoreCase)
          For Each a As Text.RegularExpressions.Match In matches
            With Parameters.FirstOrDefault(Function(pv) a.Value.Equals(pv.ParamName, StringComparison.OrdinalIgnoreCase))
              If Not String.IsNullOrEmpty(.ParamName) Then
                If Descriptor.MemberConverterExists(a.Value) Then
                  cmd.Parameters.AddWithValue(a.Value, Descriptor.GetMemberConverter(a.Value).ConvertToDatabaseType(.ParamValue))
                ElseIf .ParamValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(.ParamValue.GetType) Then
                  cmd.Parameters.AddWithValue(a.Value, Descriptor.GetTypeConverter(.ParamValue.GetType).ConvertToDatabaseType(.ParamValue))
                Else
                  cmd.Parameters.AddWithValue(a.Value, .ParamValue)
                End If
              End If
            End With
          Next

          Dim res = cmd.ExecuteScalar
          If res Is DBNull.Value Then
            Return 0
          Else
            Return CLng(res)
          End If
        End Using
      End Using
    End Get
  End Property

  ''' <summary>
  ''' Replacing the descriptor changes how later calls serialize and bind, but does not re-run Init.
  ''' </summary>
  Public Property Descriptor As ObjectDescriptor(Of T)
    Get
      Return _descriptor
    End Get
    Set(value As ObjectDescriptor(Of T))
      _descriptor = value
    End Set
  End Property

#Region "CRUD Operations"
  ''' <summary>
  ''' Reads the blob for objID and deserializes it, then writes objID into the row-ID member by
  ''' reflection so the object carries its key. On a miss with ConcurrentWrites on, it tries a
  ''' pending "{guid}.add" file. When both miss or the file cannot be read, the getter falls through
  ''' and returns Nothing, the default of T.
  ''' </summary>
  Public Default Property Item(ByVal objID As Guid) As T
    Get
      Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim getCmd As SQLiteCommand = _store($"{_tableName}_get")
        Using cmd As SQLiteCommand = _store.CN.CreateCommand()
          ' The registered command's text and cloned parameters go onto a fresh command, so this
          ' transaction and this key never touch the shared command's parameter values.
          cmd.CommandText = getCmd.CommandText
          For Each p In getCmd.Parameters
            cmd.Parameters.Add(p.Clone)
          Next
          cmd.Transaction = t
          ' The descriptor decides whether keys are stored as the hyphenated Guid string or as the
          ' Guid value; both paths must bind the same form to match.
          cmd.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, objID.ToString, objID)
          Dim res = cmd.ExecuteScalar
          ' ExecuteScalar yields a byte array only when a row was found; a missing row gives
          ' Nothing and falls to the concurrent-write check.
          If TypeOf res Is Byte() Then
            Dim o As T = Descriptor.Serializer.FromBytes(CType(res, Byte()))
            If Descriptor._rowIDMember IsNot Nothing Then
              If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                CType(Descriptor._rowIDMember, FieldInfo).SetValue(o, objID)
              ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                CType(Descriptor._rowIDMember, PropertyInfo).SetValue(o, objID)
              End If
            End If
            Return o
          ElseIf ConcurrentWrites Then
            ' Check for Concurrent Write Hold
            Dim fi As FileInfo = _concurrentCachePath.GetFiles($"{objID.ToString}.add").FirstOrDefault
            If fi Is Nothing Then
              Return Nothing
            End If
            ' A file that vanishes or fails to deserialize is treated as a miss, and Nothing is
            ' returned.
            Try
              Dim o As T = Descriptor.Serializer.FromBytes(System.IO.File.ReadAllBytes(fi.FullName))
              If Descriptor._rowIDMember IsNot Nothing Then
                If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                  CType(Descriptor._rowIDMember, FieldInfo).SetValue(o, objID)
                ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                  CType(Descriptor._rowIDMember, PropertyInfo).SetValue(o, objID)
                End If
              End If
              Return o
            Catch ex As Exception

            End Try
          End If
        End Using
      End Using
    End Get
    Set(value As T)
      ' Binds the key and the serialized blob to a clone of the registered set command and
      ' commits. The row-ID member is written only afterwards, so the blob holds whatever that
      ' member held before the call; the getter overwrites it on read anyway.
      Using t As SQLiteTransaction = _store.CN.BeginTransaction
        Dim setCmd As SQLiteCommand = _store($"{_tableName}_set")
        Using cmd As SQLiteCommand = _store.CN.CreateCommand()
          cmd.CommandText = setCmd.CommandText
          For Each p In setCmd.Parameters
            cmd.Parameters.Add(p.Clone)
          Next
          cmd.Transaction = t
          cmd.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, objID.ToString, objID)
          cmd.Parameters("objblob").Value = Descriptor.Serializer.ToBytes(value)
          cmd.ExecuteNonQuery
          t.Commit()
          If Descriptor._rowIDMember IsNot Nothing Then
            If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
              CType(Descriptor._rowIDMember, FieldInfo).SetValue(value, objID)
            ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
              CType(Descriptor._rowIDMember, PropertyInfo).SetValue(value, objID)
            End If
          End If
        End Using
      End Using
    End Set
  End Property

#End Region

#Region "ON Trigger Properties"

  ''' <summary>
  ''' Installs a managed delegate as an AFTER INSERT trigger. Assigning Nothing unregisters the
  ''' function and drops the trigger. A new delegate first removes any previous one, then registers
  ''' a SQL function whose argument 0 is converted from bytes to a Guid and argument 1 through
  ''' ConvertObj.
  ''' </summary>
  Public Property OnInsert As ObjectTable(Of T).InsertTrigger
    Get
      Return _onAddTrigger
    End Get
    Set(value As ObjectTable(Of T).InsertTrigger)
      If (value Is Nothing) Then
        _store.RemoveTableFunction(Me, "on_insert_trigger")
        Using t As SQLiteTransaction = _store.CN.BeginTransaction
          Dim cmd As SQLiteCommand = _store.CN.CreateCommand
          cmd.CommandText = $"DROP TRIGGER IF EXISTS {_tableName}_on_insert_trigger;"
          cmd.ExecuteNonQuery
          t.Commit
        End Using
      Else
        If (Me._onAddTrigger IsNot Nothing) Then
          _store.RemoveTableFunction(Me, "on_insert_trigger")
          Using t As SQLiteTransaction = _store.CN.BeginTransaction
            Dim cmd As SQLiteCommand = _store.CN.CreateCommand
            cmd.CommandText = $"DROP TRIGGER IF EXISTS {_tableName}_on_insert_trigger;"
            cmd.ExecuteNonQuery
            t.Commit
          End Using
        End If
        ' AddTableFunction returns the SQL name to call, which the trigger body embeds.
        Dim funcName As String = _store.AddTableFunction(Me, "on_insert_trigger", value, New (Integer, TableFunction.ParameterConverter)() {
                                                         (0, AddressOf ConvertBytesToGuid),
                                                         (1, AddressOf ConvertObj)
        })
        Using t As SQLiteTransaction = _store.CN.BeginTransaction
          Dim cmd As SQLiteCommand = _store.CN.CreateCommand
          ' The script drops the trigger again before creating it, so re-running succeeds even if
          ' a trigger exists without a recorded delegate.
          cmd.CommandText = $"
DROP TRIGGER IF EXISTS {_tableName}_on_insert_trigger;
CREATE TRIGGER {_tableName}_on_insert_trigger
  AFTER INSERT ON OBJTBL_{_tableName}
BEGIN
  select {funcName}(NEW.objID, NEW.objBlob);
END;
"
          cmd.ExecuteNonQuery
          t.Commit
          ' The field is updated only after the trigger script commits, so a failed CREATE leaves
          ' the previous delegate recorded.
          Me._onAddTrigger = value
        End Using
      End If
    End Set
  End Property

  ''' <summary>
  ''' Mirrors OnInsert for AFTER DELETE. The callback receives the removed row's OLD key and blob,
  ''' so it can still rebuild the deleted object.
  ''' </summary>
  Public Property OnRemove As ObjectTable(Of T).DeleteTrigger
    Get
      Return _onRemoveTrigger
    End Get
    Set(value As ObjectTable(Of T).DeleteTrigger)
      If (value Is Nothing) Then
        _store.RemoveTableFunction(Me, "on_delete_trigger")
        Using t As SQLiteTransaction = _store.CN.BeginTransaction
          Dim cmd As SQLiteCommand = _store.CN.CreateCommand
          cmd.CommandText = $"DROP TRIGGER IF EXISTS {_tableName}_on_delete_trigger;"
          cmd.ExecuteNonQuery
          t.Commit
        End Using
      Else
        If (Me._onRemoveTrigger IsNot Nothing) Then
          _store.RemoveTableFunction(Me, "on_delete_trigger")
          Using t As SQLiteTransaction = _store.CN.BeginTransaction
            Dim cmd As SQLiteCommand = _store.CN.CreateCommand
            cmd.CommandText = $"DROP TRIGGER IF EXISTS {_tableName}_on_delete_trigger;"
            cmd.ExecuteNonQuery
            t.Commit
          End Using
        End If
        Dim funcName As String = _store.AddTableFunction(Me, "on_delete_trigger", value, New (Integer, TableFunction.ParameterConverter)() {
                                                         (0, AddressOf ConvertBytesToGuid),
                                                         (1, AddressOf ConvertObj)
        })
        Using t As SQLiteTransaction = _store.CN.BeginTransaction
          Dim cmd As SQLiteCommand = _store.CN.CreateCommand
          cmd.CommandText = $"
DROP TRIGGER IF EXISTS {_tableName}_on_delete_trigger;
CREATE TRIGGER {_tableName}_on_delete_trigger
  AFTER DELETE ON OBJTBL_{_tableName}
BEGIN
  select {funcName}(OLD.objID, OLD.objBlob);
END;
"
          cmd.ExecuteNonQuery
          t.Commit
          ' Recorded only after a successful commit, as in OnInsert.
          Me._onRemoveTrigger = value
        End Using
      End If
    End Set
  End Property


#End Region
End Class

Imports System.Data.SQLite
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class ObjectStore
  Implements IDisposable

#Region "Backing fields for ObjectStore class"
  ''' <summary>
  ''' Holds the full path of the store file as DataSource, which StoreDBPath, StorePath and
  ''' StoreName read back.
  ''' </summary>
  Dim _connBuilder As SQLiteConnectionStringBuilder

  Dim _connectionManager As ConnectionManager

  Dim _tables As ObjectTables
  ''' <summary>
  ''' Friend so other types in the assembly can reach the metadata table; it is built before _tables
  ''' and Settings in the constructor.
  ''' </summary>
  Friend _tableMeta As ObjectTable(Of TableMeta)

  Dim _concurrentWriteCachePath As String

  ''' <summary>
  ''' Set by Dispose(Boolean) so that a second Dispose call does nothing.
  ''' </summary>
  Private disposedValue As Boolean

#End Region

  ''' <summary>
  ''' Opens the store file "&lt;storePath&gt;\&lt;storeName&gt;.obs", creating it when missing. An
  ''' empty password is left out of the connection string; a wrong one fails here.
  ''' </summary>
  Public Sub New(storeName As String, storePath As String, password As String)
    Dim storeFile = GetStoreFile(storeName, storePath)
    ' Checked before the connection manager is created or used, so the answer reflects the disk as
    ' it was before this store opened the file.
    Dim isNewStore = Not storeFile.Exists
    _connBuilder = New SQLiteConnectionStringBuilder With {.DataSource = storeFile.FullName}
    If Not String.IsNullOrEmpty(password) Then _connBuilder.Password = password
    _connectionManager = New ConnectionManager(_connBuilder.ConnectionString)
    Try
      ' Reading the schema makes a wrong or missing password fail in the constructor.
      Using cmd = CN.CreateCommand
        cmd.CommandText = "select count(*) from sqlite_master"
        cmd.ExecuteScalar()
      End Using
      ' A new store gets a random identity; each half stays below 2^31, since the pragmas are signed.
      If isNewStore Then
        Dim rnd As New Random
        SetIdentityHash((CULng(rnd.Next(1, Integer.MaxValue)) << 32) Or CULng(rnd.Next(1, Integer.MaxValue)))
      End If
      ' These three run only after the schema read succeeded, and StoreSettings calls CreateTable
      ' on this store, so Settings is built last.
      _tableMeta = New ObjectTable(Of TableMeta)(Me, NameOf(TableMeta), TableMeta.Descriptor)
      _tables = New ObjectTables(Me)
      _Settings = New StoreSettings(Me)
    Catch
      ' Releases the manager's connections before rethrowing, so a failed open (for example a
      ' wrong password) leaves nothing open.
      _connectionManager.Dispose()
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' The ".obs" suffix is stripped and added back, so "cfg" and "cfg.obs" both resolve to cfg.obs
  ''' inside storePath; a missing storePath is created as a side effect.
  ''' </summary>
  Public Shared Function GetStoreFile(storeName As String, storePath As String) As IO.FileInfo
    If Not IO.Directory.Exists(storePath) Then IO.Directory.CreateDirectory(storePath)
    If storeName.EndsWith(".obs") Then storeName = storeName.Substring(0, storeName.Length - 4)
    Return New IO.FileInfo(IO.Path.Combine(storePath, storeName & ".obs"))
  End Function

  ''' <summary>
  ''' Uses the same name normalization as GetStoreFile and also creates storePath, even though it
  ''' only checks for the file.
  ''' </summary>
  Public Shared Function StoreExists(storeName As String, storePath As String) As Boolean
    If Not IO.Directory.Exists(storePath) Then IO.Directory.CreateDirectory(storePath)
    If storeName.EndsWith(".obs") Then storeName = storeName.Substring(0, storeName.Length - 4)
    Return IO.File.Exists(IO.Path.Combine(storePath, storeName & ".obs"))
  End Function

  Public Sub ChangePassword(newPassword As String)
    _connectionManager.GetConnection().ChangePassword(newPassword)
  End Sub

  Public Property ConcurrentWriteCachePath As String
    Get
      ' Each read creates the directory if it is absent, so callers can write to the returned path
      ' at once.
      If Not IO.Directory.Exists(_concurrentWriteCachePath) Then IO.Directory.CreateDirectory(_concurrentWriteCachePath)
      Return _concurrentWriteCachePath
    End Get
    Set(value As String)
      _concurrentWriteCachePath = value
    End Set
  End Property

  Public ReadOnly Property IdentityHash As ULong
    Get
      Dim hash As ULong
      Using cmd = CN.CreateCommand
        cmd.CommandText = "PRAGMA user_version;"
        hash = CULng(CLng(cmd.ExecuteScalar()) And &HFFFFFFFFL)
        hash <<= 32
        cmd.CommandText = "PRAGMA application_id;"
        Dim appId As Long = CLng(cmd.ExecuteScalar()) And &HFFFFFFFFL
        hash = hash Or CULng(appId)
      End Using
      Return hash
    End Get
  End Property

  Private Sub SetIdentityHash(value As ULong)
    ' The reverse of IdentityHash: 21474836487 splits into high 5 for user_version and low 7 for
    ' application_id.
    Dim high As UInteger = CUInt((value >> 32) And &HFFFFFFFFUL)
    Dim low As UInteger = CUInt(value And &HFFFFFFFFUL)
    Using cmd = CN.CreateCommand
      cmd.CommandText = String.Format("PRAGMA user_version = {0}", high)
      cmd.ExecuteNonQuery()
      cmd.CommandText = String.Format("PRAGMA application_id = {0}", low)
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  Public Function AddTableFunction(table As IObjectTable, fn As TableFunction) As String
    ' Scopes the SQL function name by table, so table "Orders" and function "Total" register as
    ' "Orders_Total_function"; this string is returned for use in queries.
    Dim fnName As String = String.Format("{0}_{1}_function", table.TableName, fn.Name)
    ' Count is used as a Boolean, so the converter overload is used only when at least one
    ' converter is present.
    If fn._converters IsNot Nothing AndAlso fn._converters.Count Then
      _connectionManager.AddFunction(fnName, fn.FunctionDelegate, fn._converters)
    Else
      _connectionManager.AddFunction(fnName, fn.FunctionDelegate)
    End If
    Return fnName
  End Function

  Public Function AddTableFunction(table As IObjectTable, functionName As String, functionDelegate As [Delegate], ParamArray converters As (ArgumentNumber As Integer, Converter As TableFunction.ParameterConverter)()) As String
    Dim fnName As String = String.Format("{0}_{1}_function", table.TableName, functionName)

    ' An empty ParamArray has Length 0, which falls through to the plain registration.
    If converters IsNot Nothing AndAlso converters.Length Then
      _connectionManager.AddFunction(fnName, functionDelegate, converters)
    Else
      _connectionManager.AddFunction(fnName, functionDelegate)
    End If
    Return fnName
  End Function

  Public Sub RemoveTableFunction(table As IObjectTable, functionName As String)
    ' Rebuilds the same "<table>_<name>_function" string as AddTableFunction, so functionName must
    ' be the short name passed there.
    _connectionManager.RemoveFunction(String.Format("{0}_{1}_function", table.TableName, functionName))
  End Sub

  Public ReadOnly Property Settings As StoreSettings

  Public Sub OptimizeDB()
    Using cmd = CN.CreateCommand
      'run optimize command
      cmd.CommandText = "PRAGMA Optimize;"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "VACUUM;"
      cmd.ExecuteNonQuery()
    End Using
  End Sub

#Region "Connection Manager Access Property Wrappers"

  Friend ReadOnly Property CN As SQLiteConnection
    Get
      Return _connectionManager.GetConnection()
    End Get
  End Property

  Friend ReadOnly Property CommonCommands As Dictionary(Of String, SQLiteCommand)
    Get
      Return _connectionManager.CommonCommands
    End Get
  End Property

  Default Friend ReadOnly Property ConnectionSpecificCommand(name As String) As SQLiteCommand
    Get
      ' Looks up the commands registered for the connection CN currently returns, and gives
      ' Nothing when the name is not there.
      If _connectionManager(CN).ContainsKey(name) Then Return _connectionManager(CN).Item(name)
      Return Nothing
    End Get
  End Property

#End Region

#Region "Store Property Accessors"
  Public ReadOnly Property StoreDBPath As String
    Get
      Return _connBuilder.DataSource
    End Get
  End Property

  Public ReadOnly Property StorePath As String
    Get
      Return IO.Path.GetDirectoryName(_connBuilder.DataSource)
    End Get
  End Property

  Public ReadOnly Property StoreName As String
    Get
      Return IO.Path.GetFileNameWithoutExtension(_connBuilder.DataSource)
    End Get
  End Property
#End Region

#Region "Table Manipulation Methods"
  'returns a linq queryable object for a table stored in the store. if the table cannot be found, it is created
  Public Function CreateTable(Of T)(name As String, descriptor As ObjectDescriptor(Of T)) As ObjectTable(Of T)
    ' The checks run in order: "temp_" in any letter case gives FormatException, so "TEMP_x" fails
    ' first, while "my-table" passes that check and fails the pattern with NotSupportedException.
    If name.StartsWith("temp_", StringComparison.OrdinalIgnoreCase) Then Throw New FormatException("Table names cannot start with 'TEMP_'")
    If Not Regex.IsMatch(name, "^[a-z0-9_]+$", RegexOptions.IgnoreCase) Then Throw New NotSupportedException("Table names must only contain letters [a-z], numbers [0-9], or the underscore [_] character.")

    Return New ObjectTable(Of T)(Me, name, descriptor)
  End Function

  'returns a linq queryable object for a table stored in the store. if the table cannot be found, it is created
  Public Function CreateTable(Of T)(descriptor As ObjectDescriptor(Of T)) As ObjectTable(Of T)
    ' Uses the type's own name as the table name; a generic type name such as "List`1" contains a
    ' backtick and fails the pattern check.
    If GetType(T).Name.StartsWith("temp_", StringComparison.OrdinalIgnoreCase) Then Throw New FormatException("Table names cannot start with 'TEMP_'")
    If Not Regex.IsMatch(GetType(T).Name, "^[a-z0-9_]+$", RegexOptions.IgnoreCase) Then Throw New NotSupportedException("Table names must only contain letters [a-z], numbers [0-9], or the underscore [_] character.")

    Return New ObjectTable(Of T)(Me, GetType(T).Name, descriptor)
  End Function

  Public Function CreateTable(Of T As ITableClass)() As ObjectTable(Of T)
    If GetType(T).Name.StartsWith("temp_", StringComparison.OrdinalIgnoreCase) Then Throw New FormatException("Table names cannot start with 'TEMP_'")

    ' Matching on the interface name prefix accepts any ITableClass(Of X); Activator then needs a
    ' public parameterless constructor on T.
    If Not GetType(T).GetInterfaces.Any(Function(__) __.Name.StartsWith("ITableClass`1")) Then Throw New NotSupportedException("The type provided must implement ITableClass<T>")
    Dim instance = Activator.CreateInstance(GetType(T))
    ' The instance is typed as Object, so descriptor is resolved by late binding on the member name.
    Return New ObjectTable(Of T)(Me, GetType(T).Name, instance.descriptor)
  End Function

#End Region

#Region "Table Listing"

  Public ReadOnly Property Tables As ObjectTables
    Get
      Return _tables
    End Get
  End Property
#End Region

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        ' Runs while the manager is still alive, because CN asks it for a connection.
        Using cmd = CN.CreateCommand
          cmd.CommandText = "PRAGMA Optimize;"
          cmd.ExecuteNonQuery()
        End Using
        _connectionManager.Dispose()
      End If
    End If
    ' Set outside the disposing branch, so a call with disposing False also marks the store
    ' disposed without touching connections.
    disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub
End Class

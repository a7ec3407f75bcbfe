' Gives a table-level view over an ObjectStore through its table metadata: the names, the
' name-to-Guid entries and the stored type for each name. Count is the exception and queries
' sqlite_master directly. Tables are built as ObjectTable(Of T) instances that share the store.
' The GetTable overloads first check that the name exists in the metadata and then call Init on
' the new instance, while CreateTable only checks the name pattern and does not call Init.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports EXT = ExtensionsAndUtils.Extensions

Public Class ObjectTables
    Private _store As ObjectStore
    Friend Sub New(ByVal store As ObjectStore)
        MyBase.New
        _store = store
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Using trans = _store.CN.BeginTransaction()
                Using cmd = _store.CN.CreateCommand()
                    cmd.Transaction = trans
                    ' Counts tables whose name matches 'objtbl_%'. In LIKE the underscore matches
                    ' any single character, so any name of 'objtbl' followed by at least one
                    ' character is counted.
                    cmd.CommandText = "select count(name) from sqlite_master where type='table' collate nocase and name like 'objtbl_%'"
                    Dim obj = cmd.ExecuteScalar()

                    If obj Is DBNull.Value Then Return 0
                    Return CInt(obj)
                End Using
            End Using
        End Get
    End Property

    Public ReadOnly Property Names As String()
        Get
            If _store._tableMeta.Count = 0 Then Return {}
            ' GetItems(-1, -1) returns every metadata entry, and only each entry's TableName is
            ' kept; the empty check returns an empty array without querying.
            Return _store._tableMeta.GetItems(-1, -1).Values.Select(Function(__) __.TableName).ToArray
        End Get
    End Property


    Public ReadOnly Property Entries As Dictionary(Of String, Guid)
        Get
            Dim retval As New Dictionary(Of String, Guid)

            If _store._tableMeta.Count = 0 Then Return retval

            For Each item In _store._tableMeta.GetItems(-1, -1)
                ' Keyed by table name with the metadata entry's Guid key as value; if a name
                ' repeats, the last entry read wins.
                retval(item.Value.TableName) = item.Key
            Next
            Return retval
        End Get
    End Property

    Default Public ReadOnly Property TableType(name As String) As Type
        Get
            ' Single quotes in the name are doubled so it fits inside the SQL string literal of
            ' the filter, e.g. O'Hara becomes O''Hara. When nothing matches the result is Nothing,
            ' and when several rows match the first wins.
            Dim metaItems = _store._tableMeta.GetItems($"{NameOf(TableMeta.TableName)} = '{name.Replace("'", "''")}'")

            If metaItems.Count = 0 Then Return Nothing
            Return metaItems.First.Value.TableType
        End Get
    End Property

    Public Function CreateTable(Of T)(name As String, descriptor As ObjectDescriptor(Of T)) As ObjectTable(Of T)
        ' Only letters, digits and underscore pass, case-insensitively: 'Orders_2' is accepted and
        ' 'my-table' throws before any ObjectTable is built.
        If Not Regex.IsMatch(name, "^[a-z0-9_]+$", RegexOptions.IgnoreCase) Then Throw New NotSupportedException("Table names must only contain letters [a-z], numbers [0-9], or the underscore [_] character.")
        Return New ObjectTable(Of T)(_store, name, descriptor)
    End Function

    Public Function GetTable(Of T)(name As String, descriptor As ObjectDescriptor(Of T)) As ObjectTable(Of T)
        ' The name is not pattern-checked here; it only has to exist in the metadata.
        If Not ContainsTable(name) Then Throw New KeyNotFoundException($"Not table exists with the requested name '{name}'")

        Dim retval = New ObjectTable(Of T)(_store, name, descriptor)

        retval.Init()
        Return retval
    End Function

    Public Function GetTable(Of T As ITableClass)() As ObjectTable(Of T)
        If Not ContainsTable(GetType(T).Name) Then Throw New KeyNotFoundException($"Not table exists with the requested name '{GetType(T).Name}'")

        ' The descriptor comes from a fresh instance of T made with its parameterless constructor,
        ' so T needs one. The table name is the type's short Name, so a class Customer maps to
        ' table 'Customer'.
        Dim retval = New ObjectTable(Of T)(_store, GetType(T).Name, CType(Activator.CreateInstance(GetType(T)).Descriptor, ObjectDescriptor(Of T)))

        retval.Init()
        Return retval
    End Function

    Public Function ContainsTable(name As String) As Boolean
        ' Quotes are doubled the same way as in TableType; any matching metadata row counts as
        ' present.
        Dim metaItems = _store._tableMeta.GetItems($"{NameOf(TableMeta.TableName)} = '{name.Replace("'", "''")}'")

        Return metaItems.Count <> 0
    End Function

End Class

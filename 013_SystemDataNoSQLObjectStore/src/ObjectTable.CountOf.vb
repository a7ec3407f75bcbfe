Imports System.Data.SQLite
Imports System.Reflection

Partial Public Class ObjectTable(Of T)
    Implements IObjectTable, IDisposable

    ''' <summary>
    ''' Counts the rows per value of GroupBy: one (count, values) pair per group, the values being
    ''' those of the Columns in the order given, converted back to their member types.
    ''' </summary>
    Public Iterator Function CountOf(GroupBy As String, ParamArray Columns As String()) As IEnumerable(Of (Count As Long, Values As Object()))
        ' Passing Nothing explicitly for Columns gives an empty list, so only count(*) is selected
        ' and each yielded Values array is empty.
        If Columns Is Nothing Then Columns = {}
        ' The names are spliced into the SQL text, so they must be indexed members.
        Dim members = Columns.Select(Function(c) Descriptor.IndexedMembers.FirstOrDefault(Function(p) p.Name.Equals(c, StringComparison.OrdinalIgnoreCase))).ToArray
        ' Names match ignoring case, but GroupBy is spliced into the SQL as passed, while the
        ' selected columns use each member's own name.
        If members.Contains(Nothing) OrElse Not Descriptor.IndexedMembers.Any(Function(p) p.Name.Equals(GroupBy, StringComparison.OrdinalIgnoreCase)) Then
            Throw New FormatException("The names provided do not match the indexed properties of the object.")
        End If
        ' Because this is an iterator, the transaction and reader open only at the first MoveNext
        ' and stay open until enumeration ends or the enumerator is disposed.
        Using t As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
            Using cmd As SQLiteCommand = _store.CN.CreateCommand()
                cmd.Transaction = t
                ' Example: GroupBy "city" with Columns {"City", "Age"} yields "select count(*),
                ' City, Age from OBJTBL_<table> group by city".
                cmd.CommandText = $"select count(*){String.Concat(members.Select(Function(m) $", {m.Name}"))} from OBJTBL_{_tableName} group by {GroupBy}"
                Using rdr = cmd.ExecuteReader
                    While rdr.Read
                        ' A new array is made for each row, so later rows do not overwrite pairs
                        ' already yielded.
                        Dim values(members.Length - 1) As Object
                        For i = 0 To members.Length - 1
                            ' Column 0 holds the count, so member i is read at ordinal i + 1.
                            Dim v = rdr.GetValue(i + 1)
                            Dim mType As Type = If(TypeOf members(i) Is FieldInfo, CType(members(i), FieldInfo).FieldType, CType(members(i), PropertyInfo).PropertyType)
                            ' NULL becomes Nothing. Otherwise a member converter wins over a type
                            ' converter, and with neither the raw database value is kept.
                            If v Is DBNull.Value Then
                                v = Nothing
                            ElseIf Descriptor.MemberConverterExists(members(i).Name) Then
                                v = Descriptor.GetMemberConverter(members(i).Name).ConvertToObjectType(v)
                            ElseIf Descriptor.TypeConverterExists(mType) Then
                                v = Descriptor.GetTypeConverter(mType).ConvertToObjectType(v)
                            End If
                            values(i) = v
                        Next
                        Yield (rdr.GetInt64(0), values)
                    End While
                End Using
            End Using
        End Using
    End Function

End Class

Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports EnEx
Imports System.Data.SQLite
Imports System.IO

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable

    ''' <summary>
    ''' Returns Nothing when no row is deleted. The clause must mention an indexed member, ObjID
    ''' or the row-ID member, or a FormatException is thrown before any query runs.
    ''' </summary>
    Public Function TakeOneItem(WhereClause As String, ParamArray ParameterValues() As (ParamName As String, Value As Object)) As (ObjID As Guid, Item As T)?
        Dim result As (ObjID As Guid, Item As T)

        ' Whether the where clause needs to reference the stored table columns or the object IDs, depends on whether the where clause refers to an indexed column or not
        Dim rowidCriteria As Boolean = True

        ' This is a whole-word test. An indexed member "Name" does not match "FirstName" in the
        ' clause.
        For Each propinfo In Descriptor.IndexedMembers
            ' As soon as we have an indexed column in the WHERE clause, we can't use the 'ObjID' notation in the WHERE clause
            If Regex.IsMatch(WhereClause, String.Format("\b{0}\b", Regex.Escape(propinfo.Name)), RegexOptions.IgnoreCase) Then
                rowidCriteria = False
                Exit For
            End If
        Next

        ' If an ObjID column is used, then rowidCriteria should also be false
        If WhereClause.IndexOf("objid", StringComparison.OrdinalIgnoreCase) >= 0 Then
            rowidCriteria = False
        End If

        ' Prefix the clause with WHERE if it doesn't already start with it
        If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
            WhereClause = "WHERE " & WhereClause
        End If

        ' The where clause must contain the OBJID column - rather than refer to the ROWID column 'directly', as we will be changing the ROWID 
        ' each time we replace the item with updated values
        If rowidCriteria Then

            If Descriptor._rowIDMember IsNot Nothing Then

                If Not Regex.IsMatch(WhereClause, String.Format("\b{0}\b", Descriptor._rowIDMember.Name), RegexOptions.IgnoreCase) Then
                    Throw New FormatException(String.Format("The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{0}'", GetType(T).Name))
                Else
                    ' The replacement is whole-word and ignores case, and skips parameters. With a
                    ' row-ID member "Key", "WHERE Key = @Key" becomes "WHERE ObjID = @Key".
                    WhereClause = Regex.Replace(WhereClause, String.Format("(?<!@)\b{0}\b", Descriptor._rowIDMember.Name), "ObjID", RegexOptions.IgnoreCase)
                End If
            Else
                ' This looks like an Indexed column name, but we don't actually have an ObjID member in our class,
                '   therefore if we try to make the sqlitecommand, it'll throw an exception
                Throw New FormatException(String.Format("The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{0}'", GetType(T).Name))
            End If
        ElseIf Descriptor._rowIDMember IsNot Nothing Then
            WhereClause = Regex.Replace(WhereClause, String.Format("(?<!@)\b{0}\b", Descriptor._rowIDMember.Name), "ObjID", RegexOptions.IgnoreCase)
        End If

        Using tmpTrans As SQLiteTransaction = _store.CN.BeginTransaction()
            Try
                Using cmd As SQLiteCommand = _store.CN.CreateCommand()
                    cmd.Transaction = tmpTrans

                    Dim orderBy As String = ""
                    If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                        ' if the word 'asc' or 'desc', or a comma, appears in the value, then assume an order by clause was specified
                        If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                            orderBy = String.Format("order by {0}", Descriptor.CurrentSortColumn)
                        Else
                            orderBy = String.Format("order by {0} {1}", Descriptor.CurrentSortColumn, If(Descriptor.CurrentSortColumnSort = Data.SqlClient.SortOrder.Descending, "DESC", "ASC"))
                        End If
                    ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                        orderBy = String.Format("order by {0} {1}", Descriptor.DefaultSortColumn, If(Descriptor.DefaultSortColumnDirection = Data.SqlClient.SortOrder.Descending, "DESC", "ASC"))
                    Else
                        ' With no sort column and no row ID, no ORDER BY is emitted, so LIMIT
                        ' 1 takes whichever matching row SQLite yields first.
                        If Descriptor.UseRowID Then
                            If Descriptor.DefaultSortColumnDirection = Data.SqlClient.SortOrder.Descending Then
                                orderBy = "order by rowid desc"
                            Else
                                orderBy = "order by rowid asc"
                            End If
                        End If
                    End If
                    cmd.CommandText = String.Format("select ObjID, ObjBlob from OBJTBL_{0} {1} {2} LIMIT 1", _tableName, WhereClause, orderBy)
                    ' This captures each parameter name without its "@". "Age > @minAge AND
                    ' Name = @n" yields "minAge" and "n".
                    Dim mc As MatchCollection = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                    For Each m In mc.OfType(Of Match)()
                        ' Matching the tuple name is case-sensitive, unlike the regex. A
                        ' missing tuple gives a default pair with a null name, and that
                        ' placeholder stays unbound.
                        Dim pair As (ParamName As String, Value As Object) = ParameterValues.FirstOrDefault(Function(p) p.ParamName = m.Value)
                        If Not String.IsNullOrEmpty(pair.ParamName) Then
                            ' Convert the value type according to the TypeConverter, if one exists for the specified type
                            If Descriptor.MemberConverterExists(m.Value) Then

                                cmd.Parameters.AddWithValue(m.Value, Descriptor.GetMemberConverter(m.Value).ConvertToDatabaseType(pair.Value))
                            ElseIf pair.Value IsNot Nothing AndAlso Descriptor.TypeConverterExists(pair.Value.GetType()) Then

                                cmd.Parameters.AddWithValue(m.Value, Descriptor.GetTypeConverter(pair.Value.GetType()).ConvertToDatabaseType(pair.Value))
                            Else
                                cmd.Parameters.AddWithValue(m.Value, pair.Value)
                            End If
                        End If
                    Next

                    Using rdr As SQLiteDataReader = cmd.ExecuteReader()
                        If rdr.HasRows Then
                            While rdr.Read()
                                Try
                                    Dim res As T = Nothing

                                    ' Column 1 is ObjBlob and column 0 is ObjID, in the order
                                    ' of the select list.
                                    res = Descriptor.Serializer.FromBytes(CType(rdr.GetValue(1), Byte()))

                                    'Replace ObjID in the relevant member of the object instance, if one has been specified
                                    If Descriptor._rowIDMember IsNot Nothing Then
                                        If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                            CType(Descriptor._rowIDMember, FieldInfo).SetValue(res, rdr.GetGuid(0))
                                        ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                            CType(Descriptor._rowIDMember, PropertyInfo).SetValue(res, rdr.GetGuid(0))
                                        End If
                                    End If

                                    result = (rdr.GetGuid(0), res)
                                Catch ex As Exception
                                    ' A row that fails to deserialize is logged here and the
                                    ' error is passed on to the caller.
                                    IO.File.AppendAllText($"{AppDomain.CurrentDomain.BaseDirectory}UnhandledExceptions.txt", $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: ObjectTable.TakeOneItem{vbCrLf & vbTab}{ex.Message}{vbCrLf & vbCrLf & vbCrLf}")
                                    Throw
                                End Try
                            End While
                        End If
                    End Using

                    ' The same command is reused, so the select's parameters are still
                    ' attached when the delete runs.
                    cmd.CommandText = $"delete from OBJTBL_{_tableName} where ObjID = @objid"
                    cmd.Parameters.AddWithValue("objid", If(Descriptor.StoreObjIDAsText, result.ObjID.ToString, result.ObjID))
                    ' The item is handed back only if the delete removed a row, so a caller
                    ' never receives an item that is still stored.
                    If cmd.ExecuteNonQuery() <> 0 Then
                        Return result
                    End If

                End Using

            Finally
                ' Commit runs on every exit, including the early Return, so the read and the
                ' delete persist together.
                tmpTrans.Commit()
            End Try
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Types with a registered converter are stored in converted form and mapped to String.
    ''' Other types use SQLite's own mapping, found by reflection. If that method
    ''' cannot be found, the result falls back to String.
    ''' </summary>
    Private Shared Function TypeToDBType(netType As Type, TableDescriptor As ObjectDescriptor(Of T)) As DbType
        If TableDescriptor.TypeConverterExists(netType) Then
            Return DbType.String
        End If

        Dim mi As MethodInfo = GetType(SQLiteConvert).GetMethod("TypeToDbType", BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
        If mi IsNot Nothing Then
            Return CType(mi.Invoke(Nothing, New Object() {netType}), DbType)
        End If
        Return DbType.String
    End Function

    Public Iterator Function IterateIndexedValues(WhereClause As String, ParamArray ParameterValues() As (ParamName As String, Value As Object)) As IEnumerable(Of T)
        ' Every overload forwards to the full form. Nothing means no property list, "" means
        ' no filter, and -1 is passed for any skip or return count the caller omits.
        For Each itm In IterateIndexedValues(Nothing, -1, -1, WhereClause, ParameterValues)
            Yield itm
        Next
    End Function

    Public Iterator Function IterateIndexedValues(SkipCount As Integer, ReturnCount As Integer, WhereClause As String, ParamArray ParameterValues() As (ParamName As String, Value As Object)) As IEnumerable(Of T)
        For Each itm In IterateIndexedValues(Nothing, SkipCount, ReturnCount, WhereClause, ParameterValues)
            Yield itm
        Next
    End Function

    Public Iterator Function IterateIndexedValues(PropertyNamesToRetrieve As IEnumerable(Of String)) As IEnumerable(Of T)
        For Each itm In IterateIndexedValues(PropertyNamesToRetrieve, -1, -1, "")
            Yield itm
        Next
    End Function

    Public Iterator Function IterateIndexedValues(PropertyNamesToRetrieve As IEnumerable(Of String), SkipCount As Integer) As IEnumerable(Of T)
        For Each itm In IterateIndexedValues(PropertyNamesToRetrieve, SkipCount, -1, "")
            Yield itm
        Next
    End Function

    Public Iterator Function IterateIndexedValues(PropertyNamesToRetrieve As IEnumerable(Of String), SkipCount As Integer, ReturnCount As Integer) As IEnumerable(Of T)
        For Each itm In IterateIndexedValues(PropertyNamesToRetrieve, SkipCount, ReturnCount, "")
            Yield itm
        Next
    End Function


    Public Iterator Function IterateIndexedValues(PropertyNamesToRetrieve As IEnumerable(Of String), WhereClause As String, ParamArray ParameterValues() As (ParamName As String, Value As Object)) As IEnumerable(Of T)
        For Each itm In IterateIndexedValues(PropertyNamesToRetrieve, -1, -1, WhereClause, ParameterValues)
            Yield itm
        Next
    End Function

End Class

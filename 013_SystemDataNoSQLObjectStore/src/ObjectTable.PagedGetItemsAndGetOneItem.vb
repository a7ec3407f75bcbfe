' Reads serialized objects back out of the SQLite table behind this object table, either as a
' filtered and paged set or as a single match. GetItems checks and rewrites the caller's where
' clause, picks an ordering, adds LIMIT/OFFSET, binds each @name placeholder through the
' descriptor's member or type converters, then deserializes every blob and writes the row's ObjID
' into the row-ID member. Each GetOneItem overload reaches GetItems with a skip of -1 and a count
' of 1, so it returns the first row under the current ordering. The item-based overloads first
' turn the item's indexed values into an equality clause plus parameters. All overloads rely on
' the shared Descriptor and the connection held by _store.
Imports System.Reflection
Imports ExtensionsAndUtilities
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Data.SQLite

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable

    ''' <summary>
    ''' Returns rows keyed by their ObjID column. A negative SkipCount or ReturnCount means no
    ''' offset or no limit. The result is never Nothing: it is an empty dictionary when no row
    ''' matches.
    ''' </summary>
    Public Function GetItems(WhereClause As String, SkipCount As Integer, ReturnCount As Integer, ParamArray ParameterValues() As (String, Object)) As Dictionary(Of Guid, T)

        Dim NoIndexedMemberNamed As Boolean = True
        ' If the clause names any indexed member, NoIndexedMemberNamed becomes False and the clause
        ' is used as written. The test is a substring match, so a member name that appears inside
        ' another word also counts.
        If Not String.IsNullOrEmpty(WhereClause) Then
            For Each mbr In Descriptor.IndexedMembers
                If WhereClause.IndexOf(mbr.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    NoIndexedMemberNamed = False
                    Exit For
                End If
            Next

            ' Adds the WHERE keyword, so callers may pass either "Name=@n" or "WHERE Name=@n". The
            ' test only looks at the start of the clause.
            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
                WhereClause = $"WHERE {WhereClause}"
            End If

            ' With no indexed member named, the clause must name the row ID member as a whole
            ' word. Otherwise a FormatException is thrown. Every mention of that member outside a
            ' parameter placeholder is renamed to the ObjID column, whether or not indexed members
            ' are named.
            If NoIndexedMemberNamed Then
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", RegexOptions.IgnoreCase) Then
                        Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                    Else
                        ' Example: with a row-ID member named Id, "WHERE Id = @Id" becomes "WHERE
                        ' ObjID = @Id". The (?<!@) lookbehind leaves the placeholder alone, so it
                        ' still binds to the caller's "Id" parameter.
                        WhereClause = Regex.Replace(WhereClause, $"(?<!@)\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
                    End If
                Else
                    Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                End If
            ElseIf Descriptor._rowIDMember IsNot Nothing Then
                WhereClause = Regex.Replace(WhereClause, $"(?<!@)\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
            End If
        End If

        ' The read runs inside its own transaction on the store's shared connection, and the
        ' command is tied to that transaction.
        Using trans As SQLiteTransaction = _store.CN.BeginTransaction()
            Using xCmd As SQLiteCommand = _store.CN.CreateCommand()
                xCmd.Transaction = trans

                ' Ordering precedence is the current sort column, then the default sort column,
                ' then rowid when UseRowID is set. Otherwise no ORDER BY is added and SQLite's row
                ' order decides which row comes first.
                Dim sSort As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    ' A current sort column containing the word asc or desc, or a comma, is taken as a
                    ' complete ordering and used verbatim. Otherwise the stored direction is appended.
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        sSort = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        sSort = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    sSort = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC")}"
                Else
                    If Descriptor.UseRowID Then
                        If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                            sSort = "order by rowid desc"
                        Else
                            sSort = "order by rowid asc"
                        End If
                    End If
                End If

                ' An empty or Nothing clause interpolates to nothing, which selects every row of
                ' OBJTBL_ plus the table name.
                xCmd.CommandText = $"select ObjID, ObjBlob from OBJTBL_{_tableName} {WhereClause} {sSort}"

                ' SQLite needs LIMIT before OFFSET, so a skip with no count uses LIMIT -1, which
                ' SQLite treats as unlimited. Example: SkipCount 20 and ReturnCount 10 give "LIMIT
                ' 10 OFFSET 20". If both are negative, nothing is appended.
                If SkipCount >= 0 AndAlso ReturnCount >= 0 Then
                    xCmd.CommandText &= $" LIMIT {ReturnCount} OFFSET {SkipCount}"
                ElseIf SkipCount >= 0 AndAlso ReturnCount < 0 Then
                    xCmd.CommandText &= $" LIMIT -1 OFFSET {SkipCount}"
                ElseIf SkipCount < 0 AndAlso ReturnCount >= 0 Then
                    xCmd.CommandText &= $" LIMIT {ReturnCount}"
                End If

                ' Collects each placeholder name that follows an @ in the final clause. Renaming
                ' the row-ID member earlier left these names intact.
                Dim patternmatchesIn As MatchCollection = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                For Each pat As Match In patternmatchesIn.OfType(Of Match)
                    ' FirstOrDefault on a value tuple yields a tuple whose Item1 is Nothing. The
                    ' next check therefore skips placeholders that have no supplied value, and no
                    ' parameter is added for them.
                    Dim pair = ParameterValues.FirstOrDefault(Function(p) p.Item1 = pat.Value)
                    If Not String.IsNullOrEmpty(pair.Item1) Then
                        ' A converter registered for the member name wins over one registered for
                        ' the value's runtime type. Without either, the raw value is bound.
                        If Me.Descriptor.MemberConverterExists(pat.Value) Then
                            xCmd.Parameters.AddWithValue(pat.Value, Me.Descriptor.GetMemberConverter(pat.Value).ConvertToDatabaseType(pair.Item2))
                        ElseIf pair.Item2 IsNot Nothing AndAlso Me.Descriptor.TypeConverterExists(pair.Item2.GetType()) Then
                            xCmd.Parameters.AddWithValue(pat.Value, Me.Descriptor.GetTypeConverter(pair.Item2.GetType()).ConvertToDatabaseType(pair.Item2))
                        Else
                            xCmd.Parameters.AddWithValue(pat.Value, pair.Item2)
                        End If
                    End If
                Next

                Using rdr As SQLiteDataReader = xCmd.ExecuteReader
                    If rdr.HasRows Then
                        Dim objects As New Dictionary(Of Guid, T)
                        While rdr.Read
                            Try
                                ' A repeated ObjID overwrites the earlier entry. The ObjID is then
                                ' copied into the row-ID member so the caller sees the stored key
                                ' on the object.
                                objects(rdr.GetGuid(0)) = Descriptor.Serializer.FromBytes(rdr.GetValue(1))
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        DirectCast(Descriptor._rowIDMember, FieldInfo).SetValue(objects(rdr.GetGuid(0)), rdr.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        DirectCast(Descriptor._rowIDMember, PropertyInfo).SetValue(objects(rdr.GetGuid(0)), rdr.GetGuid(0))
                                    End If
                                End If
                            Catch ex As Exception
                                ' A row that fails to deserialize or to take its ID is logged to
                                ' UnhandledExceptions.txt in the application's base directory and
                                ' then skipped, so one bad row does not end the read.
                                IO.File.AppendAllText($"{AppDomain.CurrentDomain.BaseDirectory}UnhandledExceptions.txt", $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: ObjectTable.GetItems{vbCrLf}{vbTab}{ex.Message}{vbCrLf}{vbCrLf}{vbCrLf}")
                            End Try
                        End While
                        Return objects
                    End If
                End Using
            End Using
        End Using
        Return New Dictionary(Of Guid, T)

    End Function

    Public Function GetOneItem(item As T) As (ObjID As Guid, ObjValue As T)?

        Dim sb As New Text.StringBuilder()
        Dim params As New List(Of (ColumnName As String, Value As Object))

        For Each mbr In Descriptor.IndexedMembers
            If mbr.MemberType = MemberTypes.Property Then
                Dim x As Object = CType(mbr, PropertyInfo).GetValue(item)
                If x Is Nothing OrElse (TypeOf x Is String AndAlso x = "") Then Continue For
                sb.Append($"{mbr.Name}=@{mbr.Name} and ")
                params.Add((mbr.Name, x))
            ElseIf mbr.MemberType = MemberTypes.Field Then
                Dim x As Object = CType(mbr, FieldInfo).GetValue(item)
                ' For fields, an empty list counts as no value as well, so it adds no condition.
                If x Is Nothing OrElse (TypeOf x Is String AndAlso x = "") OrElse (TypeOf x Is IList AndAlso DirectCast(x, IList).Count = 0) Then Continue For
                sb.Append($"{mbr.Name}=@{mbr.Name} and ")
                params.Add((mbr.Name, x))
            End If
        Next

        ' This removes the trailing "and " and leaves a trailing space. If no indexed member has a
        ' value, the builder stays empty and the first row is returned.
        If sb.Length Then sb.Length = sb.Length - 4

        ' The named tuples convert to (String, Object) pairs, and this call goes to the overload
        ' taking a clause plus parameters.
        Return GetOneItem(sb.ToString(), params.ToArray)
    End Function

    ''' <summary>
    ''' Like the item-only overload, but only the indexed members whose names appear in the list,
    ''' compared case-insensitively, become conditions.
    ''' </summary>
    Public Function GetOneItem(item As T, ParamArray PropNamesOfItemToSearch As String()) As (ObjID As Guid, ObjValue As T)?

        ' Any name that is not an indexed member rejects the call. An empty list passes this
        ' check, yields an empty clause and returns the first row.
        If Not PropNamesOfItemToSearch.All(Function(name) Descriptor.IndexedMembers.Any(Function(m) m.Name.Equals(name, StringComparison.OrdinalIgnoreCase))) Then
            Throw New NotSupportedException("The 'ValuesToSearch' must only contain names of IndexedMembers of the table's Descriptor.")
        End If
        Dim sb As New Text.StringBuilder()
        Dim params As New List(Of (ColumnName As String, Value As Object))

        For Each mbr In Descriptor.IndexedMembers.Where(Function(m) PropNamesOfItemToSearch.Any(Function(l) l.Equals(m.Name, StringComparison.OrdinalIgnoreCase)))
            If mbr.MemberType = MemberTypes.Property Then
                Dim x As Object = CType(mbr, PropertyInfo).GetValue(item)
                If x Is Nothing OrElse (TypeOf x Is String AndAlso x = "") Then Continue For
                sb.Append($"{mbr.Name}=@{mbr.Name} and ")
                params.Add((mbr.Name, x))
            ElseIf mbr.MemberType = MemberTypes.Field Then
                Dim x As Object = CType(mbr, FieldInfo).GetValue(item)
                If x Is Nothing OrElse (TypeOf x Is String AndAlso x = "") Then Continue For
                sb.Append($"{mbr.Name}=@{mbr.Name} and ")
                params.Add((mbr.Name, x))
            End If
        Next

        If sb.Length Then sb.Length = sb.Length - 4

        ' Skip -1 with count 1 produces only "LIMIT 1".
        Dim objs = GetItems(sb.ToString, -1, 1, params.ToArray)

        ' A nonzero Count converts to True here.
        If objs.Count Then
            Return (objs.First.Key, objs.First.Value)
        End If

        ' Returning Nothing gives a nullable tuple with no value, which callers test with
        ' HasValue.
        Return Nothing
    End Function

    ''' <summary>
    ''' The default empty clause puts no filter on the query, so this returns the first row under
    ''' the chosen ordering.
    ''' </summary>
    Public Function GetOneItem(Optional WhereClause As String = "") As (ObjID As Guid, ObjValue As T)?
        Dim objs = GetItems(WhereClause, -1, 1)

        If objs.Count Then
            Return (objs.First.Key, objs.First.Value)
        End If

        Return Nothing
    End Function

    Public Function GetOneItem(WhereClause As String, ParamArray Parameters As (String, Object)()) As (ObjID As Guid, ObjValue As T)?
        Dim objs = GetItems(WhereClause, -1, 1, Parameters)

        If objs.Count Then
            Return (objs.First.Key, objs.First.Value)
        End If

        Return Nothing
    End Function

End Class

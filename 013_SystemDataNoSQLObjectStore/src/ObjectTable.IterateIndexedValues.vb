' Reads objects of type T back from the SQLite table behind an ObjectTable, filling in only
' indexed columns and the row id rather than the whole object. IterateIndexedValues validates the
' requested names and rewrites the caller's where clause so the row id member maps to the ObjID
' column. It then builds an ordered, paged select, binds @ parameters through the descriptor's
' converters, and yields a new T per row, using ConvertColumnValue to coerce each column to its
' member's type. The IterateEnjoinedItems overloads only supply default arguments to a fuller
' overload. Because these are iterators, all of this runs lazily as the caller enumerates.
Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports ExtensionsAndUtils.ObjectExtensions

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable


    ''' <summary>
    ''' Iterates all of the objects of type T within the table, filling in only the requested indexed values
    ''' </summary>
    ''' <param name="PropertyNamesToRetrieve">The names of the indexed members (or of the row id member) to fill in.  When Nothing, all indexed members are filled in.
    ''' </param>
    Public Iterator Function IterateIndexedValues(PropertyNamesToRetrieve As IEnumerable(Of String), SkipCount As Integer, ReturnCount As Integer, WhereClause As String, ParamArray ParameterValues() As (Parameter As String, ValueToCompare As Object)) As IEnumerable(Of T)

        ' Validation runs on first enumeration, not at call time. Each name must be objid, the row
        ' id member's name or an indexed member's name, all compared case-insensitively; any other
        ' name throws FormatException.
        If PropertyNamesToRetrieve IsNot Nothing Then
            For Each propertyName In PropertyNamesToRetrieve
                If propertyName.Equals("objid", StringComparison.OrdinalIgnoreCase) Then Continue For
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Descriptor._rowIDMember.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                End If
                If Descriptor.IndexedMembers.Any(Function(__) __.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                Throw New FormatException($"The property name '{propertyName}' is not one of the indexed fields nor the 'rowid' of the underlying table and cannot be retrieved by this method.")
            Next
        Else
            ' Nothing means every indexed member. An empty sequence instead fills none, leaving
            ' only the row id member set.
            PropertyNamesToRetrieve = Descriptor.IndexedMembers.Select(Function(__) __.Name)
        End If

        Dim NoIndexedMemberNamed As Boolean = True
        If Not String.IsNullOrEmpty(WhereClause) Then
            For Each Member In Descriptor.IndexedMembers
                ' This is a substring match, so a member called Name also counts when the clause
                ' only mentions FirstName.
                If WhereClause.IndexOf(Member.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    NoIndexedMemberNamed = False
                    Exit For
                End If
            Next
            ' Adds the keyword so callers may pass either 'Age > @a' or 'WHERE Age > @a'.
            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
                WhereClause = $"WHERE {WhereClause}"
            End If
            ' A clause naming no indexed member must name the row id member as a whole word, which
            ' is then renamed to the ObjID column; otherwise FormatException is thrown. Because \b
            ' also matches right after @, a row id member Id turns 'Id = @Id' into 'WHERE ObjID =
            ' @ObjID', so the bound parameter is named ObjID.
            If NoIndexedMemberNamed Then
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", RegexOptions.IgnoreCase) Then
                        Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                    Else
                        WhereClause = Regex.Replace(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
                    End If
                Else
                    Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                End If
            ElseIf Descriptor._rowIDMember IsNot Nothing Then
                ' Also renames the row id member when indexed members are named too, so mixed
                ' filters still reach the ObjID column.
                WhereClause = Regex.Replace(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
            End If
        End If

        ' The transaction, command and reader stay open for as long as the caller keeps
        ' enumerating, and are disposed when enumeration ends or the enumerator is disposed.
        Using TX = _store.CN.BeginTransaction
            Using CMD As SQLiteCommand = _store.CN.CreateCommand()
                CMD.Transaction = TX
                Dim orderBy As String = ""
                ' Sort precedence is the current sort column, then the default sort column, then
                ' rowid when UseRowID is set; with none of these no order by is emitted and row
                ' order is left to SQLite.
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    ' A sort column containing the word asc or desc, or a comma, in any case, is
                    ' used verbatim. Otherwise the stored direction is appended.
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        orderBy = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        orderBy = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SqlClient.SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    orderBy = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SqlClient.SortOrder.Descending, "DESC", "ASC")}"
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SqlClient.SortOrder.Descending Then
                        orderBy = "order by rowid desc"
                    Else
                        orderBy = "order by rowid asc"
                    End If
                End If
                ' ObjBlob is selected but not read below; only ObjID and the indexed columns feed
                ' the returned objects.
                CMD.CommandText = $"select ObjID, ObjBlob{String.Concat(Descriptor.IndexedMembers.Select(Function(__) $", {__.Name}"))} from OBJTBL_{_tableName} {WhereClause} {orderBy}"
                ' A negative count means unset. In SQLite LIMIT -1 means no upper bound, so
                ' SkipCount 20 with ReturnCount -1 gives ' LIMIT -1 OFFSET 20', and SkipCount -1
                ' with ReturnCount 10 gives ' LIMIT 10'.
                If SkipCount >= 0 AndAlso ReturnCount >= 0 Then
                    CMD.CommandText &= $" LIMIT {ReturnCount} OFFSET {SkipCount}"
                ElseIf SkipCount >= 0 Then
                    CMD.CommandText &= $" LIMIT -1 OFFSET {SkipCount}"
                ElseIf ReturnCount >= 0 Then
                    CMD.CommandText &= $" LIMIT {ReturnCount}"
                End If

                ' Values are matched by position, not by name: the nth @name found in the clause
                ' takes ParameterValues(n), and the tuple's Parameter text is never read. A clause
                ' with more @ names than supplied values throws IndexOutOfRangeException during
                ' enumeration.
                Dim params = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                Dim parmCount As Integer = 0
                For Each Param In params.OfType(Of Match)()
                    Dim ParameterValue = ParameterValues(parmCount).ValueToCompare
                    ' A converter registered for the member of that name wins, then one registered
                    ' for the value's runtime type, otherwise the raw value is bound. A value of
                    ' Nothing skips the type lookup.
                    If Descriptor.MemberConverterExists(Param.Value) Then
                        CMD.Parameters.AddWithValue(Param.Value, Descriptor.GetMemberConverter(Param.Value).ConvertToDatabaseType(ParameterValue))
                    Else
                        If ParameterValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(ParameterValue.GetType()) Then
                            CMD.Parameters.AddWithValue(Param.Value, Descriptor.GetTypeConverter(ParameterValue.GetType()).ConvertToDatabaseType(ParameterValue))
                        Else
                            CMD.Parameters.AddWithValue(Param.Value, ParameterValue)
                        End If
                    End If
                    parmCount += 1
                Next
                Using RDR As SQLiteDataReader = CMD.ExecuteReader()
                    If RDR.HasRows Then
                        While RDR.Read()
                            ' A row whose construction or member assignment fails is logged to
                            ' UnhandledExceptions.txt in the application folder and skipped, so
                            ' fewer items than ReturnCount can come back. Exceptions thrown in the
                            ' caller's loop body happen outside this Try and are not caught here.
                            Try
                                ' T needs a public parameterless constructor; members that were
                                ' not requested keep their constructor defaults.
                                Dim obj = Activator.CreateInstance(GetType(T))

                                For Each Member In From __ In Descriptor.IndexedMembers Where PropertyNamesToRetrieve.Contains(__.Name, StringComparer.OrdinalIgnoreCase)
                                    If Member.MemberType = MemberTypes.Property Then
                                        ' Columns are read by member name, matching the names
                                        ' added to the select list.
                                        CType(Member, PropertyInfo).SetValue(obj, ConvertColumnValue(RDR(Member.Name), CType(Member, PropertyInfo).PropertyType))
                                    ElseIf Member.MemberType = MemberTypes.Field Then
                                        CType(Member, FieldInfo).SetValue(obj, ConvertColumnValue(RDR(Member.Name), CType(Member, FieldInfo).FieldType))
                                    End If
                                Next
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        ' Column 0 is ObjID and is read as a Guid, so the row id
                                        ' member must accept a Guid.
                                        CType(Descriptor._rowIDMember, FieldInfo).SetValue(obj, RDR.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        CType(Descriptor._rowIDMember, PropertyInfo).SetValue(obj, RDR.GetGuid(0))
                                    End If
                                End If
                                Yield obj
                            Catch ex As Exception
                                File.AppendAllText($"{AppDomain.CurrentDomain.BaseDirectory}UnhandledExceptions.txt", $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: ObjectTable.GetItems{vbCrLf}{vbTab}{ex.Message}{vbCrLf}{vbCrLf}{vbCrLf}")
                            End Try
                        End While
                    End If
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Coerces a reader column value to a member's type. Null or DBNull gives the type's default,
    ''' so an Integer gets 0 and a reference or Nullable type gets Nothing. Nullable(Of X) is
    ''' unwrapped to X, and a value already of that type is returned as is. Enums are rebuilt from
    ''' their stored number. IConvertible values go through Convert.ChangeType with the invariant
    ''' culture, so Int64 5 becomes Integer 5 and the text 1.5 becomes Double 1.5 in any locale.
    ''' Anything else is returned unchanged and left to SetValue.
    ''' </summary>
    Private Shared Function ConvertColumnValue(Value As Object, TargetType As Type) As Object
        If Value Is Nothing OrElse TypeOf Value Is DBNull Then
            Return If(TargetType.IsValueType, Activator.CreateInstance(TargetType), Nothing)
        End If
        Dim UnderlyingType = If(Nullable.GetUnderlyingType(TargetType), TargetType)
        If UnderlyingType.IsInstanceOfType(Value) Then Return Value
        If UnderlyingType.IsEnum Then Return [Enum].ToObject(UnderlyingType, Value)
        If TypeOf Value Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(UnderlyingType) Then
            Return Convert.ChangeType(Value, UnderlyingType, System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Iterates the items of this table paired with the items of the related table, joined on the given properties
    ''' </summary>
    Public Iterator Function IterateEnjoinedItems(Of RelatedTableType As Class)(RelatedTable As ObjectTable(Of RelatedTableType), RelatedTableJoiningProperty As String, ThisTableJoiningProperty As String) As IEnumerable(Of (ThisTableItem As T, RelatedTableItem As RelatedTableType))
        ' Forwards with -1 for SkipCount and ReturnCount and an empty string as the last argument,
        ' re-yielding each pair unchanged.
        For Each RelatedItem In IterateEnjoinedItems(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, -1, -1, "")
            Yield RelatedItem
        Next
    End Function

    ''' <summary>
    ''' Iterates the items of this table paired with the items of the related table, joined on the given properties
    ''' </summary>
    Public Iterator Function IterateEnjoinedItems(Of RelatedTableType As Class)(RelatedTable As ObjectTable(Of RelatedTableType), RelatedTableJoiningProperty As String, ThisTableJoiningProperty As String, SkipCount As Integer) As IEnumerable(Of (ThisTableItem As T, RelatedTableItem As RelatedTableType))
        ' Same forwarding, with the caller's SkipCount and -1 for ReturnCount.
        For Each RelatedItem In IterateEnjoinedItems(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, SkipCount, -1, "")
            Yield RelatedItem
        Next
    End Function

    ''' <summary>
    ''' Iterates the items of this table paired with the items of the related table, joined on the given properties
    ''' </summary>
    Public Iterator Function IterateEnjoinedItems(Of RelatedTableType As Class)(RelatedTable As ObjectTable(Of RelatedTableType), RelatedTableJoiningProperty As String, ThisTableJoiningProperty As String, SkipCount As Integer, ReturnCount As Integer) As IEnumerable(Of (ThisTableItem As T, RelatedTableItem As RelatedTableType))

        ' Same forwarding, passing both counts through.
        For Each RelatedItem In IterateEnjoinedItems(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, SkipCount, ReturnCount, "")
            Yield RelatedItem
        Next

    End Function

End Class

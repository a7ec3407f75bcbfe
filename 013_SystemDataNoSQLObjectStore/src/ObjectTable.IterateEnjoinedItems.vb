' Joins this object table to a related object table on one member of each and yields each matching
' pair of stored objects, deserialized. The short overload forwards to the paged one with -1 for
' skip and count. The paged version first resolves both join members, then checks and rewrites the
' WHERE clause. It then builds one SQL select with sort and LIMIT/OFFSET, binds parameters by
' position, and reads rows inside a transaction. Rows that fail to load are logged to a file and
' skipped, and enumeration goes on.
Imports System.IO
Imports System.Runtime
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports SmazSharp
Imports EnEx
Imports System.Runtime.CompilerServices

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable


#Region "Enjoined Item Methods (Related Tables)"

    Public Iterator Function IterateEnjoinedItems(Of RelatedTableType)(
       ByVal RelatedTable As ObjectTable(Of RelatedTableType), ByVal RelatedTableJoiningProperty As String, ByVal ThisTableJoiningProperty As String,
       ByVal WhereClause As String, ByVal ParamArray Parameters() As (ParamName As String, ParameterValue As Object)) As IEnumerable(Of (T, RelatedTableType))

        ' With -1 for both skip and count, none of the paging branches below match, so no LIMIT
        ' clause is added.
        For Each pair In IterateEnjoinedItems(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, -1, -1, WhereClause, Parameters)
            Yield pair
        Next
    End Function

    Public Iterator Function IterateEnjoinedItems(Of RelatedTableType)(
       ByVal RelatedTable As ObjectTable(Of RelatedTableType), ByVal RelatedTableJoiningProperty As String, ByVal ThisTableJoiningProperty As String,
       ByVal SkipCount As Integer, ByVal ReturnCount As Integer,
       ByVal WhereClause As String, ByVal ParamArray Parameters() As (ParamName As String, ParameterValue As Object)) As IEnumerable(Of (T, RelatedTableType))

        If RelatedTable Is Nothing Then Throw New ArgumentNullException("The RelatedTable object must not be null.")
        If String.IsNullOrEmpty(RelatedTableJoiningProperty) Then Throw New ArgumentNullException("The RelatedTableJoiningProperty must not be null or empty.")
        If String.IsNullOrEmpty(ThisTableJoiningProperty) Then Throw New ArgumentNullException("The ThisTableJoiningProperty must not be null or empty.")

        Dim PropertyFound As Boolean = False
        ' Only field and property members count, matched case-insensitively against the indexed
        ' members, which map to columns of the OBJTBL_ table.
        For Each mi In RelatedTable.Descriptor.IndexedMembers
            If mi.MemberType <> MemberTypes.Field AndAlso mi.MemberType <> MemberTypes.Property Then Continue For
            If mi.Name.Equals(RelatedTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then
                PropertyFound = True
                Exit For
            End If
        Next

        ' A name that is not an indexed member is accepted only if it names the RowID member. The
        ' join then uses the ObjID column, which is where that value is stored.
        If Not PropertyFound Then
            If RelatedTable.Descriptor._rowIDMember IsNot Nothing Then
                If Not RelatedTable.Descriptor._rowIDMember.Name.Equals(RelatedTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException($"The RelatedTableJoiningProperty was not found as an indexed member of, or RowID member {GetType(RelatedTableType).Name}.")
                RelatedTableJoiningProperty = "ObjID"
            Else
                Throw New ArgumentException($"The RelatedTableJoiningProperty was not found as an indexed member of, or RowID member {GetType(RelatedTableType).Name}.")
            End If
        End If

        ' The same resolution is repeated for this table's join member against this table's
        ' descriptor.
        PropertyFound = False
        For Each mi In Descriptor.IndexedMembers
            If mi.MemberType <> MemberTypes.Field AndAlso mi.MemberType <> MemberTypes.Property Then Continue For
            If mi.Name.Equals(ThisTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then
                PropertyFound = True
                Exit For
            End If
        Next

        If Not PropertyFound Then
            If Descriptor._rowIDMember IsNot Nothing Then
                If Not Descriptor._rowIDMember.Name.Equals(ThisTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException($"The ThisTableJoiningProperty was not found as an indexed member, or RowID member of {GetType(T).Name}.")
                ThisTableJoiningProperty = "ObjID"
            Else
                Throw New ArgumentException($"The ThisTableJoiningProperty was not found as an indexed member of, or RowID member {GetType(T).Name}.")
            End If
        End If

        ' The clause must mention an indexed member of either table, or the RowID member as a
        ' whole word. The indexed-member test is a plain substring search, so a member name inside
        ' a longer word also passes.
        Dim NoIndexedMemberNamed As Boolean = True
        If Not String.IsNullOrEmpty(WhereClause) Then
            For Each mi In Descriptor.IndexedMembers
                If WhereClause.IndexOf(mi.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    NoIndexedMemberNamed = False
                    Exit For
                End If
            Next

            If NoIndexedMemberNamed Then
                For Each mi In RelatedTable.Descriptor.IndexedMembers
                    If WhereClause.IndexOf(mi.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        NoIndexedMemberNamed = False
                        Exit For
                    End If
                Next
            End If

            ' For example, "Age > @a" becomes "WHERE Age > @a", so the clause can be placed
            ' directly after the ON condition.
            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then WhereClause = $"WHERE {WhereClause}"
            If NoIndexedMemberNamed Then
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", RegexOptions.IgnoreCase) Then Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object or the related table, or the value identifed by 'RowIDMemberName' of '{GetType(T).Name}'")
                Else
                    Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object or the related table, or the value identifed by 'RowIDMemberName' of '{GetType(T).Name}'")
                End If
            End If
            ' The lookbehind below leaves "@Key" parameter names and already qualified names such
            ' as "x.Key" unchanged. Parameter binding further down therefore still sees the
            ' caller's parameter names.
            If Descriptor._rowIDMember IsNot Nothing Then
                ' The RowID member exists only as the ObjID column, so its name is
                ' rewritten whole-word, e.g. "where Key=@k" becomes "where OBJTBL_<table>.ObjID=@k".
                WhereClause = Regex.Replace(WhereClause, $"(?<![@.])\b{Descriptor._rowIDMember.Name}\b", $"OBJTBL_{_tableName}.ObjID", RegexOptions.IgnoreCase)
            End If
        End If


        ' Because this is an iterator, the transaction, command and reader stay open across each
        ' Yield. They are disposed only when enumeration finishes or the enumerator is disposed.
        Using tn = _store.CN.BeginTransaction()
            Using cm = _store.CN.CreateCommand
                cm.Transaction = tn
                ' Sort precedence is the current sort column, then the default sort column, then
                ' SQLite's rowid when UseRowID is set. If none applies, there is no ORDER BY.
                Dim SortClause As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    ' A current sort that already has ASC/DESC or a comma is used verbatim. For
                    ' example, "Name desc" stays as is, while "Name" becomes "order by Name ASC"
                    ' or "DESC" from CurrentSortColumnSort.
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        SortClause = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        SortClause = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    SortClause = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC")}"
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        SortClause = $"order by OBJTBL_{_tableName}.rowid desc"
                    Else
                        SortClause = $"order by OBJTBL_{_tableName}.rowid asc"
                    End If
                End If

                ' The reader below depends on this column order. Index 0 is this table's ObjID
                ' Guid, 1 is this table's blob and 2 is the related table's blob.
                cm.CommandText = $"select OBJTBL_{_tableName}.ObjID, OBJTBL_{_tableName}.ObjBlob, OBJTBL_{RelatedTable.TableName}.ObjBlob" &
                                 $" from OBJTBL_{_tableName} join OBJTBL_{RelatedTable.TableName}" &
                                 $" ON OBJTBL_{RelatedTable.TableName}.{RelatedTableJoiningProperty}=OBJTBL_{_tableName}.{ThisTableJoiningProperty} {WhereClause} {SortClause}"
                ' For example, skip 20 and count 10 gives "LIMIT 10 OFFSET 20". A skip without a
                ' count uses "LIMIT -1", which SQLite treats as no upper limit.
                If SkipCount >= 0 AndAlso ReturnCount >= 0 Then
                    cm.CommandText += $" LIMIT {ReturnCount} OFFSET {SkipCount}"
                ElseIf SkipCount >= 0 Then
                    cm.CommandText += $" LIMIT -1 OFFSET {SkipCount}"
                ElseIf ReturnCount >= 0 Then
                    cm.CommandText += $" LIMIT {ReturnCount}"
                End If

                ' Parameters are bound by position: the nth "@name" occurrence in the final clause
                ' takes Parameters(n), using the current Parameters.Count as the index. The
                ' ParamName field of the tuples is not consulted. A name that occurs twice
                ' consumes two entries.
                For Each param In Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                    ' Conversion priority: a converter registered for the member named like the
                    ' parameter, then a converter for the value's runtime type, else the raw
                    ' value. A Nothing value skips the type lookup.
                    If Descriptor.MemberConverterExists(CType(param, Match).Value) Then
                        cm.Parameters.AddWithValue(CType(param, Match).Value, Descriptor.GetMemberConverter(CType(param, Match).Value).ConvertToDatabaseType(Parameters(cm.Parameters.Count).ParameterValue))
                    ElseIf Parameters(cm.Parameters.Count).ParameterValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(Parameters(cm.Parameters.Count).ParameterValue.GetType) Then
                        cm.Parameters.AddWithValue(CType(param, Match).Value, Descriptor.GetTypeConverter(Parameters(cm.Parameters.Count).ParameterValue.GetType).ConvertToDatabaseType(Parameters(cm.Parameters.Count).ParameterValue))
                    Else
                        cm.Parameters.AddWithValue(CType(param, Match).Value, Parameters((cm.Parameters.Count)).ParameterValue)
                    End If
                Next

                Using rd = cm.ExecuteReader()
                    If rd.HasRows Then
                        Do While rd.Read
                            Try
                                ' Each object is rebuilt from its blob by its own table's
                                ' serializer, so the two tables may store different types and
                                ' formats.
                                Dim itm As T = Descriptor.Serializer.FromBytes(CType(rd.GetValue(1), Byte()))
                                Dim relatedItm As RelatedTableType = RelatedTable.Descriptor.Serializer.FromBytes(CType(rd.GetValue(2), Byte()))
                                ' The RowID member is filled in from the ObjID column after
                                ' deserialization, by reflection, for either a field or a
                                ' property.
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        DirectCast(Descriptor._rowIDMember, FieldInfo).SetValue(itm, rd.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        DirectCast(Descriptor._rowIDMember, PropertyInfo).SetValue(itm, rd.GetGuid(0))
                                    End If
                                End If
                                Yield (itm, relatedItm)
                            Catch ex As Exception
                                File.AppendAllText($"{AppDomain.CurrentDomain.BaseDirectory}UnhandledExceptions.txt",
                       $"{Now.ToString("s") & ":: " & Process.GetCurrentProcess.ProcessName} - Current Method: ObjectTable.GetItems{vbCrLf}{vbTab}{ex.Message}{vbCrLf}{vbCrLf}{vbCrLf}")
                            End Try
                        Loop
                    End If
                End Using

            End Using
        End Using
    End Function

#End Region

End Class

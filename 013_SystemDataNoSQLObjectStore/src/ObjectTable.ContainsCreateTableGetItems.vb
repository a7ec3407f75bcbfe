' Implements existence checks, table creation and reads for a generic object table in SQLite. Each
' object is stored as a serialized blob under a Guid key (ObjID), and chosen members are copied
' into indexed columns. CreateTable builds the schema and indexes from the Descriptor, and every
' query uses the same OBJTBL_ table name and column names. Where clauses are checked against the
' indexed members, the row ID member is renamed to ObjID, and @ placeholders are bound from
' name/value tuples through any member or type converter. The readers share one ordering rule and
' write ObjID back into the row ID member.
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Imports SmazSharp
Imports ExtensionsAndUtils.Serialization.ExtendedBinarySerializer

Imports EnEx
Imports SqlObjectStore.EncryptionAlgorythms

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable
#Region " Properties "
#End Region

#Region " Methods "

#Region " Contains Row "

    ''' <summary>
    ''' Builds an equality clause from the chosen indexed members of item and hands it to the string
    ''' overload. Members are taken in IndexedMembers order, not argument order. A member whose
    ''' value is Nothing or an empty string is left out, not compared. An empty name list passes the
    ''' check, because All over no elements is True, and then yields no conditions. Throws
    ''' NotSupportedException if any name is not an indexed member.
    ''' </summary>
    Public Function Contains(item As T, ParamArray PropNamesOfItemToSearch() As String) As Boolean
        ' check that all the PropertyNames supplied correspond to Indexed Members of a table definition
        If Not PropNamesOfItemToSearch.All(Function(ByVal __ As String) Descriptor.IndexedMembers.Any(Function(ByVal mbr As MemberInfo) mbr.Name = __)) Then Throw New NotSupportedException("The 'ValuesToSearch' must only contain names of IndexedMembers of the table's Descriptor.")
        Dim SQL As New StringBuilder
        Dim ParameterValues As New List(Of (ParameterName As String, ParameterValue As Object))
        For Each MI As MemberInfo In Descriptor.IndexedMembers.Where(Function(ByVal mbr As MemberInfo) PropNamesOfItemToSearch.Contains(mbr.Name))
            If MI.MemberType = MemberTypes.Property Then
                Dim PVTemp As Object = CType(MI, PropertyInfo).GetValue(item)
                If PVTemp Is Nothing OrElse (TypeOf PVTemp Is String AndAlso PVTemp = "") Then Continue For
                ' Each placeholder is named after its member, so the string overload can apply the
                ' member converter registered under that name when it binds the value.
                SQL.Append($"{MI.Name}=@{MI.Name} and ")
                ParameterValues.Add((MI.Name, PVTemp))
            ElseIf MI.MemberType = MemberTypes.Field Then
                Dim PVTemp As Object = CType(MI, FieldInfo).GetValue(item)
                If PVTemp Is Nothing OrElse (TypeOf PVTemp Is String AndAlso PVTemp = "") Then Continue For
                SQL.Append($"{MI.Name}=@{MI.Name} and ")
                ParameterValues.Add((MI.Name, PVTemp))
            End If
        Next

        ' With no conditions every row matches, so the result is whether the table has any rows.
        If SQL.Length = 0 Then Return GetItemIDs.Count > 0
        ' Cuts the last "and " but keeps its leading space: for Name and Age, "Name=@Name and
        ' Age=@Age and " becomes "Name=@Name and Age=@Age ". Because the clause names indexed
        ' members, the string overload does not demand the row ID member.
        SQL.Length -= 4
        Return Contains(SQL.ToString, ParameterValues.ToArray)
    End Function
    ''' <summary>
    ''' Checks one key using the command the store keeps under "{table}_contains". Its text and
    ''' cloned parameters are copied into a fresh command bound to a read-committed transaction, so
    ''' the cached command is neither changed nor executed.
    ''' </summary>
    Public Function Contains(ObjID As Guid) As Boolean
        Using sqTRN As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
            Dim CachedCMD As SQLiteCommand = _store($"{_tableName}_contains")
            Using containsCMD As SQLiteCommand = _store.CN.CreateCommand()
                containsCMD.CommandText = CachedCMD.CommandText
                For Each p As Object In CachedCMD.Parameters
                    containsCMD.Parameters.Add(p.Clone)
                Next
                containsCMD.Transaction = sqTRN
                ' Binds the key in the same form the ObjID column was created with: the string
                ' form for a TEXT column, otherwise the Guid.
                containsCMD.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, ObjID.ToString, ObjID)
                Dim resultObj As Object = containsCMD.ExecuteScalar
                ' Only a Long scalar is read, and a nonzero value converts to True. Any other
                ' type, or Nothing, falls through to False.
                If TypeOf resultObj Is Long Then
                    Return CType(resultObj, Boolean)
                End If
            End Using
        End Using
        Return False
    End Function
    Public Function Contains(WhereClause As String) As Boolean
        ' Passes Nothing as the parameter array, so no values are available to bind to
        ' placeholders.
        Return Contains(WhereClause, Nothing)
    End Function
    Public Function Contains(WhereClause As String, ParamArray ParameterValues() As (ParameterName As String, ParameterValue As Object)) As Boolean
        Dim ParameterNamesMustBeConverted As Boolean = True
        For Each MI As MemberInfo In Descriptor.IndexedMembers
            ' This is a case-insensitive whole-word test, so a member named "Id" is not found
            ' inside "Width".
            If Regex.IsMatch(WhereClause, $"\b{MI.Name}\b", RegexOptions.IgnoreCase) Then
                ParameterNamesMustBeConverted = False
                Exit For
            End If
        Next
        If ParameterNamesMustBeConverted Then
            If Descriptor._rowIDMember IsNot Nothing Then
                If Not Regex.IsMatch(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", RegexOptions.IgnoreCase) Then Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                ' The row ID member has no column of its own. Its value lives in ObjID, so
                ' whole-word occurrences of its name outside a parameter placeholder are
                ' rewritten to ObjID.
                WhereClause = Regex.Replace(WhereClause, $"(?<!@)\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
            Else
                Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
            End If
        ElseIf Descriptor._rowIDMember IsNot Nothing Then
            ' This rewrite also runs when indexed members were found, so a clause can mix indexed
            ' columns with the row ID member.
            WhereClause = Regex.Replace(WhereClause, $"(?<!@)\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
        End If
        If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then WhereClause = $"WHERE {WhereClause}"
        Using sqTRN As SQLiteTransaction = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
            Using containsCMD As SQLiteCommand = _store.CN.CreateCommand()
                containsCMD.Transaction = sqTRN
                containsCMD.CommandText = $"select count(ObjID) from OBJTBL_{_tableName} {WhereClause}"
                ' Placeholder names are read from the clause itself: the letters, digits and
                ' underscores after each @. A placeholder with no tuple of exactly the same,
                ' case-sensitive name gets no parameter here.
                Dim ParameterMatches As MatchCollection = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                Dim i As Integer = 0
                For Each ParameterMatch As Match In ParameterMatches
                    Dim PV As (ParameterName As String, ParameterValue As Object) = ParameterValues.FirstOrDefault(Function(ByVal tpl As (PN As String, PV As Object)) tpl.PN = ParameterMatch.Value)
                    If Not String.IsNullOrEmpty(PV.ParameterName) Then
                        ' Binding order is: a member converter registered under the placeholder's
                        ' name first, then a type converter for the value's runtime type, then the
                        ' raw value. This mirrors how CreateTable picks each column's type.
                        If Descriptor.MemberConverterExists(ParameterMatch.Value) Then
                            containsCMD.Parameters.AddWithValue(ParameterMatch.Value, Descriptor.GetMemberConverter(ParameterMatch.Value).ConvertToDatabaseType(PV.ParameterValue))

                        ElseIf PV.ParameterValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(PV.ParameterValue.GetType) Then
                            containsCMD.Parameters.AddWithValue(ParameterMatch.Value, Descriptor.GetTypeConverter(PV.ParameterValue.GetType).ConvertToDatabaseType(PV.ParameterValue))

                        Else
                            containsCMD.Parameters.AddWithValue(ParameterMatch.Value, PV.ParameterValue)

                        End If
                    End If
                    i += 1
                Next
                ' count(ObjID) is the number of matching rows, and any nonzero count converts to
                ' True.
                Return CType(containsCMD.ExecuteScalar, Boolean)

            End Using
        End Using
    End Function

#End Region

#Region " Common Data Methods "

    ''' <summary>
    ''' Returns Nothing for anything that is not a byte array, such as DBNull. The Guid constructor
    ''' requires exactly 16 bytes.
    ''' </summary>
    Private Function ConvertBytesToGuid(bytes As Object) As Object
        If Not TypeOf bytes Is Byte() Then Return Nothing
        Return New Guid(CType(bytes, Byte()))
    End Function

    ''' <summary>
    ''' Same guard as ConvertBytesToGuid, then deserializes with the Descriptor's serializer.
    ''' </summary>
    Private Function ConvertObj(objBytes As Object) As Object
        If Not TypeOf objBytes Is Byte() Then Return Nothing
        Return Descriptor.Serializer.FromBytes(CType(objBytes, Byte()))
    End Function

    ''' <summary>
    ''' Builds one script that creates the table and one index per indexed member. Each column's
    ''' type comes from GetAffinity, applied to the member converter's DatabaseType, else the type
    ''' converter's DatabaseType, else the member's own type. UNIQUE and COLLATE NOCASE are added
    ''' when the Descriptor lists the member. With IF NOT EXISTS, an existing table keeps its
    ''' columns and gains no new ones.
    ''' </summary>
    Private Sub CreateTable()
        Dim columns As New StringBuilder
        For Each indxMmbr As MemberInfo In Descriptor.IndexedMembers
            If TypeOf indxMmbr Is FieldInfo Then
                If Descriptor.MemberConverterExists(indxMmbr.Name) Then
                    columns.Append(indxMmbr.Name).Append(" ").Append(GetAffinity(Descriptor.GetMemberConverter(indxMmbr.Name).DatabaseType, Descriptor).ToString)
                ElseIf Descriptor.TypeConverterExists(CType(indxMmbr, FieldInfo).FieldType) Then
                    columns.Append(indxMmbr.Name).Append(" ").Append(GetAffinity(Descriptor.GetTypeConverter(CType(indxMmbr, FieldInfo).FieldType).DatabaseType, Descriptor).ToString)
                Else
                    columns.Append(indxMmbr.Name).Append(" ").Append(GetAffinity(CType(indxMmbr, FieldInfo).FieldType, Descriptor).ToString)
                End If
            ElseIf TypeOf indxMmbr Is PropertyInfo Then
                If Descriptor.MemberConverterExists(indxMmbr.Name) Then
                    columns.Append(indxMmbr.Name).Append(" ").Append(GetAffinity(Descriptor.GetMemberConverter(indxMmbr.Name).DatabaseType, Descriptor).ToString)
                ElseIf Descriptor.TypeConverterExists(CType(indxMmbr, PropertyInfo).PropertyType) Then
                    columns.Append(indxMmbr.Name).Append(" ").Append(GetAffinity(Descriptor.GetTypeConverter(CType(indxMmbr, PropertyInfo).PropertyType).DatabaseType, Descriptor).ToString)
                Else
                    columns.Append(indxMmbr.Name).Append(" ").Append(GetAffinity(CType(indxMmbr, PropertyInfo).PropertyType, Descriptor).ToString)
                End If
            End If
            If Descriptor.UniqueIndexMembers.Any(Function(ByVal m As MemberInfo) m = indxMmbr) Then columns.Append(" UNIQUE")
            If Descriptor.IgnoreCaseMembers.Any(Function(ByVal m As MemberInfo) m = indxMmbr) Then columns.Append(" COLLATE NOCASE")
            columns.Append(", ")
        Next
        ' Removes the final ", ". With no indexed members the builder stays empty, and nothing
        ' follows ObjBlob.
        If columns.Length > 2 Then columns.Length -= 2

        Dim fullTable As New StringBuilder
        ' ObjID is the primary key: TEXT when keys are stored as text, BLOB otherwise. For a
        ' unique, case-insensitive string member Name, this yields "(ObjID TEXT Primary Key,
        ' ObjBlob BLOB, Name Text UNIQUE COLLATE NOCASE )", the column type being the TypeAffinity
        ' name.
        fullTable.Append($"create table IF NOT EXISTS OBJTBL_{_tableName} (ObjID {If(Descriptor.StoreObjIDAsText, "TEXT", "BLOB")} Primary Key, ObjBlob BLOB")
        If columns.Length Then fullTable.Append($", {columns.ToString} ")

        If Descriptor._multiPropUnique.Count Then
            For Each hs As HashSet(Of MemberInfo) In Descriptor._multiPropUnique
                ' Each multi-member unique set becomes a table constraint over its lowercased
                ' member names. SQLite matches column names without regard to case. The constraint
                ' name holds the hex String.GetHashCode of the joined list, so it depends on the
                ' set's members and their enumeration order.
                Dim constraintName As String = String.Join(",", hs.Select(Function(ByVal mbr As MemberInfo) mbr.Name.ToLower))
                fullTable.Append($", CONSTRAINT mpuc_{_tableName}_{constraintName.GetHashCode.ToString("X")} UNIQUE ({constraintName}) ")
            Next
        End If
        fullTable.Append(")")
        ' Without UseRowID the table is declared WITHOUT ROWID, which is why the readers order by
        ' rowid only when UseRowID is set.
        If Not Descriptor.UseRowID Then
            fullTable.AppendLine("without RowID;")
        Else
            fullTable.AppendLine(";")
        End If
        For Each indxMmbr As MemberInfo In Descriptor.IndexedMembers
            Dim createStatement As String = ""
            If Descriptor.UniqueIndexMembers.Any(Function(ByVal m As MemberInfo) m = indxMmbr) Then createStatement = "UNIQUE "
            ' Indexes are named IX_{table}_{member}. A member in UniqueIndexMembers gets a UNIQUE
            ' index on top of its UNIQUE column constraint.
            fullTable.Append($"CREATE {createStatement}INDEX IF Not EXISTS IX_{_tableName}_{indxMmbr.Name} on OBJTBL_{_tableName} ({indxMmbr.Name}")
            If Descriptor.IgnoreCaseMembers.Any(Function(ByVal m As MemberInfo) m = indxMmbr) Then fullTable.Append($" COLLATE NOCASE")
            fullTable.AppendLine($");")
        Next

        ' The whole script runs as one command in one transaction, committed only if
        ' ExecuteNonQuery does not throw.
        Using sqTRN As SQLiteTransaction = _store.CN.BeginTransaction()
            Using sqCMD As SQLiteCommand = _store.CN.CreateCommand
                sqCMD.Transaction = sqTRN
                sqCMD.CommandText = fullTable.ToString
                sqCMD.ExecuteNonQuery()
            End Using
            sqTRN.Commit()
        End Using

    End Sub
    ''' <summary>
    ''' Maps a .NET type to a SQLite TypeAffinity for column declarations. A type with a registered
    ''' type converter is declared Text. Otherwise the non-public static
    ''' SQLiteConvert.TypeToAffinity is found by reflection and called with the type and 0. If that
    ''' method is not found, None is returned.
    ''' </summary>
    Private Shared Function GetAffinity(netType As Type, TableDescriptor As ObjectDescriptor(Of T)) As TypeAffinity
        If TableDescriptor.TypeConverterExists(netType) Then Return TypeAffinity.Text
        Dim GetTypeAffinity As MethodInfo = GetType(SQLiteConvert).GetMethod("TypeToAffinity", BindingFlags.IgnoreCase Or BindingFlags.NonPublic Or BindingFlags.Static)
        If GetTypeAffinity IsNot Nothing Then
            Return CType(GetTypeAffinity.Invoke(Nothing, {netType, 0}), TypeAffinity)
        Else
            Return TypeAffinity.None
        End If
    End Function

#End Region

#Region " Get Items "

    ''' <summary>
    ''' Returns every ObjID in the table, or an empty set when there are no rows.
    ''' </summary>
    Public Function GetItemIDs() As HashSet(Of Guid)
        Using sqTRN As SQLiteTransaction = _store.CN.BeginTransaction()
            Using sqCMD As SQLiteCommand = _store.CN.CreateCommand
                sqCMD.Transaction = sqTRN
                ' Ordering precedence, shared with both GetItems overloads: CurrentSortColumn with
                ' CurrentSortColumnSort, else DefaultSortColumn with DefaultSortColumnDirection,
                ' else rowid in DefaultSortColumnDirection when UseRowID is set, else no ORDER BY.
                ' Example: "Age" with Descending gives "order by Age DESC".
                Dim orderStr As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    ' A sort string containing the word asc or desc, or a comma, is taken as
                    ' complete and used verbatim. Whole words are matched, so a column named
                    ' "Description" still gets the appended direction.
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        orderStr = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        orderStr = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    orderStr = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC")}"
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        orderStr = "order by rowid desc"
                    Else
                        orderStr = "order by rowid asc"
                    End If
                End If
                sqCMD.CommandText = $"select ObjID from OBJTBL_{_tableName} {orderStr}"

                Using sqRDR As SQLiteDataReader = sqCMD.ExecuteReader
                    If sqRDR.HasRows Then
                        Dim objDs As New HashSet(Of Guid)
                        While sqRDR.Read
                            objDs.Add(sqRDR.GetGuid(0))
                        End While
                        Return objDs
                    End If
                End Using
            End Using
        End Using
        Return New HashSet(Of Guid)
    End Function
    ''' <summary>
    ''' Returns every object keyed by ObjID in the shared ordering, with optional paging. A negative
    ''' SkipCount or ReturnCount leaves that bound off.
    ''' </summary>
    Public Function GetItems(Optional SkipCount As Integer = -1, Optional ReturnCount As Integer = -1) As Dictionary(Of Guid, T)
        Using sqTRN As SQLiteTransaction = _store.CN.BeginTransaction()
            Using sqCMD As SQLiteCommand = _store.CN.CreateCommand
                sqCMD.Transaction = sqTRN
                Dim orderStr As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        orderStr = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        orderStr = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    orderStr = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC")}"
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        orderStr = "order by rowid desc"
                    Else
                        orderStr = "order by rowid asc"
                    End If
                End If

                sqCMD.CommandText = $"select ObjID, ObjBlob from OBJTBL_{_tableName} {orderStr} "
                ' SkipCount 20 with ReturnCount 10 gives LIMIT 10 OFFSET 20, the 21st to 30th
                ' rows. With only a skip, LIMIT -1 is written because SQLite needs a LIMIT before
                ' OFFSET and reads a negative limit as no limit.
                If SkipCount >= 0 AndAlso ReturnCount >= 0 Then
                    sqCMD.CommandText &= $" LIMIT {ReturnCount} OFFSET {SkipCount}"
                ElseIf SkipCount >= 0 Then
                    sqCMD.CommandText &= $" LIMIT -1 OFFSET {SkipCount}"
                ElseIf ReturnCount >= 0 Then
                    sqCMD.CommandText &= $" LIMIT {ReturnCount}"
                End If

                Using sqRDR As SQLiteDataReader = sqCMD.ExecuteReader
                    If sqRDR.HasRows Then
                        Dim objDs As New Dictionary(Of Guid, T)
                        While sqRDR.Read
                            ' Errors are handled per row: the row is logged and reading continues.
                            ' If deserializing fails, the row is absent from the result. If only
                            ' the row ID write fails, the object stays in.
                            Try
                                objDs(sqRDR.GetGuid(0)) = Descriptor.Serializer.FromBytes(CType(sqRDR.GetValue(1), Byte()))
                                ' Writes the ObjID just read into the row ID member through
                                ' reflection, so returned objects carry their key there.
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        CType(Descriptor._rowIDMember, FieldInfo).SetValue(objDs(sqRDR.GetGuid(0)), sqRDR.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        CType(Descriptor._rowIDMember, PropertyInfo).SetValue(objDs(sqRDR.GetGuid(0)), sqRDR.GetGuid(0))
                                    End If
                                End If
                            Catch ex As Exception
                                ' Appends a sortable ("s") timestamp, the process name and the
                                ' message to UnhandledExceptions.txt in the application base
                                ' directory. The exception is not rethrown.
                                File.AppendAllText($"{AppDomain.CurrentDomain.BaseDirectory}UnhandledExceptions.txt", $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: ObjectTable.GetItems{vbNewLine}{vbTab}{ex.Message}{vbNewLine}{vbNewLine}{vbNewLine}")

                            End Try
                        End While
                        Return objDs
                    End If
                End Using
            End Using
        End Using
        Return New Dictionary(Of Guid, T)
    End Function
    ''' <summary>
    ''' Filtered GetItems without paging. An empty or Nothing clause skips validation and returns
    ''' all rows in the shared ordering. Otherwise the clause gets the same WHERE prefix,
    ''' validation, row ID rewrite and converter binding as Contains.
    ''' </summary>
    Public Function GetItems(WhereClause As String, ParamArray ParameterValues() As (ParameterName As String, ParameterValue As Object)) As Dictionary(Of Guid, T)

        Dim ParameterNamesMustBeConverted As Boolean = True

        If Not String.IsNullOrEmpty(WhereClause) Then
            For Each MI As MemberInfo In Descriptor.IndexedMembers
                ' Unlike Contains, this is a case-insensitive substring test, so a member named Id
                ' counts as present in a clause that only mentions Width.
                If WhereClause.IndexOf(MI.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ParameterNamesMustBeConverted = False
                    Exit For
                End If
            Next
            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then WhereClause = "WHERE " & WhereClause
            If ParameterNamesMustBeConverted Then
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", RegexOptions.IgnoreCase) Then Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                    WhereClause = Regex.Replace(WhereClause, $"(?<!@)\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
                Else
                    Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                End If
            ElseIf Descriptor._rowIDMember IsNot Nothing Then
                WhereClause = Regex.Replace(WhereClause, $"(?<!@)\b{Descriptor._rowIDMember.Name}\b", "ObjID", RegexOptions.IgnoreCase)
            End If
        End If

        Using sqTRN As SQLiteTransaction = _store.CN.BeginTransaction()
            Using sqCMD As SQLiteCommand = _store.CN.CreateCommand
                sqCMD.Transaction = sqTRN
                Dim orderStr As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        orderStr = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        orderStr = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    orderStr = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC")}"
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        orderStr = "order by rowid desc"
                    Else
                        orderStr = "order by rowid asc"
                    End If
                End If
                sqCMD.CommandText = $"select ObjID, ObjBlob from OBJTBL_{_tableName} {WhereClause} {orderStr}"

                ' If(WhereClause, "") keeps Nothing away from Regex.Matches. With no clause there
                ' are no placeholders, so no parameters are added.
                Dim ParameterMatches As MatchCollection = Regex.Matches(If(WhereClause, ""), "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                Dim i As Integer = 0
                For Each ParameterMatch As Match In ParameterMatches
                    Dim PV As (ParameterName As String, ParameterValue As Object) = ParameterValues.FirstOrDefault(Function(ByVal tpl As (PN As String, PV As Object)) tpl.PN = ParameterMatch.Value)

                    If Not String.IsNullOrEmpty(PV.ParameterName) Then
                        If Descriptor.MemberConverterExists(ParameterMatch.Value) Then
                            sqCMD.Parameters.AddWithValue(ParameterMatch.Value, Descriptor.GetMemberConverter(ParameterMatch.Value).ConvertToDatabaseType(PV.ParameterValue))

                        ElseIf PV.ParameterValue IsNot Nothing AndAlso Descriptor.TypeConverterExists(PV.ParameterValue.GetType) Then
                            sqCMD.Parameters.AddWithValue(ParameterMatch.Value, Descriptor.GetTypeConverter(PV.ParameterValue.GetType).ConvertToDatabaseType(PV.ParameterValue))

                        Else
                            sqCMD.Parameters.AddWithValue(ParameterMatch.Value, PV.ParameterValue)

                        End If
                    End If
                    i += 1
                Next

                Using sqRDR As SQLiteDataReader = sqCMD.ExecuteReader
                    If sqRDR.HasRows Then
                        Dim objDs As New Dictionary(Of Guid, T)
                        While sqRDR.Read
                            Try

                                ' Same per-row deserializing, row ID write-back and logging as the
                                ' paging overload.
                                objDs(sqRDR.GetGuid(0)) = Descriptor.Serializer.FromBytes(CType(sqRDR.GetValue(1), Byte()))
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        CType(Descriptor._rowIDMember, FieldInfo).SetValue(objDs(sqRDR.GetGuid(0)), sqRDR.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        CType(Descriptor._rowIDMember, PropertyInfo).SetValue(objDs(sqRDR.GetGuid(0)), sqRDR.GetGuid(0))
                                    End If
                                End If

                            Catch ex As Exception
                                File.AppendAllText($"{AppDomain.CurrentDomain.BaseDirectory}UnhandledExceptions.txt", $"{Now.ToString("s")}:: {Process.GetCurrentProcess.ProcessName} - Current Method: ObjectTable.GetItems{vbNewLine}{vbTab}{ex.Message}{vbNewLine}{vbNewLine}{vbNewLine}")

                            End Try

                        End While
                        Return objDs
                    End If
                End Using
            End Using
        End Using
        Return New Dictionary(Of Guid, T)
    End Function

#End Region

#End Region

End Class

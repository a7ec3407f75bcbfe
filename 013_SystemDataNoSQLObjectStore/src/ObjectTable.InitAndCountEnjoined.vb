#Region "Imports statements"
Imports System.Text
Imports System.Data.SQLite
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports EnEx
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports ExtensionsAndUtils.Reflection
Imports ExtensionsAndUtils.StringExtensions
Imports ExtensionsAndUtils.ArrayExtensions

#End Region

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable

    ''' <summary>
    ''' Init applies pending column alterations, creates the table, prepares and shares the add,
    ''' addupdate, get, contains and set commands, and records the table in TableMeta. The
    ''' descriptor must be set first, because every step reads it.
    ''' </summary>
    Friend Sub Init()
        ' This is put in place in order to allow the user a chance to define their indexed members, unique indexes, and 
        ' other settings. This is required because if the information came in any other way then you would have problems
        ' with inheritance, and with derived types. A object table for a given type is bound only to that type - it may not hold
        ' extended objects - type, but keeps using the same type.
        SetDescriptorForTable()

        ' New alteration code here 
        If Me.Descriptor?.ColumnAlterations IsNot Nothing AndAlso Me.Descriptor.ColumnAlterations.Count <> 0 Then
            ' All alterations share one transaction. An exception disposes it uncommitted, so
            ' no partial schema change is kept.
            Using trxn = _store.CN.BeginTransaction
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = trxn
                    cmd.CommandText = $"select count(name) from sqlite_master where name = 'objtbl_{_tableName}' collate nocase;"
                    ' ExecuteScalar returns a count, and any nonzero count is True.
                    ' Alterations apply only to a table that already exists. The commit below
                    ' also runs when nothing was changed.
                    If cmd.ExecuteScalar Then
                        For Each alt In Me.Descriptor.ColumnAlterations
                            Select Case alt.Operation
                                Case AlterationType.Rename
                                    ' ALTER TABLE source_table RENAME COLUMN source_column TO target_column;
                                    ' Check for the existence of the old column name.
                                    cmd.CommandText = $"select count(name) from pragma_table_info('objtbl_{_tableName}') where name = '{alt.OldName}' collate nocase;"
                                    ' A rename happens only when the old name exists and the
                                    ' new one does not. This makes running it again on a later
                                    ' start a no-op.
                                    If cmd.ExecuteScalar Then
                                        ' then check for the non-existence of the new column name
                                        cmd.CommandText = $"select count(name) from pragma_table_info('objtbl_{_tableName}') where name = '{alt.NewName}' collate nocase;"
                                        If Not cmd.ExecuteScalar Then
                                            cmd.CommandText = $"alter table objtbl_{_tableName} rename column {alt.OldName} to {alt.NewName};"
                                            cmd.ExecuteNonQuery()
                                        End If
                                    End If
                                Case AlterationType.Add
                                    ' ALTER TABLE table-name ADD COLUMN column-def;
                                    ' Check for the non-existence of the new column name.
                                    cmd.CommandText = $"select count(name) from pragma_table_info('objtbl_{_tableName}') where name = '{Regex.Match(alt.NewName, "(?=^\s*)\S+").Value}' collate nocase;"
                                    If Not cmd.ExecuteScalar Then
                                        cmd.CommandText = $"alter table objtbl_{_tableName} add column {alt.NewName};"
                                        cmd.ExecuteNonQuery()
                                    End If
                                Case AlterationType.Remove
                                    ' ALTER TABLE table-name DROP COLUMN column-name ;
                                    ' Check for the existence of the old column name.
                                    cmd.CommandText = $"select sql from sqlite_master where name = 'objtbl_{_tableName}' collate nocase;"
                                    Dim outerSQL As String = cmd.ExecuteScalar
                                    If Not String.IsNullOrEmpty(outerSQL) Then
                                        ' The loop below expects this split to yield a header
                                        ' piece ending in "(", one piece per column
                                        ' definition, and a closing piece starting with ")".
                                        ' Commas inside parentheses, as in a type like
                                        ' decimal(10,2), are meant to stay within their column
                                        ' piece.
                                        Dim sqlTextColumns = Regex.Split(outerSQL, "(?<!\((?<!^[^(]*\()[^,)]*),(?![^,]*\)(?=\s*,))|(?=\)[^),]*$)|(?<=^[^(]+\()")
                                        Dim newTableCreator As New StringBuilder
                                        Dim columnsToCopy As New StringBuilder
                                        For Each col As String In sqlTextColumns
                                            If Not Regex.IsMatch(col, $"^\s*{Regex.Escape(alt.OldName)}\b", RegexOptions.IgnoreCase) Then
                                                If col.TrimEnd.EndsWith("(") Then
                                                    ' Only the header piece holds the table name. It is
                                                    ' matched ignoring case because sqlite_master keeps
                                                    ' the name as it was written.
                                                    col = Regex.Replace(col, $"objtbl_{_tableName}", $"OBJTBL_{_tableName}_COPY", RegexOptions.IgnoreCase)
                                                End If
                                                If Not col.TrimEnd.EndsWith("(") AndAlso Not col.TrimStart.StartsWith(")") AndAlso columnsToCopy.Length > 0 Then newTableCreator.Append(",")
                                                newTableCreator.Append(col)
                                                ' The header and closing pieces are not columns, so
                                                ' they add no comma and are not copied.
                                                If Not col.TrimEnd.EndsWith("(") AndAlso Not col.TrimStart.StartsWith(")") Then
                                                    columnsToCopy.Append(Regex.Match(col, "(?<=^\s*)\S+").Value).Append(",")
                                                End If
                                            End If
                                        Next
                                        ' This removes the trailing comma from the column
                                        ' list, e.g. "ObjID,Name," becomes "ObjID,Name".
                                        columnsToCopy.Length -= 1

                                        ' execute the above commands to create the copy object table and copy the data over
                                        cmd.CommandText = newTableCreator.ToString
                                        cmd.ExecuteNonQuery()

                                        ' The same column list is used on both sides, so each
                                        ' value lands in the column of the same name.
                                        cmd.CommandText = $"insert into objtbl_{_tableName}_copy ({columnsToCopy.ToString}) select {columnsToCopy.ToString} from objtbl_{_tableName};"
                                        cmd.ExecuteNonQuery()

                                        ' Get the indexes before the drop and save them in a variable
                                        cmd.CommandText = $"select group_concat(sql, '; ') from sqlite_master where name like 'ix_{_tableName}%' and name not like 'ix_{_tableName}_{alt.OldName}' collate nocase;"
                                        Dim allIndexes As String = TryCast(cmd.ExecuteScalar, String)

                                        ' This returns the drop statements as text, and the
                                        ' result becomes the next command to run.
                                        cmd.CommandText = $"select group_concat('drop index if exists ' || name || ';', x'0a') from sqlite_master where name like 'ix_{_tableName}%' collate nocase;"
                                        Dim dropIndexes As String = TryCast(cmd.ExecuteScalar, String)
                                        If Not String.IsNullOrEmpty(dropIndexes) Then
                                            cmd.CommandText = dropIndexes
                                            cmd.ExecuteNonQuery()
                                        End If

                                        'then drop the old table, rename the copy table and create its associated indexes.
                                        cmd.CommandText = $"drop table objtbl_{_tableName}"
                                        cmd.ExecuteNonQuery()

                                        cmd.CommandText = $"alter table objtbl_{_tableName}_copy rename to OBJTBL_{_tableName};"
                                        cmd.ExecuteNonQuery()

                                        ' Indexes are recreated only after the rename, so the
                                        ' table name in their saved SQL refers to a table that
                                        ' exists again.
                                        If Not String.IsNullOrEmpty(allIndexes) Then
                                            cmd.CommandText = allIndexes
                                            cmd.ExecuteNonQuery()
                                        End If
                                    End If
                            End Select
                        Next
                    End If
                    trxn.Commit()
                End Using
            End Using
        End If
        ' End new alteration code 

        If Not _tableName.StartsWith("TEMP_", StringComparison.OrdinalIgnoreCase) Then _
            CreateTable()

        ' Create Parameter definitions.
        ' Create and add the Add command.
        _cmdAdd = New SQLiteCommand
        If Descriptor.IndexedMembers.Count Then
            ' "insert or ignore" skips a row whose ObjID or a unique value already exists,
            ' without raising an error.
            _cmdAdd.CommandText = $"insert or ignore into OBJTBL_{_tableName} (ObjID, {String.Join(", ", Descriptor.IndexedMembers.Select(Function(__) __.Name))}, ObjBlob) values (@ObjID, {String.Join(",", Descriptor.IndexedMembers.Select(Function(__) $"@{__.Name}"))}, @ObjBlob)"
        Else
            _cmdAdd.CommandText = $"insert or ignore into OBJTBL_{_tableName} (ObjID, ObjBlob) values (@ObjID, @ObjBlob)"
        End If
        ' The ObjID parameter type must match how ObjID is stored, either as text or as a
        ' Guid.
        If Descriptor.StoreObjIDAsText Then
            _cmdAdd.Parameters.Add("ObjID", DbType.String)
        Else : _cmdAdd.Parameters.Add("ObjID", DbType.Guid)
        End If
        _cmdAdd.Parameters.Add("ObjBlob", DbType.Binary)
        For Each mi In Descriptor.IndexedMembers
            If TypeOf (mi) Is FieldInfo Then
                Dim mType As Type = DirectCast(mi, FieldInfo).FieldType
                ' Parameter types are chosen in this order: a member converter, then a type
                ' converter for the member's type, then the member's own type. The DbType
                ' follows the converted database type.
                If Descriptor.MemberConverterExists(mi.Name) Then
                    _cmdAdd.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetMemberConverter(mi.Name).DatabaseType, Descriptor))
                ElseIf Descriptor.TypeConverterExists(mType) Then
                    _cmdAdd.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetTypeConverter(mType).DatabaseType, Descriptor))
                Else : _cmdAdd.Parameters.Add(mi.Name, TypeToDBType(mType, Descriptor))
                End If
            ElseIf TypeOf (mi) Is PropertyInfo Then
                Dim mType As Type = DirectCast(mi, PropertyInfo).PropertyType
                If Descriptor.MemberConverterExists(mi.Name) Then
                    _cmdAdd.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetMemberConverter(mi.Name).DatabaseType, Descriptor))
                ElseIf Descriptor.TypeConverterExists(mType) Then
                    _cmdAdd.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetTypeConverter(mType).DatabaseType, Descriptor))
                Else : _cmdAdd.Parameters.Add(mi.Name, TypeToDBType(mType, Descriptor))
                End If
            End If
        Next
        ' The prepared command is shared through the store under "<table>_add"; no connection
        ' is set on it here.
        _store.CommonCommands($"{_tableName}_add") = _cmdAdd

        _cmdAddUpdate = New SQLiteCommand
        If Descriptor.UniqueIndexMembers.Count Then
            ' With unique indexes this is insert-then-update. If the insert is ignored,
            ' changes() is 0 and the existing row matched by ObjID or by any unique member is
            ' updated. A NULL parameter keeps the stored value in that column.
            _cmdAddUpdate.CommandText = $"
insert or ignore into OBJTBL_{_tableName} 
  (ObjID, ObjBlob, {String.Join(", ", Descriptor.IndexedMembers.Select(Function(__) __.Name))}) 
values 
  (@ObjID, @ObjBlob, {String.Join(", ", Descriptor.IndexedMembers.Select(Function(__) $"@{__.Name}"))});
UPDATE OBJTBL_{_tableName} SET 
  ObjID = CASE WHEN @ObjID IS NULL OR @ObjID = X'00000000000000000000000000000000' THEN ObjID ELSE @ObjID END,
  ObjBlob = @ObjBlob{If(Descriptor.IndexedMembers.Count, ", ", "")}
  {String.Join(String.Format(",{0}", vbCrLf), Descriptor.IndexedMembers.Select(Function(__) $"{__.Name}= CASE WHEN @{__.Name} IS NULL THEN {__.Name} ELSE @{__.Name} END"))}
  WHERE changes() = 0 AND (ObjID = @ObjID{If(Descriptor.UniqueIndexMembers.Count, " OR ", "")}{String.Join(" OR ", Descriptor.UniqueIndexMembers.Select(Function(__) $"{__.Name} = @{__.Name}"))})"
        Else
            ' An ON CONFLICT(ObjID) target only works if ObjID carries a unique or primary key
            ' constraint in the table.
            _cmdAddUpdate.CommandText = $"insert into OBJTBL_{_tableName} (ObjID, ObjBlob{String.Concat(Descriptor.IndexedMembers.Select(Function(__) $", {__.Name}"))}) values (@ObjID, @ObjBlob{String.Concat(Descriptor.IndexedMembers.Select(Function(__) $", @{__.Name}"))}) ON CONFLICT(ObjID) DO UPDATE SET ObjID = CASE WHEN excluded.ObjID IS NULL OR excluded.ObjID = X'00000000000000000000000000000000' THEN ObjID ELSE excluded.ObjID END, ObjBlob = excluded.ObjBlob{String.Concat(Descriptor.IndexedMembers.Select(Function(__) $", {__.Name} = excluded.{__.Name}"))}"
        End If
        If Descriptor.StoreObjIDAsText Then
            _cmdAddUpdate.Parameters.Add("ObjID", DbType.String)
        Else : _cmdAddUpdate.Parameters.Add("ObjID", DbType.Guid)
        End If
        _cmdAddUpdate.Parameters.Add("ObjBlob", DbType.Binary)
        For Each mi In Descriptor.IndexedMembers
            If TypeOf (mi) Is FieldInfo Then
                Dim mType As Type = DirectCast(mi, FieldInfo).FieldType
                If Descriptor.MemberConverterExists(mi.Name) Then
                    _cmdAddUpdate.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetMemberConverter(mi.Name).DatabaseType, Descriptor))
                ElseIf Descriptor.TypeConverterExists(mType) Then
                    _cmdAddUpdate.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetTypeConverter(mType).DatabaseType, Descriptor))
                Else
                    _cmdAddUpdate.Parameters.Add(mi.Name, TypeToDBType(mType, Descriptor))
                End If
            ElseIf TypeOf (mi) Is PropertyInfo Then
                Dim mType As Type = DirectCast(mi, PropertyInfo).PropertyType
                If Descriptor.MemberConverterExists(mi.Name) Then
                    _cmdAddUpdate.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetMemberConverter(mi.Name).DatabaseType, Descriptor))
                ElseIf Descriptor.TypeConverterExists(mType) Then
                    _cmdAddUpdate.Parameters.Add(mi.Name, TypeToDBType(Descriptor.GetTypeConverter(mType).DatabaseType, Descriptor))
                Else
                    _cmdAddUpdate.Parameters.Add(mi.Name, TypeToDBType(mType, Descriptor))
                End If
            End If
        Next
        _store.CommonCommands($"{_tableName}_addupdate") = _cmdAddUpdate

        ' Create and add the Get command.
        _cmdGet = New SQLiteCommand
        _cmdGet.CommandText = $"select ObjBlob from OBJTBL_{_tableName} where ObjID=@ObjID"
        If Descriptor.StoreObjIDAsText Then
            _cmdGet.Parameters.Add("ObjID", DbType.String)
        Else : _cmdGet.Parameters.Add("ObjID", DbType.Guid)
        End If
        _store.CommonCommands($"{_tableName}_get") = _cmdGet

        ' Create and add the Contains command.
        _cmdContains = New SQLiteCommand
        _cmdContains.CommandText = $"select count(ObjID) from OBJTBL_{_tableName} where ObjID=@ObjID"
        If Descriptor.StoreObjIDAsText Then
            _cmdContains.Parameters.Add("ObjID", DbType.String)
        Else : _cmdContains.Parameters.Add("ObjID", DbType.Guid)
        End If
        _store.CommonCommands($"{_tableName}_contains") = _cmdContains

        ' Create and add the set command
        _cmdSet = New SQLiteCommand
        _cmdSet.CommandText = $"update OBJTBL_{_tableName} set ObjBlob=@objblob where ObjID=@ObjID"
        If Descriptor.StoreObjIDAsText Then
            _cmdSet.Parameters.Add("ObjID", DbType.String)
        Else : _cmdSet.Parameters.Add("ObjID", DbType.Guid)
        End If
        _cmdSet.Parameters.Add("objblob", DbType.Binary)
        _store.CommonCommands($"{_tableName}_set") = _cmdSet

        'Handle the pre-requisite for this object to function if tablemeta is hit by making the object try to enter its definition into the db - but only if it's base class is not tablemeta;
        ' If it is tablemeta then this will be called by tablemeta and it will be pre-initialized to a valid state. The objtable for tablemeta does not create the tablemeta table itself.
        ' Tablemeta models the object table but it is not an objecttable type itself.
        If _tableName <> "TableMeta" AndAlso Not _store._tableMeta.Contains("TableName = @name", ("name", _tableName)) Then
            Dim tm As New TableMeta
            With tm
                .TableName = _tableName
                .TableType = GetType(T)
                .DescriptorType = Descriptor.GetType
                .Version = New Version("1.0")
                .UtcCreateDate = Date.UtcNow
            End With
            _store._tableMeta.Add(tm)
        End If

        ' This is set last, so an exception anywhere above leaves the table uninitialized.
        _initialized = True
    End Sub

#Region "Join Functions"

    Public Function CountEnjoined(Of RelatedTableType)(ByVal RelatedTable As ObjectTable(Of RelatedTableType),
                                                       ByVal RelatedTableJoiningProperty As String,
                                                       ByVal ThisTableJoiningProperty As String) As Long
        ' -1 for both skip and return counts means no paging.
        Return Me.CountEnjoined(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, -1, -1, "")
    End Function

    Public Function CountEnjoined(Of RelatedTableType)(ByVal RelatedTable As ObjectTable(Of RelatedTableType),
                                                       ByVal RelatedTableJoiningProperty As String,
                                                       ByVal ThisTableJoiningProperty As String,
                                                       ByVal SkipCount As Integer) As Long
        Return Me.CountEnjoined(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, SkipCount, -1, "")
    End Function

    Public Function CountEnjoined(Of RelatedTableType)(ByVal RelatedTable As ObjectTable(Of RelatedTableType),
                                                       ByVal RelatedTableJoiningProperty As String,
                                                       ByVal ThisTableJoiningProperty As String,
                                                       ByVal SkipCount As Integer,
                                                       ByVal ReturnCount As Integer) As Long
        Return Me.CountEnjoined(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, SkipCount, ReturnCount, "")
    End Function

    Public Function CountEnjoined(Of RelatedTableType)(ByVal RelatedTable As ObjectTable(Of RelatedTableType),
                                                       ByVal RelatedTableJoiningProperty As String,
                                                       ByVal ThisTableJoiningProperty As String,
                                                       ByVal WhereClause As String,
                                                       ByVal ParamArray Parameters() As (Key As String, Value As Object)) As Long
        Return CountEnjoined(RelatedTable, RelatedTableJoiningProperty, ThisTableJoiningProperty, -1, -1, WhereClause, Parameters)
    End Function

    ''' <summary>
    ''' This counts rows of this table joined to RelatedTable on the two named members. A
    ''' negative SkipCount or ReturnCount means that limit is not applied.
    ''' </summary>
    Public Function CountEnjoined(Of RelatedTableType)(ByVal RelatedTable As ObjectTable(Of RelatedTableType),
                                                       ByVal RelatedTableJoiningProperty As String,
                                                       ByVal ThisTableJoiningProperty As String,
                                                       ByVal SkipCount As Integer,
                                                       ByVal ReturnCount As Integer,
                                                       ByVal WhereClause As String,
                                                       ByVal ParamArray Parameters() As (Key As String, Value As Object)) As Long

        If RelatedTable Is Nothing Then Throw New ArgumentNullException("The RelatedTable object must not be null.")
        If String.IsNullOrEmpty(RelatedTableJoiningProperty) Then Throw New ArgumentNullException("The RelatedTableJoiningProperty must not be null or empty.")
        If String.IsNullOrEmpty(ThisTableJoiningProperty) Then Throw New ArgumentNullException("The ThisTableJoiningProperty must not be null or empty.")

        Dim validateMember As Boolean = False
        ' The joining member must be an indexed field or property, or the RowID member. The
        ' RowID member is mapped to the ObjID column.
        For Each mi In RelatedTable.Descriptor.IndexedMembers
            If mi.MemberType <> MemberTypes.Field AndAlso mi.MemberType <> MemberTypes.Property Then Continue For
            If mi.Name.Equals(RelatedTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then
                validateMember = True
                Exit For
            End If
        Next
        ' The exception to the above is if you are looking for the ObjID column. 
        If Not validateMember Then
            If RelatedTable.Descriptor._rowIDMember IsNot Nothing Then
                If Not RelatedTable.Descriptor._rowIDMember.Name.Equals(RelatedTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then _
                    Throw New ArgumentException($"The RelatedTableJoiningProperty was not found as an indexed member of, or RowID member {GetType(RelatedTableType).Name}.")
                RelatedTableJoiningProperty = "ObjID"
            Else : Throw New ArgumentException($"The RelatedTableJoiningProperty was not found as an indexed member of, or RowID member {GetType(RelatedTableType).Name}.")
            End If
        End If

        validateMember = False
        For Each mi In Descriptor.IndexedMembers
            If mi.MemberType <> MemberTypes.Field AndAlso mi.MemberType <> MemberTypes.Property Then Continue For
            If mi.Name.Equals(ThisTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then
                validateMember = True
                Exit For
            End If
        Next
        ' The exception to the above is if you are looking for the ObjID column. 
        If Not validateMember Then
            If Descriptor._rowIDMember IsNot Nothing Then
                If Not Descriptor._rowIDMember.Name.Equals(ThisTableJoiningProperty, StringComparison.OrdinalIgnoreCase) Then _
                    Throw New ArgumentException($"The ThisTableJoiningProperty was not found as an indexed member, or RowID member of {GetType(T).Name}.")
                ThisTableJoiningProperty = "ObjID"
            Else : Throw New ArgumentException($"The ThisTableJoiningProperty was not found as an indexed member of, or RowID member {GetType(T).Name}.")
            End If
        End If

        ' rowidFlag stays True only when no indexed member name of either table occurs in the
        ' where clause. The check is a substring match, so a name inside a longer word also
        ' counts.
        Dim rowidFlag As Boolean = True
        If Not String.IsNullOrEmpty(WhereClause) Then
            ' check whether the passed in where clause contains any of the main table members - indexed, unique, or special members. This will let us know if we need to use
            ' the where clause in the context of the main table or in the context of the received table.
            For Each mi In Descriptor.IndexedMembers
                If WhereClause.IndexOf(mi.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    rowidFlag = False
                    Exit For
                End If
            Next

            ' If we don't find it in the main table line above then we check if its in the related table list below by finding any member names from the related table in 
            ' in the where clause.
            If rowidFlag Then
                For Each mi In RelatedTable.Descriptor.IndexedMembers
                    If WhereClause.IndexOf(mi.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then _
                        rowidFlag = False
                Next
            End If

            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
                WhereClause = "WHERE " & WhereClause
            End If

            ' If both the related table and the main table do not contain any member names of the relevant type
            ' then assume that they are attempting to user ObjID or the equivalent of the main and assume we will do the
            ' query for ObjID which will be a properly named column.
            If rowidFlag Then
                ' this catches if they typed in the name of the RowID member.
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, $"\b{Descriptor._rowIDMember.Name}\b", RegexOptions.IgnoreCase) Then _
                        Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object or the related table, or the value identifed by 'RowIDMemberName' of '{GetType(T).Name}'")
                Else : Throw New FormatException($"The where clause provided must contain at least one of the indexed members of the object or the related table, or the value identifed by 'RowIDMemberName' '{GetType(T).Name}'")
                End If
            End If
            ' The RowID member name is replaced as a whole word only, outside placeholders and
            ' qualified names. For example, with a RowID member "Key", "Key = @Key" becomes
            ' "WHERE OBJTBL_<table>.ObjID = @Key".
            If Descriptor._rowIDMember IsNot Nothing Then WhereClause = Regex.Replace(WhereClause, $"(?<![@.])\b{Descriptor._rowIDMember.Name}\b", $"OBJTBL_{_tableName}.ObjID", RegexOptions.IgnoreCase)
        End If

        Using trxn = _store.CN.BeginTransaction
            Using cmd = _store.CN.CreateCommand
                cmd.Transaction = trxn

                ' first create a command that will do this entirely in the database, so that all objects
                ' in the list can be counted without being deserialized.
                Dim OrderClause As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    ' A sort text that already contains a direction or a comma is used as it
                    ' is. Otherwise a direction is appended.
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        OrderClause = $"order by {Descriptor.CurrentSortColumn}"
                    Else
                        OrderClause = $"order by {Descriptor.CurrentSortColumn} {If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC")}"
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    OrderClause = $"order by {Descriptor.DefaultSortColumn} {If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC")}"
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        OrderClause = $"order by OBJTBL_{_tableName}.rowid desc"
                    Else
                        OrderClause = $"order by OBJTBL_{_tableName}.rowid asc"
                    End If
                End If
                cmd.CommandText = $"select OBJTBL_{_tableName}.ObjID AS ObjID from OBJTBL_{_tableName} join OBJTBL_{RelatedTable.TableName} ON OBJTBL_{RelatedTable.TableName}.{RelatedTableJoiningProperty}=OBJTBL_{_tableName}.{ThisTableJoiningProperty} {WhereClause} {OrderClause}"
                If SkipCount >= 0 AndAlso ReturnCount >= 0 Then
                    cmd.CommandText += $" LIMIT {ReturnCount} OFFSET {SkipCount}"
                ElseIf SkipCount >= 0 Then
                    ' SQLite needs a LIMIT before OFFSET, and -1 means no limit.
                    cmd.CommandText += $" LIMIT -1 OFFSET {SkipCount}"
                ElseIf ReturnCount >= 0 Then
                    cmd.CommandText += $" LIMIT {ReturnCount}"
                End If
                cmd.CommandText = $"select count(ObjID) from ({cmd.CommandText})"

                ' Parameters are bound by position, not by key. The nth "@name" in the where
                ' clause takes Parameters(n) and the Key values are never read. For example,
                ' "Age > @a and Name = @n" with (("x", 30), ("y", "Bob")) binds a=30 and
                ' n="Bob". A repeated placeholder takes a separate entry, and Parameters must
                ' hold at least as many entries as there are placeholders.
                Dim pMatches As MatchCollection = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                Dim iter As Integer = 0
                ' The following iteration allows us to convert the parameters to
                '  their relevant data types before passing them to the command..
                For Each pm As Match In pMatches
                    ' The placeholder name is looked up as a member name, so a member
                    ' converter applies only when the placeholder is named after the member.
                    ' Otherwise the converter is chosen by the runtime type of the value.
                    If Descriptor.MemberConverterExists(pm.Value) Then
                        cmd.Parameters.AddWithValue(pm.Value, Descriptor.GetMemberConverter(pm.Value).ConvertToDatabaseType(Parameters(iter).Value))
                    ElseIf Parameters(iter).Value IsNot Nothing AndAlso Descriptor.TypeConverterExists(Parameters(iter).Value.GetType) Then
                        cmd.Parameters.AddWithValue(pm.Value, Descriptor.GetTypeConverter(Parameters(iter).Value.GetType).ConvertToDatabaseType(Parameters(iter).Value))
                    Else : cmd.Parameters.AddWithValue(pm.Value, Parameters(iter).Value)
                    End If
                    iter += 1
                Next

                Dim x As Object
                x = cmd.ExecuteScalar
                ' A NULL result is returned as 0.
                If x Is DBNull.Value Then Return 0
                Return CLng(x)
            End Using
        End Using
    End Function

#End Region

#Region "Item Processors"
    ''' <summary>
    ''' Passing Nothing as the limits processes items without limits.
    ''' </summary>
    Public Sub ProcessItems(processor As D_ItemProcessor)
        Me.ProcessItemsWithLimits(processor, Nothing)
    End Sub

#End Region
End Class

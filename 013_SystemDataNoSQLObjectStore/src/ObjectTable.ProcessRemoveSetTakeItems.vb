' Reads, removes and "takes" (reads and then deletes) serialized objects of type T stored as
' ObjID/ObjBlob rows in an OBJTBL_ table named after _tableName, through the connection held by
' _store. Reads deserialize the blob with Descriptor.Serializer and copy the row's ObjID into the
' member given by _rowIDMember, so returned objects carry their key. Where clauses supplied as
' text are prefixed with WHERE when needed, and their @name placeholders are bound from name/value
' tuples, converted by the descriptor's member or type converters. Every operation runs inside its
' own transaction on that shared connection. Remove and take operations commit in a Finally block.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Data.SqlClient
Imports ExtensionsAndUtils

Partial Public Class ObjectTable(Of T)
    Implements IDisposable, IObjectTable

#Region "Fields, Private"
#End Region

#Region "Methods, Public"

    ''' <summary>
    ''' Runs the where-clause overload below with an empty TableLimiter, so no LIMIT or OFFSET is
    ''' added and every matching row is visited.
    ''' </summary>
    Public Sub ProcessItems(processor As D_ItemProcessor, WhereClause As String)
        Me.ProcessItemsWithLimits(processor, New TableLimiter(), WhereClause)
    End Sub

    Public Sub ProcessItems(processor As D_ItemProcessor, WhereClause As String, ParamArray Parameters() As (ParamName As String, Value As Object))
        Me.ProcessItemsWithLimits(processor, New TableLimiter(), WhereClause, Parameters)
    End Sub

    ''' <summary>
    ''' Processes each item in the table, invoking the processor for each row
    ''' </summary>
    ''' <param name="processor"></param>
    ''' <param name="limiter"></param>
    Public Sub ProcessItemsWithLimits(processor As D_ItemProcessor, limiter As TableLimiter)

        ' Shared between the processor and the catch block; the loop checks it after every row and
        ' stops once it is True.
        Dim stopProcessing As Boolean
        ' The transaction only reads and is never committed; it is disposed when the Using block
        ' ends.
        Using tran = _store.CN.BeginTransaction
            Using cmd = _store.CN.CreateCommand
                cmd.Transaction = tran

                ' The sort source is chosen in this order: CurrentSortColumn, then
                ' DefaultSortColumn, then rowid when UseRowID is set. If none applies the text
                ' stays empty and no ORDER BY is emitted. For example, with only UseRowID set and
                ' DefaultSortColumnDirection Descending, the result is "order by rowid desc".
                Dim CurrentSortDescriptor As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    ' A sort text containing the word asc or desc, or a comma, is treated as a
                    ' complete ordering and used verbatim. Otherwise a direction is appended, for
                    ' example "Name" with Descending gives "order by Name DESC".
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        CurrentSortDescriptor = String.Format("order by {0}", Descriptor.CurrentSortColumn)
                    Else
                        CurrentSortDescriptor = String.Format("order by {0} {1}", Descriptor.CurrentSortColumn, If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC"))
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    CurrentSortDescriptor = String.Format("order by {0} {1}", Descriptor.DefaultSortColumn, If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC"))
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        CurrentSortDescriptor = "order by rowid desc"
                    Else
                        CurrentSortDescriptor = "order by rowid asc"
                    End If
                End If

                ' The table name is the OBJTBL_ prefix plus _tableName. The trailing space keeps
                ' any LIMIT text separate from the ORDER BY.
                cmd.CommandText = String.Format("select ObjID, ObjBlob from OBJTBL_{0} {1} ", _tableName, CurrentSortDescriptor)
                ' SkipCount 20 with ReturnCount 10 gives " LIMIT 10 OFFSET 20", which returns rows
                ' 21 to 30 of the sorted set.
                If limiter.SkipCount.HasValue AndAlso limiter.ReturnCount.HasValue Then
                    cmd.CommandText &= String.Format(" LIMIT {0} OFFSET {1}", limiter.ReturnCount.Value, limiter.SkipCount.Value)
                ElseIf limiter.SkipCount.HasValue Then
                    ' LIMIT -1 lets an OFFSET be given without capping how many rows follow.
                    ' SkipCount 5 alone skips the first five rows and returns the rest.
                    cmd.CommandText &= String.Format(" LIMIT -1 OFFSET {0}", limiter.SkipCount.Value)
                ElseIf limiter.ReturnCount.HasValue Then
                    cmd.CommandText &= String.Format(" LIMIT {0}", limiter.ReturnCount.Value)
                End If

                Using reader = cmd.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            Try
                                ' Column 1 is the serialized blob; column 0 is the ObjID that the
                                ' rest of this loop reads as a Guid.
                                Dim userObject As T = Descriptor.Serializer.FromBytes(reader.GetValue(1))
                                ' A _rowIDMember may be a field or a property, and each kind needs
                                ' its own reflection type to set the value. Any other member kind
                                ' is left untouched.
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    'the record has the actual data for the property to be set, so we don't need to track it separately
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        DirectCast(Descriptor._rowIDMember, System.Reflection.FieldInfo).SetValue(userObject, reader.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        DirectCast(Descriptor._rowIDMember, System.Reflection.PropertyInfo).SetValue(userObject, reader.GetGuid(0))
                                    End If
                                End If
                                ' The processor gets the row's key and the rebuilt object,
                                ' together with the same stopProcessing variable that the loop
                                ' checks after each row.
                                processor.Invoke(reader.GetGuid(0), userObject, Nothing, stopProcessing)
                            Catch ex As Exception
                                ' An exception from deserializing or from the processor is
                                ' appended to UnhandledExceptions.txt in the application base
                                ' directory. It is not rethrown, and processing stops after that
                                ' row.
                                IO.File.AppendAllText(String.Format("{0}UnhandledExceptions.txt", AppDomain.CurrentDomain.BaseDirectory), String.Format("{0} - Current Method: ObjectTable.ProcessItems{1}", DateAndTime.Now.ToString("s") & ":: " & System.Diagnostics.Process.GetCurrentProcess.ProcessName, vbCrLf & vbTab & ex.Message & vbCrLf & vbCrLf & vbCrLf))
                                stopProcessing = True
                            End Try
                            If stopProcessing Then Exit While
                        End While
                    End If
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Checks and rewrites the where clause before opening a transaction, so a FormatException is
    ''' thrown before any database work starts.
    ''' </summary>
    Public Sub ProcessItemsWithLimits(processor As D_ItemProcessor, limiter As TableLimiter, WhereClause As String, ParamArray Parameters() As (ParamName As String, Value As Object))

        'If WhereClause is passed, then you must specify at least one of the fields that have been indexed. To speed up the search
        If Not String.IsNullOrEmpty(WhereClause) Then
            ' The check is a case-insensitive substring test. An indexed member "Name" is found in
            ' "LastName = @x", and one such hit is enough to skip the RowIDMemberName requirement.
            Dim ReplaceRowID As Boolean = True
            For Each oi In Descriptor.IndexedMembers
                If WhereClause.IndexOf(oi.Name, System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ReplaceRowID = False
                    Exit For
                End If
            Next
            'if ReplaceRowID is true, then we haven't seen a reference to an indexed member.  That's ok...as long as one is referenced it's okay
            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
                WhereClause = "WHERE " & WhereClause
            End If
            ' With no indexed member named, the RowIDMemberName member must appear as a whole
            ' word. Outside a parameter placeholder it is rewritten to the ObjID column, whether
            ' or not indexed members are named, for example "Key = @Key" becomes "WHERE ObjID =
            ' @Key".
            If ReplaceRowID Then
                'And, if we have a rowidMemberName (specified in the descriptor, see above)
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, String.Format("\b{0}\b", Descriptor._rowIDMember.Name), RegexOptions.IgnoreCase) Then
                        Throw New FormatException(String.Format("The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{0}'", GetType(T).Name))
                    Else
                        WhereClause = Regex.Replace(WhereClause, String.Format("(?<!@)\b{0}\b", Descriptor._rowIDMember.Name), "ObjID", RegexOptions.IgnoreCase)
                    End If
                Else
                    Throw New FormatException(String.Format("The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{0}'", GetType(T).Name))
                End If
            ElseIf Descriptor._rowIDMember IsNot Nothing Then
                WhereClause = Regex.Replace(WhereClause, String.Format("(?<!@)\b{0}\b", Descriptor._rowIDMember.Name), "ObjID", RegexOptions.IgnoreCase)
            End If
        End If

        Dim stopProcessing As Boolean
        Using tran = _store.CN.BeginTransaction
            Using cmd = _store.CN.CreateCommand
                cmd.Transaction = tran

                ' Sorting follows the same precedence as in the overload without a where clause.
                Dim CurrentSortDescriptor As String = ""
                If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                    If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                        CurrentSortDescriptor = String.Format("order by {0}", Descriptor.CurrentSortColumn)
                    Else
                        CurrentSortDescriptor = String.Format("order by {0} {1}", Descriptor.CurrentSortColumn, If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC"))
                    End If
                ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                    CurrentSortDescriptor = String.Format("order by {0} {1}", Descriptor.DefaultSortColumn, If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC"))
                ElseIf Descriptor.UseRowID Then
                    If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                        CurrentSortDescriptor = "order by rowid desc"
                    Else
                        CurrentSortDescriptor = "order by rowid asc"
                    End If
                End If

                ' Collects every identifier that follows an @ in the clause. For example, "WHERE
                ' Age > @MinAge AND Name = @Name" yields MinAge and Name.
                Dim matches = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                For Each m In matches.OfType(Of Match)()
                    ' Parameter names are compared case-sensitively. A placeholder with no tuple
                    ' of the same name gets no parameter added here.
                    Dim subParam = Parameters.FirstOrDefault(Function(f) (Not String.IsNullOrEmpty(f.ParamName)) AndAlso f.ParamName.Equals(m.Value))
                    If Not String.IsNullOrEmpty(subParam.ParamName) Then
                        ' A converter registered for the member name takes priority. After that
                        ' comes a converter for the value's runtime type, and otherwise the raw
                        ' value is bound. A Nothing value skips the type-converter lookup.
                        If Descriptor.MemberConverterExists(m.Value) Then
                            cmd.Parameters.AddWithValue(m.Value, Descriptor.GetMemberConverter(m.Value).ConvertToDatabaseType(subParam.Value))
                        ElseIf subParam.Value IsNot Nothing AndAlso Descriptor.TypeConverterExists(subParam.Value.GetType) Then
                            cmd.Parameters.AddWithValue(m.Value, Descriptor.GetTypeConverter(subParam.Value.GetType).ConvertToDatabaseType(subParam.Value))
                        Else
                            cmd.Parameters.AddWithValue(m.Value, subParam.Value)
                        End If
                    End If
                Next

                ' The order of the parts is table, WHERE, ORDER BY, then the LIMIT/OFFSET appended
                ' below, because SQL requires the clauses in that order.
                cmd.CommandText = String.Format("select ObjID, ObjBlob from OBJTBL_{0} {1} {2}", _tableName, WhereClause, CurrentSortDescriptor)
                If limiter.SkipCount.HasValue AndAlso limiter.ReturnCount.HasValue Then
                    cmd.CommandText &= String.Format(" LIMIT {0} OFFSET {1}", limiter.ReturnCount.Value, limiter.SkipCount.Value)
                ElseIf limiter.SkipCount.HasValue Then
                    cmd.CommandText &= String.Format(" LIMIT -1 OFFSET {0}", limiter.SkipCount.Value)
                ElseIf limiter.ReturnCount.HasValue Then
                    cmd.CommandText &= String.Format(" LIMIT {0}", limiter.ReturnCount.Value)
                End If

                Using reader = cmd.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            Try
                                Dim userObject As T = Descriptor.Serializer.FromBytes(reader.GetValue(1))
                                If Descriptor._rowIDMember IsNot Nothing Then
                                    'the record has the actual data for the property to be set, so we don't need to track it separately
                                    If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                        DirectCast(Descriptor._rowIDMember, System.Reflection.FieldInfo).SetValue(userObject, reader.GetGuid(0))
                                    ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                        DirectCast(Descriptor._rowIDMember, System.Reflection.PropertyInfo).SetValue(userObject, reader.GetGuid(0))
                                    End If
                                End If
                                processor.Invoke(reader.GetGuid(0), userObject, Nothing, stopProcessing)
                            Catch ex As Exception
                                ' Same handling as the unfiltered overload: the failure is logged
                                ' to the file, not propagated, and the loop ends.
                                IO.File.AppendAllText(String.Format("{0}UnhandledExceptions.txt", AppDomain.CurrentDomain.BaseDirectory), String.Format("{0} - Current Method: ObjectTable.ProcessItems{1}", DateAndTime.Now.ToString("s") & ":: " & System.Diagnostics.Process.GetCurrentProcess.ProcessName, vbCrLf & vbTab & ex.Message & vbCrLf & vbCrLf & vbCrLf))
                                stopProcessing = True
                            End Try
                            If stopProcessing Then Exit While
                        End While
                    End If
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Removes an item in the table based on the primary key
    ''' </summary>
    ''' <param name="objID"></param>
    ''' <returns></returns>
    Public Function RemoveItem(objID As Guid) As Boolean
        ' Guid.Empty returns False right away, without opening a transaction.
        Dim result = False
        If objID = Guid.Empty Then Return result
        Using tran = _store.CN.BeginTransaction
            Try
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = tran
                    cmd.CommandText = String.Format("delete from OBJTBL_{0} where ObjID = @objid", _tableName)
                    ' The ObjID is bound as text or as a Guid according to StoreObjIDAsText, so it
                    ' matches the way the key column was written.
                    If Descriptor.StoreObjIDAsText Then
                        cmd.Parameters.AddWithValue("objid", objID.ToString)
                    Else
                        cmd.Parameters.AddWithValue("objid", objID)
                    End If
                    ' ExecuteNonQuery returns the number of affected rows; any nonzero count
                    ' converts to True, and a missing ID leaves result False.
                    If cmd.ExecuteNonQuery Then result = True
                End Using
            Finally
                ' Commit sits in Finally, so it also runs when the delete throws; the exception
                ' still propagates to the caller after the commit.
                tran.Commit()
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Removes the specified items in the table based on the primary keys provided.
    ''' </summary>
    ''' <param name="objIDs"></param>
    ''' <returns></returns>
    Public Function RemoveItems(objIDs As IEnumerable(Of Guid)) As Integer
        Dim result As Integer
        ' A Nothing sequence returns 0 without touching the database.
        If objIDs Is Nothing Then Return result
        Using tran = _store.CN.BeginTransaction
            Try
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = tran
                    ' Each ID gets its own delete statement, and only deletes that affect a row
                    ' are counted. For IDs {A, A, X}, where X does not exist, the result is 1: the
                    ' second A finds nothing left.
                    For Each objID In objIDs
                        cmd.CommandText = String.Format("delete from OBJTBL_{0} where ObjID = @objid", _tableName)
                        If Descriptor.StoreObjIDAsText Then
                            cmd.Parameters.AddWithValue("objid", objID.ToString)
                        Else
                            cmd.Parameters.AddWithValue("objid", objID)
                        End If
                        If cmd.ExecuteNonQuery Then
                            result += 1
                        End If
                    Next
                End Using
            Finally
                ' Deletes that ran before an exception are committed, because Commit runs in
                ' Finally.
                tran.Commit()
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Removes all items that match the where clause
    ''' </summary>
    ''' <param name="WhereClause"></param>
    ''' <param name="Parameters"></param>
    ''' <returns></returns>
    Public Function RemoveItems(WhereClause As String, ParamArray Parameters() As (ParamName As String, Value As Object)) As Integer

        ' Returns the number of rows the single delete statement removed.
        Dim result As Integer
        Using tran = _store.CN.BeginTransaction
            Try
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = tran

                    ' An empty clause is left empty, which makes the command "delete from
                    ' OBJTBL_name " with no condition. That command removes every row.
                    If Not String.IsNullOrEmpty(WhereClause) Then
                        If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
                            WhereClause = String.Format(" WHERE {0}", WhereClause)
                        End If
                    End If

                    ' Placeholders are bound with the same lookup and converter priority used by
                    ' ProcessItemsWithLimits.
                    Dim matches = Regex.Matches(WhereClause, "(?<=@)[a-z0-9_]+", RegexOptions.IgnoreCase)
                    For Each m In matches.OfType(Of Match)()
                        Dim subParam = Parameters.FirstOrDefault(Function(f) (Not String.IsNullOrEmpty(f.ParamName)) AndAlso f.ParamName.Equals(m.Value))
                        If Not String.IsNullOrEmpty(subParam.ParamName) Then
                            If Descriptor.MemberConverterExists(m.Value) Then
                                cmd.Parameters.AddWithValue(m.Value, Descriptor.GetMemberConverter(m.Value).ConvertToDatabaseType(subParam.Value))
                            ElseIf subParam.Value IsNot Nothing AndAlso Descriptor.TypeConverterExists(subParam.Value.GetType) Then
                                cmd.Parameters.AddWithValue(m.Value, Descriptor.GetTypeConverter(subParam.Value.GetType).ConvertToDatabaseType(subParam.Value))
                            Else
                                cmd.Parameters.AddWithValue(m.Value, subParam.Value)
                            End If
                        End If
                    Next

                    cmd.CommandText = String.Format("delete from OBJTBL_{0} {1}", _tableName, WhereClause)
                    ' ExecuteNonQuery gives the count of deleted rows, and that count is returned
                    ' as is.
                    result = cmd.ExecuteNonQuery
                End Using
            Finally
                tran.Commit()
            End Try
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Runs only when Descriptor is Nothing. It rebuilds the descriptor from the table metadata
    ''' stored for this table name.
    ''' </summary>
    Private Sub SetDescriptorForTable()
        If Descriptor Is Nothing Then
            ' The table name is placed inside single quotes in the filter text given to the
            ' metadata table.
            Dim existingTM = _store._tableMeta.GetItems($"{NameOf(TableMeta.TableName)} = '{ _tableName}'")
            If existingTM.Count Then
                ' With at least one matching metadata row, the first row's DescriptorType is
                ' created through its parameterless constructor. With no match, Descriptor stays
                ' Nothing.
                Descriptor = Activator.CreateInstance(existingTM.First.Value.DescriptorType)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the item in the data store.  If it already exists, then the ObjID will be overwritten with the new object provided
    ''' </summary>
    ''' <param name="obj"></param>
    Public Sub SetItem(obj As (ObjID As Guid, Obj As T))
        ' Unpacks the tuple and defers to the two-argument overload.
        SetItem(obj.ObjID, obj.Obj)
    End Sub

    ''' <summary>
    ''' Sets the item in the data store.  If it already exists, then the ObjID will be overwritten with the new object provided
    ''' </summary>
    ''' <param name="objID"></param>
    ''' <param name="obj"></param>
    Public Sub SetItem(objID As Guid, obj As T)
        ' Writes through the Item property setter, which performs the actual insert or overwrite.
        Item(objID) = obj
    End Sub

    ''' <summary>
    ''' Reads one row by key and then deletes it inside the same transaction. It returns the pair
    ''' only when the delete reports an affected row.
    ''' </summary>
    Public Function TakeOneItem(ObjID As Guid) As (ObjID As Guid, Obj As T)?
        ' Guid.Empty returns Nothing without opening a transaction.
        If ObjID = Guid.Empty Then Return Nothing
        Dim result As (ObjID As Guid, Obj As T) = Nothing
        Using tran = _store.CN.BeginTransaction
            Try
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = tran

                    Dim CurrentSortDescriptor As String = ""
                    If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                        If Regex.IsMatch(Descriptor.CurrentSortColumn, "asc|desc|,", RegexOptions.IgnoreCase) Then
                            CurrentSortDescriptor = String.Format("order by {0}", Descriptor.CurrentSortColumn)
                        Else
                            CurrentSortDescriptor = String.Format("order by {0} {1}", Descriptor.CurrentSortColumn, If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC"))
                        End If
                    ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                        CurrentSortDescriptor = String.Format("order by {0} {1}", Descriptor.DefaultSortColumn, If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC"))
                    ElseIf Descriptor.UseRowID Then
                        If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                            CurrentSortDescriptor = "order by rowid desc"
                        Else
                            CurrentSortDescriptor = "order by rowid asc"
                        End If
                    End If

                    ' The lookup is by primary key alone; no ORDER BY or LIMIT is added to this
                    ' query.
                    cmd.CommandText = String.Format("select ObjID, ObjBlob from OBJTBL_{0} where ObjID = @objid", _tableName)
                    If Descriptor.StoreObjIDAsText Then
                        cmd.Parameters.AddWithValue("objid", ObjID.ToString)
                    Else
                        cmd.Parameters.AddWithValue("objid", ObjID)
                    End If

                    Using readerOBI = cmd.ExecuteReader
                        If readerOBI.HasRows Then
                            While readerOBI.Read
                                Try
                                    Dim userObject As T = Descriptor.Serializer.FromBytes(readerOBI.GetValue(1))
                                    If Descriptor._rowIDMember IsNot Nothing Then
                                        'the record has the actual data for the property to be set, so we don't need to track it separately
                                        If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                            DirectCast(Descriptor._rowIDMember, System.Reflection.FieldInfo).SetValue(userObject, readerOBI.GetGuid(0))
                                        ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                            DirectCast(Descriptor._rowIDMember, System.Reflection.PropertyInfo).SetValue(userObject, readerOBI.GetGuid(0))
                                        End If
                                    End If
                                    ' With StoreObjIDAsText the key column holds a string, so it
                                    ' is parsed back into a Guid rather than read with GetGuid.
                                    If Descriptor.StoreObjIDAsText Then
                                        result = (New Guid(readerOBI.GetString(0)), userObject)
                                    Else
                                        result = (readerOBI.GetGuid(0), userObject)
                                    End If
                                Catch ex As Exception
                                    ' A read failure is logged and passed on to the caller, and the
                                    ' row is not deleted.
                                    IO.File.AppendAllText(String.Format("{0}UnhandledExceptions.txt", AppDomain.CurrentDomain.BaseDirectory), String.Format("{0} - Current Method: ObjectTable.TakeOneItem{1}", DateAndTime.Now.ToString("s") & ":: " & System.Diagnostics.Process.GetCurrentProcess.ProcessName, vbCrLf & vbTab & ex.Message & vbCrLf & vbCrLf & vbCrLf))
                                    Throw
                                End Try
                            End While
                        End If
                    End Using

                    ' The same command object is reused for the delete. The old objid parameter is
                    ' removed before a fresh one is added, so the command keeps a single objid
                    ' parameter.
                    cmd.CommandText = String.Format("delete from OBJTBL_{0} where ObjID = @objid", _tableName)
                    cmd.Parameters.Remove(cmd.Parameters("objid"))
                    If Descriptor.StoreObjIDAsText Then
                        cmd.Parameters.AddWithValue("objid", ObjID.ToString)
                    Else
                        cmd.Parameters.AddWithValue("objid", ObjID)
                    End If
                    ' A nonzero affected-row count returns the row read above. Finally still
                    ' commits before control leaves the method.
                    If cmd.ExecuteNonQuery Then Return result
                End Using
            Finally
                tran.Commit()
            End Try
        End Using
        ' Reached when the delete affected no rows, for example when no row had this key. Nothing
        ' is returned after the commit.
        Return Nothing
    End Function

    Public Function TakeOneItem(objTemplate As T) As (ObjID As Guid, Obj As T)?
        ' Only public readable properties without index parameters are used, because GetValue is
        ' called on them with no index arguments.
        Dim props = objTemplate.GetType().GetProperties().Where(Function(__) __.CanRead AndAlso __.GetIndexParameters.Length = 0)

        ' Public fields are added to the filter in the same way as the properties.
        Dim fields = objTemplate.GetType().GetFields()

        Dim sb As New System.Text.StringBuilder
        Dim paramList As New List(Of (ParamName As String, Value As Object))

        ' Each member whose value is not Nothing becomes one equality term, joined with AND, and
        ' gets a matching parameter tuple. Value-type members are boxed and never Nothing, so they
        ' are always included. For example, Name "Bob" and Age 0 give "Name = @Name AND Age =
        ' @Age".
        For Each prop In props
            Dim objValue = prop.GetValue(objTemplate)
            If objValue IsNot Nothing Then
                If sb.Length > 0 Then sb.Append(" AND ")
                sb.Append($"{prop.Name} = @{prop.Name}")
                paramList.Add((prop.Name, objValue))
            End If
        Next

        ' After both loops, the built clause and the parameter array are passed to another
        ' TakeOneItem overload, which selects and removes one matching object.
        For Each fld In fields
            Dim objValue = fld.GetValue(objTemplate)
            If objValue IsNot Nothing Then
                If sb.Length > 0 Then sb.Append(" AND ")
                sb.Append($"{fld.Name} = @{fld.Name}")
                paramList.Add((fld.Name, objValue))
            End If
        Next

        'so now then, we have the where clause, let's go find a object to remove 
        Return Me.TakeOneItem(sb.ToString(), paramList.ToArray)

    End Function

    ''' <summary>
    ''' Picks at most one row matching the clause and sort, then deletes it by its ObjID inside a
    ''' single transaction.
    ''' </summary>
    Public Function TakeOneItem(Optional WhereClause As String = "", Optional AdditionalClauses As String = "") As (ObjID As Guid, Obj As T)?
        'If WhereClause is passed, then you must specify at least one of the fields that have been indexed. To speed up the search
        Dim result As (ObjID As Guid, Obj As T) = Nothing
        ' Starts as True and is cleared when the clause mentions any indexed member, ObjID, or
        ' rowid (the last only when UseRowID is set).
        Dim NoIndexedColumnNamed As Boolean = True
        If Not String.IsNullOrEmpty(WhereClause) Then
            For Each oi In Descriptor.IndexedMembers
                If WhereClause.IndexOf(oi.Name, System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    NoIndexedColumnNamed = False
                    Exit For
                End If
            Next
            ' Naming the key column directly also satisfies the indexed-column requirement.
            If WhereClause.IndexOf("ObjID", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                NoIndexedColumnNamed = False
            End If
            ' rowid counts as an indexed reference only when the descriptor uses row IDs.
            If Descriptor.UseRowID Then
                If WhereClause.IndexOf("rowid", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    NoIndexedColumnNamed = False
                End If
            End If

            ' Missing WHERE text is prefixed here, as in ProcessItemsWithLimits.
            If Not WhereClause.StartsWith("where", StringComparison.OrdinalIgnoreCase) Then
                WhereClause = "WHERE " & WhereClause
            End If
            ' Without any indexed reference, the RowIDMemberName member must appear as a whole
            ' word, and it is rewritten to ObjID. If the descriptor has no such member, the clause
            ' is rejected.
            If NoIndexedColumnNamed Then
                'And, if we have a rowidMemberName (specified in the descriptor, see above)
                If Descriptor._rowIDMember IsNot Nothing Then
                    If Not Regex.IsMatch(WhereClause, String.Format("\b{0}\b", Descriptor._rowIDMember.Name), RegexOptions.IgnoreCase) Then
                        Throw New FormatException(String.Format("The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{0}'", GetType(T).Name))
                    Else
                        WhereClause = Regex.Replace(WhereClause, String.Format("\b{0}\b", Descriptor._rowIDMember.Name), "ObjID", RegexOptions.IgnoreCase)
                    End If
                Else
                    Throw New FormatException(String.Format("The where clause provided must contain at least one of the indexed members of the object, or the value identifed by 'RowIDMemberName' '{0}'", GetType(T).Name))
                End If
            ElseIf Descriptor._rowIDMember IsNot Nothing Then
                ' Even when indexed members are named, any whole-word use of the RowIDMemberName
                ' member is rewritten to ObjID.
                WhereClause = Regex.Replace(WhereClause, String.Format("\b{0}\b", Descriptor._rowIDMember.Name), "ObjID", RegexOptions.IgnoreCase)
            End If
        End If

        ' When AdditionalClauses has no "order by", it is replaced by the descriptor's sort (same
        ' precedence as above). The caller's text is kept only when it has its own ORDER BY or
        ' when no descriptor sort applies.
        If String.IsNullOrEmpty(AdditionalClauses) OrElse Not Regex.IsMatch(AdditionalClauses, "order\s+by\s+", RegexOptions.IgnoreCase) Then
            If Not String.IsNullOrEmpty(Descriptor.CurrentSortColumn) Then
                If Regex.IsMatch(Descriptor.CurrentSortColumn, "\b(asc|desc)\b|,", RegexOptions.IgnoreCase) Then
                    AdditionalClauses = String.Format("order by {0}", Descriptor.CurrentSortColumn)
                Else
                    AdditionalClauses = String.Format("order by {0} {1}", Descriptor.CurrentSortColumn, If(Descriptor.CurrentSortColumnSort = SortOrder.Descending, "DESC", "ASC"))
                End If
            ElseIf Not String.IsNullOrEmpty(Descriptor.DefaultSortColumn) Then
                AdditionalClauses = String.Format("order by {0} {1}", Descriptor.DefaultSortColumn, If(Descriptor.DefaultSortColumnDirection = SortOrder.Descending, "DESC", "ASC"))
            ElseIf Descriptor.UseRowID Then
                If Descriptor.DefaultSortColumnDirection = SortOrder.Descending Then
                    AdditionalClauses = "order by rowid desc"
                Else
                    AdditionalClauses = "order by rowid asc"
                End If
            End If
        End If

        Using tran = _store.CN.BeginTransaction
            Try
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = tran

                    ' LIMIT 1 means the reader yields at most one row, so only the first row in
                    ' the chosen order is taken.
                    cmd.CommandText = String.Format("select ObjID, ObjBlob from OBJTBL_{0} {1} {2} LIMIT 1", _tableName, WhereClause, AdditionalClauses)

                    Using readerOBI = cmd.ExecuteReader
                        If readerOBI.HasRows Then
                            While readerOBI.Read
                                Try
                                    Dim userObject As T = Descriptor.Serializer.FromBytes(readerOBI.GetValue(1))
                                    If Descriptor._rowIDMember IsNot Nothing Then
                                        'the record has the actual data for the property to be set, so we don't need to track it separately
                                        If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                            DirectCast(Descriptor._rowIDMember, System.Reflection.FieldInfo).SetValue(userObject, readerOBI.GetGuid(0))
                                        ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                            DirectCast(Descriptor._rowIDMember, System.Reflection.PropertyInfo).SetValue(userObject, readerOBI.GetGuid(0))
                                        End If
                                    End If
                                    ' result is set only when a row is read. Otherwise it keeps
                                    ' its default value, whose ObjID is Guid.Empty.
                                    result = (readerOBI.GetGuid(0), userObject)
                                Catch ex As Exception
                                    ' A failure while rebuilding the object is logged and
                                    ' rethrown. No delete runs, but the Finally block still
                                    ' commits the transaction.
                                    IO.File.AppendAllText(String.Format("{0}UnhandledExceptions.txt", AppDomain.CurrentDomain.BaseDirectory), String.Format("{0} - Current Method: ObjectTable.TakeOneItem{1}", DateAndTime.Now.ToString("s") & ":: " & System.Diagnostics.Process.GetCurrentProcess.ProcessName, vbCrLf & vbTab & ex.Message & vbCrLf & vbCrLf & vbCrLf))
                                    Throw
                                End Try
                            End While
                        End If
                    End Using

                    ' The delete targets the ObjID that was read, not the original clause, so only
                    ' the one selected row is removed.
                    cmd.CommandText = String.Format("delete from OBJTBL_{0} where ObjID = @objid", _tableName)
                    ' The key is bound as text or as a Guid according to StoreObjIDAsText,
                    ' matching how the column was written.
                    cmd.Parameters.AddWithValue("objid", If(Descriptor.StoreObjIDAsText, result.ObjID.ToString, result.ObjID))

                    ' The row is returned only when the delete reports an affected row; the
                    ' transaction is committed in Finally either way.
                    If cmd.ExecuteNonQuery Then Return result
                End Using
            Finally
                tran.Commit()
            End Try
        End Using
        ' Reached when the delete affected no rows; Nothing is returned after the commit.
        Return Nothing
    End Function

#End Region

End Class

' Stores objects of type T as serialized blobs in a SQLite table named OBJTBL_ plus the table
' name, with each indexed member copied into its own column so queries can filter on it. Add
' either inserts straight away inside a transaction or, in concurrent mode, drops a serialized
' ".add" file into a cache folder that ConcurrentWriteProcessor later inserts through the same
' non-concurrent Add path. AddOrUpdate first tries an insert and, when no row is affected, finds
' the existing row by the given ID, then by multi-member unique sets, then by single unique
' members, and rewrites it. OnUpdate binds a .NET callback to a SQLite AFTER UPDATE trigger, and
' Contains builds an equality query from the non-empty indexed members.
Imports System.IO
Imports ExtensionsAndUtils
Imports System.Data.SQLite
Imports System.Reflection
Imports System.Text
Imports System.Threading

Partial Public Class ObjectTable(Of T)
    Implements IObjectTable, IDisposable

    ''' <summary>
    ''' Gets or sets the update trigger for the table.  Setting this value to null will remove and existing trigger
    ''' </summary>
    ''' <remarks>By default, there is no Update Trigger.</remarks>
    Public Property OnUpdate As UpdateTrigger
        Get
            Return _onUpdateTrigger
        End Get
        Set(value As UpdateTrigger)
            ' A null value removes both the registered SQL function and the trigger that calls it,
            ' so the SQLite trigger can no longer call a function that is gone.
            If value Is Nothing Then
                'User has specified nothing, so we need to remove the trigger.  Easy
                _store.RemoveTableFunction(Me, "on_update_trigger")
                Using DbTrans = _store.CN.BeginTransaction
                    Dim cmd = _store.CN.CreateCommand
                    cmd.CommandText = String.Format("DROP TRIGGER IF EXISTS {0}_on_update_trigger;", _tableName)
                    cmd.ExecuteNonQuery()
                    DbTrans.Commit()
                End Using
                _onUpdateTrigger = Nothing
                Return
            End If

            ' Replacing an existing callback first unregisters the old function and drops its
            ' trigger, so at most one on_update_trigger function and trigger exist per table.
            If _onUpdateTrigger IsNot Nothing Then
                _store.RemoveTableFunction(Me, "on_update_trigger")
                Using DbTrans = _store.CN.BeginTransaction
                    Dim cmd = _store.CN.CreateCommand
                    cmd.CommandText = String.Format("DROP TRIGGER IF EXISTS {0}_on_update_trigger;", _tableName)
                    cmd.ExecuteNonQuery()
                    DbTrans.Commit()
                End Using
            End If
            ' The converters turn the trigger's raw SQL arguments back into .NET values. Argument
            ' 0 (OLD.objID) becomes a Guid, and arguments 1 and 2 (the old and new blobs) are
            ' converted back to objects before the callback sees them.
            Dim UpdateFnQualifiedName = _store.AddTableFunction(Me,
                                                                "on_update_trigger",
                                                                value,
                                                                {(0, New TableFunction.ParameterConverter(AddressOf ConvertBytesToGuid)),
                                                                (1, New TableFunction.ParameterConverter(AddressOf ConvertObj)),
                                                                (2, New TableFunction.ParameterConverter(AddressOf ConvertObj))})
            Using DbTrans = _store.CN.BeginTransaction
                Dim cmd = _store.CN.CreateCommand
                ' The trigger fires once per updated row after the update and passes the old ID
                ' with the old and new blobs to the registered function. The DROP first makes the
                ' script safe to rerun.
                cmd.CommandText = String.Format("
DROP TRIGGER IF EXISTS {0}_on_update_trigger;
CREATE TRIGGER {1}_on_update_trigger
  AFTER UPDATE ON OBJTBL_{2}
BEGIN
  select {3}(OLD.objID, OLD.objBlob, NEW.objBlob);
END;
", _tableName, _tableName, _tableName, UpdateFnQualifiedName)

                cmd.ExecuteNonQuery()
                DbTrans.Commit()
                ' The field changes only after the commit succeeds, so a failed CREATE TRIGGER
                ' leaves the getter reporting no trigger rather than the new one.
                _onUpdateTrigger = value
            End Using
        End Set
    End Property

    Public ReadOnly Property TableName As String Implements IObjectTable.TableName
        Get
            Return _tableName
        End Get
    End Property
    Public Function Add(obj As T) As Guid
        Return Add(obj, Guid.Empty, Me.ConcurrentWrites)
    End Function

    ''' <summary>
    ''' Concurrent mode ignores ObjID and returns a freshly generated ID at once. The row appears
    ''' only after the processor picks the file up, and the file name carries the ID that will be
    ''' used.
    ''' </summary>
    Public Function Add(obj As T, ObjID As Guid, ConcurrentAdd As Boolean) As Guid
        If ConcurrentAdd Then
            Dim objIdForCaching = Guid.NewGuid
            ' The file name is the new GUID plus ".add". ConcurrentWriteProcessor parses that name
            ' back into the object ID, so the name format and the "*.add" filter must stay in
            ' step.
            File.WriteAllBytes($"{_concurrentCachePath.FullName}\{objIdForCaching.ToString}.add",
                               Descriptor.Serializer.ToBytes(obj))
            Return objIdForCaching
        Else
            Using dbTrans = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
                ' The prepared add command is copied into a new command with cloned parameters.
                ' Filling in values for this object therefore leaves the command held by _store
                ' unchanged for the next caller.
                Dim cmd = _store($"{_tableName}_add")
                Using Cmd2 = _store.CN.CreateCommand
                    Cmd2.CommandText = cmd.CommandText
                    For Each p In cmd.Parameters
                        Cmd2.Parameters.Add(p.Clone)
                    Next
                    Cmd2.Transaction = dbTrans
                    ' For each indexed member a converter registered for the member name wins,
                    ' then one registered for the member's type, and otherwise the raw value is
                    ' bound to the parameter of the same name.
                    For Each m In Descriptor.IndexedMembers
                        If TypeOf m Is FieldInfo Then
                            Dim mm = CType(m, FieldInfo)
                            If Descriptor.MemberConverterExists(mm.Name) Then
                                Cmd2.Parameters(m.Name).Value = Descriptor.GetMemberConverter(mm.Name).ConvertToDatabaseType(mm.GetValue(obj))
                            ElseIf Descriptor.TypeConverterExists(mm.FieldType) Then
                                Cmd2.Parameters(m.Name).Value = Descriptor.GetTypeConverter(mm.FieldType).ConvertToDatabaseType(mm.GetValue(obj))
                            Else
                                Cmd2.Parameters(m.Name).Value = mm.GetValue(obj)
                            End If
                        ElseIf TypeOf m Is PropertyInfo Then
                            Dim mm = CType(m, PropertyInfo)
                            If Descriptor.MemberConverterExists(mm.Name) Then
                                Cmd2.Parameters(m.Name).Value = Descriptor.GetMemberConverter(mm.Name).ConvertToDatabaseType(mm.GetValue(obj))
                            ElseIf Descriptor.TypeConverterExists(mm.PropertyType) Then
                                Cmd2.Parameters(m.Name).Value = Descriptor.GetTypeConverter(mm.PropertyType).ConvertToDatabaseType(mm.GetValue(obj))
                            Else
                                Cmd2.Parameters(m.Name).Value = mm.GetValue(obj)
                            End If
                        End If
                    Next
                    ' Guid.Empty means "generate one", so the object gets a new ID unless the
                    ' caller supplied a real one, as the concurrent processor does from the file
                    ' name.
                    Dim NewGuidValue = If(ObjID = Guid.Empty, Guid.NewGuid, ObjID)
                    Descriptor.OnSetObjectID(NewGuidValue, obj)
                    ' The ID is bound as its text form or as a Guid depending on StoreObjIDAsText.
                    ' Lookups elsewhere must use the same form to match.
                    Cmd2.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, NewGuidValue.ToString, NewGuidValue)
                    Cmd2.Parameters("ObjBlob").Value = Descriptor.Serializer.ToBytes(obj)
                    ' ExecuteNonQuery returns the affected row count, and any non-zero count
                    ' counts as success before the commit.
                    If Cmd2.ExecuteNonQuery Then
                        dbTrans.Commit()
                        ' The row-ID member is written back only after the commit, so the caller's
                        ' object shows the ID only once the row really exists.
                        If Descriptor._rowIDMember IsNot Nothing Then
                            If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                CType(Descriptor._rowIDMember, FieldInfo).SetValue(obj, NewGuidValue)
                            ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                CType(Descriptor._rowIDMember, PropertyInfo).SetValue(obj, NewGuidValue)
                            End If
                        End If
                        Return NewGuidValue
                    End If
                End Using
            End Using
        End If
    End Function

    Public Function AddOrUpdate(obj As T) As Guid
        ' Guid.Empty becomes a Nullable holding Empty, which the ID check below treats the same as
        ' no value, so a new ID is generated.
        Return AddOrUpdate(obj, Guid.Empty, False)
    End Function

    Public Function AddOrUpdate(obj As T, ObjID As Guid?, ConcurrentAdd As Boolean) As Guid
        ' Everything below, including the fallback lookups and updates, shares this one
        ' transaction and the same command object. Parameters filled in once are therefore reused
        ' by every later SQL text.
        Using dbTrans = _store.CN.BeginTransaction
            Dim Cmd As SQLiteCommand = _store.CN.CreateCommand
            Cmd.CommandText = _store($"{_tableName}_add").CommandText
            For Each p In _store($"{_tableName}_add").Parameters.OfType(Of SQLiteParameter)
                Cmd.Parameters.Add(p.Clone)
            Next
            Cmd.Transaction = dbTrans
            For Each m In Descriptor.IndexedMembers
                If TypeOf m Is FieldInfo Then
                    Dim mm = CType(m, FieldInfo)
                    If Descriptor.MemberConverterExists(mm.Name) Then
                        Cmd.Parameters(m.Name).Value = Descriptor.GetMemberConverter(mm.Name).ConvertToDatabaseType(mm.GetValue(obj))
                    ElseIf Descriptor.TypeConverterExists(mm.FieldType) Then
                        Cmd.Parameters(m.Name).Value = Descriptor.GetTypeConverter(mm.FieldType).ConvertToDatabaseType(mm.GetValue(obj))
                    Else
                        Cmd.Parameters(m.Name).Value = mm.GetValue(obj)
                    End If
                ElseIf TypeOf m Is PropertyInfo Then
                    Dim mm = CType(m, PropertyInfo)
                    If Descriptor.MemberConverterExists(mm.Name) Then
                        Cmd.Parameters(m.Name).Value = Descriptor.GetMemberConverter(mm.Name).ConvertToDatabaseType(mm.GetValue(obj))
                    ElseIf Descriptor.TypeConverterExists(mm.PropertyType) Then
                        Cmd.Parameters(m.Name).Value = Descriptor.GetTypeConverter(mm.PropertyType).ConvertToDatabaseType(mm.GetValue(obj))
                    Else
                        Cmd.Parameters(m.Name).Value = mm.GetValue(obj)
                    End If
                End If
            Next
            ' Unlike Add, the ID is written into the object before the insert runs. The serialized
            ' blob therefore carries the ID, but the object keeps it even if the insert changes no
            ' rows.
            Dim NewGuidValue = If(Not ObjID.HasValue OrElse ObjID = Guid.Empty, Guid.NewGuid, ObjID.Value)
            Descriptor.OnSetObjectID(NewGuidValue, obj)
            If Descriptor._rowIDMember IsNot Nothing Then
                If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                    CType(Descriptor._rowIDMember, FieldInfo).SetValue(obj, NewGuidValue)
                ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                    CType(Descriptor._rowIDMember, PropertyInfo).SetValue(obj, NewGuidValue)
                End If
            End If
            Cmd.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, NewGuidValue.ToString, NewGuidValue)
            Cmd.Parameters("ObjBlob").Value = Descriptor.Serializer.ToBytes(obj)
            ' When the insert affects a row, that is the whole operation and the new ID is
            ' returned. Every later step runs only when no row was inserted.
            If Cmd.ExecuteNonQuery Then
                dbTrans.Commit()
                Return NewGuidValue
            End If
            ' With a caller-supplied ID, the first guess is that the row already exists under that
            ' ID. The count query reuses the @ObjID parameter that is already bound.
            If ObjID.HasValue AndAlso ObjID <> Guid.Empty Then
                'we thought that this was an existing object to be updated...
                Cmd.CommandText = $"select Count(ObjID) from OBJTBL_{_tableName} where ObjID=@ObjID"
                Cmd.Parameters("ObjBlob").Value = Descriptor.Serializer.ToBytes(obj)
                ' The update rewrites the blob and every indexed column. With members Name and Age
                ' the text becomes "update OBJTBL_x set ObjBlob=@ObjBlob, Name=@Name, Age=@Age
                ' WHERE ObjID=@ObjID", and with none the comma is left out.
                If CBool(Cmd.ExecuteScalar) Then
                    'The object exists, let's actually update it.
                    Cmd.CommandText = $"update OBJTBL_{_tableName} set ObjBlob=@ObjBlob{If(Descriptor.IndexedMembers.Count <> 0, ", ", "")}{String.Join(", ", Descriptor.IndexedMembers.Select(Function(__) $"{__.Name}=@{__.Name}"))} WHERE ObjID=@ObjID"
                    If Cmd.ExecuteNonQuery Then
                        dbTrans.Commit()
                        Return ObjID
                    Else
                        Return Guid.Empty
                    End If
                ElseIf Descriptor._multiPropUnique.Count Then
                    GoTo CheckMultiPropUnique
                ElseIf Descriptor.UniqueIndexMembers.Count Then
                    GoTo CheckList
                End If
            ElseIf Descriptor._multiPropUnique.Count Then
' Each multi-member unique set is tried in turn. Its members are joined with AND, so a row matches
' only when all of them equal this object's values.
CheckMultiPropUnique:
                For Each _unique In Descriptor._multiPropUnique
                    Cmd.CommandText = $"select ObjID from OBJTBL_{_tableName} where {String.Join(" AND ", _unique.Select(Function(__) $"{__.Name}=@{__.Name}"))}"
                    Dim ExistingID = Cmd.ExecuteScalar
                    ' The scalar comes back as 16 raw bytes or as a 36-character GUID string (32
                    ' hex digits plus 4 hyphens), depending on how IDs are stored. Anything else,
                    ' including no row, counts as not found.
                    If TypeOf ExistingID Is Byte() AndAlso CType(ExistingID, Byte()).Length = 16 Then
                        ExistingID = New Guid(CType(ExistingID, Byte()))
                    ElseIf TypeOf ExistingID Is String AndAlso CType(ExistingID, String).Length = 36 Then
                        ExistingID = New Guid(CType(ExistingID, String))
                    Else
                        ExistingID = Nothing
                    End If

                    ' On a match the object adopts the existing row's ID. It is then serialized
                    ' again so the stored blob holds that ID rather than the one generated above.
                    If TypeOf ExistingID Is Guid Then
                        Dim idSearchValue As Guid = ExistingID
                        Cmd.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, idSearchValue.ToString, idSearchValue)
                        Descriptor.OnSetObjectID(idSearchValue, obj)
                        If Descriptor._rowIDMember IsNot Nothing Then
                            If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                                CType(Descriptor._rowIDMember, FieldInfo).SetValue(obj, idSearchValue)
                            ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                                CType(Descriptor._rowIDMember, PropertyInfo).SetValue(obj, idSearchValue)
                            End If
                        End If
                        Cmd.Parameters("ObjBlob").Value = Descriptor.Serializer.ToBytes(obj)
                        Cmd.CommandText = $"update OBJTBL_{_tableName} set ObjBlob=@ObjBlob, {String.Join(", ", Descriptor.IndexedMembers.Select(Function(__) $"{__.Name}=@{__.Name}"))} where ObjID=@ObjID;"
                        If Cmd.ExecuteNonQuery Then
                            dbTrans.Commit()
                            Return idSearchValue
                        End If
                    End If
                Next
                ' If no multi-member set matched, the single unique members are checked next.
                GoTo CheckList
            ElseIf Descriptor.UniqueIndexMembers.Count Then
CheckList:
                ' Unique members are joined with OR, because a match on any single unique column
                ' means the row already exists. ExecuteScalar takes the first ObjID returned.
                Cmd.CommandText = $"select ObjID from OBJTBL_{_tableName} where {String.Join(" OR ", Descriptor.UniqueIndexMembers.Select(Function(__) $"{__.Name}=@{__.Name}"))}"

                Dim ExistingID = Cmd.ExecuteScalar
                If TypeOf ExistingID Is Byte() AndAlso CType(ExistingID, Byte()).Length = 16 Then
                    ExistingID = New Guid(CType(ExistingID, Byte()))
                ElseIf TypeOf ExistingID Is String AndAlso CType(ExistingID, String).Length = 36 Then
                    ExistingID = New Guid(CType(ExistingID, String))
                Else
                    ExistingID = Nothing
                End If

                If TypeOf ExistingID Is Guid Then
                    Dim idSearchValue As Guid = ExistingID
                    Cmd.Parameters("ObjID").Value = If(Descriptor.StoreObjIDAsText, idSearchValue.ToString, idSearchValue)
                    Descriptor.OnSetObjectID(idSearchValue, obj)
                    If Descriptor._rowIDMember IsNot Nothing Then
                        If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                            CType(Descriptor._rowIDMember, FieldInfo).SetValue(obj, idSearchValue)
                        ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                            CType(Descriptor._rowIDMember, PropertyInfo).SetValue(obj, idSearchValue)
                        End If
                    End If
                    Cmd.Parameters("ObjBlob").Value = Descriptor.Serializer.ToBytes(obj)
                    Cmd.CommandText = $"update OBJTBL_{_tableName} set ObjBlob=@ObjBlob, {String.Join(", ", Descriptor.IndexedMembers.Select(Function(__) $"{__.Name}=@{__.Name}"))} where ObjID=@ObjID;"
                    If Cmd.ExecuteNonQuery Then
                        dbTrans.Commit()
                        Return idSearchValue
                    Else
                        Return Guid.Empty
                    End If
                End If
                ' This is reached only when unique members exist but none matches an existing row,
                ' after the insert has already failed to add one.
                Throw New KeyNotFoundException("Unable to update the object.  Could not find an existing object and adding as new fails as well.")
            End If
        End Using
    End Function

    Public Function AddOrUpdate(ObjID As Guid?, obj As T) As Guid
        Return AddOrUpdate(obj, ObjID, False)
    End Function

    ''' <summary>
    ''' Adds a new user-defined function to this table to be called within queries
    ''' </summary>
    ''' <param name="f">The <see cref="TableFunction"/> object to add</param>
    ''' <remarks>This function is useful if you need to add a function to the table to be called within queries.  For instance, if
    ''' an attribute is created to generate a column in the table and that column requires some form of processing that SQLite can not
    ''' do natively.  This function allows you to add your own .NET processing code to SQLite to run within a custom-defined function.</remarks>
    Public Sub AddTableFunction(f As TableFunction)
        ' Registration is delegated to the store, which keys functions by this table. OnUpdate
        ' uses the same mechanism with the name "on_update_trigger".
        _store.AddTableFunction(Me, f)
    End Sub

    ''' <summary>
    ''' Returns the number of rows deleted. The commit sits in Finally, so it also runs when the
    ''' delete throws.
    ''' </summary>
    Public Function Clear() As Integer
        Using dbTrans = _store.CN.BeginTransaction(IsolationLevel.ReadCommitted)
            Try
                Using cmd = _store.CN.CreateCommand
                    cmd.Transaction = dbTrans
                    cmd.CommandText = $"delete from OBJTBL_{_tableName}"
                    Return cmd.ExecuteNonQuery
                End Using
            Finally
                dbTrans.Commit()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Runs on file-system events. It wakes the processor only while the processor is waiting, then
    ''' clears the flag so later events are ignored until the processor waits again.
    ''' </summary>
    Private Sub ConcurrentWriteNotification(s As Object, e As FileSystemEventArgs)
        If Not _concurrentWriteProcessorWaiting Then Return

        SyncLock _ccwLocker
            Monitor.Pulse(_ccwLocker)
        End SyncLock
        _concurrentWriteProcessorWaiting = False
    End Sub

    ''' <summary>
    ''' Loops for as long as ConcurrentWrites stays on. Each pass waits for a pulse, polling every 5
    ''' seconds, then inserts every cached file under _ccwLocker.
    ''' </summary>
    Private Sub ConcurrentWriteProcessor()
        While Me.ConcurrentWrites
            SyncLock _ccwLocker
                While _concurrentWriteProcessorWaiting
                    ' Monitor.Wait returns True when pulsed and False on the 5-second timeout. A
                    ' timeout re-checks the waiting flag, which the notification handler may
                    ' already have cleared.
                    If Monitor.Wait(_ccwLocker, 5000) Then Exit While
                End While

                ' Turning ConcurrentWrites off while the processor waits ends the thread here
                ' without processing files.
                If Not Me.ConcurrentWrites Then Return

                For Each fFile In _concurrentCachePath.GetFiles("*.add")
                    ' A zero-length file is skipped because its bytes may not be written yet. It
                    ' is deleted only once it has been untouched for more than 30 seconds.
                    If fFile.Length = 0 Then
                        If (Date.Now.Subtract(fFile.LastWriteTime).TotalSeconds > 30) Then
                            fFile.Delete()
                        End If
                        Continue For
                    End If
                    Dim fileData = Descriptor.Serializer.FromBytes(File.ReadAllBytes(fFile.FullName))
                    Dim objID = New Guid(Path.GetFileNameWithoutExtension(fFile.Name))
                    ' Passing False forces the direct insert path, so this call cannot write
                    ' another cache file. The file name supplies the ID returned earlier by the
                    ' concurrent Add.
                    Me.Add(fileData, objID, False)

                    If Descriptor._rowIDMember IsNot Nothing Then
                        If Descriptor._rowIDMember.MemberType = MemberTypes.Field Then
                            CType(Descriptor._rowIDMember, FieldInfo).SetValue(fileData, objID)
                        ElseIf Descriptor._rowIDMember.MemberType = MemberTypes.Property Then
                            CType(Descriptor._rowIDMember, PropertyInfo).SetValue(fileData, objID)
                        End If
                    End If
                    ' The file is deleted only after its insert returns. An exception from the
                    ' insert leaves the file in place.
                    fFile.Delete()
                Next
                ' Setting the flag puts the next pass back into the timed wait until the next file
                ' notification or timeout.
                _concurrentWriteProcessorWaiting = True
            End SyncLock
        End While
    End Sub
    ''' <summary>
    ''' Determines whether the item is contained in the table, or not
    ''' </summary>
    ''' <param name="item">The item to be checked</param>
    ''' <returns>True if the item exists and found within the table, false otherwise</returns>
    ''' <remarks>This function builds a SQL command to check the database and as such <u>only</u> members marked as an index will be
    ''' checked.  This function compares specific column values and can also use any defined relationships to define the scope of the 
    ''' comparison.</remarks>
    Public Function Contains(item As T) As Boolean
        ' Each indexed member that has a value adds an equality condition and a matching
        ' parameter. Members without a value are left out, so they do not limit the match.
        Dim whereCommand As New StringBuilder
        Dim parameters As New List(Of (String, Object))
        For Each _member In Descriptor.IndexedMembers
            If _member.MemberType = MemberTypes.Property Then
                Dim v = CType(_member, PropertyInfo).GetValue(item)
                If v Is Nothing OrElse (TypeOf v Is String AndAlso v = "") Then Continue For
                whereCommand.Append($"{_member.Name}=@{_member.Name} and ")
                parameters.Add((_member.Name, v))
            ElseIf _member.MemberType = MemberTypes.Field Then
                Dim v = CType(_member, FieldInfo).GetValue(item)
                ' Fields are also skipped when they hold an empty list, a check the property
                ' branch above does not make.
                If v Is Nothing OrElse (TypeOf v Is String AndAlso v = "") OrElse (TypeOf v Is IList AndAlso CType(v, IList).Count = 0) Then Continue For
                whereCommand.Append($"{_member.Name}=@{_member.Name} and ")
                parameters.Add((_member.Name, v))
            End If
        Next
        ' With no conditions every row matches, so the result is whether the table has any rows.
        If whereCommand.Length = 0 Then Return GetItemIDs.Count > 0
        ' This removes the last four characters of the trailing " and ". For example,
        ' "Name=@Name and " becomes "Name=@Name ".
        whereCommand.Length -= 4
        ' The built condition and its name-value pairs go to the Contains overload that takes a
        ' WHERE clause and parameters.
        Return Contains(whereCommand.ToString, parameters.ToArray)
    End Function

End Class

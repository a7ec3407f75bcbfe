''' <summary>
''' Wraps a folder's MAPI table and serves it as typed rows of RowType, with sorting, positioning,
''' batched iteration, restriction-based search and change notifications. IterateRows and Find set
''' the folder's InCall flag and touch its last-use time, then clear the flag in Finally blocks that
''' run only when the enumeration completes or its enumerator is disposed. Notifications go through
''' one AdviseSink at a time, and its events are raised again as ContentsChanged with the tag stored
''' for that connection id. Dispose stops notifications, disposes the table and removes it from the
''' store's connected-table list, then disposes the modify-table interface.
''' </summary>
Public Class FolderTable(Of RowType As Mapi.NET.Wrappers.ITableRow)

    Implements IFolderTable


    ''' <summary>
    ''' The tag argument is the object that was passed to StartNotifications for the connection that
    ''' fired.
    ''' </summary>
    Public Event ContentsChanged(Notification As Structs.NOTIFICATION_TABLE, tag As Object) Implements IFolderTable.ContentsChanged

    Private _table As COM.IMAPITable
    ''' <summary>
    ''' Disposed together with the table in Dispose when not already closed.
    ''' </summary>
    Private _iemt As COM.IExchangeModifyTable
    Private _folder As Folder
    ''' <summary>
    ''' Picks which of Folder's row-request counts the parameterless IterateRows uses, through
    ''' ranges of the enum.
    ''' </summary>
    Private _tableType As FolderTableTypes


    Public ReadOnly Property TableID As Guid Implements IFolderTable.TableID

    ''' <summary>
    ''' Holds the last order given to SortTable; a Sort passed to Find is applied to the table but
    ''' is not stored here.
    ''' </summary>
    Private _sorts As IEnumerable(Of Structs.SSortOrder)
    Public ReadOnly Property Sorts As IEnumerable(Of Structs.SSortOrder)
        Get
            Return _sorts
        End Get
    End Property

    ''' <summary>
    ''' Used by Find as the default column set when the caller names no properties.
    ''' </summary>
    Public ReadOnly Property Columns As IEnumerable(Of Tags)

    ''' <summary>Sorts the table by the properties specified. Only 2 Sort properties are allowed.</summary>
    Public Sub SortTable(sorts As IEnumerable(Of Structs.SSortOrder))
        ' The native sort set is built from the stored order, applied, and the cursor is rewound
        ' to the start; the buffer is freed only after SortTable has consumed it.
        _sorts = sorts
        Dim SortOrder As Structs.SSortOrderSet = Structs.SSortOrderSet.Create(_sorts)
        _table.SortTable(SortOrder, Flags.SortTableFlags.None)
        _table.SeekRow(Enums.Bookmarks.Beginning, 0, 0)
        Unmanaged.MapiFreeBuffer(SortOrder)
    End Sub

    ''' <summary>
    ''' returns the count of the items in the table
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Dim r As Structs.HResult
            Dim out As Integer
            r = _table.GetRowCount(out)
            ' A failed query gives -1 instead of throwing, so callers that compare against zero
            ' treat a failure as a non-empty table.
            If r.Success Then Return out Else Return -1
        End Get
    End Property

    Public Sub UpdateLastUseOfInterface()
        _table.UpdateLastUseOfInterface()
    End Sub

    Public ReadOnly Property InCall As Boolean Implements IFolderTable.InCall
        Get
            Return _table.InCall
        End Get
    End Property

    Public ReadOnly Property LastUseOfInterface As DateTime Implements IFolderTable.LastUseOfInterface
        Get
            Return _table.LastUseOfInterface
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the current position in the table
    ''' </summary>
    ''' <value>a 
    ''' <see cref="UInteger"/>
    ''' 
    ''' </value>
    ''' <returns>a 
    ''' <see cref="UInteger"/>
    ''' 
    ''' </returns>
    Public Property Position As UInteger
        Get
            Dim r As Structs.HResult
            Dim out As Integer, cMids As Integer, cFwd As Integer
            r = _table.QueryPosition(out, cMids, cFwd)
            ' QueryPosition also returns a numerator and denominator, but only the current row
            ' index is used; a failure throws with the table's last error text.
            If r.Success Then Return out Else Throw r.GetException(AddressOf _table.GETLASTERROR, "")
        End Get
        Set(value As UInteger)
            ' Only zero takes effect, by rewinding to the beginning; any other value leaves the
            ' cursor where it is.
            If value = 0 Then SetPositionStart()

        End Set
    End Property

    ''' <summary>
    ''' Moves the current position in the table by <paramref name="count"/>, 
    '''
    ''' </summary>
    ''' <param name="count">
    ''' The positive bias to move in from the <see cref="Position"/> 
    ''' to move backward (-1) from the current position seek positive 1
    ''' </param>
    ''' 
    ''' 
    ''' <returns>A 
    ''' <see cref="Enums.Mapi_Error"/>
    ''' 
    ''' </returns>
    Public Function MovePosition(count As Integer) As Enums.Mapi_Error
        ' An empty table needs no seek, so it reports success at once.
        If Me.Count = 0 Then Return Enums.Mapi_Error.SUCCESS
        Dim targetRowPosition As Long = Position + count
        Dim r As Structs.HResult
        Dim pcRowsSought As Integer
        ' Jumps of more than 50 rows seek by fraction first, then correct exactly. For example, at
        ' row 10 with count 100 in a 1000-row table, SeekRowApprox(110, 1000) lands near 110; if
        ' Position then reads 108, SeekRow moves the remaining +2 from the current row.
        If count > 50 Then
            r = _table.SeekRowApprox(Position + count, Me.Count)
            If Not r.Success Then Throw r.GetException(AddressOf _table.GETLASTERROR, "")
            ' Position is queried again after the approximate seek, so no exact seek is issued
            ' when the approximation hit the target.
            If targetRowPosition = Position Then Return Enums.Mapi_Error.SUCCESS
            r = _table.SeekRow(Enums.Bookmarks.Current, CInt(targetRowPosition - Position), pcRowsSought)
            If Not r.Success Then Throw r.GetException(AddressOf _table.GETLASTERROR, "")
        Else
            ' Short and backward moves seek relative to the current row; the count of rows
            ' actually moved is returned in pcRowsSought but not checked.
            r = _table.SeekRow(Enums.Bookmarks.Current, count, pcRowsSought)
            If Not r.Success Then Throw r.GetException(AddressOf _table.GETLASTERROR, "")
        End If
    End Function

    ''' <summary>
    ''' a Convenience method to set the position to the start of the table
    ''' It simply passes 0 and BOOKMARK_BEGINNING to the SeekRow Method see <see cref="COM.IMAPITable.SeekRow(Enums.Bookmarks, Integer, ByRef Integer)"/>
    ''' Returns a <see cref="Enums.Mapi_Error"/>
    ''' </summary>

    Public Function SetPositionStart() As Enums.Mapi_Error

        Return _table.SeekRow(Enums.Bookmarks.Beginning, 0, 0)

    End Function

    ''' <summary>
    ''' A Convenience method to set the position to the end of the table
    ''' It simply passes 0 and BOOKMARK_END to the SeekRow Method see <see cref="COM.IMAPITable.SeekRow(Enums.Bookmarks, Integer, ByRef Integer)"/>
    ''' </summary>
    ''' 
    ''' <returns>a 
    ''' <see cref="Enums.Mapi_Error"/>
    ''' 
    ''' </returns>
    Public Function SetPositionEnd() As Enums.Mapi_Error
        Return _table.SeekRow(Enums.Bookmarks.End, 0, 0)
    End Function

    Private adviseSink As Wrappers.AdviseSink
    ''' <summary>
    ''' Maps each advise connection id to the tag given to StartNotifications, so tableNotify can
    ''' hand it back with each event.
    ''' </summary>
    Private notificationTags As Dictionary(Of Integer, Object)
    Public Sub StartNotifications(Optional tag As Object = Nothing) Implements IFolderTable.StartNotifications
        _folder.UpdateLastUseOfInterface()
        Dim r As Structs.HResult
        Dim conectionid As Integer
        ' An existing sink is unadvised first, so each instance keeps a single active
        ' subscription.
        If adviseSink IsNot Nothing Then StopNotifications()
        adviseSink = New Mapi.NET.Wrappers.AdviseSink()
        r = _table.Advise(Flags.AdviseFlags.MAPI_ERRORS_RETURNED, adviseSink, conectionid)
        If r.Success Then
            Dim crWorkaround As Integer
            ' The row count is read right after a successful Advise and the value is discarded.
            _table.GetRowCount(crWorkaround)
            adviseSink.ConnectionID = conectionid
        Else
            Throw r.GetException(AddressOf _table.GETLASTERROR, "")
        End If
        ' Stored before the handler is attached, so the first notification can find its tag; an
        ' earlier entry under the same id is overwritten.
        notificationTags(conectionid) = tag
        AddHandler adviseSink.TableNotification, AddressOf tableNotify
    End Sub
    Private Sub tableNotify(n As Structs.NOTIFICATION_TABLE, connectionId As Integer)
        _folder.UpdateLastUseOfInterface()

        ' The connection id supplied by the sink selects the tag returned with the event.
        RaiseEvent ContentsChanged(n, notificationTags(connectionId))
    End Sub


    Public Sub StopNotifications() Implements IFolderTable.StopNotifications

        _folder.UpdateLastUseOfInterface()

        If adviseSink IsNot Nothing Then
            ' The Unadvise result is ignored and the sink is dropped either way; the tag entry
            ' stays in notificationTags.
            If _table.Unadvise(adviseSink.ConnectionID).Success Then

            End If
            adviseSink = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first call, so later calls skip all cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If adviseSink IsNot Nothing Then
                    StopNotifications()
                End If
                If _table IsNot Nothing AndAlso Not _table.IsClosed Then
                    _table.Dispose()
                    ' Removal from the store's list happens after the table is disposed, and any
                    ' exception from Remove is swallowed.
                    If _folder.Store._connectedTables.Contains(_table) Then
                        Try
                            _folder.Store._connectedTables.Remove(_table)
                        Catch ex As Exception

                        End Try
                    End If
                End If

                If _iemt IsNot Nothing AndAlso Not _iemt.IsClosed Then
                    _iemt.Dispose()
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
    ''' <summary>
    ''' Explicit interface member that forwards to the public method.
    ''' </summary>
    Private Sub IFolderTable_UpdateLastUseOfInterface() Implements IFolderTable.UpdateLastUseOfInterface
        UpdateLastUseOfInterface()

    End Sub
#End Region

    ''' <summary>
    ''' Returns a customtype based on the Interface IMapiToDataDictionary and 
    ''' its interfaces and class attributes
    ''' </summary>
    ''' <returns>T</returns>
    ''' 
    Public Iterator Function IterateRows(Optional FromCurrentPosition As Boolean = False) As IEnumerable(Of RowType)
        ' Every branch of the Select replaces this default. The enum ranges decide the branch:
        ' Contents through DeletedAssociatedContents use the contents count, DeletedFolders
        ' through HierarchySubtree use the hierarchy count, and all other types use the
        ' permissions count.
        Dim rowRequestCount As Integer = 20
        Select Case _tableType
            Case FolderTableTypes.Contents To FolderTableTypes.DeletedAssociatedContents
                rowRequestCount = Folder.__contentsTableRowRequestCount
            Case FolderTableTypes.DeletedFolders To FolderTableTypes.HierarchySubtree
                rowRequestCount = Folder.__hierarchyTableRowRequestCount
            Case Else
                rowRequestCount = Folder.__permissionsTableRowRequestCount
        End Select
        For Each row In IterateRows(rowRequestCount, FromCurrentPosition)
            Yield row
        Next

    End Function

    Public Iterator Function IterateRows(RowRequestCount As Integer, Optional FromCurrentPosition As Boolean = False) As IEnumerable(Of RowType)
        _folder.UpdateLastUseOfInterface()

        Dim rsr As Structs.HResult

        ' InCall is raised before the Try and cleared in Finally; an enumeration abandoned without
        ' disposing its enumerator leaves it set.
        _folder.IMapiFolder.InCall = True

        Try
            Dim queryFlags As Flags.GetContentsTableFlags = 0
            If _folder.StoreSupportsUnicode Then queryFlags = queryFlags Or Flags.GetContentsTableFlags.Unicode
            If FromCurrentPosition Then
                ' The seek result is not checked; a zero seek from Current keeps the cursor where
                ' earlier calls left it.
                rsr = _table.SeekRow(Enums.Bookmarks.Current, 0, 0)
            Else
                rsr = _table.SeekRow(Enums.Bookmarks.Beginning, 0, 0)
            End If

            Dim lpRows As RowType()
            Dim r = _table.QueryRows(RowRequestCount, Flags.QueryRowsFlags.None, lpRows)
            Dim lppList As RowType()
            ' Rows are pulled in batches until a query fails or comes back empty. With 45 rows and
            ' a batch of 20, the batches are 20, 20 and 5, and then an empty batch ends the loop.
            Do Until Not r.Success

                lppList = lpRows
                For Each lpList In lppList
                    Yield lpList
                Next
                r = _table.QueryRows(RowRequestCount, Flags.QueryRowsFlags.None, lpRows)
                If lpRows.Length = 0 Then
                    Exit Do
                End If
            Loop
        Finally
            _folder.UpdateLastUseOfInterface()
            _folder.IMapiFolder.InCall = False
        End Try
    End Function

    Public Iterator Function Find(ByVal restriction As Wrappers.Restrictions.RestrictionBuilder, ByVal ParamArray PropsToGet() As Tags) As IEnumerable(Of RowType)
        For Each row In Find(restriction, Nothing, PropsToGet.AsEnumerable)
            Yield row
        Next
    End Function

    Public Iterator Function Find(ByVal restriction As Wrappers.Restrictions.RestrictionBuilder, ByVal Sort As Structs.SSortOrderSet, ByVal ParamArray PropsToGet() As Tags) As IEnumerable(Of RowType)
        For Each row In Find(restriction, Sort, PropsToGet.AsEnumerable)
            Yield row
        Next
    End Function
    Public Iterator Function Find(restriction As Wrappers.Restrictions.RestrictionBuilder, Optional PropsToGet As IEnumerable(Of Tags) = Nothing) As IEnumerable(Of RowType)
        For Each row In Find(restriction, Nothing, PropsToGet.AsEnumerable)
            Yield row
        Next
    End Function

    Public Iterator Function Find(restriction As Wrappers.Restrictions.RestrictionBuilder, Sort As Structs.SSortOrderSet, Optional PropsToGet As IEnumerable(Of Tags) = Nothing) As IEnumerable(Of RowType)


        _folder.UpdateLastUseOfInterface()

        Dim lpRes As Structs.LPSRestriction

        Dim r As Structs.HResult = Nothing
        Dim queryFlags As Flags.GetContentsTableFlags = 0


        _folder.IMapiFolder.InCall = True

        If restriction IsNot Nothing Then lpRes = restriction.ToMapiRestriction(IntPtr.Zero)

        Try
            If _folder.StoreSupportsUnicode Then queryFlags = queryFlags Or Flags.GetContentsTableFlags.Unicode

            ' Column choice: the caller's properties, else Columns, else the long-term entry id
            ' and object type alone.
            If If(PropsToGet, New Tags() {}).Count() = 0 Then
                PropsToGet = Columns

            End If

            If If(PropsToGet, New Tags() {}).Count() = 0 Then
                PropsToGet = {PropertyTags.PidTagLongTermEntryIdFromTable, PropertyTags.PidTagObjectType}

            End If
            ' The entry id and object type are always added when missing, so {Subject} becomes
            ' {Subject, LongTermEntryIdFromTable, ObjectType}.
            If Not PropsToGet.Any(Function(propTag) propTag = PropertyTags.PidTagLongTermEntryIdFromTable) Then
                PropsToGet = PropsToGet.Concat({PropertyTags.PidTagLongTermEntryIdFromTable})
            End If
            If Not PropsToGet.Any(Function(propTag) propTag = PropertyTags.PidTagObjectType) Then
                PropsToGet = PropsToGet.Concat({PropertyTags.PidTagObjectType})
            End If

            ' A failed SetColumns throws before any search starts.
            r = _table.SetColumns(PropsToGet, Flags.SetColumnsFlags.False)
            If Not r.Success Then Throw r.GetException(AddressOf _table.GETLASTERROR, "")
            If Sort IsNot Nothing Then
                ' This result is overwritten by the FindRow below without being checked.
                r = _table.SortTable(Sort, Flags.SortTableFlags.None)
            End If

            'Start finding rows
            r = _table.FindRow(lpRes, Enums.Bookmarks.Beginning, Flags.FindRowFlags.none)

            ' FindRow moves the cursor to the next matching row; QueryRows(1) reads that row and
            ' steps past it, so the next FindRow from Current starts after it. The loop ends when
            ' FindRow fails, which is how the search runs out of matches.
            While r.Success
                Dim rowList As RowType()

                r = _table.QueryRows(1, Flags.QueryRowsFlags.None, rowList)

                If r.Success Then

                    ' An empty read yields nothing and searches again from the current row.
                    If rowList.Length = 0 Then
                        r = _table.FindRow(lpRes, Enums.Bookmarks.Current, Flags.FindRowFlags.none)
                        Continue While
                    End If

                Else
                    ' A failed read throws, unlike a failed FindRow, which just ends the loop.
                    Throw r.GetException(AddressOf _table.GETLASTERROR, "")
                End If
                Yield rowList.First
                r = _table.FindRow(lpRes, Enums.Bookmarks.Current, Flags.FindRowFlags.none)

            End While
        Finally
            ' Frees the native restriction and clears InCall once the enumeration completes or its
            ' enumerator is disposed.
            lpRes.Release()
            _folder.IMapiFolder.InCall = False
            _folder.UpdateLastUseOfInterface()
        End Try
    End Function

End Class

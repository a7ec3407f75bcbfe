Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Wrappers

Namespace COM
Partial Public Class IMAPITable
    ''' <summary>All rows of the table, read RowRequestCount at a time.</summary>
    Default Public ReadOnly Property Item(RowRequestCount As Integer) As MapiTable(Of TableRow)
        Get
            Return AsMapiTable(RowRequestCount)
        End Get
    End Property
    ''' <summary>All rows of the table with the given columns.</summary>
    Default Public ReadOnly Property Item(Column As Tags, ParamArray MoreColumns() As Tags) As MapiTable(Of TableRow)
        Get
            ' The first column is required, so at least one column is always requested. Example:
            ' t(A, B, C) requests the columns A, B and C in that order.
            Return QuerryAllRows({Column}.Concat(MoreColumns).ToArray)
        End Get
    End Property

    Public Function QuerryAllRows(ParamArray Columns() As Tags) As MapiTable(Of TableRow)
        Return MapiTable(Of TableRow).FromIMAPITable(Me, Columns)
    End Function

    Public Function SetColumns(Props As IEnumerable(Of Tags), Flags As SetColumnsFlags) As HResult
        lastUse = DateTime.Now
        ' A Nothing Props is passed as Nothing, not as an empty array. Any other sequence is
        ' enumerated once by ToArray.
        Return __SetColumns(Me, Props?.ToArray, Flags)
    End Function

    Public Function QueryColumns(Flags As QueryColumnsFlags, ByRef Columns() As Tags) As HResult
        lastUse = DateTime.Now
        Return __QueryColumns(Me, Flags, Columns)
    End Function

    Public Function GetRowCount(ByRef Count As Integer) As HResult
        lastUse = DateTime.Now
        ' The flags argument of the native call is always 0.
        Return __GetRowCount(Me, 0, Count)
    End Function

    Public Function SeekRow(Origin As Bookmarks, RowCount As Integer, ByRef RowsSought As Integer) As HResult
        lastUse = DateTime.Now
        Return __SeekRow(Me, Origin, RowCount, RowsSought)
    End Function

    Public Function SeekRowApprox(Numerator As UInteger, Denominator As UInteger) As HResult
        lastUse = DateTime.Now
        ' Example: Numerator 1 with Denominator 2 asks for a position about halfway through the
        ' table.
        Return __SeekRowApprox(Me, Numerator, Denominator)
    End Function

    Public Function QueryPosition(ByRef Row As Integer, ByRef Numerator As Integer, ByRef Denominator As Integer) As HResult
        lastUse = DateTime.Now
        ' The native values are unsigned, and IFlags reinterprets each one, so a value above
        ' 2147483647 appears negative.
        Dim r, n, d As UInteger
        Dim hr = __QueryPosition(Me, r, n, d)
        Row = IFlags(r) : Numerator = IFlags(n) : Denominator = IFlags(d)
        Return hr
    End Function

    Public Function FindRow(Restriction As LPSRestriction, Origin As Bookmarks, Flags As FindRowFlags) As HResult
        lastUse = DateTime.Now
        Return __FindRow(Me, Restriction, Origin, Flags)
    End Function

    Public Function SortTable(Sort As SSortOrderSet, Flags As SortTableFlags) As HResult
        lastUse = DateTime.Now
        Return __SortTable(Me, Sort, Flags)
    End Function

    Public Function Advise(EventMask As AdviseFlags, AdviseSink As IMAPIAdviseSink, ByRef Connection As Integer) As HResult
        lastUse = DateTime.Now
        Return __Advise(Me, EventMask, AdviseSink, Connection)
    End Function

    Public Function Unadvise(Connection As Integer) As HResult
        lastUse = DateTime.Now
        Return __Unadvise(Me, Connection)
    End Function

    ''' <summary>
    ''' Reads up to RowCount rows from the cursor as T (built from each SRow) and frees the native
    ''' row set. Rows is never Nothing: an empty array means no more rows or a failure.
    ''' </summary>
    Public Function QueryRows(Of T As ITableRow)(RowCount As Integer, Flags As QueryRowsFlags, ByRef Rows As T()) As HResult
        lastUse = DateTime.Now
        Dim set_ As LPSRowSet
        Dim hr = __QueryRows(Me, RowCount, Flags, set_)
        ' Rows is reset before the check, so the caller never keeps rows from an earlier call.
        Rows = New T() {}
        If set_._ptr <> IntPtr.Zero Then
            Try
                ' Each SRow is passed to a constructor of T, which must exist or Activator throws.
                ' ToArray builds every row before the Finally frees the native row set.
                Rows = set_.RowSet.SRows.Select(Function(r) DirectCast(Activator.CreateInstance(GetType(T), New Object() {r}), T)).ToArray
            Finally
                __.FreeSRowsPTR(set_._ptr)
            End Try
        End If
        Return hr
    End Function
End Class
End Namespace

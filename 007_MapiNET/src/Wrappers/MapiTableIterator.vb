' Lazily streams every row of an IMAPITable in batches, optionally restricting the table to the
' requested columns first.
Imports Mapi.NET.Wrappers
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs

Namespace Wrappers
Public Module MapiTableIterator

    ''' <summary>
    ''' As an iterator, none of this body runs, including SetColumns, until enumeration starts. A
    ''' rowRequestCount of 0 becomes 20 rows per QueryRows call.
    ''' </summary>
    Public Iterator Function IterateRows(table As IMAPITable, rowRequestCount As Integer, ByVal ParamArray PropsToGet As Tags()) As IEnumerable(Of TableRow)

        If rowRequestCount = 0 Then rowRequestCount = 20

        If IsNothing(PropsToGet) = False AndAlso PropsToGet.Length > 0 Then
            Dim setCols As HResult = table.SetColumns(PropsToGet, 0)
            If Not setCols.Success Then Throw setCols(AddressOf table.GETLASTERROR, "")
        End If

        Dim seek As HResult = table.SeekRow(0, 0, 0)

        Dim items As TableRow()
        Dim qrows As HResult = table.QueryRows(rowRequestCount, 0, items)
        ' Enumeration ends when QueryRows fails or returns an empty batch. For example, 45 rows
        ' with a batch size of 20 yield 20, 20 and 5, and then the empty fourth query stops the
        ' loop.
        Do While qrows.Success
            For Each item In items
                Yield item
            Next
            qrows = table.QueryRows(rowRequestCount, 0, items)
            If items.Length = 0 Then Exit Do
        Loop
    End Function

End Module
End Namespace

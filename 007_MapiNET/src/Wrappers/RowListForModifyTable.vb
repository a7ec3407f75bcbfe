' Collects row operations, each a flag with its property values, in a managed list and flattens
' them into an unmanaged MAPI row-list buffer. Callers fill the list through Add, call ToLPRowList
' to build the buffer, and then call FreeMapiBuffer, which releases the block whose start address
' _ptr keeps after the build.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged

Namespace Wrappers
    Public Class RowListForModifyTable
        Implements IEnumerable(Of RowListItem)

        Private _ptr As IntPtr

        Private _list As List(Of RowListItem)

        Public Sub New()
            _list = New List(Of RowListItem)
        End Sub

        Public Sub Add(flags As RowEntryFlags, ParamArray props() As PropValue)
            _list.Add(New RowListItem(flags, props))
        End Sub

        Public Sub Add(flags As RowEntryFlags, rule As Rule)
            _list.Add(New RowListItem(flags, CType(rule, PropValue())))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Public Sub Clear()
            _list.Clear()
        End Sub

        Public Function ToLPRowList() As IntPtr
            ' Sizes a header of two pointer widths plus one RowEntry per item, reserving one entry
            ' when the list is empty; for example, 3 items on 64-bit need 16 + 3 * RowEntry.SizeOf
            ' bytes.
            Dim TotalSize As Integer = IntPtr.Size * 2 + RowEntry.SizeOf * IIf(_list.Count, _list.Count, 1)
            Debug.WriteLine("RowListForModifyTable.ToLPRowList...")
            MapiAllocateBuffer(TotalSize, _ptr)

            Dim origptr As IntPtr = _ptr
            Marshal.WriteInt32(_ptr, _list.Count)
            ' The count is only 32 bits wide, but the cursor moves a whole pointer width, so the
            ' entries begin at offset IntPtr.Size.
            _ptr += IntPtr.Size

            For rec = 0 To _list.Count - 1
                ' Each entry is written as 32-bit flags, then a 32-bit value count, then a pointer
                ' to that row's value array, in that order.
                Marshal.WriteInt32(_ptr, _list(rec).Operation)
                _ptr += 4

                Marshal.WriteInt32(_ptr, _list(rec).Properties.Length)
                _ptr += 4

                Dim PropValues As IntPtr
                MapiAllocateBuffer(SPropValue.SizeOf * _list(rec).Properties.Length, PropValues)
                Marshal.WriteIntPtr(_ptr, PropValues)
                _ptr += IntPtr.Size

                For i = 0 To _list(rec).Properties.Length - 1
                    ' Value i is placed at byte offset i * SPropValue.SizeOf inside the row's own
                    ' buffer.
                    _list(rec).Properties(i).WriteToBuffer(PropValues, SPropValue.SizeOf * i, True)
                Next
            Next
            ' Moves _ptr back from the end of the written data to the block start, so
            ' FreeMapiBuffer receives the address that was allocated.
            _ptr = origptr
            Return origptr
        End Function

        Public Sub FreeMapiBuffer()
            If _ptr <> IntPtr.Zero Then
                ' Releases the block only when the buffer manager tracks this address, and clears
                ' _ptr either way, so a repeated call does nothing.
                If Utils.Utils.MapiBuffers.ContainsKey(_ptr.ToInt64()) Then
                    Utils.Utils.MapiBuffers.Release(_ptr, Utils.BufferManager.ReleaseType.FreeRowList, False)
                End If
                _ptr = IntPtr.Zero
            End If
        End Sub

        Public Class RowListItem
            Public Operation As RowEntryFlags
            ''' <summary>
            ''' Must not be Nothing by the time ToLPRowList runs, because that method reads its
            ''' Length.
            ''' </summary>
            Public Properties As PropValue()

            Public Sub New()
            End Sub

            Public Sub New(op As RowEntryFlags, props() As PropValue)
                Operation = op
                Properties = props
            End Sub
        End Class

        Public Function GetEnumerator() As IEnumerator(Of RowListItem) Implements IEnumerable(Of RowListItem).GetEnumerator
            Return _list.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class
End Namespace

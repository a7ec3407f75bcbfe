' Converts between a managed list of property-value rows and unmanaged MAPI address-list buffers,
' in both directions. FromMapiBuffer reads a leading count and then walks fixed-size entries,
' copying each entry's values into one managed row. ToLPAdrList and ToMapiBuffer each allocate
' with MapiAllocateBuffer, keep the start of the block in _ptr and return it. FreeMapiBuffer
' releases whatever _ptr holds, so it should be called once the unmanaged buffer is no longer
' needed.
#Region "Imports"

Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils
Imports System.Runtime.InteropServices

#End Region

Namespace Wrappers

    Public Class AddressList
        Inherits List(Of PropValue())
        ''' <summary>
        ''' Start of the block most recently allocated by ToLPAdrList or ToMapiBuffer, or zero once
        ''' released.
        ''' </summary>
        Private _ptr As IntPtr


        Public Shared Function FromMapiBuffer(buffer As IntPtr) As AddressList
            Dim list = CType(buffer, LPADRList)
            Dim result As New AddressList
            Dim offset = 0

            ' The count is read as 32 bits, but the entries start IntPtr.Size bytes in, so in a
            ' 64-bit process the first entry sits at offset 8 and each later one is
            ' ADREntry.SizeOf further on; a count of zero yields an empty list.
            Dim len = Marshal.ReadInt32(buffer)

            offset += IntPtr.Size

            For i As Integer = 0 To [len] - 1

                Dim rows = CType(buffer + offset, SRow)

                ' The upper bound ValueCount - 1 gives ValueCount elements, so an entry with no
                ' values gives an empty row.
                Dim row As PropValue() = New PropValue(rows.Values.ValueCount - 1) {}

                For j As Integer = 0 To rows.Values.ValueCount - 1

                    row(j) = rows.Values.Props(j)

                Next

                result.Add(row)

                offset += ADREntry.SizeOf

            Next

            Return result
        End Function

        Public Function ToLPAdrList() As IntPtr
            Dim totalSize As Integer = IntPtr.Size + (Marshal.SizeOf(GetType(Structs.RowEntry)) * Me.Count)
            Debug.WriteLine("AddressList.ToLPRowList...")

            MapiAllocateBuffer(totalSize, _ptr)

            Dim ptrres = _ptr


            ' The header is a count padded to IntPtr.Size, matching the layout FromMapiBuffer
            ' reads.
            Marshal.WriteInt32(_ptr, Me.Count)

            _ptr += +IntPtr.Size

            ' Each entry is a 4-byte zero, a 4-byte value count and a pointer to that row's own
            ' SPropValue block, so in a 64-bit process one entry takes 16 bytes.
            For i As Integer = 0 To Me.Count - 1
                Marshal.WriteInt32(_ptr, +0)
                _ptr += +4

                Marshal.WriteInt32(_ptr, Me.Item(i).Length)
                _ptr += +4

                Dim LpSpropValues As IntPtr
                MapiAllocateBuffer(SPropValue.SizeOf * Me.Item(i).Length, LpSpropValues)

                Marshal.WriteIntPtr(_ptr, LpSpropValues)
                _ptr += +IntPtr.Size

                For j As Integer = 0 To Me.Item(i).Length - 1
                    ' Value j goes at SPropValue.SizeOf * j inside the row's block, not inside the
                    ' main buffer.
                    Me.Item(i)(j).WriteToBuffer(LpSpropValues, SPropValue.SizeOf * j, True)
                Next


            Next
            ' _ptr was advanced while writing; it is reset so that FreeMapiBuffer releases the
            ' block from its start.
            _ptr = ptrres

            Return ptrres
        End Function

        Public Function ToMapiBuffer(ByRef propBufs As List(Of IntPtr)) As IntPtr

            Dim hr As Enums.Mapi_Error

            hr = MapiAllocateBuffer(IntPtr.Size + Me.Count * ADREntry.SizeOf, _ptr)

            ' A Nothing propBufs is replaced by an empty list, which this method does not fill.
            If propBufs Is Nothing Then propBufs = New List(Of IntPtr)

            ' When allocation fails, nothing is written and the current value of _ptr is returned.
            If Not hr = Mapi_Error.Success Then

            Else
                Marshal.WriteInt32(_ptr, Me.Count)
                Dim iOffset As Integer = IntPtr.Size

                For Each adrList In Me

                    ' Each row goes through the conversion to ADREntry and is copied in at a
                    ' stride of ADREntry.SizeOf.
                    Dim adr = CType(adrList, ADREntry)
                    Marshal.StructureToPtr(adr, _ptr + iOffset, False)
                    iOffset += ADREntry.SizeOf

                Next


            End If

            Return _ptr
        End Function

        ''' <summary>
        ''' Lets callers pass the values of a row directly, without building an array first.
        ''' </summary>
        Public Overloads Sub Add(ParamArray props As PropValue())
            MyBase.Add(props)
        End Sub


        Public Shared Widening Operator CType(list As PropValue()()) As AddressList


            Dim result As New AddressList

            For Each item As PropValue() In list
                result.Add(item)
            Next

            Return result

        End Operator

        Public Sub FreeMapiBuffer()
            If _ptr <> 0 Then
                Utils.MapiBuffers.Release(_ptr, Utils.BufferManager.ReleaseType.FreeSRows, True)

                ' Zeroing the field turns a second call into a no-op.
                _ptr = 0

            End If
        End Sub

    End Class

End Namespace

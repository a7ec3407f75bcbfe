' Presents a Message's attachments as a list that queries the message's attachment table on each
' call rather than holding a cache. Count, Clear and enumeration read the table fresh. Add creates
' an attachment, the indexer opens one read-only, and Remove deletes by number and saves the
' message straight away. The enumerator takes a snapshot of the attachment numbers when it is
' created and opens a modifiable Attachment each time Current is read. RemoveAt and the default
' indexer take attachment numbers, not list positions.
Imports System.Collections.Generic
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers
Imports Mapi.NET.COM, Mapi.NET.Flags, Mapi.NET.Tags

Public Class Attachments
    Implements IList(Of Attachment)

    ''' <summary>
    ''' Parent message; every operation goes through its IMessage.
    ''' </summary>
    Private _msg As Message

    Friend Sub New(msg As Message)
        _msg = msg
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Attachment) Implements IEnumerable(Of Attachment).GetEnumerator
        Return New Enumerator(Me)
    End Function

    Private Function System_Collections_IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Sub ICollection_Add(item As Attachment) Implements ICollection(Of Attachment).Add

    End Sub
    ''' <summary>
    ''' Creates a new attachment on the message and wraps it. Nothing is saved here, so the caller
    ''' sets the properties and saves both the attachment and the message.
    ''' </summary>
    Public Function Add() As Attachment
        Dim num As Integer
        Dim att As IAttach


        Dim hr = _msg.IMessage.CreateAttach(, , num, att)
        If hr.Success Then
            Return New Attachment(att, _msg)
        Else
            Throw hr(Nothing, "")
        End If
    End Function
    Public Sub Clear() Implements ICollection(Of Attachment).Clear
        Clear(True)
    End Sub
    ''' <summary>
    ''' Deletes every attachment listed in the table by its PR_ATTACH_NUM. A failed delete is passed
    ''' over and the loop goes on. If the table cannot be read, nothing is deleted and no exception
    ''' is raised. The parameterless Clear always saves the message afterwards.
    ''' </summary>
    Public Sub Clear(SaveChanges As Boolean)
        Dim table As IMAPITable = Nothing
        Try


            Dim flags As GetAttachmentTableFlags = GetAttachmentTableFlags.None Or GetAttachmentTableFlags.USE_UNICODE
            Dim hr = _msg.IMessage.GetAttachmentTable(flags, table)
            If hr.Success Then
                Dim Tab = MapiTable(Of TableRow).FromIMAPITable(table, PR_ATTACH_NUM)
                For Each row In Tab
                    hr = _msg.IMessage.DeleteAttach(row.Int32Prop(PR_ATTACH_NUM), Nothing, Nothing, Nothing)
                    If hr.Success Then
                    Else
                    End If
                Next
                If SaveChanges Then
                    _msg.SaveChanges(False)
                End If
            End If
        Finally
            ' Releases the table even when a delete or the save throws.
            If table IsNot Nothing Then
                table.Dispose()
            End If
        End Try
    End Sub
    Private Function ICollection_Contains(item As Attachment) As Boolean Implements ICollection(Of Attachment).Contains

    End Function

    Private Sub ICollection_CopyTo(array() As Attachment, arrayIndex As Integer) Implements ICollection(Of Attachment).CopyTo

    End Sub

    ''' <summary>
    ''' Counts the table rows read with the PR_ATTACH_NUM column. Using releases the table even
    ''' though Return leaves the block, and a failed table request throws.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements ICollection(Of Attachment).Count
        Get
            Dim table As IMAPITable
            Dim flags As GetAttachmentTableFlags = GetAttachmentTableFlags.None Or GetAttachmentTableFlags.USE_UNICODE
            Dim hr = _msg.IMessage.GetAttachmentTable(flags, table)
            If hr.Success Then
                Using table
                    Return table(PR_ATTACH_NUM).Count
                End Using
            Else
                Throw hr(Nothing, "")
            End If
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of Attachment).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Deletes by the item's attachment number and saves the message at once. It returns True or
    ''' throws, and never returns False.
    ''' </summary>
    Public Function Remove(item As Attachment) As Boolean Implements ICollection(Of Attachment).Remove
        Dim hr = _msg.IMessage.DeleteAttach(item.AttachmentNumber, 0, Nothing, Nothing)
        If hr.Success Then
            _msg.SaveChanges(False)
            Return True
        Else
            Throw hr(Nothing, "")
        End If
    End Function
    Public Function Remove(AttachNum As Integer) As Boolean

        Dim hr = _msg.IMessage.DeleteAttach(AttachNum, 0, Nothing, Nothing)
        If hr.Success Then
            _msg.SaveChanges(False)
            Return True
        Else
            Throw hr(Nothing, "")
        End If
    End Function

    Private Function IList_IndexOf(item As Attachment) As Integer Implements IList(Of Attachment).IndexOf

    End Function

    Private Sub IList_Insert(index As Integer, item As Attachment) Implements IList(Of Attachment).Insert

    End Sub

    Private Property IList_Item(attachNum As Integer) As Attachment Implements IList(Of Attachment).Item
        Get
        End Get
        Set(value As Attachment)

        End Set
    End Property
    ''' <summary>
    ''' The argument is an attachment number, not a position. The attachment is opened read-only,
    ''' unlike the items the enumerator yields, which are opened with modify access.
    ''' </summary>
    Default Public ReadOnly Property Attachment(attachNum As Integer) As Attachment
        Get
            Dim att As IAttach
            Dim hr = _msg.IMessage.OpenAttach(attachNum, , OpenAttachFlags.ReadOnly, att)
            If hr.Success Then
                Return New Attachment(att, _msg)
            Else
                Throw hr(Nothing, "")
            End If
        End Get
    End Property

    ''' <summary>
    ''' The list index is passed on as an attachment number.
    ''' </summary>
    Private Sub IList_RemoveAt(index As Integer) Implements IList(Of Attachment).RemoveAt
        Remove(index)
    End Sub
    Friend Class Enumerator
        Implements IEnumerator(Of Attachment)

        Private _attachments As Attachments
        ''' <summary>
        ''' Attachment numbers captured when the enumerator is built. Attachments added or deleted
        ''' afterwards are not reflected.
        ''' </summary>
        Private _nums As List(Of Integer)
        Public ReadOnly Property Current As Attachment Implements IEnumerator(Of Attachment).Current
            Get
                ' Opens a new Attachment on every read, so two reads of Current give two separate
                ' instances, each holding its own IAttach.
                Return New Attachment(_nums(_index), _attachments._msg)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Friend Sub New(atts As Attachments)
            _attachments = atts
            Dim table As COM.IMAPITable = Nothing
            Try


                Dim flags = GetAttachmentTableFlags.None Or GetAttachmentTableFlags.USE_UNICODE
                Dim hr = atts._msg.IMessage.GetAttachmentTable(flags, table)
                If hr.Success Then
                    Dim attachTable As MapiTable(Of AttachmentRow) = MapiTable(Of AttachmentRow).FromIMAPITable(table, PR_ATTACH_NUM)

                    _nums = attachTable.Select(Function(__) __.Number).ToList
                Else
                    ' Raises the failed HRESULT, passing the table's GETLASTERROR for extra error
                    ' detail.
                    Throw hr(AddressOf table.GETLASTERROR, "")
                End If
            Finally
                If table IsNot Nothing Then
                    table.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Starts before the first item. With three numbers, MoveNext moves _index to 0, 1 and 2
        ''' and returns True each time, then returns False once _index reaches 2.
        ''' </summary>
        Private _index = -1
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _index >= _nums.Count - 1 Then Return False
            _index += 1
            Return True
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _index = -1
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The enumerator holds no COM objects, so Dispose only sets the flag.
            If Not Me.disposedValue Then
                If disposing Then
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Class

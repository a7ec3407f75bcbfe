' Exposes a message's recipients as a list of Recipient objects, with every read and write going
' straight to the message's MAPI recipient table. Reads open the table with GetRecipientTable,
' copy rows out and dispose the table. Writes convert recipients to an LPADRList, pass it to
' ModifyRecipients with an add, modify or remove flag, free the list, then save the message. Items
' are found by Recipient_RowID rather than by position, so the indexer, RemoveAt and the indexer's
' setter all depend on row IDs.
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Wrappers

''' <summary>
''' Really just a helper to interact with the PR_MESSAGE_RECIPIENTS property.
''' </summary>
Public Class Recipients
    Implements IList(Of Recipient)

    ''' <summary>
    ''' Owning message; every member reaches the recipient table through its IMessage and commits
    ''' through its SaveChanges.
    ''' </summary>
    Private _msg As Message
    Friend Sub New(ByVal msg As Message)
        _msg = msg
    End Sub

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Recipient) Implements IEnumerable(Of Recipient).GetEnumerator
        Return New Enumerator(Me)
    End Function

    ''' <summary>
    ''' Copies the recipient rows into an array when constructed, so an enumeration already in
    ''' progress does not see later changes.
    ''' </summary>
    Friend Class Enumerator
        Implements IEnumerator(Of Recipient)
        Private _recips As TableRow()

        Friend Sub New(recips As Recipients)
            Dim T As IMAPITable
            Dim tableFlags As Flags.GetRecipientTableFlags = 0
            Dim h = recips._msg.IMessage.GetRecipientTable(tableFlags, T)
            If h.Success Then
                Using T
                    Me._recips = T(20).ToArray
                End Using
            Else
                ' A failed table open is raised as a MAPI exception, passing the message's
                ' GETLASTERROR as a delegate.
                Throw h.ToMapiExceptionNoParams(New Delegates.D_GETLASTERROR(AddressOf recips._msg.IMessage.GETLASTERROR))
            End If
        End Sub

        ''' <summary>
        ''' Starts at -1 so the first read of Current lands on row 0; Reset restores it.
        ''' </summary>
        Private _index = -1
        Public Overloads ReadOnly Property Current As Recipient Implements IEnumerator(Of Recipient).Current
            Get
                ' Reading Current is what moves the position forward; MoveNext leaves the index
                ' unchanged.
                _index += 1
                Return _recips(_index)
            End Get
        End Property
        Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' True while a row lies past the index: with 3 rows it is True at -1, 0 and 1 and
            ' False at 2.
            If _index >= _recips.Count - 1 Then
                Return False
            End If
            Return True
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _index = -1
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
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

    Public Sub Add(item As Recipient) Implements IList(Of Recipient).Add
        Add({item})
    End Sub
    Public Sub Add(ParamArray recips As Recipient())
        For Each rec In recips
            ' Every recipient must carry a non-zero PR_RECIPIENT_TYPE; all items are checked
            ' before anything is sent, so one bad entry blocks the batch.
            If Not rec.HasProp(Tags.Recipient_Type) OrElse rec.Prop(Tags.Recipient_Type).Integer = 0 Then
                Throw New MissingFieldException($"The recipient '{rec.DisplayName}' did not include a value for PR_RECIPIENT_TYPE (To, CC, Bcc) and cannot be added.", "PR_RECIPIENT_TYPE")
            End If
        Next
        ' The unmanaged address list is freed right after the call whether or not it succeeded,
        ' and the message is saved only on success.
        Dim Adr = CType(recips, LPADRList)
        Dim res = _msg.IMessage.ModifyRecipients(ModifyRecipientsFlags.MODRECIP_ADD, Adr)
        __.FreeAddrListPTR(Adr)
        Dim me_hr As MapiError
        If res.Success Then
            _msg.SaveChanges(False)
        Else
            _msg.IMessage.GETLASTERROR(res, Nothing, me_hr)
            Throw res.ToMapiExceptionNoParams
        End If
    End Sub

    ''' <remarks>If you are calling this, you are probably going to want to call <see cref="Clear()"/> instead, with default parameters.
    ''' Have you considered <seealso cref="Recipients.Add(Recipient)"/> ? </remarks>
    Public Sub SetAll(ByVal recips As IEnumerable(Of Recipient))
        ' In MAPI, MODRECIP_MODIFY identifies rows by PR_ROWID, which is why ModifyRecipients and
        ' the indexer setter require row IDs.
        Dim adr = CType(recips.ToArray, LPADRList)
        Dim bool = _msg.IMessage.ModifyRecipients(ModifyRecipientsFlags.MODRECIP_MODIFY, adr)
        __.FreeAddrListPTR(adr)
        If bool.Success Then
            _msg.SaveChanges(False)
        Else
            Throw bool.ToMapiExceptionNoParams(New Delegates.D_GETLASTERROR(AddressOf _msg.IMessage.GETLASTERROR))
        End If
    End Sub
    Public Sub Clear() Implements IList(Of Recipient).Clear
        Clear(True)
    End Sub
    Public Sub Clear(SaveChanges As Boolean)
        ' Enumerates the current rows and builds one entry per recipient holding only its row ID,
        ' which is all MODRECIP_REMOVE needs to identify it.
        Dim toRemove = (From r In Me Select ADREntry.FromPropValArray({(Tags.Recipient_RowID, CObj(r.RowID))})).ToArray
        Dim removeAdr = CType(toRemove, LPADRList)
        Dim HR = _msg.IMessage.ModifyRecipients(ModifyRecipientsFlags.MODRECIP_REMOVE, removeAdr)
        __.FreeAddrListPTR(removeAdr)
        If Not HR.Success Then
            Throw HR.ToMapiExceptionNoParams
        End If
        ' With False, the removal stays pending until the message is saved elsewhere.
        If SaveChanges Then _msg.SaveChanges(False)
    End Sub

    Private Function Contains(item As Recipient) As Boolean Implements IList(Of Recipient).Contains

    End Function

    Private Sub CopyTo(array() As Recipient, arrayIndex As Integer) Implements IList(Of Recipient).CopyTo
        Dim rec As Recipient
        ' Fills slots in table order starting at arrayIndex, reading the table once through the
        ' enumerator.
        For Each rec In Me
            array(arrayIndex) = rec
            arrayIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Opens a fresh recipient table on every read; the Finally disposes it even when an exception
    ''' is thrown.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IList(Of Recipient).Count
        Get
            Dim out As Integer
            Dim T As IMAPITable = Nothing
            Try
                Dim tableFlags = CType(0, Flags.GetRecipientTableFlags)
                Dim hr = _msg.IMessage.GetRecipientTable(tableFlags, T)
                If hr.Success Then
                    T.GetRowCount(out)
                Else
                    Throw hr.ToMapiExceptionNoParams
                End If
            Finally
                If T IsNot Nothing Then T.Dispose()
            End Try
            Return out
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements IList(Of Recipient).IsReadOnly
        Get
            Return False

        End Get
    End Property

    Public Function Remove(ByVal item As Recipient) As Boolean Implements IList(Of Recipient).Remove
        ' Wraps the single recipient in a one-element address list; on failure an exception is
        ' thrown rather than returning False.
        Dim Adr = CType({item}, LPADRList)
        Dim res = _msg.IMessage.ModifyRecipients(ModifyRecipientsFlags.MODRECIP_REMOVE, Adr)
        __.FreeAddrListPTR(Adr)
        If res.Success Then
            _msg.SaveChanges(False)
            Return True
        Else
            Throw res.ToMapiExceptionNoParams
        End If
    End Function

    Private Function IndexOf(item As Recipient) As Integer Implements IList(Of Recipient).IndexOf

    End Function

    Private Sub Insert(index As Integer, item As Recipient) Implements IList(Of Recipient).Insert

    End Sub

    Private Property IList_Item(ByVal RecipientNum As Integer) As Recipient Implements IList(Of Recipient).Item
        Get
            Return Me(RecipientNum)
        End Get
        Set(ByVal value As Recipient)
            ' A negative RowID means no row is assigned, so the index becomes the row ID: setting
            ' item 3 with RowID -1 targets row ID 3.
            If value.RowID < 0 Then
                value.RowID = RecipientNum
            End If
            SetAll({value})
        End Set
    End Property

    ''' <summary>
    ''' Modify the recipients stored on this message. For all recipients in this IEnumerable, they should have 
    ''' a rowid assigned
    ''' </summary>
    ''' <param name="recips">The recipients to modify on this object.</param>
    ''' <returns>True if the recipients were modified; False if any recipient has no rowid assigned.</returns>
    Public Function ModifyRecipients(recips As IEnumerable(Of Recipient)) As Boolean
        ' Rejects the whole batch, changing nothing, if any recipient has a negative row ID.
        If recips.Any(Function(__) __.RowID < 0) Then
            Return False
        End If
        SetAll(recips)
        Return True
    End Function

    Default Public ReadOnly Property Recipient(ByVal RecipNum As Integer) As Recipient
        Get
            Dim rec As Recipient
            Dim RecipTable As IMAPITable
            Dim tableFlags = CType(0, Flags.GetRecipientTableFlags)
            Dim Hr = _msg.IMessage.GetRecipientTable(tableFlags, RecipTable)
            If Hr.Success Then
                Using RecipTable
                    ' Matches on Recipient_RowID rather than counting rows, so Me(2) is the
                    ' recipient with row ID 2; no match yields Nothing.
                    rec = RecipTable(20).FirstOrDefault(Function(__) __.Prop(Tags.Recipient_RowID)?.Integer = RecipNum)
                End Using
            Else
                Throw Hr.ToMapiExceptionNoParams
            End If
            Return rec
        End Get
    End Property

    Public Sub RemoveAt(attachNum As Integer) Implements IList(Of Recipient).RemoveAt
        ' The argument is a row ID, so this removes by row ID through the indexer, not by list
        ' position.
        Remove((Me(attachNum)))
    End Sub

End Class

' Keeps a file-backed list of queued tasks, guarded by a named system mutex from construction
' until Dispose. At _origPos sits an Int32 count of live records, followed by variable-length
' TaskQueueListItem records. Construction marks expired records purged and rewrites the count.
' Adding a record reuses the first purged slot large enough to hold it; otherwise the record is
' written where the scan ends, after the last record. Internal scans set _includePurged so that
' enumeration also yields purged records. Every operation moves the shared stream position, so
' calls must not overlap.
Imports System.Threading
Imports System.IO

Friend Class TaskQueueList
	Implements IEnumerable(Of TaskQueueListItem), IDisposable

	''' <summary>
	''' Offset of the Int32 count; the first record starts 4 bytes later.
	''' </summary>
	Dim _origPos As Integer
	Dim _listStream As FileStream
	Dim _rdr As BinaryReader
	Dim _wtr As BinaryWriter
	''' <summary>
	''' Copied into each new enumerator; set True only inside try/finally scans that must see purged
	''' slots.
	''' </summary>
	Dim _includePurged As Boolean
	''' <summary>
	''' Field initializers run before the constructor body, so the mutex is waited on before any
	''' byte of the stream is read.
	''' </summary>
	Dim _mx As New MutexThis(MutexName)

	Const MutexName As String = "66bd4b43-df80-4456-875e-78a4121a8b0c"



	''' <summary>
	''' The list takes ownership of the stream and closes it on Dispose.
	''' </summary>
	Public Shared Widening Operator CType(var As FileStream) As TaskQueueList
		Return New TaskQueueList(var)
	End Operator

	Public Sub New(stm As FileStream)
		_listStream = stm
		_rdr = New BinaryReader(stm)
		_wtr = New BinaryWriter(stm)

		_origPos = stm.Position

		Try
			' On failure the stream and mutex are released before the exception propagates.
			PurgeItems()
		Catch ex As Exception
			Dispose(True)
			Throw
		End Try
		ResetPos()
	End Sub

	Friend ReadOnly Property Count As Integer
		Get
			' Reading the count advances the stream position by 4.
			ResetPos()
			Return _rdr.ReadInt32
		End Get
	End Property

	Private Sub ResetPos()
		_listStream.Position = _origPos
	End Sub

	Private Sub IncrementCount()
		' A second ResetPos is needed because reading Count moved the position; e.g. a count of 3
		' is overwritten in place with 4.
		ResetPos()
		Dim _c = Count
		ResetPos()
		_wtr.Write(_c + 1)
	End Sub

	Private Sub DecrementCount()
		ResetPos()
		Dim _c = Count
		ResetPos()
		_wtr.Write(_c - 1)
	End Sub

	''' <summary>
	''' Builds a placeholder record with a new random ID and stores it exactly as AddItem does.
	''' </summary>
	Friend Sub AddDummy(retentionDays As Integer)
		'add a dummy item if none are pending. 
		'This way the user knows the task is currently being processed

		ResetPos()

		Dim _item As New TaskQueueListItem With {
				.IsPurged = False,
				.PurgeDate = Almevan.Utils.GetValidatedCurrentDate().AddDays(retentionDays),
				.RemoveDate = Almevan.Utils.GetValidatedCurrentDate(),
				.SourceStoreName = "Unknown source",
				.TargetStoreName = "Unknown target",
				.TaskID = Guid.NewGuid(),
				.TaskName = "Unknown Task"}

		Dim _itemStream = _item.ToStream()

		_includePurged = True
		Try
			For Each itm In Me
				If itm.IsPurged Then
					' The new record takes the old slot's size, patched at offset 1, so its
					' trailing bytes keep covering the slot; e.g. a 120-byte slot holding a
					' 100-byte record reads back with trailingBytes 20.
					If itm.ItemSize >= _itemStream.Length Then
						Dim _w As New BinaryWriter(_itemStream)
						_itemStream.Position = 1
						_w.Write(itm.ItemSize)
						_itemStream.Position = 0
						' Exit For leaves the stream at the slot start, where CopyTo then writes.
						_listStream.Position = itm.startPos

						Exit For
					End If
				End If
			Next

		Finally
			_includePurged = False
		End Try

		_itemStream.CopyTo(_listStream)
		IncrementCount()
	End Sub


	''' <summary>
	''' The source and target names come from the sync task's log file names.
	''' </summary>
	Public Sub AddItem(taskID As Guid, taskName As String, item As MapiSyncTask.SyncTask, retentionDays As Integer)
		ResetPos() 'position to start of stream

		'see if there are existing purged items that can be replaced
		Dim _item As New TaskQueueListItem With {
			.IsPurged = False,
			.PurgeDate = Almevan.Utils.GetValidatedCurrentDate().AddDays(retentionDays),
			.RemoveDate = Almevan.Utils.GetValidatedCurrentDate(),
			.SourceStoreName = item.Source.LogFileName,
			.TargetStoreName = item.Target.LogFileName,
			.TaskID = taskID,
			.TaskName = taskName}

		Dim _itemStream = _item.ToStream()

		_includePurged = True
		Try
			For Each itm In Me
				If itm.IsPurged Then
					If itm.ItemSize >= _itemStream.Length Then
						Dim _w As New BinaryWriter(_itemStream)
						_itemStream.Position = 1
						_w.Write(itm.ItemSize)
						_itemStream.Position = 0
						_listStream.Position = itm.startPos

						Exit For
					End If
				End If
			Next

		Finally
			_includePurged = False
		End Try

		_itemStream.CopyTo(_listStream)
		IncrementCount()
	End Sub

	Public Sub PurgeItem(taskID As Guid)
		' mark tracks the start of the record being examined, beginning at the first record after
		' the count.
		Dim mark = _origPos + 4
		ResetPos()
		Dim found = False
		_includePurged = True
		Try
			For Each itm In Me
				If itm.TaskID = taskID AndAlso Not itm.IsPurged Then
					_listStream.Position = mark
					_listStream.WriteByte(1)
					found = True
					Exit For
				End If
				' After Current has been read, the position is the start of the next record.
				mark = _listStream.Position
			Next

		Finally
			_includePurged = False
		End Try
		' The count changes only if a live record with that ID was found; only the first match is
		' purged.
		If found Then DecrementCount()
	End Sub

	''' <summary>
	''' Marks every live record whose PurgeDate has been reached and rebuilds the count from the
	''' records still live, so a wrong stored count is corrected.
	''' </summary>
	Public Sub PurgeItems()

		Dim mark = _origPos + 4
		ResetPos()

		Dim _c = 0

		_includePurged = True
		Try
			For Each itm In Me
				If Not itm.IsPurged Then
					If Almevan.Utils.GetValidatedCurrentDate() >= itm.PurgeDate Then
						_listStream.Position = itm.startPos
						_listStream.WriteByte(1)
						' Moves past the whole slot so the scan resumes at the next record.
						_listStream.Position = itm.endPos + itm.trailingBytes

					Else
						_c += 1
					End If
				End If
			Next
		Finally
			_includePurged = False
		End Try
		ResetPos()
		_wtr.Write(_c)
	End Sub

	Public Function GetEnumerator() As IEnumerator(Of TaskQueueListItem) Implements IEnumerable(Of TaskQueueListItem).GetEnumerator
		ResetPos()
		Return New _enumerator(_listStream, _includePurged)
	End Function

	Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return GetEnumerator()
	End Function

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' The stream is flushed and closed before the mutex is released, so the next holder sees
		' the written data.
		If Not Me.disposedValue Then
			If disposing Then
				_listStream.Flush()
				_listStream.Close()
				_listStream.Dispose()
				_mx.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub


	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
#End Region

	''' <summary>
	''' Blocks in the constructor until the named mutex is owned; an AbandonedMutexException still
	''' leaves it owned, so the exception is ignored.
	''' </summary>
	Private Class MutexThis
		Implements IDisposable

		Private disposedValue As Boolean ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					If (Me.m IsNot Nothing) Then

						Try
							' ReleaseMutex throws if this thread does not own the mutex; the
							' handle is closed in every case.
							Me.m.ReleaseMutex()
						Catch
						End Try
						Me.m.Close()

					End If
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

		Public Sub New(Name As String)
			Me.disposedValue = False
			Try
				Name = Name.Replace(":", "_").Replace("\", "_")
				m = New Mutex(False, Name)
				If m IsNot Nothing Then
					m.WaitOne()
				End If
			Catch ex As AbandonedMutexException
			End Try
		End Sub

		Private m As Mutex
	End Class

	''' <summary>
	''' Reading Current parses a record and advances past it, so callers must read Current exactly
	''' once per MoveNext.
	''' </summary>
	Private Class _enumerator : Implements IEnumerator(Of TaskQueueListItem)

		Dim _stm As Stream
		Dim _rdr As BinaryReader
		Dim _includePurged As Boolean

		Public Sub New(stm As Stream, includePurged As Boolean)
			_stm = stm
			_stm.Position = 4
			_includePurged = includePurged
			_rdr = New BinaryReader(stm)
		End Sub

		Public ReadOnly Property Current As TaskQueueListItem Implements IEnumerator(Of TaskQueueListItem).Current
			Get
				Dim _pos = _stm.Position
				Dim _itm As TaskQueueListItem = TaskQueueListItem.FromStream(_stm)
				_stm.Position += _itm.trailingBytes
				Return _itm
			End Get
		End Property

		Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
			Get
				Return Me.Current
			End Get
		End Property

		Public Sub Reset() Implements IEnumerator.Reset
			_stm.Position = 4
		End Sub

		Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
			' Stops when fewer than two bytes remain.
			While _stm.Position < _stm.Length - 1
				If _includePurged = True Then
					Return True
				Else
					' A flag byte of 0 marks a live record; stepping back lets Current read the
					' whole record, and for a purged record Current is read only to skip it.
					If _stm.ReadByte = 0 Then
						_stm.Position -= 1
						Return True
					Else
						_stm.Position -= 1
						Dim _itm = Me.Current
					End If
				End If
			End While
			Return False
		End Function

#Region "IDisposable Support"
		''' <summary>
		''' Nothing is released here; the stream belongs to the list.
		''' </summary>
		Private disposedValue As Boolean ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
			End If
			Me.disposedValue = True
		End Sub


		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
			Dispose(True)
		End Sub
#End Region

	End Class
End Class

''' <summary>
''' Record layout: purge flag byte, UInt16 slot size, length-prefixed UTF-8 task name, 16-byte Guid,
''' source and target names, then both dates as Int64 ticks.
''' </summary>
Friend Class TaskQueueListItem
	Friend Property IsPurged As Boolean
	Friend Property ItemSize As UInt16
	Friend Property TaskName As String
	Friend Property TaskID As Guid
	Friend Property SourceStoreName As String
	Friend Property TargetStoreName As String
	Friend Property RemoveDate As Date
	Friend Property PurgeDate As Date

	Friend startPos As Integer
	Friend endPos As Integer
	''' <summary>
	''' Slack between the parsed end of the record and the end of its slot.
	''' </summary>
	Friend trailingBytes As Integer

	Public Function ToStream() As MemoryStream
		Dim _stm As New MemoryStream
		Dim _wtr As New BinaryWriter(_stm, System.Text.Encoding.UTF8)
		_wtr.Write(IsPurged)
		_wtr.Write(ItemSize)
		_wtr.Write(TaskName)
		_wtr.Write(TaskID.ToByteArray)
		_wtr.Write(SourceStoreName)
		_wtr.Write(TargetStoreName)
		_wtr.Write(RemoveDate.Ticks)
		_wtr.Write(PurgeDate.Ticks)
		' The size field is written as a placeholder, then patched with the total length; e.g. a
		' 100-byte record gets 100 at offset 1.
		_stm.Position = 1
		_wtr.Write(CShort(_stm.Length))
		Me.ItemSize = _stm.Length
		' Rewound so that the caller's CopyTo copies the whole record.
		_stm.Position = 0
		Return _stm
	End Function

	Public Shared Function FromStream(stm As Stream) As TaskQueueListItem
		Dim _itm As New TaskQueueListItem
		Dim _rdr As New BinaryReader(stm, System.Text.Encoding.UTF8)
		_itm.startPos = stm.Position
		' Any non-zero flag byte reads as purged.
		_itm.IsPurged = _rdr.ReadByte
		_itm.ItemSize = _rdr.ReadUInt16
		_itm.TaskName = _rdr.ReadString
		_itm.TaskID = New Guid(_rdr.ReadBytes(16))
		_itm.SourceStoreName = _rdr.ReadString
		_itm.TargetStoreName = _rdr.ReadString
		_itm.RemoveDate = New Date(_rdr.ReadInt64)
		_itm.PurgeDate = New Date(_rdr.ReadInt64)
		_itm.endPos = stm.Position
		' E.g. a slot size of 120 with 100 bytes parsed gives 20 trailing bytes to skip.
		_itm.trailingBytes = _itm.ItemSize - (_itm.endPos - _itm.startPos)
		Return _itm
	End Function

End Class

' Defines the stored record of one message's sync pairing: source and destination keys, parents,
' search keys, sizes and modification times, plus the last action, the work state and retry data.
' A nested ObjectDescriptor registers the record with the object store, naming its members, its
' unique members and the converters that store dates as ticks, source keys as bytes and the two
' enums as single bytes. The nested Serializer writes a compact binary layout, which Clone also
' uses to make deep copies by a round trip. Reading accepts records that end right after State and
' leaves the trailing fields at their defaults.
Imports System.Data.NoSQL.ObjectStore
Imports System.IO
Imports Mapi.NET

Public Class MessageTrackingItem

	Public srcItem As PR_SOURCE_KEY
	Public srcSearchKey As Byte()
	Public srcSearchKeyDuped As Boolean
	Public srcItemSize As Integer
	Public srcParent As PR_SOURCE_KEY
	Public srcModified As Date

	Public dstItem As PR_SOURCE_KEY
	Public dstSearchKey As Byte()
	Public dstSearchKeyDuped As Boolean
	Public dstItemSize As Integer
	Public dstParent As PR_SOURCE_KEY
	Public dstModified As Date

	Public Subject As String
	Public MsgClass As String
	Public FolderPath As String

	Public Action As ItemActions

	''' <summary>
	''' Setting a different value stamps LastStateChange with the local time; setting the same value
	''' leaves the stamp alone.
	''' </summary>
	Public Property State As WorkStates
		Get
			Return Me._state
		End Get
		Set(ByVal value As WorkStates)
			If value <> _state Then
				LastStateChange = DateTime.Now

			End If
			Me._state = value
		End Set
	End Property

	Private _state As WorkStates

	''' <summary>
	''' Backslashes already in the path are doubled first, then each U+FFFE separator becomes a
	''' single backslash, so separators and literal backslashes stay distinguishable. For example,
	''' A, U+FFFE, B\C becomes A\B\\C. A Nothing FolderPath throws.
	''' </summary>
	Public ReadOnly Property FormattedFolderPath As String
		Get
			Return FolderPath.Replace("\", "\\").Replace(ChrW(&HFFFE), "\")
		End Get
	End Property

	Public RetryCount As Short

	Public LastStateChange As Date

	''' <summary>
	''' Makes a deep copy through the serializer, so only serialized fields carry over. As a side
	''' effect, a Nothing MsgClass on this instance is replaced by an empty string.
	''' </summary>
	Public Function Clone() As MessageTrackingItem

		Return Descriptor.Serializer.FromBytes(Descriptor.Serializer.ToBytes(Me))

	End Function

	Private Shared _descriptor As ObjectDescriptor
	Public Shared ReadOnly Property Descriptor As ObjectDescriptor
		Get
			If _descriptor Is Nothing Then
				_descriptor = New ObjectDescriptor()
			End If
			Return _descriptor
		End Get
	End Property

	''' <summary>
	''' The serializer and WorkStateConverter store these as one byte each, so values must stay
	''' within 0 to 255, and changing a number changes how stored records decode.
	''' </summary>
	Public Enum WorkStates
		Unknown = 0
		Unstarted = 1
		Analyzing = 2
		Starting = 3
		Processing = 4
		Completing = 5
		Completed = 6
		HasError = 7
		CopyErrorNoRetry = 8
		UpdateErrorNoRetry = 9
		Requeued = 10
		CalendarFixSourceQueued = 11
		CalendarFixTargetQueued = 12
		CalendarFixProcessing = 13
		CalendarFixCompleted = 14

	End Enum

	''' <summary>
	''' Stored as a single byte like WorkStates, so the same range and numbering rules apply.
	''' </summary>
	Public Enum ItemActions
		Unknown = 0

		NoChanges = 1
		CopySourceToTarget = 2
		CopyTargetToSource = 3
		UpdateTargetItem = 4
		UpdateSourceItem = 5
		LogSourceItemDeleted = 6
		LogTargetItemDeleted = 7
		DeleteSourceItem = 8
		DeleteTargetItem = 9
		TargetCreateDeniedBySettings = 10
		SourceUpdateDeniedBySettings = 11
		TargetUpdateDeniedBySettings = 12
		SourceCreateDeniedBySettings = 13
		SkipDueToPreviousError = 14
		SourceAndTargetBothDeleted = 15
		SkippedDueToFilter = 16
		SkippedDueToError = 17

	End Enum

	Public Class ObjectDescriptor
		Inherits System.Data.NoSQL.ObjectStore.ObjectDescriptor(Of MessageTrackingItem)

		Public Sub New()
			MyBase.New("srcItem", "dstItem", "srcParent", "dstParent", "State", "Action")
			MyBase.Serializer = New Serializer()

			' Every Date is converted to its tick count and every PR_SOURCE_KEY to a byte array,
			' with empty keys stored as Nothing.
			MyBase.AddTypeConverter(New DateConverter())
			MyBase.AddTypeConverter(New SourceKeyConverter())
			MyBase.AddMemberConverter(New WorkStateConverter())
			MyBase.AddMemberConverter(New WorkActionConverter())

			MyBase.SetUniqueMembers("srcItem", "dstItem")

		End Sub

		Public Overrides ReadOnly Property DefaultSortColumnDirection As System.Data.SqlClient.SortOrder
			Get
				Return System.Data.SqlClient.SortOrder.Descending
			End Get
		End Property

		Public Overrides ReadOnly Property UseRowID As Boolean
			Get
				Return True
			End Get
		End Property

	End Class

	Public Class WorkActionConverter
		Inherits MemberValueConverter(Of ItemActions, Byte)

		Public Overrides ReadOnly Property MemberName As String
			Get
				Return "Action"
			End Get
		End Property

		Public Overrides Function ConvertTo(value As ItemActions) As Byte
			Return CByte(value)

		End Function

		Protected Overrides Function ConvertFrom(value As Byte) As ItemActions
			Return CType(value, ItemActions)
		End Function
	End Class

	Public Class WorkStateConverter
		Inherits MemberValueConverter(Of WorkStates, Byte)

		Public Overrides ReadOnly Property MemberName As String
			Get
				Return "state"
			End Get
		End Property

		Public Overrides Function ConvertTo(value As WorkStates) As Byte

			Return CByte(value)
		End Function

		Protected Overrides Function ConvertFrom(value As Byte) As WorkStates
			Return CType(value, WorkStates)
		End Function
	End Class

	Public Class DateConverter
		Inherits ObjectTypeConverter(Of Date, Long)

		Public Overrides Function ConvertTo(value As Date) As Long

			' Ticks keep full precision but not Kind, so a round trip returns a Date of
			' Unspecified kind.
			Return (value.Ticks)
		End Function

		Public Overrides Function ConvertFrom(value As Long) As Date

			Return New Date(value)
		End Function
	End Class

	Public Class SourceKeyConverter
		Inherits ObjectTypeConverter(Of PR_SOURCE_KEY, Byte())

		Public Overrides Function ConvertTo(value As PR_SOURCE_KEY) As Byte()
			If value.IsEmpty Then
				Return Nothing
			Else
				Return CType(value, Byte())
			End If
		End Function

		Public Overrides Function ConvertFrom(value As Byte()) As PR_SOURCE_KEY

			' Both Nothing and arrays shorter than 22 bytes come back as Nothing, the same way an
			' empty key was written.
			If value Is Nothing Then
				Return Nothing
			ElseIf value.Length < 22 Then
				Return Nothing
			Else

				Return CType(value, PR_SOURCE_KEY)
			End If
		End Function
	End Class

	Public Class Serializer
		Inherits ObjectSerializer(Of MessageTrackingItem)

		Public Overrides Function ToBytes(obj As MessageTrackingItem) As Byte()
			' Writes a one-byte marker: 0 for an empty key, or 22 followed by the key bytes.
			' FromBytes reads exactly 22 bytes after any nonzero marker, so ToArray must return
			' that many bytes or every later field is misread.
			Dim wsk = Sub(sk As Mapi.NET.PR_SOURCE_KEY, writer As BinaryWriter)
						  If (sk.IsEmpty) Then
							  writer.Write(CByte(0))
							  Return
						  Else
							  writer.Write(CByte(22))
							  writer.Write(sk.ToArray())
							  Return
						  End If
					  End Sub
			Using ms = New MemoryStream()
				Dim writer = New BinaryWriter(ms)

				wsk(obj.srcItem, writer)
				wsk(obj.srcParent, writer)

				' Search keys have a one-byte length prefix, so a key longer than 255 bytes makes
				' CByte throw OverflowException. A zero-length key is written the same way as
				' Nothing and reads back as Nothing.
				If obj.srcSearchKey Is Nothing Then
					writer.Write(CByte(0))
				Else
					writer.Write(CByte(obj.srcSearchKey.Length))
					writer.Write(obj.srcSearchKey)
				End If

				writer.Write(obj.srcSearchKeyDuped)
				writer.Write(obj.srcItemSize)
				writer.Write(obj.srcModified.Ticks)

				wsk(obj.dstItem, writer)
				wsk(obj.dstParent, writer)

				If obj.dstSearchKey Is Nothing Then
					writer.Write(CByte(0))
				Else
					writer.Write(CByte(obj.dstSearchKey.Length))
					writer.Write(obj.dstSearchKey)
				End If

				writer.Write(obj.dstSearchKeyDuped)
				writer.Write(obj.dstItemSize)
				writer.Write(obj.dstModified.Ticks)

				' FromBytes reads this prefix with ReadLengthPrefix and then the payload
				' separately, so the two HUFFMAN routines must agree on the prefix format.
				writer.Write(HUFFMAN.CompressWithLengthPrefix(obj.Subject, Nothing))

				' MsgClass is normalized on the passed object itself because
				' BinaryWriter.Write(String) throws on Nothing.
				If (obj.MsgClass Is Nothing) Then
					obj.MsgClass = ""
				End If
				writer.Write(obj.MsgClass)

				writer.Write(CByte(obj.Action))
				writer.Write(CByte(obj.State))
				' RetryCount, LastStateChange and FolderPath form the optional tail that FromBytes
				' reads only when bytes remain.
				writer.Write(obj.RetryCount)
				writer.Write(obj.LastStateChange.Ticks)
				writer.Write(HUFFMAN.CompressWithLengthPrefix(obj.FolderPath, Nothing))
				Return ms.ToArray()
			End Using
		End Function

		''' <summary>
		''' Reads the fields in exactly the order ToBytes writes them; Nothing or empty input throws
		''' NullReferenceException.
		''' </summary>
		Public Overrides Function FromBytes(bytes() As Byte) As MessageTrackingItem
			If (bytes Is Nothing) Then
				Throw New NullReferenceException("The 'bytes' parameter cannot be null.")
			ElseIf (bytes.Length = 0) Then
				Throw New NullReferenceException("The 'bytes' parameter cannot be empty.")
			Else
				Using reader = New BinaryReader(New MemoryStream(bytes))

					Dim mti = New MessageTrackingItem()
					' Any nonzero marker means a 22-byte key follows; zero leaves the field at its
					' default.
					If reader.ReadByte() <> 0 Then
						mti.srcItem = CType(reader.ReadBytes(22), PR_SOURCE_KEY)
					End If
					If reader.ReadByte() <> 0 Then
						mti.srcParent = CType(reader.ReadBytes(22), PR_SOURCE_KEY)
					End If
					Dim keyLength As Byte = reader.ReadByte()

					If (keyLength <> 0) Then
						mti.srcSearchKey = reader.ReadBytes(keyLength)
					End If

					mti.srcSearchKeyDuped = reader.ReadBoolean()
					mti.srcItemSize = reader.ReadInt32()

					mti.srcModified = New Date(reader.ReadInt64())

					If reader.ReadByte() <> 0 Then
						mti.dstItem = CType(reader.ReadBytes(22), PR_SOURCE_KEY)
					End If
					If reader.ReadByte() <> 0 Then
						mti.dstParent = CType(reader.ReadBytes(22), PR_SOURCE_KEY)
					End If
					keyLength = reader.ReadByte()
					If keyLength <> 0 Then
						mti.dstSearchKey = reader.ReadBytes(keyLength)
					End If
					mti.dstSearchKeyDuped = reader.ReadBoolean()
					mti.dstItemSize = reader.ReadInt32()
					mti.dstModified = New Date(reader.ReadInt64())

					Dim lenSub As Integer = HUFFMAN.ReadLengthPrefix(reader)

					mti.Subject = HUFFMAN.Decompress(reader.ReadBytes(lenSub), Nothing)
					mti.MsgClass = reader.ReadString()
					' The byte is cast without a range check, so an unknown stored value becomes
					' an undefined enum value.
					mti.Action = CType(reader.ReadByte(), ItemActions)

					' Assigning through the property stamps LastStateChange with the current time.
					' The tail read below replaces that stamp, but a record without the tail keeps
					' it.
					mti.State = CType(reader.ReadByte(), WorkStates)
					' RetryCount, LastStateChange and FolderPath are read only when bytes remain
					' after State.
					If (reader.BaseStream.Position < bytes.Length) Then

						mti.RetryCount = reader.ReadInt16()

						mti.LastStateChange = New Date(reader.ReadInt64())
						lenSub = HUFFMAN.ReadLengthPrefix(reader)

						mti.FolderPath = HUFFMAN.Decompress(reader.ReadBytes(lenSub), Nothing)
					End If

					Return mti
				End Using
			End If
		End Function
	End Class

End Class

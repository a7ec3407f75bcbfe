' Records which item, recipient and attachment properties and which folders a sync keeps, and
' serialises that to a binary stream. ToStream writes a signature and then each field in a fixed
' order, and LoadFromStream reads them back in the same order.
Imports System.Text.RegularExpressions
Imports System.IO

Public Class ItemFilter
	Public ItemProps As New HashSet(Of String)

	Public RecipientProps As New HashSet(Of String)

	Public AttachmentProps As New HashSet(Of String)

	Public Enum AttachConvert
		None = 0
		AsAnsiText = 1
		AsUnicodeText = 2
		AsUtf8Text = 3
	End Enum

	Public AttachmentDataConversion As AttachConvert

	''' <summary>
	''' Inclusion is tested before exclusion, and a path that matches neither is kept. With
	''' FoldersIncluded "^Inbox" and FoldersExcluded "Junk", "Inbox\Junk" gives True, "Sent\Junk"
	''' gives False and "Sent" gives True. Matching ignores case.
	''' </summary>
	Public Function CheckFolder(folderPath As String) As Boolean
		If String.IsNullOrWhiteSpace(Me.FoldersIncluded) AndAlso String.IsNullOrEmpty(FoldersExcluded) Then Return True
		If Not String.IsNullOrEmpty(FoldersIncluded) AndAlso Regex.IsMatch(folderPath, Me.FoldersIncluded, RegexOptions.IgnoreCase) Then Return True
		If Not String.IsNullOrWhiteSpace(Me.FoldersExcluded) AndAlso Regex.IsMatch(folderPath, Me.FoldersExcluded, RegexOptions.IgnoreCase) Then Return False
		Return True
	End Function

	Public FilterScript As String
	Public FoldersIncluded As String
	Public FoldersExcluded As String

	Public Overrides Function ToString() As String
		Return Me.FilterScript
	End Function

	Public Function ToStream(stm As IO.Stream) As Integer
		Dim start As Long = stm.Position
		Dim bw As New BinaryWriter(stm)

		'Signature
		bw.Write(&H1234321)
		'Item Properties
		bw.Write(Me.ItemProps.Where(Function(__) Not String.IsNullOrWhiteSpace(__)).Count)
		For Each prop In Me.ItemProps
			If String.IsNullOrWhiteSpace(prop) Then Continue For
			bw.Write(prop)
		Next
		bw.Write(Me.RecipientProps.Where(Function(__) Not String.IsNullOrWhiteSpace(__)).Count())
		For Each prop In Me.RecipientProps
			If String.IsNullOrWhiteSpace(prop) Then Continue For
			bw.Write(prop)
		Next
		bw.Write(Me.AttachmentProps.Where(Function(__) Not String.IsNullOrWhiteSpace(__)).Count)
		For Each prop In Me.AttachmentProps
			If String.IsNullOrWhiteSpace(prop) Then Continue For
			bw.Write(prop)
		Next
		bw.Write(CInt(Me.AttachmentDataConversion))
		'Properties Filter
		If String.IsNullOrWhiteSpace(Me.FilterScript) Then bw.Write("") Else bw.Write(Me.FilterScript)
		'Folder Filter
		If String.IsNullOrEmpty(Me.FoldersIncluded) Then bw.Write("") Else bw.Write(Me.FoldersIncluded)
		If String.IsNullOrEmpty(Me.FoldersExcluded) Then bw.Write("") Else bw.Write(Me.FoldersExcluded)

		Return stm.Position - start
	End Function

	''' <summary>Writes out the current filter in a serialized form</summary>
	Public Function ToStream() As IO.MemoryStream
		Dim objTarget As New MemoryStream
		Me.ToStream(objTarget)
		' Rewinds to 0 so the stream can be passed straight to LoadFromStream.
		objTarget.Position = 0
		Return objTarget
	End Function

	''' <summary>Reconstitutes a filter from a stream</summary>
	Public Sub LoadFromStream(stm As Stream)
		Dim br As New BinaryReader(stm)
		Dim current As Long = br.BaseStream.Position
		' At least five bytes must remain past the current position. If they don't, or the
		' signature differs, the position is restored and the filter is left unchanged.
		If current + 4 < br.BaseStream.Length AndAlso br.ReadInt32() = &H1234321 Then
			Dim count As Integer = br.ReadInt32()
			While count > 0
				' Entries are added to the existing sets, so loading into a filter that already
				' has properties merges the lists.
				Me.ItemProps.Add(br.ReadString)
				count -= 1
			End While
			count = br.ReadInt32
			While count <> 0
				Me.RecipientProps.Add(br.ReadString)
				count -= 1
			End While
			count = br.ReadInt32
			While count <> 0
				Me.AttachmentProps.Add(br.ReadString)
				count -= 1
			End While
			Me.AttachmentDataConversion = CType(br.ReadInt32, AttachConvert)
			Me.FilterScript = br.ReadString
			Me.FoldersIncluded = br.ReadString
			Me.FoldersExcluded = br.ReadString
		Else
			br.BaseStream.Position = current
			Return
		End If
	End Sub
End Class

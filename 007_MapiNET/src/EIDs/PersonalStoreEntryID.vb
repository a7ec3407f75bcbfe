' Reads and writes the file path stored in a personal-store entry ID, as UTF-16 or in the default
' ANSI code page, whichever the base layout indicates.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace EIDs
Public Class PersonalStoreEntryID
	Inherits StoreEntryID

	Public Sub New()
	End Sub

	Protected ReadOnly Property PSTFileOffset As Integer
		Get
			Return StoreResourceNameOffset
		End Get
	End Property

	Public ReadOnly Property PSTFileInfo As IO.FileInfo
		Get
			Return New IO.FileInfo(PSTFile)
		End Get
	End Property

	Public Property PSTFile As String
		Get
			' Reading the offset first sets PSTUnicodeFilePath in the base, so the encoding test
			' below depends on this order.
			Dim offset As Integer = PSTFileOffset
			If offset < 0 OrElse offset >= Bytes.Length Then Return ""
			Dim endIndex As Integer = offset
			If PSTUnicodeFilePath Then
				Do While endIndex + 1 < Bytes.Length AndAlso (Bytes(endIndex) <> 0 OrElse Bytes(endIndex + 1) <> 0)
					endIndex += 2
				Loop
				' When there is no double-zero terminator, the string runs to the end of the
				' array, rounded down to whole two-byte units.
				If endIndex + 1 >= Bytes.Length Then endIndex = offset + ((Bytes.Length - offset) \ 2) * 2
				Return Encoding.Unicode.GetString(Bytes, offset, endIndex - offset)
			End If
			endIndex = Array.IndexOf(Bytes, CByte(0), offset)
			If endIndex < 0 Then endIndex = Bytes.Length
			Return Encoding.Default.GetString(Bytes, offset, endIndex - offset)
		End Get
		Set(value As String)
			' The upper bound leaves one byte past the encoded path, so an 8-character Unicode
			' path needs PSTFileOffset + 17 bytes.
			Dim newBytes(PSTFileOffset + value.Length * If(PSTUnicodeFilePath, 2, 1)) As Byte
			Buffer.BlockCopy(Bytes, 0, newBytes, 0, PSTFileOffset)
			If PSTUnicodeFilePath Then
				Buffer.BlockCopy(Encoding.Unicode.GetBytes(value), 0, newBytes, PSTFileOffset, value.Length * 2)
			Else
				Buffer.BlockCopy(Encoding.Default.GetBytes(value), 0, newBytes, PSTFileOffset, value.Length)
			End If
			Bytes = newBytes
		End Set
	End Property

End Class
End Namespace

' Builds a folder sync pair from one line of text, giving the source, the target, the order and
' whether subfolders are included. The conversion strips one layer of quotes and reads an optional
' order prefix and an optional "=:" marker. It then takes Value and PathDelimiter from the
' FolderFilter conversion of each path.
Imports System.Text.RegularExpressions

Public Class FolderSyncPair
	Public Enum FolderCreateOptions As Byte
		' The target mirrors the source path, as with CreateFullPath.
		None = 0
		CreateFullPath = 0
		CreateFolderName = 1
		MergeWithTarget = 2
	End Enum
	Public Property QueuePosition As Integer
	Public Property SourceFolderPath As String
	Public Property TargetFolderPath As String
	Public Property PathDelimiter As String
	Public Property Subfolders As Boolean
	Public Property TargetFolderOption As FolderCreateOptions
	Public ReadOnly Property Stats As New FolderStatistics

	Shared Widening Operator CType(var As String) As FolderSyncPair
		Dim tmp As FolderSyncPair = New FolderSyncPair
		If var.StartsWith("'") Then
			var = var.Substring(1)
			If var.EndsWith("'") Then var = var.Substring(0, var.Length - 1)
		ElseIf var.StartsWith(ControlChars.Quote) Then
			var = var.Substring(1)
			If var.EndsWith(ControlChars.Quote) Then var = var.Substring(0, var.Length - 1)
		End If
		' The digits must be followed by a colon, which Substring also skips: "3:Inbox" gives
		' QueuePosition 3 and leaves "Inbox". Without a prefix QueuePosition stays 0.
		Dim prefix As Match = Regex.Match(var, "^[0-9]+(?=:)")
		If prefix.Success Then
			tmp.QueuePosition = Integer.Parse(prefix.Value)
			var = var.Substring(prefix.Length + 1)
		End If
		Dim recurseSpecified As Match = Regex.Match(var, "^=:")
		If recurseSpecified.Success Then var = var.Substring(recurseSpecified.Length)
		' "=:" turns recursion off, so "=:Inbox" gives Subfolders False, while plain "Inbox" gives
		' True.
		tmp.Subfolders = Not recurseSpecified.Success

		' Whitespace must surround the separator: "Inbox == Archive" pairs source Inbox with
		' target Archive using MergeWithTarget, while "Inbox==Archive" is one path that maps to
		' itself.
		If Regex.IsMatch(var, "\s+==\s+") Then
			Dim pair As String() = Regex.Split(var, "\s+==\s+")
			Dim src As FolderFilter = CType(pair(0), FolderFilter)
			Dim trg As FolderFilter = CType(pair(1), FolderFilter)
			tmp.SourceFolderPath = src.Value
			tmp.PathDelimiter = src.PathDelimiter
			tmp.TargetFolderPath = trg.Value
			tmp.TargetFolderOption = FolderSyncPair.FolderCreateOptions.MergeWithTarget
		Else
			Dim val As FolderFilter = CType(var, FolderFilter)
			tmp.SourceFolderPath = val.Value
			tmp.TargetFolderPath = val.Value
			tmp.PathDelimiter = val.PathDelimiter
			tmp.TargetFolderOption = FolderSyncPair.FolderCreateOptions.CreateFullPath
		End If
		Return tmp
	End Operator

	Public Overrides Function ToString() As String
		Return String.Format("Order = {0}; Subfolders = {1}; Source = {2}; Target = {3}", QueuePosition, Subfolders, SourceFolderPath, TargetFolderPath)
	End Function
End Class

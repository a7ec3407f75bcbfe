' Keeps folder sync pairs ordered by queue position and saves or restores them as a binary stream.
' The SortedSet compares only QueuePosition, so enumeration runs from the lowest position and
' pairs sharing a position count as one. LoadFromStream reads ToStream's layout and passes each
' pair through Add, which gives a position of 0 the next free slot.
Imports System.IO

Public Class FolderSyncPairs
  Implements IEnumerable(Of FolderSyncPair)

  Private _folderPairs As SortedSet(Of FolderSyncPair)
  Private Shared ReadOnly _fspc As New fspComparer
  Public Sub New()
    Me._folderPairs = New SortedSet(Of FolderSyncPair)(_fspc)
  End Sub

  Public Sub Add(pair As FolderSyncPair)
    'When adding pairs individually, if a position is not specified, then append it to the end of the queue. 
    If pair.QueuePosition = 0 Then pair.QueuePosition = If(Me._folderPairs.Count() = 0, 0, Me._folderPairs.Max.QueuePosition + 1)

    ' Example: with pairs at 0 and 3, a new pair at 0 becomes 4; a pair whose position is already
    ' held is not added to the set.
    Me._folderPairs.Add(pair)
  End Sub

  Public Sub Add(sourcePath As String, targetPath As String, Optional QueuePosition As Int32 = 0, Optional pathDelimiter As String = "\")  'PowerShell Mitigation
    If String.IsNullOrWhiteSpace(pathDelimiter) Then pathDelimiter = "\"  'PowerShell Mitigation

    ' The position is kept as given, even 0, so the pair only lands if no pair already holds that
    ' position.
    Me._folderPairs.Add(New FolderSyncPair With {
                        .QueuePosition = QueuePosition,
                        .SourceFolderPath = sourcePath,
                        .TargetFolderPath = targetPath,
                                            .PathDelimiter = pathDelimiter})
  End Sub

  Public Sub Add(pairs As IEnumerable(Of FolderSyncPair))
    For Each pair In pairs
      Me.Add(pair)
    Next
  End Sub

  Public Sub Clear()
    Me._folderPairs.Clear()
  End Sub

  ''' <summary>
  ''' After an Int32 count, each pair writes its position, delimiter, source, target, the Subfolders
  ''' flag and TargetFolderOption as one byte; the return value is the number of bytes written.
  ''' </summary>
  Public Function ToStream(ByVal stm As Stream) As Integer
    Dim OldPos As Int64 = stm.Position

    Dim writer As New BinaryWriter(stm)
    writer.Write(Me._folderPairs.Count())

    For Each fp In Me._folderPairs
      writer.Write(fp.QueuePosition)
      writer.Write(fp.PathDelimiter)
      writer.Write(fp.SourceFolderPath)
      writer.Write(fp.TargetFolderPath)
      writer.Write(fp.Subfolders)
      writer.Write(CByte(fp.TargetFolderOption))
    Next

    Return stm.Position - OldPos
  End Function

  Public Function ToStream() As MemoryStream
    Dim result As New MemoryStream
    Me.ToStream(result)
    Return result
  End Function

  Public Sub LoadFromStream(stm As Stream)
    ' Four bytes or fewer hold no pair, and loaded pairs join any already held rather than
    ' replacing them.
    If stm Is Nothing OrElse stm.Length <= 4 Then Return

    Dim reader As New BinaryReader(stm)
    Dim PairsCount As Int32 = reader.ReadInt32()
    For i = 1 To PairsCount
      Dim fp As New FolderSyncPair
      fp.QueuePosition = reader.ReadInt32()
      fp.PathDelimiter = reader.ReadString()
      fp.SourceFolderPath = reader.ReadString()
      fp.TargetFolderPath = reader.ReadString()
      fp.Subfolders = reader.ReadBoolean()
      fp.TargetFolderOption = CType(reader.ReadByte(), FolderSyncPair.FolderCreateOptions)
      ' Pairs arrive in ascending order, so a stored 0 stays 0 only when the set starts empty.
      Me.Add(fp)
    Next
  End Sub

  Public Function Remove(path As String) As Boolean
    Dim fPair As FolderSyncPair = (From fp As FolderSyncPair In Me._folderPairs Where fp.SourceFolderPath.Equals(path, StringComparison.OrdinalIgnoreCase) OrElse fp.TargetFolderPath.Equals(path, StringComparison.OrdinalIgnoreCase)).FirstOrDefault

    If fPair IsNot Nothing AndAlso Not String.IsNullOrEmpty(fPair.SourceFolderPath) Then
      ' Removal goes through the comparer, so it takes out the pair at that queue position.
      Return Me._folderPairs.Remove(fPair)
    End If
    Return False
  End Function

  Public Function GetEnumerator() As IEnumerator(Of FolderSyncPair) Implements IEnumerable(Of FolderSyncPair).GetEnumerator
    Return Me._folderPairs.GetEnumerator
  End Function

  Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return Me.GetEnumerator
  End Function
  Private Class fspComparer
    Inherits Comparer(Of FolderSyncPair)

    Public Overrides Function Compare(x As FolderSyncPair, y As FolderSyncPair) As Integer
      Return x.QueuePosition.CompareTo(y.QueuePosition)
    End Function
  End Class
End Class

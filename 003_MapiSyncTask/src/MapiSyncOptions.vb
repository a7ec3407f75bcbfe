' Holds sync options and writes them to, or reads them from, a binary stream in a fixed order.
' LoadFromStream expects ToStream's layout and reads from the stream's current position. The range
' and the four flags are read only when bytes remain after the first two fields; otherwise the
' defaults stay.
Imports System.IO

Public Class MapiSyncOptions
  Public Property StartSyncOnOrAfter As Date
  Public Property FixCalendarItems As Boolean = True
  ''' <summary>
  ''' Age 0 to 0 is the empty range, which DateInRange treats as matching every date.
  ''' </summary>
  Public Property ItemSyncRange As DateRangeOption = DateRangeOption.CreateAgeInstance(0, 0)

  Public Property DisableSourceMapiHttp As Boolean = False
  Public Property DisableTargetMapiHttp As Boolean = False
  Public Property UseAdminPrivilegeForSource As Boolean
  Public Property UseAdminPrivilegeForTarget As Boolean

  Public Function ToStream(stm As Stream) As Integer
    Dim OldPosition As Int64 = stm.Position
    Dim writer As New BinaryWriter(stm)
      ' Only the date part is kept: a time of 14:30 reads back as midnight of the same day.
      writer.Write(Me.StartSyncOnOrAfter.Date.Ticks)
      writer.Write(Me.FixCalendarItems)
      If Me.ItemSyncRange Is Nothing Then
        ' Style 0 is Age, so a missing range reads back as the empty Age range 0 to 0.
        writer.Write(CByte(0))
        writer.Write(CLng(0))
        writer.Write(CLng(0))
      Else
        writer.Write(CByte(Me.ItemSyncRange.Style))
        writer.Write(Me.ItemSyncRange.RangeTop)
        writer.Write(Me.ItemSyncRange.RangeBottom)
      End If

    writer.Write(Me.DisableSourceMapiHttp)
    writer.Write(Me.DisableTargetMapiHttp)
    writer.Write(Me.UseAdminPrivilegeForSource)
    writer.Write(Me.UseAdminPrivilegeForTarget)
    Return stm.Position - OldPosition
  End Function

  Public Function ToStream() As MemoryStream
    Dim result As New MemoryStream
    Me.ToStream(result)
    result.Position = 0
    Return result
  End Function

  Public Sub LoadFromStream(stm As Stream)
    Dim reader As New BinaryReader(stm)

    Me.StartSyncOnOrAfter = New Date(reader.ReadInt64)
    Me.FixCalendarItems = reader.ReadBoolean()
    ' Streams that end after FixCalendarItems skip this block.
    If reader.BaseStream.Position + 1 < reader.BaseStream.Length Then
      Dim RangeStyle As DateRangeOption.BetweenStyles = CType(reader.ReadByte(), DateRangeOption.BetweenStyles)
      Dim topRange As Int64 = reader.ReadInt64()
      Dim bottomRange As Int64 = reader.ReadInt64()
      If RangeStyle = DateRangeOption.BetweenStyles.Age Then
        ' Stored Age values came from UInt16, so they fit; a larger value would make the
        ' conversion throw an OverflowException.
        Me.ItemSyncRange = DateRangeOption.CreateAgeInstance(CType(topRange, UInt16), CType(bottomRange, UInt16))
      ElseIf RangeStyle = DateRangeOption.BetweenStyles.Date Then
        Me.ItemSyncRange = DateRangeOption.CreateDateInstance(New Date(topRange), New Date(bottomRange))
      End If
      ' Any other style byte leaves ItemSyncRange as it was, but the flags are still read.
      Me.DisableSourceMapiHttp = reader.ReadBoolean
      Me.DisableTargetMapiHttp = reader.ReadBoolean
      Me.UseAdminPrivilegeForSource = reader.ReadBoolean
      Me.UseAdminPrivilegeForTarget = reader.ReadBoolean
    End If
  End Sub


  Public Overrides Function ToString() As String
    Return $"SyncOptions: {vbNewLine}  StartSyncOnOrAfter = {Me.StartSyncOnOrAfter.ToString("o")}; FixCalendarItems = {Me.FixCalendarItems}; DisableSourceMapiHttp = {Me.DisableSourceMapiHttp}; DisableTargetMapiHttp = {Me.DisableTargetMapiHttp}; UseAdminPrivilegeInSource = {Me.UseAdminPrivilegeForSource}; UseAdminPrivilegeInTarget = {Me.UseAdminPrivilegeForTarget}"
  End Function
End Class

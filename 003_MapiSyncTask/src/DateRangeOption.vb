''' <summary>
''' Age values are whole days back from the current time. Date values are DateTime ticks.
''' </summary>
Public Class DateRangeOption
  ''' <summary>
  ''' Indicate wheter this <seealso cref="DateRangeOption"/> Class holds Relative Age (Days) Range values or Absolute Date values.
  ''' </summary>
  Public Enum BetweenStyles As Byte
    ''' <summary>
    ''' Relative Age (Days). Range values indicate age in days, for instance 0 and 60 for between today and 60 days back.
    ''' </summary>
    Age
    ''' <summary>
    ''' Absolute Date. Range values indicate specific dates.
    ''' </summary>
    [Date]
  End Enum

  ''' <summary>
  ''' Holds a Relative Age or Absolute Date Range sub-setting.
  ''' </summary>
  ''' <param name="style">The <seealso cref="BetweenStyles"/> of the Range Option instance.</param>
  ''' <param name="rangeTop">The beginning of the Between Range.</param>
  ''' <param name="rangeBottom">The end of the Between Range.</param>
  ''' <remarks>The <paramref name="style"/> parameter indicates whether the Range Option is Relative Age or Absolute Date.</remarks>
  Private Sub New(style As BetweenStyles, rangeTop As Long, rangeBottom As Long)
    Me.Style = style
    Me.RangeBottom = rangeBottom
    Me.RangeTop = rangeTop
  End Sub

  ''' <summary>
  ''' Only an Age range of 0 to 0 counts as empty, but DateInRange treats 0 to 0 as unrestricted in
  ''' either style.
  ''' </summary>
  Public ReadOnly Property IsEmpty As Boolean
    Get
      Return Me.Style = BetweenStyles.Age AndAlso Me.RangeBottom = 0 AndAlso Me.RangeTop = 0
    End Get
  End Property

  ''' <summary>
  ''' Both dates are stored as ticks.
  ''' </summary>
  Public Shared Function CreateDateInstance(rangeTop As Date, rangeBottom As Date)
    Return New DateRangeOption(BetweenStyles.Date, rangeTop.Ticks, rangeBottom.Ticks)
  End Function

  ''' <summary>
  ''' UInt16 limits an age to 0 to 65535 days.
  ''' </summary>
  Public Shared Function CreateAgeInstance(rangeTop As UInt16, rangeBottom As UInt16)
    Return New DateRangeOption(BetweenStyles.Age, rangeTop, rangeBottom)
  End Function

  ''' <summary>
  ''' The Between Range Style of the Date Range Option.
  ''' </summary>
  ''' <remarks>The Between Range Style can be either <seealso cref="BetweenStyles.Age">Relative Age (Days)</seealso> or <seealso cref="BetweenStyles.Date">Absolute Date</seealso>.</remarks>
  Public ReadOnly Style As BetweenStyles

  ''' <summary>
  ''' The Beginning value of the Between Range.
  ''' </summary>
  ''' <remarks>The initial value of the Between Range can be represented by either <seealso cref="BetweenStyles.Age">Relative Date (Days)</seealso> or <seealso cref="BetweenStyles.Date">Absolute Date</seealso>.</remarks>
  Public RangeBottom As Long

  ''' <summary>
  ''' The Ending value of the Between Range.
  ''' </summary>
  ''' <remarks>The final value of the Between Range can be represented by either <seealso cref="BetweenStyles.Age">Relative Date (Days)</seealso> or <seealso cref="BetweenStyles.Date">Absolute Date</seealso>.</remarks>
  Public RangeTop As Long

  ''' <summary>
  ''' Checks the Date Item against the Date Range Option Range values.
  ''' </summary>
  ''' <param name="dateToCheck">The Date Item to check against the Date Range Option Range.</param>
  ''' <returns>True if the Date Item is within the Date Range Option Style / Range values.</returns>
  Public Function DateInRange(dateToCheck As Date) As Boolean
    ' Both bounds at zero means no restriction, so every date passes.
    If Me.RangeBottom = 0 AndAlso Me.RangeTop = 0 Then Return True
    ' A default Date with zero ticks always passes, whatever the range.
    If dateToCheck = New Date(0) Then Return True

    ' RangeTop is the newer bound and RangeBottom the older one, and both bounds are inclusive.
    ' For example, Age with RangeTop 7 and RangeBottom 30 accepts items between 7 and 30 days old.
    If Me.Style = BetweenStyles.Age Then
      If dateToCheck.CompareTo(DateTime.Now.AddDays(-Me.RangeTop)) > 0 Then
        Return False
      ElseIf dateToCheck.CompareTo(DateTime.Now.AddDays(-Me.RangeBottom)) < 0 Then
        Return False
      End If
    Else
      ' In Date style RangeTop must be the later date. If the two dates are swapped, every date
      ' fails.
      If dateToCheck.CompareTo(New Date(Me.RangeTop)) > 0 Then
        Return False
      ElseIf dateToCheck.CompareTo(New Date(Me.RangeBottom)) < 0 Then
        Return False
      End If
    End If
    Return True
  End Function

  Public Overrides Function ToString() As String
    If Me.Style = BetweenStyles.Age Then
      Return $"Age Range Option: Items between {Me.RangeTop} and {Me.RangeBottom} days."
    Else
      Return $"Date Range Option: Items between {New Date(Me.RangeTop).ToString("s")} and {New Date(Me.RangeBottom).ToString("s")}."
    End If
  End Function
End Class

' Writes a DateRangeOption built either from two dates or from two age values. The binder calls
' GetDynamicParameters before ProcessRecord, and that call stores the chosen parameter holder in a
' field. ProcessRecord then applies the same switch test and reads that field.
Imports System.Management.Automation
Imports MapiSyncTask

<Cmdlet(VerbsCommon.[New], "DateRange")>
Public Class NewDateRange
  Inherits PSCmdlet
  Implements IDynamicParameters

  Private daterange As Dates
  Private agerange As Ages

  Private Class Dates
    <Parameter(Mandatory:=True, Position:=1)> Public Property DateTop As Date
    <Parameter(Mandatory:=True, Position:=2)> Public Property DateBottom As Date
  End Class
  Private Class Ages
    <Parameter(Mandatory:=True, Position:=1)> Public Property RangeTop As UShort
    <Parameter(Mandatory:=True, Position:=2)> Public Property RangeBottom As UShort
  End Class

  <Parameter(Mandatory:=False)> Public Property UseDatesForRange As SwitchParameter
  Protected Overrides Sub ProcessRecord()
    ' Passing -UseDatesForRange:$false sets IsPresent but not ToBool, so that case takes the age
    ' branch.
    If UseDatesForRange.IsPresent AndAlso UseDatesForRange.ToBool Then
      Dim new_range = DateRangeOption.CreateDateInstance(daterange.DateTop, daterange.DateBottom)
      WriteObject(new_range)
    Else
      Dim new_range = DateRangeOption.CreateAgeInstance(agerange.RangeTop, agerange.RangeBottom)
      WriteObject(new_range)
    End If
  End Sub

  Public Function GetDynamicParameters() As Object Implements IDynamicParameters.GetDynamicParameters
    ' This test must stay identical to the one in ProcessRecord, or ProcessRecord would read a
    ' field that was never assigned.
    If UseDatesForRange.IsPresent AndAlso UseDatesForRange.ToBool Then
      daterange = New Dates
      Return daterange
    Else
      agerange = New Ages
      Return agerange
    End If

  End Function


End Class

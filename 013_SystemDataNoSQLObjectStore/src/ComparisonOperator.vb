''' <summary>
''' The comparisons a filter on an indexed member can use.
''' </summary>
Public Enum ComparisonOperator
  Equal
  NotEqual
  LessThan
  LessThanOrEqual
  GreaterThan
  GreaterThanOrEqual
End Enum

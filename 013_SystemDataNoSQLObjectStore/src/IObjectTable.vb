''' <summary>
''' Non-generic contract for a table that exposes only its name.
''' </summary>
Public Interface IObjectTable
    ReadOnly Property TableName As String
End Interface

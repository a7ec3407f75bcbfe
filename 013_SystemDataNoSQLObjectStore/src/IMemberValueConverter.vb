''' <summary>
''' Contract for converting one named member's value between its object type and its database type,
''' in both directions.
''' </summary>
Public Interface IMemberValueConverter
    Function ConvertToDatabaseType(value As Object) As Object
    Function ConvertToObjectType(value As Object) As Object
    ReadOnly Property MemberName As String
    ReadOnly Property DatabaseType As Type
    ReadOnly Property ObjectType As Type

End Interface

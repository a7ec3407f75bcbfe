''' <summary>
''' Contract for converting values of a whole object type into a database type and back again.
''' </summary>
Public Interface IObjectTypeConverter
    ReadOnly Property ObjectType As Type
    ReadOnly Property DatabaseType As Type
    Function ConvertToDatabaseType(value As Object) As Object
    Function ConvertToObjectType(value As Object) As Object
End Interface

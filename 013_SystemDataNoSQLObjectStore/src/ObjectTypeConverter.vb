''' <summary>
''' Typed base for converters between OriginalType and ConvertedType. Subclasses implement only
''' ConvertTo and ConvertFrom. The private interface members pass untyped values straight to those
''' two methods. ObjectType and DatabaseType report the two generic arguments, so a caller holding
''' only IObjectTypeConverter can tell which types a converter handles.
''' </summary>
Public MustInherit Class ObjectTypeConverter(Of OriginalType, ConvertedType)
    Implements IObjectTypeConverter

    Public ReadOnly Property ObjectType As Type Implements IObjectTypeConverter.ObjectType
        Get
            Return GetType(OriginalType)
        End Get
    End Property

    Public ReadOnly Property DatabaseType As Type Implements IObjectTypeConverter.DatabaseType
        Get
            Return GetType(ConvertedType)
        End Get
    End Property

    Private Function ConvertToDatabaseType(value As Object) As Object Implements IObjectTypeConverter.ConvertToDatabaseType
        Return ConvertTo(value)
    End Function

    Private Function ConvertToObjectType(value As Object) As Object Implements IObjectTypeConverter.ConvertToObjectType
        Return ConvertFrom(value)
    End Function

    Public MustOverride Function ConvertTo(value As OriginalType) As ConvertedType
    Public MustOverride Function ConvertFrom(value As ConvertedType) As OriginalType

End Class

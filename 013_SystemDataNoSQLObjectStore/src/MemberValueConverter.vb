''' <summary>
''' Typed base for member converters; the untyped interface members forward to ConvertTo and
''' ConvertFrom.
''' </summary>
Public MustInherit Class MemberValueConverter(Of TMember, TDb)
  Implements IMemberValueConverter

  Public MustOverride ReadOnly Property MemberName As String Implements IMemberValueConverter.MemberName

  Public ReadOnly Property ObjectType As Type Implements IMemberValueConverter.ObjectType
    Get
      Return GetType(TMember)
    End Get
  End Property

  Public ReadOnly Property DatabaseType As Type Implements IMemberValueConverter.DatabaseType
    Get
      Return GetType(TDb)
    End Get
  End Property

  Private Function ConvertToDatabaseType(value As Object) As Object Implements IMemberValueConverter.ConvertToDatabaseType
    Return ConvertTo(value)
  End Function

  Private Function ConvertToObjectType(value As Object) As Object Implements IMemberValueConverter.ConvertToObjectType
    ' A column read back may come in a wider type than TDb (an integer column gives Int64).
    If TypeOf value Is IConvertible AndAlso Not TypeOf value Is TDb Then value = Convert.ChangeType(value, GetType(TDb))
    Return ConvertFrom(value)
  End Function

  Public MustOverride Function ConvertTo(value As TMember) As TDb
  Protected MustOverride Function ConvertFrom(value As TDb) As TMember
End Class

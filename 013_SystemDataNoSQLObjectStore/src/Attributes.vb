''' <summary>
''' An indexed member with this attribute is compared without case (COLLATE NOCASE).
''' </summary>
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
Public Class IgnoreCaseAttribute
  Inherits Attribute
End Class

''' <summary>
''' Makes a member an indexed column; read by the parameterless ObjectDescriptor constructor.
''' </summary>
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
Public Class IndexedAttribute
  Inherits Attribute

  Public Property IgnoreCase As Boolean
  Public Property Unique As Boolean
  Public Property MemberConverterType As Type
  Public Property TypeConverterType As Type
End Class

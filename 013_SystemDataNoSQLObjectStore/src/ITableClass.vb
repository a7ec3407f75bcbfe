''' <summary>
''' Marks a class that describes its own table; CreateTable(Of T As ITableClass) and
''' GetTable(Of T As ITableClass) read its Descriptor.
''' </summary>
Public Interface ITableClass
End Interface

Public Interface ITableClass(Of T)
  Inherits ITableClass
  ReadOnly Property Descriptor As ObjectDescriptor(Of T)
End Interface

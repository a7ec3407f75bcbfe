' Keeps named setting values in an ObjectTable of private Setting records, each storing the value
' together with the full name of its runtime type. Each typed property reads one record by name
' and returns the value only when the recorded type matches that property's type; otherwise it
' returns a default. Every setter writes a new Setting through AddOrUpdate, so a later read
' succeeds only through the property whose type matches the last value written.
Imports SmazSharp

Public Class StoreSettings
  'table holding all settings that are commonly used
  Private _store As ObjectStore
  Private _table As ObjectTable(Of Setting)
  Public Sub New(store As ObjectStore)
    _store = store
    ' Uses the descriptor overload of CreateTable, so the table is named after the type,
    ' "Setting".
    _table = _store.CreateTable(Of Setting)(Setting.ObjectDescriptor)
  End Sub

  Private Class Setting
    Implements ITableClass(Of Setting)

    Public Name As String
    Private _valueType As String

    Public Sub New(name As String, value As Object)
      Me.Name = name
      Me.Value = value
      ' The runtime type name is recorded at construction, so value must not be Nothing here.
      _valueType = value.GetType.FullName
    End Sub
    Public ReadOnly Property ValueType As String
      Get
        Return _valueType
      End Get
    End Property

    Public Value As Object

    Private Shared _objDesc As ObjectDescriptor(Of Setting)
    Public Shared ReadOnly Property ObjectDescriptor As ObjectDescriptor(Of Setting)
      Get
        ' Built lazily on first use and reused, while the interface Descriptor below returns a new
        ' _desc on every call.
        If _objDesc Is Nothing Then _objDesc = New _desc
        Return _objDesc
      End Get
    End Property

    Private Class _desc
      Inherits ObjectDescriptor(Of Setting)
      Public Sub New()
        MyBase.New("Name")
        ' Passes "Name" both to the base constructor and to SetIgnoreCaseMembers.
        SetIgnoreCaseMembers("Name")
        Serializer = New _sz()
      End Sub

    End Class

    Private Class _sz
      Inherits ObjectSerializer(Of Setting)

      Public Overrides Function ToBytes(obj As Setting) As Byte()
        ' Whole Setting objects, including Value and _valueType, go through FZ, and FromBytes
        ' casts the result back to Setting.
        Return FZ.FreezeToBytes(obj, False, Nothing)
      End Function
      Public Overrides Function FromBytes(bytes() As Byte) As Setting
        Return DirectCast(FZ.Thaw(bytes), Setting)
      End Function
    End Class

    Public ReadOnly Property Descriptor As ObjectDescriptor(Of Setting) Implements ITableClass(Of Setting).descriptor
      Get
        Return New _desc()
      End Get
    End Property


  End Class

  'reads a string data value based on the key supplied
  Default Public Property StringValue(Name As String) As String
    'retrieve value of setting
    Get
      ' QuoteValue doubles single quotes, so the name O'Brien becomes 'O''Brien' inside the filter
      ' text.
      Dim response = _table.GetOneItem($"name = '{QuoteValue(Name)}'")
      If response Is Nothing Then Return ""
      ' A setting stored by Int32Value under "Port" has ValueType System.Int32, so reading it here
      ' returns "".
      If response.Value.Item2.ValueType = GetType(String).FullName Then Return response.Value.Item2.Value
      Return ""
    End Get
    'update or add setting
    Set(Value As String)
      _table.AddOrUpdate(New Setting(Name, Value))
    End Set
  End Property

  Public Property Int32Value(Name As String) As Integer
    Get
      Dim response = _table.GetOneItem($"name = '{QuoteValue(Name)}'")
      ' Nothing converts to the type's default, so a missing or mismatched setting reads as 0.
      If response Is Nothing Then Return Nothing
      If response.Value.Item2.ValueType = GetType(Integer).FullName Then Return response.Value.Item2.Value
      Return Nothing
    End Get
    Set(value As Integer)
      _table.AddOrUpdate(New Setting(Name, value))
    End Set
  End Property

  Public Property Int64Value(Name As String) As Long
    Get
      Dim response = _table.GetOneItem($"name = '{QuoteValue(Name)}'")
      If response Is Nothing Then Return Nothing
      If response.Value.Item2.ValueType = GetType(Long).FullName Then Return response.Value.Item2.Value
      Return Nothing
    End Get
    Set(value As Long)
      _table.AddOrUpdate(New Setting(Name, value))
    End Set
  End Property

  Public Property GuidValue(Name As String) As Guid
    Get
      Dim response = _table.GetOneItem($"name = '{QuoteValue(Name)}'")
      ' Here Nothing becomes Guid.Empty, and in DateValue it becomes DateTime.MinValue.
      If response Is Nothing Then Return Nothing
      If response.Value.Item2.ValueType = GetType(Guid).FullName Then Return response.Value.Item2.Value
      Return Nothing
    End Get
    Set(value As Guid)
      _table.AddOrUpdate(New Setting(Name, value))
    End Set
  End Property

  Public Property ByteValue(Name As String) As Byte()
    Get
      Dim response = _table.GetOneItem($"name = '{QuoteValue(Name)}'")
      ' Returns a fresh empty array rather than Nothing, whether the name is absent or holds
      ' another type.
      If response Is Nothing Then Return New Byte() {}
      If response.Value.Item2.ValueType = GetType(Byte()).FullName Then Return response.Value.Item2.Value
      Return New Byte() {}
    End Get
    Set(value As Byte())
      _table.AddOrUpdate(New Setting(Name, value))
    End Set
  End Property

  Public Property DateValue(Name As String) As DateTime
    Get
      Dim response = _table.GetOneItem($"name = '{QuoteValue(Name)}'")
      If response Is Nothing Then Return Nothing
      If response.Value.Item2.ValueType = GetType(DateTime).FullName Then Return response.Value.Item2.Value
      Return Nothing
    End Get
    Set(Value As DateTime)
      _table.AddOrUpdate(New Setting(Name, value))
    End Set
  End Property

  Private Shared Function QuoteValue(value As String) As String
    ' Nothing passes through unchanged; otherwise each ' becomes '' for the SQL string literal.
    If value Is Nothing Then Return value
    Return value.Replace("'", "''")
  End Function

End Class

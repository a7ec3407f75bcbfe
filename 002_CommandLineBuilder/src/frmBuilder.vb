''' <summary>
''' Builds a command line: pick a category (a value of the category enum), then fill the fields of
''' the parameters that belong to it. OK returns "-category value -name "text" -switch".
''' </summary>
Public Class frmBuilder
  Inherits Form

  ''' <summary>
  ''' Holds one parameter's row. Its label and input control are added to the two-column table one
  ''' after the other, so each pair fills one row. Categories holds the category values under which
  ''' the row is shown.
  ''' </summary>
  Private Class ParameterField
    Public Name As String
    Public Required As Boolean
    Public Categories As Object()
    Public Label As Label
    Public Field As Control
  End Class

  ''' <summary>
  ''' Set only by AddCategoryParameter. It becomes the first name in the built command line, ahead
  ''' of the selected category value.
  ''' </summary>
  Private _categoryName As String
  Private ReadOnly _category As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
  Private ReadOnly _fields As New List(Of ParameterField)
  Private ReadOnly _table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
  Private ReadOnly _preview As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Bottom}
  Private ReadOnly _ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}
  Private ReadOnly _cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

  Public Sub New()
    Text = "Command Line Builder"
    FormBorderStyle = FormBorderStyle.FixedDialog
    StartPosition = FormStartPosition.CenterScreen
    MinimizeBox = False
    MaximizeBox = False
    AutoSize = True
    AutoSizeMode = AutoSizeMode.GrowAndShrink
    AcceptButton = _ok
    CancelButton = _cancel
    Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
    buttons.Controls.AddRange({_cancel, _ok})
    Controls.AddRange({_table, _preview, buttons})
    ' Only the category box is wired here. Each field wires its own change event in AddParameter,
    ' so every edit refreshes visibility, the OK button and the preview.
    AddHandler _category.SelectedIndexChanged, AddressOf FieldsChanged
  End Sub

  Public Sub AddCategoryParameter(Of T)(name As String)
    _categoryName = name
    _category.Name = name
    ' The boxed enum values go into the box unchanged, and FieldsOfCategory matches them with
    ' Array.IndexOf, which uses Equals. Categories passed to AddRequiredParameter or
    ' AddOptionalParameter must therefore be values of this same enum, because a plain Integer 1
    ' is never equal to the enum member whose value is 1.
    For Each value In [Enum].GetValues(GetType(T))
      ' The zero value is the enum's "no category".
      If Convert.ToInt64(value) <> 0 Then _category.Items.Add(value)
    Next
    _table.Controls.Add(New Label With {.Text = name, .AutoSize = True, .Anchor = AnchorStyles.Left})
    _table.Controls.Add(_category)
  End Sub

  Public Sub AddRequiredParameter(Of T)(name As String, ParamArray categories As Object())
    AddParameter(GetType(T), name, True, categories)
  End Sub

  Public Sub AddOptionalParameter(Of T)(name As String, ParamArray categories As Object())
    AddParameter(GetType(T), name, False, categories)
  End Sub

  Private Sub AddParameter(type As Type, name As String, required As Boolean, categories As Object())
    Dim field As New ParameterField With {.Name = name, .Required = required, .Categories = categories,
        .Label = New Label With {.Text = If(required, name & " *", name), .AutoSize = True, .Anchor = AnchorStyles.Left, .Visible = False}}
    ' Boolean parameters become check boxes and end up as bare switches. Every other T becomes a
    ' text box, and its text is passed on without any check against T.
    If type Is GetType(Boolean) Then
      field.Field = New CheckBox With {.Name = name, .Visible = False}
      AddHandler CType(field.Field, CheckBox).CheckedChanged, AddressOf FieldsChanged
    Else
      field.Field = New TextBox With {.Name = name, .Width = 300, .Visible = False}
      AddHandler field.Field.TextChanged, AddressOf FieldsChanged
    End If
    _fields.Add(field)
    _table.Controls.Add(field.Label)
    _table.Controls.Add(field.Field)
  End Sub

  Private Function FieldsOfCategory() As IEnumerable(Of ParameterField)
    ' A parameter registered with no categories has an empty array and is never shown. When no
    ' category is chosen, no field is shown.
    Return _fields.Where(Function(f) _category.SelectedItem IsNot Nothing AndAlso Array.IndexOf(f.Categories, _category.SelectedItem) >= 0)
  End Function

  Private Sub FieldsChanged(sender As Object, e As EventArgs)
    For Each f In _fields
      f.Label.Visible = FieldsOfCategory().Contains(f)
      f.Field.Visible = f.Label.Visible
    Next
    ' OK needs a chosen category and non-empty Text in every required field of that category.
    ' Fields hidden under other categories do not count.
    _ok.Enabled = _category.SelectedItem IsNot Nothing AndAlso FieldsOfCategory().All(Function(f) Not f.Required OrElse f.Field.Text.Length > 0)
    _preview.Text = BuildCommandLine()
  End Sub

  Private Function BuildCommandLine() As String
    If _category.SelectedItem Is Nothing Then Return String.Empty
    ' The category is written as its enum member's name, without quotes.
    Dim parts As New List(Of String) From {$"-{_categoryName} {_category.SelectedItem}"}
    For Each f In FieldsOfCategory()
      If TypeOf f.Field Is CheckBox Then
        If CType(f.Field, CheckBox).Checked Then parts.Add($"-{f.Name}")
      ElseIf f.Field.Text.Length > 0 Then
        ' Text values are always wrapped in double quotes, so CmdLineParser.Parse reads a value
        ' containing spaces as one value: the text C:\My Logs for a parameter Path gives -Path
        ' "C:\My Logs". Empty fields are left out, and a checked box gives just -name, which the
        ' parser reads as True.
        parts.Add($"-{f.Name} ""{f.Field.Text}""")
      End If
    Next
    Return String.Join(" ", parts)
  End Function

  ''' <summary>Shows the dialog; on OK, cmdLine receives the command line built from the fields.</summary>
  Public Overloads Function ShowDialog(ByRef cmdLine As String, owner As IWin32Window) As DialogResult
    ' The line is built again from the fields after the dialog closes, so it matches the last
    ' preview. On Cancel, cmdLine keeps whatever the caller passed in.
    Dim result = MyBase.ShowDialog(owner)
    If result = DialogResult.OK Then cmdLine = BuildCommandLine()
    Return result
  End Function

End Class

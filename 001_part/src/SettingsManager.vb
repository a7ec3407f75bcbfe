Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace SettingsManager

    ''' <summary>
    ''' Named values in one section of the machine-wide settings file, Settings.xml in
    ''' SettingsFolder. Every process of the machine uses the same file: a write replaces the whole
    ''' file at once, and a read loads the file again whenever its time stamp or length has changed,
    ''' so a value written by one process is seen at once by the others. Values are kept as text in
    ''' the invariant culture. A child section is named after its parent, a backslash and its name.
    ''' </summary>
    Public Class CustomSettings

        ''' <summary>
        ''' The folder of the settings file: MapiSync under the machine's common application data
        ''' folder.
        ''' </summary>
        Public Shared ReadOnly SettingsFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "MapiSync")
        Public Shared ReadOnly SettingsFile As String = Path.Combine(SettingsFolder, "Settings.xml")

        Private Shared ReadOnly _lock As New Object
        Private Shared _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared _stamp As (Date, Long)
        Private ReadOnly _section As String

        Public Sub New(section As String)
            _section = section
        End Sub

        Protected Overridable ReadOnly Property Section As String
            Get
                Return _section
            End Get
        End Property

        Public Function ChildSettings(name As String) As CustomSettings
            Return New CustomSettings(Section & "\" & name)
        End Function

        ''' <summary>
        ''' The stored value as T (or, where T is Object, as the type of the default), or the default
        ''' where nothing readable is stored.
        ''' </summary>
        Public Function GetValue(Of T)(name As String, defaultValue As T) As T
            Dim text As String = Value(name)
            If text Is Nothing Then Return defaultValue
            Dim type = If(GetType(T) Is GetType(Object) AndAlso defaultValue IsNot Nothing, defaultValue.GetType, GetType(T))
            Try
                If type Is GetType(String) OrElse type Is GetType(Object) Then Return CType(CObj(text), T)
                If type.IsEnum Then Return CType([Enum].Parse(type, text), T)
                If type Is GetType(TimeSpan) Then Return CType(CObj(TimeSpan.Parse(text, CultureInfo.InvariantCulture)), T)
                Return CType(Convert.ChangeType(text, type, CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException
                Return defaultValue
            End Try
        End Function

        Public Function GetValue(Of T)(name As [Enum], defaultValue As T) As T
            Return GetValue(name.ToString, defaultValue)
        End Function

        Public Sub SetValue(Of T)(name As String, value As T)
            Me.Value(name) = value
        End Sub

        ''' <summary>
        ''' The stored text of a value (Nothing where none is stored). Setting Nothing removes it.
        ''' </summary>
        Public Property Value(name As String) As Object
            Get
                SyncLock _lock
                    Load()
                    Dim text As String = Nothing
                    _values.TryGetValue(Section & "\" & name, text)
                    Return text
                End SyncLock
            End Get
            Set(value As Object)
                Store(Section & "\" & name, If(value Is Nothing, Nothing, Convert.ToString(value, CultureInfo.InvariantCulture)))
            End Set
        End Property

        Public Property Value(name As [Enum]) As Object
            Get
                Return Value(name.ToString)
            End Get
            Set(value As Object)
                Me.Value(name.ToString) = value
            End Set
        End Property

        Private Shared Sub Load()
            Dim fi As New FileInfo(SettingsFile)
            Dim stamp = If(fi.Exists, (fi.LastWriteTimeUtc, fi.Length), (Date.MinValue, -1L))
            If stamp.Equals(_stamp) Then Return
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If fi.Exists Then
                For Each e In XElement.Load(fi.FullName).Elements("Setting")
                    values(e.@Name) = e.Value
                Next
            End If
            _values = values
            _stamp = stamp
        End Sub

        Private Shared Sub Store(key As String, text As String)
            SyncLock _lock
                _stamp = Nothing
                Load()
                Dim values As New Dictionary(Of String, String)(_values, StringComparer.OrdinalIgnoreCase)
                If text Is Nothing Then values.Remove(key) Else values(key) = text
                Directory.CreateDirectory(SettingsFolder)
                Dim temp = $"{SettingsFile}.{Guid.NewGuid():N}.tmp"
                Dim doc As New XElement("Settings", From kv In values Order By kv.Key
                                                    Select New XElement("Setting", New XAttribute("Name", kv.Key), kv.Value))
                doc.Save(temp)
                If File.Exists(SettingsFile) Then File.Replace(temp, SettingsFile, Nothing) Else File.Move(temp, SettingsFile)
                _values = values
                _stamp = Nothing
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The settings of one product: the section is named after the product of the assembly that
    ''' declares the derived class (its AssemblyProduct, else its name). Like every section they are
    ''' kept machine-wide.
    ''' </summary>
    Public Class UserAssemblyProductSettings
        Inherits CustomSettings

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Protected Overrides ReadOnly Property Section As String
            Get
                Dim asm = Me.GetType().Assembly
                Dim product = asm.GetCustomAttributes(GetType(Reflection.AssemblyProductAttribute), False).OfType(Of Reflection.AssemblyProductAttribute).FirstOrDefault()?.Product
                Return If(String.IsNullOrEmpty(product), asm.GetName().Name, product)
            End Get
        End Property
    End Class
End Namespace

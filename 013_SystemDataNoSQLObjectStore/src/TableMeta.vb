' Describes one stored table: its name, the CLR type stored in it, its UTC creation time, a
' version and an optional descriptor type. The nested ObjectSerializer packs these fields into
' bytes and reads them back. RuntimeTypeConverter turns Type values into assembly-qualified names
' and back. The nested ObjectDescriptor joins both for TableMeta itself and passes TableName and
' TableType for both of its name-list arguments. One shared descriptor is created lazily on the
' first read of Descriptor.
Imports EXT = ExtensionsAndUtils.Extensions

Friend Class TableMeta
    <IgnoreCase> Public TableName As String
    <IgnoreCase> Public TableType As Type
    Public UtcCreateDate As Date 'UTC create date of the table.
    <IgnoreCase> Public DescriptorType As Type
    Public Version As Version

    Private Shared _descriptor As ObjectDescriptor
    Public Shared ReadOnly Property Descriptor As ObjectDescriptor
        Get
            If _descriptor Is Nothing Then _descriptor = New ObjectDescriptor
            Return _descriptor
        End Get
    End Property

    Class ObjectSerializer
        Inherits ObjectSerializer(Of TableMeta)

        ''' <summary>
        ''' Write order must match FromBytes: name, assembly-qualified type name, ticks, version
        ''' string, then the descriptor's assembly-qualified type name (absent in older rows).
        ''' </summary>
        Public Overrides Function ToBytes(obj As TableMeta) As Byte()
            Using wtr As New IO.BinaryWriter(New IO.MemoryStream)
                wtr.Write(obj.TableName)
                wtr.Write(obj.TableType.AssemblyQualifiedName)
                wtr.Write(obj.UtcCreateDate.Ticks)
                wtr.Write(obj.Version.ToString)
                ' A missing descriptor type is written as an empty string, and FromBytes reads
                ' that back as Nothing.
                wtr.Write(If(obj.DescriptorType?.AssemblyQualifiedName, ""))
                Return CType(wtr.BaseStream, IO.MemoryStream).ToArray
            End Using
        End Function

        Public Overrides Function FromBytes(bytes() As Byte) As TableMeta

            Using rdr As New IO.BinaryReader(New IO.MemoryStream(bytes))
                Dim retval = New TableMeta

                retval.TableName = rdr.ReadString
                ' Type.GetType returns Nothing rather than throwing when the stored name cannot be
                ' resolved.
                retval.TableType = Type.GetType(rdr.ReadString)
                ' Rebuilding from ticks gives a Date whose Kind is Unspecified, so only the
                ' field's use marks it as UTC.
                retval.UtcCreateDate = New Date(rdr.ReadInt64)
                retval.Version = New Version(rdr.ReadString)
                ' Checking the stream position first avoids an EndOfStreamException when a row
                ' ends after the version string.
                Dim descriptorName = If(rdr.BaseStream.Position < rdr.BaseStream.Length, rdr.ReadString, "")
                If descriptorName <> "" Then retval.DescriptorType = Type.GetType(descriptorName)
                Return retval
            End Using
        End Function
    End Class

    Class RuntimeTypeConverter
        Inherits ObjectTypeConverter(Of Type, String)

        Public Overrides Function ConvertTo(value As Type) As String
            ' Storing the assembly-qualified name lets Type.GetType in ConvertFrom resolve types
            ' from other assemblies.
            Return value.AssemblyQualifiedName
        End Function

        Public Overrides Function ConvertFrom(value As String) As Type
            Return Type.GetType(value)
        End Function
    End Class

    Class ObjectDescriptor
        Inherits ObjectDescriptor(Of TableMeta)

        Public Sub New()
            MyBase.New({NameOf(TableMeta.TableName), NameOf(TableMeta.TableType)}, {NameOf(TableMeta.TableName), NameOf(TableMeta.TableType)})
            MyBase.Serializer = New ObjectSerializer
            AddTypeConverter(New RuntimeTypeConverter)
        End Sub
    End Class
End Class

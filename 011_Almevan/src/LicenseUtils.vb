Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32.TaskScheduler

''' <summary>
''' Pairs a ULong with a ValueOperation that tells the receiver how to apply it. The two widening
''' operators let a bare ULong or a (value, operation) tuple be assigned wherever a ULongValue is
''' expected, which is how MaxCount below creates its entries.
''' </summary>
Public Class ULongValue
    Public Operation As ValueOperation
    Public Value As ULong

    Public Overrides Function ToString() As String
        Return $"Operation: {Operation.ToString()}; Value = {Value}"
    End Function

    Public Shared Widening Operator CType(var As ULong) As ULongValue
        ' A bare number always means ValueOperation.Set.
        Return New ULongValue With {.Value = var, .Operation = ValueOperation.Set}
    End Operator

    Public Shared Widening Operator CType(var As (Value As ULong, Type As ValueOperation)) As ULongValue
        Return New ULongValue With {.Value = var.Value, .Operation = var.Type}
    End Operator
End Class

''' <summary>
''' Same shape as ULongValue for signed 64-bit values, written with BinaryWriter.Write(Long) and
''' read back with ReadInt64 in LicenseResponse.
''' </summary>
Public Class LongValue
    Public Operation As ValueOperation
    Public Value As Long

    Public Overrides Function ToString() As String
        Return $"Operation: {Operation.ToString()}; Value = {Value}"
    End Function

    Public Shared Widening Operator CType(var As Long) As LongValue
        Return New LongValue With {.Value = var, .Operation = ValueOperation.Set}
    End Operator

    Public Shared Widening Operator CType(var As (Value As Long, Type As ValueOperation)) As LongValue
        Return New LongValue With {.Value = var.Value, .Operation = var.Type}
    End Operator
End Class

''' <summary>
''' Same shape again for Double values, read back with ReadDouble in LicenseResponse.
''' </summary>
Public Class DoubleValue
    Public Operation As ValueOperation
    Public Value As Double

    Public Overrides Function ToString() As String
        Return $"Operation: {Operation.ToString()}; Value = {Value}"
    End Function

    Public Shared Widening Operator CType(var As Double) As DoubleValue
        Return New DoubleValue With {.Value = var, .Operation = ValueOperation.Set}
    End Operator

    Public Shared Widening Operator CType(var As (Value As Double, Type As ValueOperation)) As DoubleValue
        Return New DoubleValue With {.Value = var.Value, .Operation = var.Type}
    End Operator
End Class

''' <summary>
''' Date variant. In the binary format only Ticks are stored, so DateTimeKind does not survive a
''' round trip and comes back as Unspecified.
''' </summary>
Public Class DateValue
    Public Operation As ValueOperation
    Public Value As Date

    Public Overrides Function ToString() As String
        ' The "o" format gives round-trip ISO 8601 text, so logged values keep full tick
        ' precision.
        Return $"Operation: {Operation.ToString()}; Value = {Value.ToString("o")}"
    End Function

    Public Shared Widening Operator CType(var As Date) As DateValue
        Return New DateValue With {.Value = var, .Operation = ValueOperation.Set}
    End Operator

    Public Shared Widening Operator CType(var As (Value As Date, Type As ValueOperation)) As DateValue
        Return New DateValue With {.Value = var.Value, .Operation = var.Type}
    End Operator
End Class

''' <summary>
''' String variant. Value must not be Nothing when a LicenseResponse is serialized, because
''' BinaryWriter.Write(String) throws ArgumentNullException on Nothing.
''' </summary>
Public Class StringValue
    Public Operation As ValueOperation
    Public Value As String

    Public Overrides Function ToString() As String
        Return $"Operation: {Operation.ToString()}; Value = {Value}"
    End Function

    Public Shared Widening Operator CType(var As String) As StringValue
        Return New StringValue With {.Value = var, .Operation = ValueOperation.Set}
    End Operator

    Public Shared Widening Operator CType(var As (Value As String, Type As ValueOperation)) As StringValue
        Return New StringValue With {.Value = var.Value, .Operation = var.Type}
    End Operator
End Class

''' <summary>
''' Holds license data plus typed per-key values, each carrying an operation. It round-trips to a
''' Base64 string through the CType operators below, which write the fields in a fixed order that
''' the Byte() reader mirrors.
''' </summary>
Public Class LicenseResponse
    Public RequestID As Guid
    Public LicenseID As Guid
    Public CompanyName As String
    Public ContactName As String
    Public ContactPhone As String
    Public ContactEmail As String
    ''' <summary>
    ''' These dictionaries use the default case-sensitive comparer, both when created here and when
    ''' rebuilt by the Byte() operator.
    ''' </summary>
    Public ULongValue As New Dictionary(Of String, ULongValue)
    Public LongValue As New Dictionary(Of String, LongValue)
    Public DoubleValue As New Dictionary(Of String, DoubleValue)
    Public DateValue As New Dictionary(Of String, DateValue)
    Public StringValue As New Dictionary(Of String, StringValue)

    ''' <summary>
    ''' Backed by the "ProductName" entry of StringValue; a missing entry reads as an empty string.
    ''' </summary>
    Public Property ProductName As String
        Get
            If StringValue.ContainsKey("ProductName") Then
                Dim x = StringValue("ProductName")
                Return x.Value
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If StringValue Is Nothing Then
                StringValue = New Dictionary(Of String, StringValue)
            End If
            ' The String widens to a new StringValue with Operation Set, replacing whatever
            ' operation the entry had before.
            StringValue("ProductName") = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike ProductName, a missing entry reads as Nothing, so callers can tell an absent value
    ''' from an empty one.
    ''' </summary>
    Public Property LicenseType As String
        Get
            If StringValue.ContainsKey("LicenseType") Then
                Dim x = StringValue("LicenseType")
                Return x.Value
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            ' Assigning through the widening operator also resets this entry's Operation to Set.
            StringValue("LicenseType") = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the "MaxCount" entry in ULongValue; a missing entry reads as 0.
    ''' </summary>
    Public Property MaxCount As ULong
        Get
            If ULongValue.ContainsKey("MaxCount") Then
                Dim x = ULongValue("MaxCount")
                Return x.Value
            Else
                Return 0
            End If
        End Get
        Set(value As ULong)
            ' Updating in place keeps an operation set earlier through MaxCountOperation, while a
            ' new entry starts as Set. Because of this, MaxCount and MaxCountOperation can be
            ' assigned in either order.
            If ULongValue.ContainsKey("MaxCount") Then
                ULongValue("MaxCount").Value = value
            Else
                ULongValue("MaxCount") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A missing entry reports Set, which matches what MaxCount's setter would create.
    ''' </summary>
    Public Property MaxCountOperation As ValueOperation
        Get
            If ULongValue.ContainsKey("MaxCount") Then
                Return ULongValue("MaxCount").Operation
            Else
                Return ValueOperation.Set
            End If
        End Get
        Set(value As ValueOperation)
            If ULongValue.ContainsKey("MaxCount") Then
                ULongValue("MaxCount").Operation = value
            Else
                ' Stores a placeholder value of 0 so the operation can be kept before MaxCount is
                ' assigned. Example: set MaxCountOperation to some operation, then MaxCount = 50;
                ' the entry ends up as (50, that operation).
                ULongValue("MaxCount") = CType(0UL, ULongValue)
                ULongValue("MaxCount").Operation = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Blank or whitespace input yields an empty response. Otherwise the Base64 text is decoded and
    ''' the Byte() operator parses it, so corrupt binary also gives an empty response. Text that is
    ''' not valid Base64, however, makes FromBase64String throw FormatException, and that is not
    ''' caught here.
    ''' </summary>
    Public Shared Widening Operator CType(var As String) As LicenseResponse
        If String.IsNullOrWhiteSpace(var) Then
            Return New LicenseResponse
        Else
            Return Convert.FromBase64String(var)
        End If
    End Operator

    ''' <summary>
    ''' Layout: two 16-byte Guids, then four length-prefixed strings, then five sections in the
    ''' order ULong, Long, Date, String, Double. Each section is a one-byte count followed by key,
    ''' operation and value for every entry. The Byte() operator must read in exactly this order.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal var As LicenseResponse) As String
        Using ms As New MemoryStream, writer As New BinaryWriter(ms)
            writer.Write(var.RequestID.ToByteArray())
            writer.Write(var.LicenseID.ToByteArray())
            ' Nulls are replaced on the passed object itself, since BinaryWriter.Write(String)
            ' rejects Nothing. After conversion these fields hold "" instead of Nothing.
            var.CompanyName = If(var.CompanyName, "")
            var.ContactName = If(var.ContactName, "")
            var.ContactPhone = If(var.ContactPhone, "")
            var.ContactEmail = If(var.ContactEmail, "")
            writer.Write(var.CompanyName)
            writer.Write(var.ContactName)
            writer.Write(var.ContactPhone)
            writer.Write(var.ContactEmail)
            ' A Nothing dictionary is written as count 0, so it reads back as an empty dictionary.
            If (var.ULongValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                ' The count is stored as one byte, so each section can hold at most 255 entries.
                ' Under VB's default overflow checking, CByte throws OverflowException for more
                ' than that.
                writer.Write(CByte(var.ULongValue.Count))
                For Each item In var.ULongValue
                    writer.Write(item.Key)
                    writer.Write(item.Value.Operation)
                    writer.Write(item.Value.Value)
                Next
            End If
            If (var.LongValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.LongValue.Count))
                For Each item In var.LongValue
                    writer.Write(item.Key)
                    writer.Write(item.Value.Operation)
                    writer.Write(item.Value.Value)
                Next
            End If
            If (var.DateValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.DateValue.Count))
                For Each item In var.DateValue
                    writer.Write(item.Key)
                    writer.Write(item.Value.Operation)
                    ' Only Ticks are stored; the reader rebuilds the value with New Date(ticks),
                    ' so Kind becomes Unspecified.
                    writer.Write(item.Value.Value.Ticks)
                Next
            End If
            If (var.StringValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.StringValue.Count))
                For Each item In var.StringValue
                    writer.Write(item.Key)
                    writer.Write(item.Value.Operation)
                    writer.Write(item.Value.Value)
                Next
            End If
            If (var.DoubleValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.DoubleValue.Count))
                For Each item In var.DoubleValue
                    writer.Write(item.Key)
                    writer.Write(item.Value.Operation)
                    writer.Write(item.Value.Value)
                Next
            End If
            ' MemoryStream.ToArray copies the whole buffer regardless of Position, so no rewind is
            ' needed.
            Return Convert.ToBase64String(ms.ToArray)
        End Using
    End Operator


    ''' <summary>
    ''' Parses the layout written by the String narrowing operator. Any exception, such as
    ''' EndOfStreamException on a truncated buffer or Guid rejecting fewer than 16 bytes, makes it
    ''' return an empty LicenseResponse instead of partial data.
    ''' </summary>
    Public Shared Widening Operator CType(var As Byte()) As LicenseResponse
        Try
            Using reader As New BinaryReader(New MemoryStream(var))
                Dim t As New LicenseResponse()
                t.RequestID = New Guid(reader.ReadBytes(16))
                t.LicenseID = New Guid(reader.ReadBytes(16))
                t.CompanyName = reader.ReadString()
                t.ContactName = reader.ReadString()
                t.ContactPhone = reader.ReadString()
                t.ContactEmail = reader.ReadString()
                t.ULongValue = New Dictionary(Of String, ULongValue)
                ' A zero count skips the loop. Otherwise the loop runs until the dictionary holds
                ' len distinct keys, so a repeated key overwrites its entry and reading carries on
                ' into the following bytes.
                Dim len As Byte = reader.ReadByte()
                If (len <> 0) Then
                    While (t.ULongValue.Count < len)
                        ' The operation is read as a single byte and cast to ValueOperation, so
                        ' any byte value is accepted.
                        t.ULongValue(reader.ReadString()) = New ULongValue With {.Operation = CType(reader.ReadByte(), ValueOperation), .Value = reader.ReadUInt64()}
                    End While
                End If
                t.LongValue = New Dictionary(Of String, LongValue)
                len = reader.ReadByte()
                If (len <> 0) Then
                    While (t.LongValue.Count < len)
                        t.LongValue(reader.ReadString()) = New LongValue With {.Operation = CType(reader.ReadByte(), ValueOperation), .Value = reader.ReadInt64()}
                    End While
                End If
                t.DateValue = New Dictionary(Of String, DateValue)
                len = reader.ReadByte()
                If (len <> 0) Then
                    While (t.DateValue.Count < len)
                        ' Ticks outside the valid Date range throw ArgumentOutOfRangeException,
                        ' which ends in the Catch and an empty response.
                        t.DateValue(reader.ReadString()) = New DateValue With {.Operation = CType(reader.ReadByte(), ValueOperation), .Value = New Date(reader.ReadInt64())}
                    End While
                End If
                t.StringValue = New Dictionary(Of String, StringValue)
                len = reader.ReadByte()
                If (len <> 0) Then
                    While (t.StringValue.Count < len)
                        t.StringValue(reader.ReadString()) = New StringValue With {.Operation = CType(reader.ReadByte(), ValueOperation), .Value = reader.ReadString()}
                    End While
                End If
                t.DoubleValue = New Dictionary(Of String, DoubleValue)
                len = reader.ReadByte()
                If (len <> 0) Then
                    While (t.DoubleValue.Count < len)
                        t.DoubleValue(reader.ReadString()) = New DoubleValue With {.Operation = CType(reader.ReadByte(), ValueOperation), .Value = reader.ReadDouble()}
                    End While
                End If
                Return t
            End Using
        Catch ex As Exception
            Return New LicenseResponse
        End Try
    End Operator

End Class

''' <summary>
''' Flat variant with no RequestID and no per-value operations. It uses the same
''' Base64-over-BinaryWriter scheme but a different layout (one leading Guid, no operation bytes),
''' so a string produced by one class cannot be parsed by the other.
''' </summary>
Public Class LicenseInfo
    Public LicenseID As Guid
    Public CompanyName As String
    Public ContactName As String
    Public ContactPhone As String
    Public ContactEmail As String
    Public ULongValue As New Dictionary(Of String, ULong)
    Public LongValue As New Dictionary(Of String, Long)
    Public DoubleValue As New Dictionary(Of String, Double)
    Public DateValue As New Dictionary(Of String, Date)
    Public StringValue As New Dictionary(Of String, String)

    ''' <summary>
    ''' Unlike LicenseResponse, Base64 decoding happens inside the Try here, so invalid text also
    ''' yields an empty LicenseInfo.
    ''' </summary>
    Public Shared Widening Operator CType(var As String) As LicenseInfo
        If String.IsNullOrWhiteSpace(var) Then
            Return New LicenseInfo
        Else
            Try
                Dim ms As Byte() = Convert.FromBase64String(var)
                Using reader As New BinaryReader(New MemoryStream(ms))
                    Dim t As New LicenseInfo()
                    t.LicenseID = New Guid(reader.ReadBytes(16))
                    t.CompanyName = reader.ReadString()
                    t.ContactName = reader.ReadString()
                    t.ContactPhone = reader.ReadString()
                    t.ContactEmail = reader.ReadString()
                    ' Decoded dictionaries compare keys case-insensitively, so "MaxCount" and
                    ' "maxcount" are the same entry. Stream keys that differ only by case collapse
                    ' into one, and the loop keeps reading until len distinct keys exist.
                    t.ULongValue = New Dictionary(Of String, ULong)(StringComparer.OrdinalIgnoreCase)
                    Dim len As Byte = reader.ReadByte()
                    If (len <> 0) Then
                        While (t.ULongValue.Count < len)
                            t.ULongValue(reader.ReadString()) = reader.ReadUInt64()
                        End While
                    End If
                    t.LongValue = New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
                    len = reader.ReadByte()
                    If (len <> 0) Then
                        While (t.LongValue.Count < len)
                            t.LongValue(reader.ReadString()) = reader.ReadInt64()
                        End While
                    End If
                    t.DateValue = New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
                    len = reader.ReadByte()
                    If (len <> 0) Then
                        While (t.DateValue.Count < len)
                            t.DateValue(reader.ReadString()) = New Date(reader.ReadInt64())
                        End While
                    End If
                    t.StringValue = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    len = reader.ReadByte()
                    If (len <> 0) Then
                        While (t.StringValue.Count < len)
                            t.StringValue(reader.ReadString()) = reader.ReadString()
                        End While
                    End If
                    Return t
                End Using
            Catch ex As Exception
                Return New LicenseInfo
            End Try
        End If
    End Operator

    ''' <summary>
    ''' Writes the Guid, the four strings, then four one-byte-counted sections in the order ULong,
    ''' Long, Date, String, matching the reader above. Like LicenseResponse, it replaces null
    ''' contact fields with "" on the passed object.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal var As LicenseInfo) As String
        Using ms As New MemoryStream, writer As New BinaryWriter(ms)
            writer.Write(var.LicenseID.ToByteArray())
            var.CompanyName = If(var.CompanyName, "")
            var.ContactName = If(var.ContactName, "")
            var.ContactPhone = If(var.ContactPhone, "")
            var.ContactEmail = If(var.ContactEmail, "")
            writer.Write(var.CompanyName)
            writer.Write(var.ContactName)
            writer.Write(var.ContactPhone)
            writer.Write(var.ContactEmail)
            If (var.ULongValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                ' One count byte again limits each section to 255 entries.
                writer.Write(CByte(var.ULongValue.Count))
                For Each item In var.ULongValue
                    writer.Write(item.Key)
                    writer.Write(item.Value)
                Next
            End If
            If (var.LongValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.LongValue.Count))
                For Each item In var.LongValue
                    writer.Write(item.Key)
                    writer.Write(item.Value)
                Next
            End If
            If (var.DateValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.DateValue.Count))
                For Each item In var.DateValue
                    writer.Write(item.Key)
                    ' Dates are stored as Ticks, so Kind is Unspecified after decoding.
                    writer.Write(item.Value.Ticks)
                Next
            End If
            If (var.StringValue Is Nothing) Then
                writer.Write(CByte(0))
            Else
                writer.Write(CByte(var.StringValue.Count))
                For Each item In var.StringValue
                    writer.Write(item.Key)
                    writer.Write(item.Value)
                Next
            End If
            Return Convert.ToBase64String(ms.ToArray)
        End Using
    End Operator

End Class

''' <summary>
''' Base type for license failures; LicenseExpiredException derives from it.
''' LicenseParameterException derives directly from Exception, so a Catch for LicenseException does
''' not catch parameter errors.
''' </summary>
<Serializable> Public Class LicenseException
    Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' The protected serialization constructor lets a formatter rebuild the exception, as
    ''' &lt;Serializable&gt; exceptions need.
    ''' </summary>
    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class

<Serializable> Public Class LicenseParameterException
    Inherits Exception
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class

<Serializable> Public Class LicenseExpiredException
    Inherits LicenseException
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class

Public Module Utils

    ''' <summary>
    ''' Cache state for GetValidatedCurrentDate. Both fields start at Date.MinValue, so the first
    ''' call always queries the Task Scheduler.
    ''' </summary>
    Private LastNowUpdate As Date
    Private NowFromNetwork As Date

    ''' <summary>
    ''' Vracia informaciu o tom aky dnesny den je, ale asi nie presne, vrati datum odvodeny od posledneho spustenia uloh schedulera.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetValidatedCurrentDate() As Date
        ' Using the absolute difference means a clock moved backwards also forces a rescan.
        ' Example: cached at 09:00, a call at 09:07 returns the cached date, while calls at 09:12
        ' or at 08:45 rescan.
        If Math.Abs(Now.Subtract(LastNowUpdate).TotalMinutes) < 10 Then
            'ak je zavolane viac krat za sebou, tak to vychadza zo statickej premenej
            'takze evaluate NOW sa uskutocni len raz za 10 minut maximalne.
            Return NowFromNetwork.Date
        End If
        ' The True argument makes the search recurse into subfolders.
        Dim tasks = TaskService.Instance.FindAllTasks(New Regex("."), True) 'z regexu to bude vsetky, tak by slo pouzit aj null
        ' Keyed by LastRunTime, so the most recent run is the last key. Tasks with the same run
        ' time overwrite each other's name, which does not matter because only the key is used.
        Dim dict As New SortedDictionary(Of Date, String)
        For Each task In tasks.Where(Function(t) t.State <> TaskState.Disabled) 'nie su to neaktivne, tie nemusi byt spustene, lebo sa dali uplne na kraj roka
            dict(task.LastRunTime) = task.Name
        Next
        LastNowUpdate = Date.Now
        ' The result is the newest last-run time among enabled tasks, not the system clock. If no
        ' enabled task is found, dict.Last throws InvalidOperationException.
        NowFromNetwork = dict.Last.Key
        ' The time of day is dropped. Example: if the newest run was at 23:50 yesterday, this
        ' returns yesterday's date even when the machine clock already shows today.
        Return NowFromNetwork.Date
    End Function

    ''' <summary>
    ''' Any failure in the SNTPClient call returns Nothing, which for a Date is Date.MinValue.
    ''' Callers should compare the result against Date.MinValue, because a Date cannot be null.
    ''' </summary>
    Public Function GetNetworkTimeUTC(Optional NtpServer As String = "time.windows.com") As Date
        Try
            Return SNTPClient.CurrentTimeUTC(NtpServer)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module

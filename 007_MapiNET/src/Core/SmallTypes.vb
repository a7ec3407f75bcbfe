Imports Mapi.NET.Wrappers

''' <summary>A function from T to R (as Func(Of T, R)).</summary>
Public Delegate Function EvaluatesTo(Of T, R)(arg As T) As R

''' <summary>Tags that the code names by their protocol names.</summary>
Public Class PropertyTags
    Public Const PidTagLongTermEntryIdFromTable As Tags = CType(&H66700102UI, Tags)
    Public Const PidTagObjectType As Tags = CType(&HFFE0003UI, Tags)
    Public Const PR_SEARCH_KEY As Tags = CType(&H300B0102UI, Tags)
End Class

''' <summary>Protocol constants the engine names (PR_RECIPIENT_FLAGS: recipSendable, MS-OXOMSG).</summary>
Public NotInheritable Class Constants
    Public Const recipSendable As Integer = 1
End Class

''' <summary>
''' The copy marker a message carries while it is being copied: the global counter of the
''' destination folder and of the source message, 8 bytes each (little-endian).
''' </summary>
Public Structure ItemTrackingID
    Public ReadOnly DestinationCounter As Long
    Public ReadOnly SourceCounter As Long

    Public Sub New(destinationCounter As Long, sourceCounter As Long)
        Me.DestinationCounter = destinationCounter
        Me.SourceCounter = sourceCounter
    End Sub

    Public ReadOnly Property IsEmtpy As Boolean
        Get
            Return DestinationCounter = 0 AndAlso SourceCounter = 0
        End Get
    End Property

    Public Function GetBytes() As Byte()
        Return BitConverter.GetBytes(DestinationCounter).Concat(BitConverter.GetBytes(SourceCounter)).ToArray
    End Function

    Public Shared Widening Operator CType(b As Byte()) As ItemTrackingID
        If b Is Nothing OrElse b.Length < 16 Then Return Nothing
        Return New ItemTrackingID(BitConverter.ToInt64(b, 0), BitConverter.ToInt64(b, 8))
    End Operator

    Public Shared Widening Operator CType(id As ItemTrackingID) As Byte()
        Return id.GetBytes
    End Operator
End Structure

''' <summary>
''' PR_CONVERSATION_INDEX: a reserved byte, 5 bytes of time, the 16-byte conversation GUID, then
''' 5-byte child blocks.
''' </summary>
Public Class ConversationIndex
    Private _bytes As Byte()

    Public Sub New(bytes As Byte())
        _bytes = If(bytes Is Nothing OrElse bytes.Length < 22, New Byte() {1}.Concat(New Byte(20) {}).ToArray, CType(bytes.Clone, Byte()))
    End Sub

    Public Property ConversationGUID As Guid
        Get
            Return New Guid(_bytes.Skip(6).Take(16).ToArray)
        End Get
        Set(value As Guid)
            Buffer.BlockCopy(value.ToByteArray, 0, _bytes, 6, 16)
        End Set
    End Property

    Public Shared Widening Operator CType(pv As PropValue) As ConversationIndex
        Return New ConversationIndex(pv?.Bytes)
    End Operator

    Public Shared Widening Operator CType(ci As ConversationIndex) As Byte()
        Return CType(ci._bytes.Clone, Byte())
    End Operator
End Class

''' <summary>A string handed to MAPI as text (ADRPARM captions and the like).</summary>
Public Class APIString
    Public ReadOnly Property Value As String

    Public Sub New(value As String)
        Me.Value = value
    End Sub

    Public Shared Widening Operator CType(s As String) As APIString
        Return New APIString(s)
    End Operator

    Public Shared Widening Operator CType(s As APIString) As String
        Return s?.Value
    End Operator

    Public Overrides Function ToString() As String
        Return Value
    End Function
End Class

Namespace Utils
    ''' <summary>The properties of one part of a packed message.</summary>
    Public Class PackedBinaryProperties
        Inherits List(Of PropValue)
    End Class

    ''' <summary>The named properties a packed message uses.</summary>
    Public Class PackedBinaryNamedProps
        Inherits List(Of NamedProp)
    End Class
End Namespace

Namespace Wrappers
    ''' <summary>
    ''' One TZRULE of a time-zone definition, 68 bytes: versions 2/1, reserved &amp;H3E, flags,
    ''' year, 16 reserved bytes, bias, standard bias, daylight bias (minutes), and the standard and
    ''' daylight transition dates as SYSTEMTIME.
    ''' </summary>
    Public Class TimeZoneRule
        Public Flags As Short = 2
        Public Year As Short
        Public Bias As Integer
        Public StandardBias As Integer
        Public DaylightBias As Integer
        Public StandardDate As Short() = New Short(7) {}
        Public DaylightDate As Short() = New Short(7) {}

        Public Shared Function CreateLocal() As TimeZoneRule
            Dim tz = TimeZoneInfo.Local
            Dim r As New TimeZoneRule With {.Year = CShort(Date.Now.Year), .Bias = CInt(-tz.BaseUtcOffset.TotalMinutes)}
            Dim rule = tz.GetAdjustmentRules().FirstOrDefault(Function(a) a.DateStart <= Date.Now AndAlso a.DateEnd >= Date.Now)
            If rule IsNot Nothing Then
                r.DaylightBias = CInt(-rule.DaylightDelta.TotalMinutes)
                r.StandardDate = ToSystemTime(rule.DaylightTransitionEnd)
                r.DaylightDate = ToSystemTime(rule.DaylightTransitionStart)
            End If
            Return r
        End Function

        Private Shared Function ToSystemTime(t As TimeZoneInfo.TransitionTime) As Short()
            Return {0S, CShort(t.Month), CShort(t.DayOfWeek), CShort(If(t.IsFixedDateRule, t.Day, t.Week)), CShort(t.TimeOfDay.Hour), CShort(t.TimeOfDay.Minute), 0S, 0S}
        End Function

        Public Shared Widening Operator CType(b As Byte()) As TimeZoneRule
            Dim r As New TimeZoneRule With {.Flags = BitConverter.ToInt16(b, 4), .Year = BitConverter.ToInt16(b, 6),
                .Bias = BitConverter.ToInt32(b, 24), .StandardBias = BitConverter.ToInt32(b, 28), .DaylightBias = BitConverter.ToInt32(b, 32)}
            For i = 0 To 7
                r.StandardDate(i) = BitConverter.ToInt16(b, 36 + i * 2)
                r.DaylightDate(i) = BitConverter.ToInt16(b, 52 + i * 2)
            Next
            Return r
        End Operator

        Public Shared Widening Operator CType(r As TimeZoneRule) As Byte()
            Dim b As New List(Of Byte) From {2, 1}
            b.AddRange(BitConverter.GetBytes(&H3ES))
            b.AddRange(BitConverter.GetBytes(r.Flags))
            b.AddRange(BitConverter.GetBytes(r.Year))
            b.AddRange(New Byte(15) {})
            b.AddRange(BitConverter.GetBytes(r.Bias))
            b.AddRange(BitConverter.GetBytes(r.StandardBias))
            b.AddRange(BitConverter.GetBytes(r.DaylightBias))
            For Each v In r.StandardDate.Concat(r.DaylightDate)
                b.AddRange(BitConverter.GetBytes(v))
            Next
            Return b.ToArray
        End Operator
    End Class
End Namespace

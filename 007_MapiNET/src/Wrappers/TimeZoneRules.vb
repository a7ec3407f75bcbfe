' Reads and writes a time-zone rule blob: two version bytes, then a 16-bit header length, a
' reserved value and a key-name character count, the UTF-16 key name, a 16-bit rule count and that
' many 68-byte rules. CreateLocal fills one from the local time zone with a single rule, the
' byte-array conversion parses the layout, and both ToBytes and the narrowing conversion write it
' back.
Imports Mapi.NET.Flags
Namespace Wrappers

    Public Class TimeZoneRules
        Implements IObjectBytes
        Public MajorVersion As Byte = &H2
        Public MinorVersion As Byte = &H1
        Public HeaderLength As Short
        Dim reserved As Short = 2
        Public KeyNameLength As Short
        Public KeyName As String
        Public RuleCount As Short
        Public Rules As New List(Of TimeZoneRule)

        Public Shared Function CreateLocal() As TimeZoneRules
            Dim ret = New TimeZoneRules
            ret.HeaderLength = 38
            ret.KeyName = TimeZoneInfo.Local.DisplayName
            ' KeyNameLength counts characters, not bytes, and must equal KeyName's length, because
            ' writing emits KeyName's bytes while reading uses this count to find the rule count.
            ret.KeyNameLength = ret.KeyName.Length
            ' Six bytes plus two per character. For example, a 30-character name gives 66.
            ret.HeaderLength = 6 + ret.KeyName.Length * 2

            ret.RuleCount = 1
            ret.Rules.Add(TimeZoneRule.CreateLocal)


            Return ret
        End Function

        Public Shared Widening Operator CType(value As Byte()) As TimeZoneRules
            Dim ret As New TimeZoneRules
            ret.MajorVersion = value(0)
            ret.MinorVersion = value(1)
            ' HeaderLength is stored but not used to locate data; positions follow from the
            ' key-name length alone.
            ret.HeaderLength = BitConverter.ToInt16(value, 2)
            ret.reserved = BitConverter.ToInt16(value, 4)
            ret.KeyNameLength = BitConverter.ToInt16(value, 6)

            ret.KeyName = Text.Encoding.Unicode.GetString(value, 8, ret.KeyNameLength * 2)

            ' With a 5-character name, the name takes bytes 8 to 17, the rule count bytes 18 and
            ' 19, and rules start at 20, then 88.
            ret.RuleCount = BitConverter.ToInt16(value, 8 + ret.KeyNameLength * 2)
            ' A zero count skips the loop, and a negative count enters it but adds no rules.
            If ret.RuleCount Then
                Dim pos = 8 + ret.KeyNameLength * 2 + 2
                While ret.Rules.Count < ret.RuleCount
                    ret.Rules.Add(CType(value.Skip(pos).Take(68).ToArray, TimeZoneRule))
                    pos += 68
                End While

            End If
            Return ret
        End Operator

        Public Shared Narrowing Operator CType(value As TimeZoneRules) As Byte()
            Dim ret As New List(Of Byte)
            ret.Add(value.MajorVersion)
            ret.Add(value.MinorVersion)
            ret.AddRange(BitConverter.GetBytes(value.HeaderLength))
            ret.AddRange(BitConverter.GetBytes(value.reserved))
            ret.AddRange(BitConverter.GetBytes(value.KeyNameLength))
            ret.AddRange(Text.Encoding.Unicode.GetBytes(value.KeyName))

            ' RuleCount is written as stored, separately from Rules, so the two must agree for the
            ' blob to read back.
            ret.AddRange(BitConverter.GetBytes(value.RuleCount))

            For Each rule In value.Rules
                ret.AddRange(rule)
            Next
            Return ret.ToArray
        End Operator


        Public Function FromBytes(value() As Byte) As Object Implements IObjectBytes.FromBytes
            ' Ignores this instance and returns a newly parsed object.
            Return CType(value, TimeZoneRules)
        End Function

        Public Function ToBytes() As Byte() Implements IObjectBytes.ToBytes
            Dim ret As New List(Of Byte)
            ret.Add(MajorVersion)
            ret.Add(MinorVersion)
            ret.AddRange(BitConverter.GetBytes(HeaderLength))
            ret.AddRange(BitConverter.GetBytes(reserved))
            ret.AddRange(BitConverter.GetBytes(KeyNameLength))
            ret.AddRange(Text.Encoding.Unicode.GetBytes(KeyName))

            ret.AddRange(BitConverter.GetBytes(RuleCount))

            For Each rule In Rules
                ret.AddRange(CType(rule, Byte()))
            Next
            Return ret.ToArray
        End Function
    End Class
End Namespace

' Holds one filter condition of a parsed query, made of a property name, an operator, one or two
' criteria strings and a case flag, and tests a property value against it. Test picks its path
' from the operator's numeric value. Below 16 it compares value and criteria as Long numbers or
' date ticks. From 16 to 31 it checks equality by the value's runtime type, and from 32 up it
' compares string forms. GetLong and GetBinary turn the criteria text into numbers and bytes for
' those paths, and ToString with GetOp writes the condition back as short text.
Imports System.Text.RegularExpressions
Imports System.Text

Namespace QueryParser
#Region "Query Filter Testing code"
	Public Class TestItem
		Implements ITestable
		Public Property PropertyName As String Implements ITestable.PropertyName
		Public Property Criteria As String Implements ITestable.Criteria
		''' <summary>
		''' Second value: the other bound for Between, the expected result for the bitwise
		''' operators, and the part shown after "::" by ToString.
		''' </summary>
		Public Property Criteria2 As String Implements ITestable.Criteria2
		''' <summary>
		''' The enum's numeric value picks the branch in Test, so an operator outside the range
		''' whose branch handles it makes Test return False.
		''' </summary>
		Public Property [Operator] As Operators Implements ITestable.Operator
		''' <summary>
		''' Affects only ToString and the Contains, NotContains, StartsWith, EndsWith and Regex
		''' tests; the string case of Equal and NotEqual ignores it.
		''' </summary>
		Public Property StringCaseSensitive As Boolean Implements ITestable.StringCaseSensitive
		'this is used for getting the joining logic of queries.. don't delete it
		Public Property CompareOp As ComparisonOperators = ComparisonOperators.And

		''' <summary>
		''' Example: Size, Between, 1 and 9 gives "Size -btw 1::9", or "CASE(Size -btw 1::9)" when
		''' StringCaseSensitive is set.
		''' </summary>
		Public Overrides Function ToString() As String
			Dim retVal As String = Me.PropertyName & " -" & GetOp(Me.Operator) & " " & Me.Criteria
			If Not String.IsNullOrEmpty(Me.Criteria2) Then retVal &= "::" & Criteria2
			If StringCaseSensitive Then retVal = "CASE(" & retVal & ")"
			Return retVal
		End Function


		''' <summary>
		''' Date text is tried first and becomes ticks. A 0x or &amp;H prefix is read as hex, where
		''' a bad digit makes Long.Parse throw. Other text that fails TryParse, empty text included,
		''' yields 0.
		''' </summary>
		Private Function GetLong(CritVal As String) As Long
			Dim result As Long
			If IsDate(CritVal) Then
				result = Date.Parse(CritVal).Ticks
			ElseIf CritVal.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse CritVal.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then
				result = Long.Parse(CritVal.Substring(2), Globalization.NumberStyles.HexNumber)
			Else
				Long.TryParse(CritVal, result)
			End If
			Return result
		End Function

		Private Function GetBinary(CritVal As String) As Byte()
			' An odd length returns Nothing before any other check, except with the base64: prefix.
			' Any even-length run of hex digits is read as hex before the Base64 prefixes are tried.
			If Not CritVal.Length Mod 2 = 0 AndAlso Not CritVal.StartsWith("base64:", StringComparison.OrdinalIgnoreCase) Then Return Nothing
			' Example: "0aFF" becomes {&H0A, &HFF}, two hex digits per byte.
			If Regex.IsMatch(CritVal, "^[0-9a-f]+$", RegexOptions.IgnoreCase) Then
				Dim bytes As New List(Of Byte)
				For p As Integer = 0 To CritVal.Length - 1 Step 2
					bytes.Add(Byte.Parse(CritVal.Substring(p, 2), Globalization.NumberStyles.HexNumber))
				Next
				Return bytes.ToArray
			ElseIf CritVal.StartsWith("B64:", StringComparison.OrdinalIgnoreCase) Then
				Return Convert.FromBase64String(CritVal.Substring(4))
			ElseIf CritVal.StartsWith("base64:", StringComparison.OrdinalIgnoreCase) Then
				Return Convert.FromBase64String(CritVal.Substring(7))
			Else
				'just assume them as bytes
				Return System.Text.Encoding.Default.GetBytes(CritVal)
			End If
		End Function

		Public Function Test(defaultNull As Boolean, ByVal propVal As Object) As Boolean Implements ITestable.Test
			Dim TargetVal As Object = propVal
			' Dates become ticks so they line up with date criteria, which GetLong also turns into
			' ticks.
			If Me.Operator < 16 Then
				If defaultNull AndAlso TargetVal Is Nothing Then TargetVal = 0
				Dim TargetLong As Long
				If TypeOf (TargetVal) Is Date Then
					TargetLong = CDate(TargetVal).Ticks
				Else
					' CLng throws for values it cannot convert, such as non-numeric text.
					TargetLong = CLng(TargetVal)
				End If
				'getcritlong now handles parsing for any numeric value convertable via CLng
				Dim CritLong As Long = GetLong(Me.Criteria)
				Select Case Me.Operator
					Case Operators.Between
						Dim CritLong2 As Long = GetLong(Me.Criteria2)
						' Bounds may come in either order and both are excluded: with 10 and 5, a
						' value of 7 passes but 5 or 10 fails.
						If CritLong > CritLong2 Then
							Return TargetLong < CritLong AndAlso TargetLong > CritLong2
						Else
							Return TargetLong > CritLong AndAlso TargetLong < CritLong2
						End If
					Case Operators.BitAnd
						' With Criteria2 the combined bits must equal it, so value &H0F band &H03
						' with Criteria2 3 passes; without it any nonzero result passes. An empty
						' Criteria2 is not Nothing and parses as 0.
						If Me.Criteria2 IsNot Nothing Then
							Dim CritLong2 As Long = GetLong(Me.Criteria2)
							Return (TargetLong And CritLong) = CritLong2
						Else
							Return (TargetLong And CritLong) <> 0
						End If
					Case Operators.BitOr
						If Me.Criteria2 IsNot Nothing Then
							Dim CritLong2 As Long = GetLong(Me.Criteria2)
							Return (TargetLong Or CritLong) = CritLong2
						Else
							Return (TargetLong Or CritLong) <> 0
						End If
					Case Operators.BitXor
						If Me.Criteria2 IsNot Nothing Then
							Dim CritLong2 As Long = GetLong(Me.Criteria2)
							Return (TargetLong Xor CritLong) = CritLong2
						Else
							Return (TargetLong Xor CritLong) <> 0
						End If
					Case Operators.Greater
						Return TargetLong > CritLong
					Case Operators.GreaterEqual
						Return TargetLong >= CritLong
					Case Operators.Less
						Return TargetLong < CritLong
					Case Operators.LessEqual
						Return TargetLong <= CritLong
					Case Operators.Equal
						Return TargetLong = CritLong
				End Select
			ElseIf Me.Operator < 32 Then
				' A missing value gets a default shaped like the criterion: Date.MinValue, the
				' criterion's own number, False, or an empty string.
				If defaultNull AndAlso TargetVal Is Nothing Then
					If IsDate(Me.Criteria) Then
						TargetVal = Date.MinValue
					ElseIf IsNumeric(Me.Criteria) Then
						' So with criterion 5, a null value counts as equal to 5.
						TargetVal = GetLong(Me.Criteria)
					Else
						Dim s = Me.Criteria
						Dim b As Boolean
						If Boolean.TryParse(s, b) Then
							TargetVal = False
						Else
							TargetVal = ""
						End If
					End If
				End If
				' Without defaultNull, a null value fails every test on this path.
				If TargetVal Is Nothing Then Return False
				If Me.Operator = Operators.Equal Then
					If TypeOf (TargetVal) Is Byte() Then
						Dim targetBytes As Byte() = GetBinary(Me.Criteria)
						' Byte arrays match by content, compared as Base64 text. A criterion
						' GetBinary cannot read fails Equal here and passes NotEqual below.
						Return targetBytes IsNot Nothing AndAlso Convert.ToBase64String(targetBytes) = Convert.ToBase64String(CType(TargetVal, Byte()))
					ElseIf TypeOf (TargetVal) Is Date Then
						If IsDate(Me.Criteria) Then
							Return CDate(TargetVal) = CDate(Me.Criteria)
						Else
							' Non-date criteria fall back to late-bound Object comparison against
							' the criterion string.
							Return TargetVal = Me.Criteria
						End If
					ElseIf TypeOf (TargetVal) Is String Then
						' Case is ignored here whatever StringCaseSensitive says.
						Return String.Compare(CStr(TargetVal), Me.Criteria, True) = 0
					Else
						' Late binding converts the criterion string for the comparison, so an
						' Integer 5 matches the criterion "5".
						Return TargetVal = Me.Criteria
					End If
				ElseIf Me.Operator = Operators.NotEqual Then
					If TypeOf (TargetVal) Is Byte() Then
						Dim targetBytes As Byte() = GetBinary(Me.Criteria)
						Return targetBytes Is Nothing OrElse Convert.ToBase64String(targetBytes) <> Convert.ToBase64String(CType(TargetVal, Byte()))
					ElseIf TypeOf (TargetVal) Is Date Then
						If IsDate(Me.Criteria) Then
							Return CDate(TargetVal) <> CDate(Me.Criteria)
						Else
							Return TargetVal <> Me.Criteria
						End If
					ElseIf TypeOf (TargetVal) Is String Then
						Return String.Compare(CStr(TargetVal), Me.Criteria, True) <> 0
					Else
						Return TargetVal <> Me.Criteria
					End If
				End If
			Else
				'turn any target val object into a string (String, Byte(), Guid, Date, DateTime?, TimeSpan?
				'criteria is always a string and we're aways comparing against the target val string value
				Dim TargetString As String = ""
				Dim Crit As String = ""
				If TypeOf (propVal) Is String Then
					TargetString = CStr(propVal)
					Crit = Me.Criteria
				ElseIf TypeOf (propVal) Is Byte() Then
					Dim b As Byte() = CType(propVal, Byte())
					'if we have an 0x00 style criteria AND we have a byte array... convert to a string of hex values
					If Me.Criteria.StartsWith("0x") Then
						' Example: bytes {&H0A, &HFF} give "0AFF", so criterion 0x0aff passes
						' Contains only when case is ignored.
						Dim sb As New StringBuilder(BitConverter.ToString(b))
						sb.Replace("-", "")
						TargetString = sb.ToString
						Crit = Me.Criteria.Substring(2)
					Else
						TargetString = System.Text.Encoding.Default.GetString(b)
						Crit = Me.Criteria
					End If
				ElseIf TypeOf (propVal) Is Guid Then
					Dim g As Guid = CType(propVal, Guid)
					TargetString = g.ToString
					' The criterion must decode to exactly 16 bytes or the Guid constructor
					' throws. Those bytes follow the Guid's byte-array order, not the order of its
					' text form.
					Dim b As Byte() = GetBinary(Me.Criteria)
					g = New Guid(b)
					Crit = g.ToString
				ElseIf defaultNull AndAlso propVal Is Nothing Then
					' Crit stays empty, so for a null value Contains, StartsWith and EndsWith pass
					' and NotContains fails.
					TargetString = ""
				Else
					' Without defaultNull, a null value ends the test as False here.
					If propVal Is Nothing Then Return False
					TargetString = propVal.ToString
					Crit = Me.Criteria
				End If
				Select Case Me.Operator
					Case Operators.Contains
						If Me.StringCaseSensitive Then
							Return TargetString.Contains(Crit)
						Else
							Return TargetString.IndexOf(Crit, StringComparison.OrdinalIgnoreCase) >= 0

						End If
					Case Operators.NotContains
						If Me.StringCaseSensitive Then
							Return Not TargetString.Contains(Crit)
						Else
							Return TargetString.IndexOf(Crit, StringComparison.OrdinalIgnoreCase) < 0
						End If
					Case Operators.EndsWith
						If Me.StringCaseSensitive Then
							Return TargetString.EndsWith(Crit)
						Else
							Return TargetString.EndsWith(Crit, StringComparison.OrdinalIgnoreCase)
						End If
					' IsNull and IsNotNull look at propVal itself, not at the substituted string.
					Case Operators.IsNotNull
						Return Not propVal Is Nothing
					Case Operators.IsNull
						Return propVal Is Nothing
					Case Operators.StartsWith
						If Me.StringCaseSensitive Then
							Return TargetString.StartsWith(Crit)
						Else
							Return TargetString.StartsWith(Crit, StringComparison.OrdinalIgnoreCase)
						End If
					Case Operators.Regex
						'need to unescape literal ( so the expression doesn't fail - maybe we should have a mode where
						'((/rx mycrazyexpr )) is literally interptetd without the replace below - for testing pruposes we can just pass around (( bracketed expressions
						Dim exp = Crit.Replace("\(", "(").Replace("\)", ")")
						If Me.StringCaseSensitive Then
							Return Regex.IsMatch(TargetString, exp)
						Else
							Return Regex.IsMatch(TargetString, exp, RegexOptions.IgnoreCase)
						End If
					Case Operators.CaseEqual
						' Ordinal and case-sensitive whatever StringCaseSensitive says.
						Return TargetString.Equals(Crit)
					Case Operators.CaseNotEqual
						Return Not TargetString.Equals(Crit)
				End Select
			End If
			Return False
		End Function
		''' <summary>
		''' Short operator codes used by ToString. Unlisted operators give Nothing, which
		''' concatenates as empty text, so "Size - 100" results.
		''' </summary>
		Private Shared Function GetOp(op As Operators) As String
			Select Case op
				Case Operators.Between
					Return "btw"
				Case Operators.BitAnd
					Return "band"
				Case Operators.BitOr
					Return "bor"
				Case Operators.BitXor
					Return "bxor"
				Case Operators.Contains
					Return "has"
				Case Operators.EndsWith
					Return "ew"
				Case Operators.Equal
					Return "eq"
				Case Operators.Greater
					Return "gt"
				Case Operators.GreaterEqual
					Return "gte"
				Case Operators.Less
					Return "lt"
				Case Operators.LessEqual
					Return "lte"
				Case Operators.NotContains
					Return "nhas"
				Case Operators.NotEqual
					Return "ne"
				Case Operators.Regex
					Return "match"
				Case Operators.StartsWith
					Return "sw"
				Case Operators.IsNull
					Return "isnull"
				Case Operators.IsNotNull
					Return "notnull"
				Case Operators.CaseEqual
					Return "ceq"
				Case Operators.CaseNotEqual
					Return "cneq"
			End Select
			Return Nothing
		End Function

	End Class
#End Region

End Namespace

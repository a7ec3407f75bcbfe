' Turns a text query into a tree of TestGroup and TestItem objects, with a Parser as the root
' group. Parse scans the string one character at a time. It treats unquoted parentheses and
' prefixes such as not(, case( or recip:all( as group boundaries, and keeps a stack whose top is
' the group being filled. Text between boundaries goes to GetGroup, which uses rxTest,
' MakeTestItem and GetOp to cut out each property/operator/criteria test, then splits on -and/-or
' to set how the tests combine. After parsing, PropertyNames walks the finished tree to collect
' property names by group type.
Imports System.Text.RegularExpressions
Imports System.StringComparison

Namespace QueryParser
	Public Class Parser
		Inherits TestGroup
		''' <summary>
		''' Matches one test: a property name, a dash-prefixed operator, and a criteria. The
		''' criteria is either a double-quoted string or a run of characters that stops before an
		''' unescaped ')' or before ' -and '/' -or '. So in `a -eq 1 -or b -eq 2)` it matches `a -eq
		''' 1` and `b -eq 2` separately.
		''' </summary>
		Private Shared rxTest As New Regex("(?<prop>[a-z0-9_]+)\s+-(?<op>n?has|c?eq|c?neq?|(?:is)?null?|nn|notnull|lte?|le|gte?|ge|sw|ew|btw|match|band|bor|bxor)\s+(?<crit>""[^""]+""|(?:.(?!(?<!\\)\)|\s+-(?:and|or)\s+))*.)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

		''' <summary>
		''' Only Parse creates a Parser. As the root group it passes Nothing here, where nested
		''' groups pass the group on top of the stack.
		''' </summary>
		Private Sub New()
			MyBase.New(Nothing)
		End Sub

		''' <summary>
		''' lastIx marks where unconsumed text starts, and tmpIx is the index just past the token
		''' found at ix. Each open token pushes a group and each unescaped ')' pops one, so the
		''' parentheses must balance: an extra ')' empties the stack and the next Peek throws.
		''' </summary>
		Public Shared Function Parse(queryString As String) As Parser
			' Wrapping makes the first character an opening paren that holds the whole query, so the
			' root Parser is always created on the first pass of the loop and text after a leading
			' group stays in it.
			queryString = $"({queryString})"
			Dim rxCacheStack = New Regex("^\s+-(?<comp>or|and)\s+(?<crit>.*)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

			Dim wrkGroup As Parser = Nothing
			Dim QueryStack As New Stack(Of TestGroup)
			Dim lastIx = 0
			Dim bQuoted = False

			For ix = 0 To queryString.Length - 1
				' A quote after a space opens a quoted criteria, and the next quote closes it. Nothing
				' between them is a token, so a parenthesis there stays part of the criteria.
				If queryString(ix) = """"c AndAlso (bQuoted OrElse Char.IsWhiteSpace(queryString(ix - 1))) Then bQuoted = Not bQuoted
				If bQuoted Then Continue For
				Dim bNot = False
				Dim bCase = False
				Dim bOpenParen = False
				Dim bCloseParen = False
				Dim bDefnull = False
				Dim bAttachment = False
				Dim bAttachAll = False
				Dim bRecipient = False
				Dim bRecipAll = False
				Dim tmpIx = ix

				' A prefix match moves ix onto the prefix's '(' so that Next steps past it, and it
				' sets tmpIx one past that paren. Example: `not(` found at 10 gives ix 13 and
				' tmpIx 14.
				If queryString.IndexOf("not(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bNot = True
					tmpIx += 4
					ix += 3
					bOpenParen = True
				ElseIf queryString.IndexOf("case(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bCase = True
					tmpIx += 5
					ix += 4
					bOpenParen = True
				ElseIf queryString.IndexOf("defnull(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bDefnull = True
					tmpIx += 8
					ix += 7
					bOpenParen = True
				ElseIf queryString.IndexOf("recip(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bRecipient = True
					tmpIx += 6
					ix += 5
					bOpenParen = True
				ElseIf queryString.IndexOf("recip:any(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bRecipient = True
					tmpIx += 10
					ix += 9
					bOpenParen = True
				ElseIf queryString.IndexOf("recip:all(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bRecipient = True
					bRecipAll = True
					tmpIx += 10
					ix += 9
					bOpenParen = True
				ElseIf queryString.IndexOf("attach(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bAttachment = True
					tmpIx += 7
					ix += 6
					bOpenParen = True
				ElseIf queryString.IndexOf("attach:any(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bAttachment = True
					tmpIx += 11
					ix += 10
					bOpenParen = True
				ElseIf queryString.IndexOf("attach:all(", ix, StringComparison.OrdinalIgnoreCase) = ix Then
					bAttachment = True
					bAttachAll = True
					tmpIx += 11
					ix += 10
					bOpenParen = True
				ElseIf queryString(ix) = "("c AndAlso ix > 0 AndAlso Not queryString(ix - 1) = "\"c Then
					bOpenParen = True
					tmpIx += 1
				ElseIf queryString(ix) = "("c AndAlso ix = 0 Then
					bOpenParen = True
					tmpIx += 1
				ElseIf queryString(ix) = ")"c AndAlso ix > 0 AndAlso Not queryString(ix - 1) = "\"c Then
					bCloseParen = True
					tmpIx += 1
				End If

				If bOpenParen Then
					' Text left before this token is parsed first. The substring runs from lastIx
					' up to the token's final '(', so for a prefix it ends with the prefix word.
					' For example, `a -eq 1 -and not(` gives `a -eq 1 -and not`, and GetGroup
					' skips the trailing word.
					If (tmpIx - lastIx) > 1 Then
						Dim lastQueryItem = queryString.Substring(lastIx, tmpIx - lastIx - 1)
						Debug.WriteLine(lastQueryItem)

						' A bare prefix word with nothing before it holds no test, so nothing is
						' added.
						If lastQueryItem.Equals("not", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("case", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("defnull", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("attach", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("attach:any", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("attach:all", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("recip", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("recip:any", StringComparison.OrdinalIgnoreCase) Then
						ElseIf lastQueryItem.Equals("recip:all", StringComparison.OrdinalIgnoreCase) Then
						Else
							Dim tempGroupOuter = QueryStack.Peek
							Dim tempGroupInner = GetGroup(lastQueryItem, QueryStack)
							' When the text begins with -and/-or, GetGroup adds the tests straight
							' into the stack's top group and returns that same group. Adding it to
							' itself would duplicate them.
							If tempGroupInner IsNot tempGroupOuter Then
								tempGroupOuter.AddRange(tempGroupInner)
							End If
						End If
					End If

					' The first open paren is always the wrapping one, so the root Parser is
					' pushed here and every later group nests under it.
					If wrkGroup Is Nothing Then
						wrkGroup = New Parser
						If bNot Then
							wrkGroup.Negative = True
						ElseIf bCase Then
							wrkGroup.StringCaseSensitive = True
						ElseIf bDefnull Then
							wrkGroup.DefaultNull = True
						End If
						QueryStack.Push(wrkGroup)
					Else
						' Each nested group is added to its enclosing group before being pushed,
						' so the tree is complete as the stack unwinds. At most one flag is set,
						' because only one prefix branch can match at a position.
						Dim grp = New TestGroup(QueryStack.Peek)
						If bNot Then
							grp.Negative = True
						ElseIf bCase Then
							grp.StringCaseSensitive = True
						ElseIf bDefnull Then
							grp.DefaultNull = True
						ElseIf bAttachment Then
							If bAttachAll Then
								grp.GroupType = GroupTypes.AttachmentAll
							Else
								grp.GroupType = GroupTypes.AttachmentAny
							End If
						ElseIf bRecipient Then
							If bRecipAll Then
								grp.GroupType = GroupTypes.RecipientAll
							Else
								grp.GroupType = GroupTypes.RecipientAny
							End If
						End If
						QueryStack.Peek.Add(grp)
						QueryStack.Push(grp)
					End If

					lastIx = tmpIx
				ElseIf bCloseParen Then
					' Remaining text up to the ')' becomes tests in the group being closed, before
					' that group is popped.
					If (tmpIx - lastIx) > 1 Then
						Dim lastQueryItem = queryString.Substring(lastIx, tmpIx - lastIx - 1)
						Debug.WriteLine(lastQueryItem)

						Dim tempGroupOuter = QueryStack.Peek
						Dim tempGroupInner = GetGroup(lastQueryItem, QueryStack)
						If tempGroupInner IsNot tempGroupOuter Then
							QueryStack.Peek.AddRange(tempGroupInner)
							' The closing group also takes the CompareOp of the temporary group
							' that GetGroup built.
							QueryStack.Peek.CompareOp = tempGroupInner.CompareOp
						End If
					End If

					QueryStack.Pop()
					lastIx = tmpIx
				End If
			Next

			Debug.WriteLine("Original QueryString:")
			Debug.WriteLine(queryString)
			Debug.WriteLine("Returned:")
			Debug.WriteLine(wrkGroup.ToString)

			' wrkGroup is set on the first pass, because index 0 is always '('.
			Return wrkGroup

		End Function

		''' <summary>
		''' Returns Nothing, the function's default, when the text holds no test.
		''' </summary>
		Private Shared Function MakeTestItem(queryItem As String) As TestItem
			Dim tstMatch = rxTest.Match(queryItem)

			If tstMatch.Success Then
				Dim testItem = New TestItem
				testItem.PropertyName = tstMatch.Groups("prop").Value
				testItem.Operator = GetOp(tstMatch.Groups("op").Value)
				testItem.Criteria = tstMatch.Groups("crit").Value
				' A quoted criteria is compared without its quotes.
				If testItem.Criteria.Length > 1 AndAlso testItem.Criteria.StartsWith("""") AndAlso testItem.Criteria.EndsWith("""") Then testItem.Criteria = testItem.Criteria.Substring(1, testItem.Criteria.Length - 2)

				Select Case testItem.Operator
					' For bit operators the criteria may carry a second value after '::'. For
					' example, `flags -band 12::4` gives Criteria 12 and Criteria2 4. These splits
					' read the raw capture, so any quotes are kept.
					Case Operators.BitAnd, Operators.BitOr, Operators.BitXor
						If tstMatch.Groups("crit").Value.Contains("::") Then
							testItem.Criteria = tstMatch.Groups("crit").Value.Substring(0, tstMatch.Groups("crit").Value.IndexOf("::"))
							testItem.Criteria2 = tstMatch.Groups("crit").Value.Substring(tstMatch.Groups("crit").Value.IndexOf("::") + 2)
						End If
					' Between needs '::' in the criteria: `size -btw 10::20` gives 10 and 20.
					' Without it IndexOf returns -1 and Substring throws.
					Case Operators.Between
						testItem.Criteria = tstMatch.Groups("crit").Value.Substring(0, tstMatch.Groups("crit").Value.IndexOf("::"))
						testItem.Criteria2 = tstMatch.Groups("crit").Value.Substring(tstMatch.Groups("crit").Value.IndexOf("::") + 2)
				End Select

				Return testItem
			End If

		End Function

		Private Shared Function GetGroup(query As String, GroupStack As Stack(Of TestGroup)) As TestGroup
			Dim items = New List(Of TestItem)

			Dim matches = rxTest.Matches(query).Cast(Of Match)
			Dim rxSplitComp As New System.Text.RegularExpressions.Regex("\s+-(?<comp>and|or)\s+", RegexOptions.IgnoreCase)

			' Matches are replaced from last to first so earlier match indexes stay valid.
			' Insert(0) keeps the items in text order, so each hex placeholder is its item's
			' index. Example: `a -eq 1 -or b -eq 2` becomes `<00000000> -or <00000001>`.
			For ix = matches.Count - 1 To 0 Step -1
				items.Insert(0, MakeTestItem(matches(ix).Value))
				query = $"{query.Substring(0, matches(ix).Index)}<{ix.ToString("X8")}>{query.Substring(matches(ix).Index + matches(ix).Value.Length)}"
			Next
			If query(0) = "("c Then query = query.Substring(1)
			If query.Last = ")"c Then query = query.Substring(0, query.Length - 1)

			Dim rxMatches = rxSplitComp.Matches(query)
			' The separator pattern has a group, so Split also returns the captured 'and'/'or'.
			' Tests therefore sit at even indexes, with the comparison that follows each one at
			' the next odd index.
			Dim arrItems = rxSplitComp.Split(query)
			Dim rxItem As New System.Text.RegularExpressions.Regex("(?<=<)[0-9a-f]{8}(?=>)", RegexOptions.IgnoreCase)
			Dim grp = New TestGroup

			If arrItems.Length = 1 Then
				Dim intVal = Integer.Parse(rxItem.Match(arrItems(0)).Value, Globalization.NumberStyles.HexNumber)
				grp.Add(items(intVal))
				Return grp
			Else
				Dim lastComp = ""
				For ix = 0 To arrItems.Length - 1 Step 2
					Dim rxGrp = rxItem.Match(arrItems(ix))
					Dim comp As String = ""
					If ix + 1 < arrItems.Count Then
						comp = arrItems(ix + 1).ToLower
					End If
					' Prefix words left at the end of the text (not, case, defnull) and parts
					' without a placeholder are skipped. A test's CompareOp is the comparison that
					' follows it.
					If Not String.IsNullOrEmpty(arrItems(ix)) AndAlso Not arrItems(ix).Equals("not", StringComparison.OrdinalIgnoreCase) AndAlso Not arrItems(ix).Equals("case", StringComparison.OrdinalIgnoreCase) AndAlso Not arrItems(ix).Equals("defnull", StringComparison.OrdinalIgnoreCase) AndAlso rxGrp.Success Then
						Dim intVal = Integer.Parse(rxGrp.Value, Globalization.NumberStyles.HexNumber)
						Dim itm = items(intVal)
						If comp = "and" Then
							itm.CompareOp = ComparisonOperators.And
						ElseIf comp = "or" Then
							itm.CompareOp = ComparisonOperators.Or
						End If
						grp.Add(itm)
					ElseIf ix = 0 Then
						grp = GroupStack.Peek
						Dim lastItem = grp.LastOrDefault
						If lastItem IsNot Nothing Then
							If comp = "or" Then
								lastItem.CompareOp = ComparisonOperators.Or
							ElseIf comp = "and" Then
								lastItem.CompareOp = ComparisonOperators.And
							End If
						End If
					ElseIf ix = arrItems.Count - 1 Then
						Return grp
					End If
					lastComp = comp
				Next
			End If

			Return grp

		End Function

		''' <summary>
		''' Built on first read and then cached, so tests added to the tree afterwards do not
		''' appear. The case-insensitive sets drop names that repeat with different case.
		''' </summary>
		Private _propertyNames As PropertyNames
		Public ReadOnly Property PropertyNames As PropertyNames
			Get
				If _propertyNames Is Nothing Then
					Dim normal = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
					Dim attach = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
					Dim recip = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
					GetNames(Me, normal, attach, recip)
					_propertyNames = New PropertyNames With {
						.AttachNames = attach.ToArray, .NormalNames = normal.ToArray, .RecipNames = recip.ToArray
					}
				End If

				Return _propertyNames

			End Get
		End Property


		''' <summary>
		''' Walks the tree depth first. Each test's name goes to the set chosen by the
		''' ResolvedGroupType of the group that directly holds it.
		''' </summary>
		Private Sub GetNames(grp As TestGroup, normal As HashSet(Of String), attach As HashSet(Of String), recip As HashSet(Of String))
			For Each item As ITestable In grp
				If TypeOf item Is TestGroup Then
					GetNames(CType(item, TestGroup), normal, attach, recip)
				ElseIf TypeOf item Is TestItem Then
					Dim ti = CType(item, TestItem)
					Select Case grp.ResolvedGroupType
						Case GroupTypes.Normal
							normal.Add(ti.PropertyName)
						Case GroupTypes.AttachmentAny, GroupTypes.AttachmentAll
							attach.Add(ti.PropertyName)
						Case GroupTypes.RecipientAny, GroupTypes.RecipientAll
							recip.Add(ti.PropertyName)
					End Select
				End If
			Next
		End Sub

		Public Overrides Function ToString() As String
			Return MyBase.ToString()
		End Function

		''' <summary>
		''' Maps the operator text captured by rxTest to an Operators value, ignoring case. Text
		''' with no Case here returns the default value of Operators.
		''' </summary>
		Private Shared Function GetOp(op As String) As Operators

			Select Case op.ToLower
				Case "eq"
					Return Operators.Equal
				Case "ne", "neq"
					Return Operators.NotEqual
				Case "isnull", "nul", "null"
					Return Operators.IsNull
				Case "notnull", "nn"
					Return Operators.IsNotNull
				Case "has"
					Return Operators.Contains
				Case "nhas"
					Return Operators.NotContains
				Case "lt"
					Return Operators.Less
				Case "le", "lte"
					Return Operators.LessEqual
				Case "gt"
					Return Operators.Greater
				Case "ge", "gte"
					Return Operators.GreaterEqual
				Case "sw"
					Return Operators.StartsWith
				Case "ew"
					Return Operators.EndsWith
				Case "btw"
					Return Operators.Between
				Case "match"
					Return Operators.Regex
				Case "band"
					Return Operators.BitAnd
				Case "bor"
					Return Operators.BitOr
				Case "bxor"
					Return Operators.BitXor
				Case "ceq"
					Return Operators.CaseEqual
				Case "cneq", "cne"
					Return Operators.CaseNotEqual
			End Select
		End Function

	End Class

	''' <summary>
	''' Holds the three name lists that PropertyNames collects from a parsed tree.
	''' </summary>
	Public Class PropertyNames
		Public Property NormalNames As String()
		Public Property AttachNames As String()
		Public Property RecipNames As String()
	End Class

End Namespace

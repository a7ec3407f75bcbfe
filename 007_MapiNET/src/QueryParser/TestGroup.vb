' Evaluates a tree of query tests against MAPI data. A group holds test items and nested groups,
' reads each item's named property from a recipient, an attachment or a table row, and folds the
' member results left to right using each member's CompareOp. For table rows, the group opens the
' full message only when it is needed: for HTML or RTF properties, or for attachment and recipient
' subgroups. It keeps that message in a field for the rest of the call and disposes it at the end.
' Parent links let a group find its nearest enclosing attachment or recipient scope, and ToString
' writes the tree back as query text.
Imports System.Text
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.TagTypes
Imports Mapi.NET.Wrappers

Namespace QueryParser

	''' <summary>
	''' Group of tests.  Supports multiple nesting levels.
	''' </summary>
	''' <remarks></remarks>
	Public Class TestGroup : Inherits List(Of ITestable) : Implements ITestable

		Public Property Negative As Boolean Implements ITestable.Negative
		''' <summary>
		''' Written into every member TestItem before that item is tested, so the group's setting
		''' replaces whatever the item held.
		''' </summary>
		Public Property StringCaseSensitive As Boolean Implements ITestable.StringCaseSensitive
		Public Property DefaultNull As Boolean Implements ITestable.DefaultNull
		Public Property GroupType As GroupTypes
		''' <summary>
		''' Walks from this group up through Parent links and returns the first GroupType above
		''' Normal, so a plain group nested inside ATTACH(...) resolves to AttachmentAny; with no
		''' such ancestor it yields Normal.
		''' </summary>
		Public ReadOnly Property ResolvedGroupType As GroupTypes
			Get
				Dim group As TestGroup = Me
				Do While group IsNot Nothing
					If group.GroupType > GroupTypes.Normal Then Return group.GroupType
					group = group.Parent
				Loop

				Return GroupTypes.Normal
			End Get
		End Property

		Public ReadOnly Property Parent() As TestGroup
			Get
				Return _parent
			End Get
		End Property
		''' <summary>
		''' Set by the parent-taking constructor or by the parent's Add(TestGroup); stays Nothing
		''' for a root group.
		''' </summary>
		Private _parent As TestGroup

		Public Sub New()
			_parent = Nothing
		End Sub
		Public Sub New(parent As TestGroup)
			_parent = parent
		End Sub

		''' <summary>
		''' Resolves propName to a tag and picks the reader by type. String tags are forced to Ansi
		''' or Unicode, tags listed in EntryIDs go through the entry-ID reader, HTML and compressed
		''' RTF are read with Unicode coercion, and everything else uses the generic reader. A name
		''' that resolves to tag ID 0 gives Nothing.
		''' </summary>
		Private Function GetProp(propName As String, propObject As MapiProps, Optional folder As Folder = Nothing) As Object
			'Returns object('s) identified by propName.
			Dim theTag As PropTag = PropTag.FromPropName(propName)
			Dim value As Object = Nothing
			If theTag.ID = 0 Then Return Nothing

			If theTag.Type = PROP_TYPE.PT_STRING8 Then
				'Force Ansi string
				value = propObject.AnsiProp(theTag.Prop)
			ElseIf theTag.Type = PROP_TYPE.PT_UNICODE Then
				'Force Unicode string
				value = propObject.StringProp(theTag.Prop)
			Else
				' Enumerates the EntryIDs values on every call and checks whether this tag is one
				' of them.
				If GetType(EntryIDs).GetEnumValues.Cast(Of EntryIDs).Contains(theTag.Prop) Then
					Try
						value = propObject.EntryIDProp(theTag.Prop)
					Catch ex As Exception
						' Falls back to the generic reader when the entry-ID reader throws.
						value = propObject.Prop(theTag.Prop)
						If value IsNot Nothing Then value = propObject.Prop(theTag.Prop)(True)
					End Try
				ElseIf theTag.Prop = Tags.PR_HTML OrElse theTag.Prop = Tags.PR_RTF_COMPRESSED Then
					' The Boolean result is ignored; when the read fails, value stays Nothing.
					propObject.TryGetValue(theTag, value, MapiProps.CoercionOptions.ForceUnicode)
				Else
					value = propObject.Prop(theTag.Prop)
					' The second read indexes the returned property with True; it is skipped when
					' the first read gave Nothing, so an absent property yields Nothing.
					If value IsNot Nothing Then value = propObject.Prop(theTag.Prop)(True)
				End If
			End If

			Return value
		End Function

		''' <summary>
		''' Folds member results left to right with no precedence, each member's CompareOp joining
		''' it to the next. With A(And), B(Or), C giving True, False, True, the result is (True And
		''' False) Or True = True. The last member's CompareOp is never used, and an empty group
		''' returns False.
		''' </summary>
		Public Overloads Function Test(Recipient As Recipient) As Boolean Implements ITestable.Test
			Dim result As Boolean = Nothing
			Dim previousOp As ComparisonOperators = Nothing
			For Each Item As ITestable In Me
				Dim lastResult As Boolean = False

				If TypeOf Item Is TestItem Then
					DirectCast(Item, TestItem).StringCaseSensitive = StringCaseSensitive
					lastResult = DirectCast(Item, TestItem).Test(DefaultNull, GetProp(DirectCast(Item, TestItem).PropertyName, Recipient))
				ElseIf TypeOf Item Is TestGroup Then
					' Nested groups are tested against the same recipient; their GroupType plays
					' no part in this overload.
					lastResult = DirectCast(Item, TestGroup).Test(Recipient)
					If DirectCast(Item, TestGroup).Negative Then lastResult = Not lastResult
				End If

				' When previousOp is None, the member's result replaces result instead of
				' combining with it.
				If previousOp = ComparisonOperators.None Then
					result = lastResult
				ElseIf previousOp = ComparisonOperators.And Then
					' Negative is not applied here; the parent group inverts this group's result.
					result = result And lastResult
				ElseIf previousOp = ComparisonOperators.Or Then
					result = result Or lastResult
				End If

				' Kept for the next member; after the last member it is discarded.
				previousOp = Item.CompareOp
			Next

			Return result
		End Function

		''' <summary>
		''' Same left-to-right fold as the recipient overload, with properties read from the
		''' attachment.
		''' </summary>
		Public Overloads Function Test(Attachment As Attachment) As Boolean Implements ITestable.Test
			Dim result As Boolean = Nothing
			Dim previousOp As ComparisonOperators = Nothing
			For Each Item As ITestable In Me
				Dim lastResult As Boolean = False

				If TypeOf Item Is TestItem Then
					DirectCast(Item, TestItem).StringCaseSensitive = StringCaseSensitive
					lastResult = DirectCast(Item, TestItem).Test(DefaultNull, GetProp(DirectCast(Item, TestItem).PropertyName, Attachment))
				ElseIf TypeOf Item Is TestGroup Then
					lastResult = DirectCast(Item, TestGroup).Test(Attachment)
					If DirectCast(Item, TestGroup).Negative Then lastResult = Not lastResult
				End If

				If previousOp = ComparisonOperators.None Then
					result = lastResult
				ElseIf previousOp = ComparisonOperators.And Then
					result = result And lastResult
				ElseIf previousOp = ComparisonOperators.Or Then
					result = result Or lastResult
				End If

				previousOp = Item.CompareOp
			Next

			Return result
		End Function

		''' <summary>
		''' Full message opened lazily by the table-row overload, shared by every member during one
		''' call and disposed in its Finally block; each nested group instance has its own.
		''' </summary>
		Private _Parser As Message
		''' <summary>
		''' Evaluates the group against one table row. Ordinary properties come from the row's
		''' columns, while names containing HTML or RTF and attachment or recipient subgroups need
		''' the whole message, which is opened from the row's entry ID at most once per call.
		''' </summary>
		Public Overloads Function Test(folder As Folder, item As TableRow) As Boolean
			Try

				Dim result As Boolean = Nothing
				Dim previousOp As ComparisonOperators = Nothing
				For Each testable As ITestable In Me
					Dim lastResult As Boolean = False

					If TypeOf testable Is TestItem Then
						DirectCast(testable, TestItem).StringCaseSensitive = StringCaseSensitive

						' Only the exact wildcard names below are handled; any other name with an
						' asterisk, such as "*text", matches no case and leaves lastResult False.
						If DirectCast(testable, TestItem).PropertyName.Contains("*") Then
							Select Case DirectCast(testable, TestItem).PropertyName.ToLower
								' Each wildcard case becomes True as soon as one column of the
								' selected type passes, and stays False when no column qualifies.
								Case "*"
									'Test all columns for match
									For Each col In item

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
								Case "*string"
									'Test all string columns for match
									For Each col In item.Where(Function(__) __.PropTag.CoreType = PROP_TYPE.PT_STRING8 OrElse __.PropTag.CoreType = PROP_TYPE.PT_UNICODE)

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
								' Only these five core types count as numeric here.
								Case "*numeric"
									'Test all numeric columns for match
									For Each col In item.Where(Function(__) __.PropTag.CoreType = PROP_TYPE.PT_I2 OrElse __.PropTag.CoreType = PROP_TYPE.PT_I4 OrElse __.PropTag.CoreType = PROP_TYPE.PT_I8 OrElse __.PropTag.CoreType = PROP_TYPE.PT_FLOAT OrElse __.PropTag.CoreType = PROP_TYPE.PT_DOUBLE)

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
								Case "*boolean"
									'Test all boolean columns for match
									For Each col In item.Where(Function(__) __.PropTag.CoreType = PROP_TYPE.PT_BOOLEAN)

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
								Case "*binary"
									'Test all binary columns for match
									For Each col In item.Where(Function(__) __.PropTag.CoreType = PROP_TYPE.PT_BINARY)

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
								Case "*guid"
									'Test all guid columns for match
									For Each col In item.Where(Function(__) __.PropTag.CoreType = PROP_TYPE.PT_CLSID)

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
								Case "*date"
									'Test all date columns for match
									For Each col In item.Where(Function(__) __.PropTag.CoreType = PROP_TYPE.PT_SYSTIME)

										If DirectCast(testable, TestItem).Test(DefaultNull, col(False)) Then
											lastResult = True
											Exit For
										End If

									Next
							End Select
						Else

							' Any name containing html or rtf, in any case, is read from the
							' opened message with Unicode coercion instead of from the row.
							If DirectCast(testable, TestItem).PropertyName.IndexOf("html", StringComparison.OrdinalIgnoreCase) >= 0 OrElse DirectCast(testable, TestItem).PropertyName.IndexOf("rtf", StringComparison.OrdinalIgnoreCase) >= 0 Then
								If _Parser Is Nothing Then
									_Parser = New Message(item.EntryID, folder, ContainerOpenEntryFlags.OpenEntryAsMessage)
								End If

								'Need to fixup PR_BODY_HTML now.
								Dim v As Object = Nothing
								If _Parser.TryGetValue(PropTag.FromPropName(DirectCast(testable, TestItem).PropertyName), v, MapiProps.CoercionOptions.ForceUnicode) Then
									lastResult = DirectCast(testable, TestItem).Test(DefaultNull, v)
								Else
									' A failed read gives False directly, without handing anything
									' to the item's Test.
									lastResult = False
								End If
							Else
								lastResult = DirectCast(testable, TestItem).Test(DefaultNull, GetProp(DirectCast(testable, TestItem).PropertyName, item))
							End If
						End If

					ElseIf TypeOf testable Is TestGroup Then
						Dim group As TestGroup = DirectCast(testable, TestGroup)
						If group.GroupType = GroupTypes.AttachmentAll OrElse group.GroupType = GroupTypes.AttachmentAny Then
							'It's an attachment group
							If item.BooleanProp(Booleans.PR_HASATTACH) Then

								If _Parser Is Nothing Then
									_Parser = New Message(item.EntryID, folder, ContainerOpenEntryFlags.OpenEntryAsMessage)
								End If

								' All stops at the first failing attachment and Any at the first
								' passing one, so lastResult holds the verdict. For example, Any
								' over a failing then a passing attachment stops at the second
								' with True; with no attachments lastResult stays False.
								For Each attachment In _Parser.Attachments
									' Each attachment is disposed right after its test, including
									' when the loop exits early.
									Using attachment
										lastResult = group.Test(attachment)
										If Not lastResult AndAlso group.GroupType = GroupTypes.AttachmentAll Then Exit For
										If lastResult AndAlso group.GroupType = GroupTypes.AttachmentAny Then Exit For
									End Using
								Next
							Else
								' A row without PR_HASATTACH set fails the group without the
								' message being opened.
								lastResult = False
							End If
						ElseIf group.GroupType = GroupTypes.RecipientAll OrElse group.GroupType = GroupTypes.RecipientAny Then
							'It's an Recipient group

							If _Parser Is Nothing Then
								_Parser = New Message(item.EntryID, folder, ContainerOpenEntryFlags.OpenEntryAsMessage)
							End If

							' Same All/Any early exit as for attachments, but with no flag check
							' first, so the message is always opened; an empty recipient list
							' gives False even for RecipientAll.
							For Each Recipient In _Parser.GetRecipients
								Using Recipient
									lastResult = group.Test(Recipient)
									If Not lastResult AndAlso group.GroupType = GroupTypes.RecipientAll Then Exit For
									If lastResult AndAlso group.GroupType = GroupTypes.RecipientAny Then Exit For
								End Using
							Next

						Else
							lastResult = DirectCast(testable, TestGroup).Test(folder, item)
							If DirectCast(testable, TestGroup).Negative Then lastResult = Not lastResult
						End If
					End If

					If previousOp = ComparisonOperators.None Then
						result = lastResult
					ElseIf previousOp = ComparisonOperators.And Then
						result = result And lastResult
					ElseIf previousOp = ComparisonOperators.Or Then
						result = result Or lastResult
					End If

					previousOp = testable.CompareOp
				Next

				Return result
			Finally
				' Runs on success and on any exception, and clears the field so the next call
				' opens the message for its own row.
				If _Parser IsNot Nothing Then
					_Parser.Dispose()
					_Parser = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Links the child so ResolvedGroupType can reach this group. Because Add is shadowed, only
		''' calls made through a TestGroup reference set the link; adding through a List(Of
		''' ITestable) reference skips it.
		''' </summary>
		Public Shadows Sub Add(Item As TestGroup)
			Item._parent = Me

			MyBase.Add(Item)
		End Sub
		Public Shadows Sub Add(Item As TestItem)
			MyBase.Add(Item)
		End Sub

		''' <summary>
		''' Writes one prefix chosen in this order, so a group that is both case-sensitive and
		''' negated prints only CASE(. Members are joined as " -Op " from each member's CompareOp,
		''' except after the last; two members joined by And give "(A -And B)".
		''' </summary>
		Public Overrides Function ToString() As String
			Dim sourceQuery As New StringBuilder

			If StringCaseSensitive Then
				sourceQuery.Append("CASE(")
			ElseIf Negative Then
				sourceQuery.Append("NOT(")
			ElseIf DefaultNull Then
				sourceQuery.Append("DEFNULL(")
			ElseIf GroupType = GroupTypes.AttachmentAll Then
				sourceQuery.Append("ATTACH:ALL(")
			ElseIf GroupType = GroupTypes.AttachmentAny Then
				sourceQuery.Append("ATTACH(")
			ElseIf GroupType = GroupTypes.RecipientAll Then
				sourceQuery.Append("RECIP:ALL(")
			ElseIf GroupType = GroupTypes.RecipientAny Then
				sourceQuery.Append("RECIP(")
			Else
				sourceQuery.Append("(")
			End If

			'Build the criteria string
			Dim lastItem As ITestable = Me.LastOrDefault
			For Each item As ITestable In Me
				sourceQuery.Append(item.ToString)

				If Not item Is lastItem Then
					sourceQuery.Append(" -").Append(item.CompareOp.ToString).Append(" ")
				End If
			Next

			sourceQuery.Append(")")

			Return sourceQuery.ToString
		End Function

		''' <summary>
		''' Joins this member to the next sibling when the parent folds results.
		''' </summary>
		Public Property CompareOp As ComparisonOperators = ComparisonOperators.And Implements ITestable.CompareOp

	End Class

End Namespace

' Serializes a MAPI message into an XML document whose IMessage root holds properties, recipients
' and attachments sections, with each property written as a prop element. ix walks the three
' collections and PropToXml builds one prop element. PropToXml adds named-property identity for
' tags at or above &H80000000 and hands the raw value to PropValueToXml, which picks an encoding
' from the value's runtime type. A property that comes back as a NotEnoughMemory error is read
' again through TryGetValue and rebuilt with PropValue.Factory before it is rendered. Text that
' XML cannot hold is written as base64, with an XML comment explaining why.
Imports System.Text
Imports System.Xml.Linq
Imports Mapi.NET.Interfaces
Imports Mapi.NET.Wrappers

Namespace Modules
	Friend Module MessageToXml
		Public Function ix(msg As Message) As XDocument
			Dim xdoc = New XDocument()
			xdoc.Declaration = New XDeclaration("1.0", "UTF-8", "no")

			Dim xrootNode = <IMessage></IMessage>
			xdoc.Add(xrootNode)

			Dim xpropertiesNode = <properties count=<%= msg.PropCount %>></properties>
			xrootNode.Add(xpropertiesNode)

			' Sorting by the tag's string form gives a repeatable property order. The count
			' attribute comes from PropCount, so it can exceed the number of prop elements when a
			' re-read fails.
			For Each propval In msg.OrderBy(Function(__) __.PropTag.ToString)
				' The else branch is taken for a NotEnoughMemory error and also for the
				' RTF-compressed and HTML properties, so those three cases always go through
				' TryGetValue instead of using the listed value.
				If (Not propval.IsError OrElse propval.MapiError <> Enums.Mapi_Error.NotEnoughMemory) AndAlso propval.PropTag.Prop <> Tags.PR_RTF_COMPRESSED AndAlso propval.PropTag.Prop <> Tags.PR_HTML Then
					xpropertiesNode.Add(PropToXml(propval, msg))
				Else
					Dim vbytes As Object
					Dim tag As Structs.PropTag
					' The tag returned by TryGetValue is the one used to build the new PropValue.
					' If the lookup fails, the property is silently left out.
					If msg.TryGetValue(propval.PropTag, vbytes, MapiProps.CoercionOptions.None, tag) Then
						xpropertiesNode.Add(PropToXml(PropValue.Factory(tag, vbytes), msg))
					End If
				End If
			Next

			Dim xrecipsNode = <recipients count=<%= msg.GetRecipients().Count %>></recipients>
			xrootNode.Add(xrecipsNode)

			For Each recip In msg.GetRecipients()

				Dim xrecipNode = <recipient propcount=<%= recip.PropCount %>></recipient>
				xrecipsNode.Add(xrecipNode)

				For Each propval In recip
					' Recipients and attachments re-read only on NotEnoughMemory. Their named
					' properties are still resolved through the message passed as msg.
					If propval.IsError AndAlso propval.MapiError = Enums.Mapi_Error.NotEnoughMemory Then
						Dim value As Object
						Dim tag As Structs.PropTag
						If recip.TryGetValue(propval.PropTag, value, MapiProps.CoercionOptions.None, tag) Then
							xrecipNode.Add(PropToXml(PropValue.Factory(tag, value), msg))
						End If
					Else
						xrecipNode.Add(PropToXml(propval, msg))
					End If
				Next

			Next

			Dim xattachesNode = <attachments count=<%= msg.Attachments.Count %>></attachments>
			xrootNode.Add(xattachesNode)

			For Each attach In msg.Attachments

				Dim xattachNode = <attachment propcount=<%= attach.PropCount %>></attachment>
				xattachesNode.Add(xattachNode)

				For Each propval In attach
					If propval.IsError AndAlso propval.MapiError = Enums.Mapi_Error.NotEnoughMemory Then
						Dim value As Object
						Dim tag As Structs.PropTag
						If attach.TryGetValue(propval.PropTag, value, MapiProps.CoercionOptions.None, tag) Then
							xattachNode.Add(PropToXml(PropValue.Factory(tag, value), msg))
						End If
					Else
						xattachNode.Add(PropToXml(propval, msg))
					End If
				Next

			Next

			Return xdoc
		End Function

		Private Function PropToXml(value As PropValue, msg As Message) As XElement
			Dim namedpropNode As XNode
			' Unsigned comparison on the whole tag, so only tags with the top bit set are looked
			' up as named properties.
			If value.PropTag >= &H80000000UI Then
				Dim namedprop = msg.GetNamedPropFromID(value.PropTag.Prop)
				If namedprop.Kind = Enums.NamedPropKind.Numeric Then
					Dim xnamedpropNode = <namedprop kind="Numeric" guid=<%= namedprop.Guid.ToString %> ID=<%= namedprop.NumericName %>/>
					namedpropNode = xnamedpropNode
				Else
					Dim xnamedpropNode = <namedprop kind="String" guid=<%= namedprop.Guid.ToString %> ID=<%= namedprop.StringName %>/>
					namedpropNode = xnamedpropNode
				End If
			End If

			' propid is unpadded uppercase hex; for example, Prop &H37 becomes "0x37".
			Dim xpropNode = <prop name=<%= value.PropTag.ToString %> propid=<%= "0x" & value.PropTag.Prop.ToString("X") %> type=<%= value.PropTag.Type.ToString %>/>
			' For ordinary tags namedpropNode is still Nothing, and Add ignores null content, so
			' no namedprop child is written.
			xpropNode.Add(namedpropNode)
			xpropNode.Add(PropValueToXml(value.PropTag, value(False)))

			Return xpropNode
		End Function

		''' <summary>
		''' Returns several nodes because the fallback branches emit XComment siblings ahead of the
		''' value element. Byte()() is tested before Byte(), and Mapi_Error before the generic
		''' numeric test. A value matching no branch yields an empty array, leaving the prop element
		''' without content.
		''' </summary>
		Private Function PropValueToXml(tag As Structs.PropTag, value As Object) As XNode()
			Dim xnodes As New List(Of XNode)

			If TypeOf value Is Byte()() Then
				Dim avAnswer = DirectCast(value, Byte()())
				Dim xtoplevelNode = <array count=<%= avAnswer.Length %>></array>

				For i = 0 To avAnswer.GetUpperBound(0)
					xtoplevelNode.Add(<element length=<%= avAnswer(i).Length %> encoding="binary/base64"><%= Convert.ToBase64String(avAnswer(i)) %></element>)
				Next

				xnodes.Add(xtoplevelNode)

			ElseIf TypeOf value Is Byte() Then
				Dim binval = DirectCast(value, Byte())
				' The body bytes are decoded with the system default encoding and wrapped in
				' CDATA. If that throws, the raw bytes are written as base64 and marked
				' text/base64.
				If tag = Tags.PR_RTF_COMPRESSED OrElse tag = Tags.PR_HTML Then
					Try
						Dim sval As String
						sval = Encoding.Default.GetString(binval)
						Dim cd = New XCData(sval.ToString)
						Dim cdf = CStr(cd.ToString)
						Dim xvalueNode = <value length=<%= sval.Length %>></value>
						xvalueNode.Add(cd)
						xnodes.Add(xvalueNode)
					Catch ex As Exception
						xnodes.Add(New XComment("NOTE:  Text was converted to a binary stream due to character issues with XML"))
						xnodes.Add(<value length=<%= binval.Length %> encoding="text/base64"><%= Convert.ToBase64String(binval) %></value>)
					End Try
				Else
					xnodes.Add(<value length=<%= binval.Length %> encoding="binary/base64"><%= Convert.ToBase64String(binval) %></value>)
				End If

			ElseIf TypeOf value Is String Then
				Dim i As Integer
				' Looks for control characters 0 through 31 other than tab, LF and CR. When one is
				' found, the text is written as a commented copy, with each such character shown
				' as [0xN] (character 1 becomes "[0x1]"), followed by base64 of its
				' default-encoded bytes.
				For i = 0 To 31
					If i = 9 OrElse i = 10 OrElse i = 13 Then
					ElseIf value.ToString.Contains(CStr(Chr(i))) Then
						xnodes.Add(New XComment("NOTE:  Text was converted to a binary stream due to character issues with XML"))
						Dim sb = New Text.StringBuilder(value.ToString)
						For j = 0 To 31
							If j = 9 OrElse j = 10 OrElse j = 13 Then
							Else
								sb.Replace(CStr(Chr(j)), "[0x" & j.ToString("X") & "]")
							End If
						Next
						xnodes.Add(New XComment("Original, invalid chars as [0x#]: " & sb.ToString))
						' length counts characters of the string, not bytes of the base64 payload.
						xnodes.Add(<value length=<%= value.ToString.Length %> encoding="text/base64"><%= Convert.ToBase64String(Encoding.Default.GetBytes(value.ToString)) %></value>)
						Exit For

					End If
				Next

				' The counter reaches 32 only when the scan finished without Exit For, meaning no
				' control character was found.
				If i = 32 Then
					Try
						Dim scd = New XCData(value.ToString)
						' Writing the text out throws on a character that XML cannot hold.
						scd.ToString()
						xnodes.Add(<value length=<%= value.ToString.Length %>><%= scd %></value>)
					Catch ex As Exception
						xnodes.Add(New XComment("NOTE:  Text was converted to a binary stream due to character issues with XML"))
						xnodes.Add(<value length=<%= value.ToString.Length %> encoding="text/base64"><%= Convert.ToBase64String(Encoding.Default.GetBytes(value.ToString)) %></value>)
					End Try
				End If

			ElseIf TypeOf value Is String() Then
				Dim xelements As New List(Of XNode)
				' Each element falls back to base64 on its own, and no explanatory comment is
				' added for it.
				For Each sval In DirectCast(value, String())
					Try
						Dim ecd = New XCData(sval)
						' Writing the text out throws on a character that XML cannot hold.
						ecd.ToString()
						xelements.Add(<element length=<%= sval.Length %>><%= ecd %></element>)
					Catch ex As Exception
						xelements.Add(<element length=<%= sval.Length %> encoding="text/base64"><%= Convert.ToBase64String(Encoding.Default.GetBytes(sval)) %></element>)
					End Try
				Next
				xnodes.Add(<array count=<%= CType(value, String()).Length %>><%= xelements.ToArray %></array>)

			ElseIf TypeOf value Is EntryID Then
				Dim iValue = DirectCast(value, EntryID)
				' The entry ID is written twice, as the hex text from ToString and as base64 of
				' its bytes.
				xnodes.Add(<value bytelen=<%= iValue.Length %>><hex><%= iValue.ToString %></hex><bytes encoding="binary/base64"><%= Convert.ToBase64String(iValue.ToArray) %></bytes></value>)
			ElseIf TypeOf value Is Date Then
				Dim dval = CDate(value)
				' The "F" string depends on the current culture, so its pattern is recorded in
				' stringculture. Ticks carry the same instant in a culture-independent form.
				xnodes.Add(<value stringculture=<%= Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FullDateTimePattern %>><string><%= dval.ToString("F") %></string><ticks><%= dval.Ticks %></ticks></value>)

			ElseIf TypeOf value Is Guid Then
				Dim iValue = CType(value, Guid)
				xnodes.Add(<value><%= iValue.ToString %></value>)

			ElseIf TypeOf value Is Enums.Mapi_Error Then
				Dim iValue = CType(value, Enums.Mapi_Error)
				' Writes both the enum name and its unsigned numeric code.
				xnodes.Add(<value type="Mapi_Error"><string><%= iValue.ToString %></string><uinteger><%= CUInt(iValue) %></uinteger></value>)

			ElseIf IsNumeric(value) Then
				xnodes.Add(<value><%= value.ToString %></value>)

			ElseIf TypeOf value Is Array Then
				Dim elementType = value.GetType.GetElementType
				Dim xliststruct = <array count=<%= CType(value, Array).Length %>></array>
				' Any other array is written element by element using ToString.
				For Each ovalue In CType(value, IEnumerable)
					xliststruct.Add(<value><%= ovalue.ToString %></value>)
				Next
				xnodes.Add(xliststruct)
			End If

			Return xnodes.ToArray
		End Function

	End Module
End Namespace

' Builds an HTML contact card for a MAPI address-book recipient as a LINQ to XML tree. The head
' holds the title, a tab-switching script and a stylesheet filled with a colour; the body is laid
' out as a picture row, a tab strip and detail panels. GetRecipient is the entry point: it stores
' the session in a module field, opens the address book, and passes it with the recipient to
' builders that turn each non-empty property into a labelled div. Helpers return Nothing for empty
' input, and LINQ to XML ignores Nothing content, so absent properties leave no element. The
' contact panel is the only panel placed in the body; the others sit in a separate hidden
' container that the script moves into view when a tab is clicked.
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Xml.Linq
Imports Mapi.NET.COM
Imports Mapi.NET.Wrappers
Namespace Web.RecipientView
Module RecipientView

    ''' <summary>
    ''' Session saved by GetRecipient for GetDistListMembers and BODY, which open address-book
    ''' objects through it. Those helpers assume GetRecipient has already set it, and as a module
    ''' field it is shared by every caller.
    ''' </summary>
    Dim _sess As Session
    Function GetRecipient(recipient As Recipient, sess As Session) As XElement
        _sess = sess
        ' AB_NO_DIALOG keeps the address book from showing UI. The Using disposes it once BODY has
        ' returned, so nothing built afterwards may touch ab.
        Using ab = sess.GetAddrBook(Flags.OpenAddressBookFlags.AB_NO_DIALOG, IntPtr.Zero)
            Dim result As XElement = <html/>
            result.Add(HEAD(recipient.DisplayName, Color.White))
            ' BODY returns two elements, and Add of an array appends each one, so html ends up
            ' with head, body and then the hidden div as children.
            result.Add(BODY(ab, recipient))
            Return result
        End Using
    End Function

    ''' <summary>
    ''' RecipColor is handed on to CSS; GetRecipient supplies white.
    ''' </summary>
    Function HEAD(RecipientName As String, RecipColor As Color) As XElement
        Dim result As XElement = <head>
                                     <meta charset="utf-8"/>
                                     <title><%= RecipientName %></title>
                                 </head>

        ' LastNode is the title at this point, so the script lands after it. On the next line
        ' LastNode is that script, giving the head the order meta, title, script, style.
        result.LastNode.AddAfterSelf(SCRIPT())
        result.LastNode.AddAfterSelf(CSS(RecipColor))
        Return result
    End Function

    ''' <summary>
    ''' DoTab is called from the tab strip's onclick. It first hides every panel it lists and moves
    ''' any that are not inside the hidden container back there, ahead of ttip. It then reads the
    ''' label of the clicked element from event.srcElement rather than from e, appends the matching
    ''' panel to the end of outerdiv (insertBefore with null appends) and clears its display style.
    ''' A click on the strip itself gives the concatenated label text, which matches no case, so
    ''' nothing is shown. Panels are reached through the browser's globals for element ids.
    ''' </summary>
    Function SCRIPT() As XElement
        ' The script is wrapped in CDATA so it is emitted verbatim rather than entity-escaped, and
        ' the CDATA markers follow // so the browser reads them as JavaScript line comments.
        ' Doubled quotes are VB string escapes and reach the page as single double-quote
        ' characters.
        Dim result As XElement = <script type="text/javascript">
        //<%= New XCData("

        function DoTab(e) {
        
            if (!e) return;
            orgdetail.style.display=""none"";
            contactdetail.style.display=""none"";
            phonedetail.style.display=""none"";
            notesdetail.style.display=""none"";
            membersdetail.style.display=""none"";

            if (!hidden.contains(orgdetail)) hidden.insertBefore(orgdetail,ttip);
            if (!hidden.contains(contactdetail)) hidden.insertBefore(contactdetail,ttip);
            if (!hidden.contains(phonedetail)) hidden.insertBefore(phonedetail,ttip);
            if (!hidden.contains(notesdetail)) hidden.insertBefore(notesdetail,ttip);
            if (!hidden.contains(membersdetail)) hidden.insertBefore(membersdetail,ttip);
            switch (event.srcElement.innerText.trim()) {
                case ""CONTACT"":
                    outerdiv.insertBefore(contactdetail, null);
                    contactdetail.style.display=null;
                    break;
                case ""ORGANIZATION"":
                    outerdiv.insertBefore(orgdetail, null);
                    orgdetail.style.display=null;
                    break;
                case ""PERSONAL"":
                    outerdiv.insertBefore(personaldetail, null);
                    personaldetail.style.display=null;
                    break;
                case ""MEMBERS"":
                    outerdiv.insertBefore(membersdetail, null);
                    membersdetail.style.display=null;
                    break;
                case ""PHONE/FAX"":
                    outerdiv.insertBefore(phonedetail, null);
                    phonedetail.style.display=null;
                    break;
                case ""NOTES"":
                    outerdiv.insertBefore(notesdetail, null);
                    notesdetail.style.display=null;
                    break;
                default:
            }
        }

        //") %>
                                 </script>
        Return result
    End Function

    Private Function CSS(recipColor As Color) As XElement
        ' Color.Empty has all channels at zero and would otherwise produce #000000, so it is
        ' mapped to white.
        If recipColor = Color.Empty Then recipColor = Color.White
        Dim result = <style type="text/css">/*<%= New XCData("*/" &
                               My.Resources.RecipViewCSS.Replace("/*SENDERCOLOR*/", "#" & recipColor.R.ToString("X2") & recipColor.G.ToString("X2") & recipColor.B.ToString("X2")) &
                               "/*") %>*/</style>
        Return result
    End Function

    Private Function EscapeJsString(value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            ' Char.IsLetterOrDigit accepts any Unicode letter or digit, not only ASCII.
            If Char.IsLetterOrDigit(c) OrElse "@.-_+".IndexOf(c) >= 0 Then
                sb.Append(c)
            Else
                ' Characters are handled one UTF-16 unit at a time, so a surrogate pair becomes
                ' two escapes, which JavaScript joins back into one character.
                sb.Append("\u").Append(Convert.ToInt32(c).ToString("X4"))
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns a labelled row, or Nothing for a null or empty value so the caller's embedded
    ''' expression adds nothing. When ValueLength is above zero only that slice is shown: the Middle
    ''' Initial row passes 0, 1, turning Anne into A. The slice must fit inside the value, because
    ''' Substring throws otherwise.
    ''' </summary>
    Private Function GetPropElement(propName As String, propValue As String, Optional ValueStart As Integer = 0, Optional ValueLength As Integer = 0) As XElement
        If String.IsNullOrEmpty(propValue) Then Return Nothing
        If ValueLength > 0 Then propValue = propValue.Substring(ValueStart, ValueLength)
        ' The id is the label lowercased with spaces removed, e.g. Primary SMTP Address gives
        ' primarysmtpaddress.
        Dim result = <div id=<%= propName.ToLower.Replace(" ", "") %> class="propandlabel">
                         <div><%= propName %></div>
                         <div><%= propValue %></div>
                     </div>
        Return result
    End Function

    ''' <summary>
    ''' Multi-valued form: each string becomes its own span ending in a br, so the values stack one
    ''' per line. A null or empty array yields Nothing.
    ''' </summary>
    Private Function GetPropElement(propName As String, propValue As String()) As XElement
        If propValue Is Nothing OrElse propValue.Length = 0 Then Return Nothing
        Dim result = <div id=<%= propName.ToLower.Replace(" ", "") %> class="propandlabel">
                         <div><%= propName %></div>
                         <div>
                             <%= propValue.Select(Function(line) <span><%= line %><br/></span>).ToArray %>
                         </div>
                     </div>
        Return result
    End Function

    ''' <summary>
    ''' Groups proxy addresses by the prefix before the first colon and emits one multi-valued row
    ''' per prefix. With no addresses it returns Nothing, which the body embeds as nothing.
    ''' </summary>
    Private Function GetProxyAddresses(addresses() As String) As XElement()
        If addresses Is Nothing OrElse addresses.Length = 0 Then Return Nothing
        Dim result As New List(Of XElement)
        Dim otherAddrDict As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each addr In addresses
            Dim addrsplit = addr.Split(":"c)
            Dim AType = addrsplit(0)
            If Not otherAddrDict.ContainsKey(AType) Then otherAddrDict(AType) = New List(Of String)
            ' Splitting into at most two parts keeps any later colons, so X500:/o=Org/cn=A:B
            ' stores /o=Org/cn=A:B. Each entry needs at least one colon, because index 1 of a
            ' one-part split throws.
            otherAddrDict(AType).Add(addr.Split({":"c}, 2)(1))
        Next

        For Each otheraddr In otherAddrDict
            ' The label becomes e.g. Other SMTP addresses, so the row id is othersmtpaddresses.
            result.Add(GetPropElement("Other " & otheraddr.Key.ToUpper & " addresses", otheraddr.Value.ToArray))
        Next
        Return result.ToArray
    End Function

    Private Function GetAddressBlock(street As String, city As String, state As String, postcode As String, country As String) As XElement
        ' & treats Nothing as an empty string, so the block is omitted only when all five parts
        ' are null or empty. Otherwise each non-empty part gets its own line.
        If String.IsNullOrEmpty(street & city & state & postcode & country) Then Return Nothing
        Dim result = <div class="addressblock">
                         <%= If(String.IsNullOrEmpty(street), Nothing, <div><%= street %></div>) %>
                         <%= If(String.IsNullOrEmpty(city), Nothing, <div><%= city %></div>) %>
                         <%= If(String.IsNullOrEmpty(state), Nothing, <div><%= state %></div>) %>
                         <%= If(String.IsNullOrEmpty(postcode), Nothing, <div><%= postcode %></div>) %>
                         <%= If(String.IsNullOrEmpty(country), Nothing, <div><%= country %></div>) %>
                     </div>
        Return result
    End Function

    ''' <summary>
    ''' Lists a distribution list's members as Name &lt;smtp&gt; lines. Any other object type
    ''' returns Nothing, which leaves the Members panel with just its heading.
    ''' </summary>
    Private Function GetDistListMembers(ab As IAddrBook, recipient As Recipient) As XElement
        If recipient.ObjectType <> Mapi.NET.Flags.PR_OBJECT_TYPE.MAPI_DISTLIST Then Return Nothing
        ' Goes through the module's _sess, so it depends on GetRecipient having set it. The list
        ' is disposed when the Using ends, after the result has been built.
        Using dl = _sess.GetAddressBookDistList(ab, recipient.EntryID, False, True)
            Dim members = dl.GetMembers(ab)
            Dim listresult As New List(Of XElement)
            For Each member In members
                ' The text is built by concatenation, so the angle brackets are escaped by the XML
                ' layer when the page is serialized.
                listresult.Add(<div><%= member.DisplayName & " <" & member.AnsiProp(TagTypes.Strings.PR_SMTP_ADDRESS) & ">" %></div>)
            Next
            Dim result As XElement = <div class="addressblock">
                                         <%= listresult.ToArray %>
                                     </div>
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Wraps an address block under its heading; the id comes from the heading, e.g. Home Address
    ''' gives homeaddress.
    ''' </summary>
    Private Function GetAddress(Heading As String, addrBlock As XElement) As XElement
        Dim result As XElement = <div id=<%= Heading.ToLower.Replace(" ", "") %> class="physaddress">
                                     <div><%= Heading %></div>
                                     <%= addrBlock %>
                                 </div>
        Return result
    End Function

    ''' <summary>
    ''' Builds the business, home and other address sections in that fixed order, skipping any whose
    ''' five parts are all empty. When none exist it returns an empty array rather than Nothing.
    ''' </summary>
    Private Function GetPhysicalAddresses(recipient As Recipient) As XElement()
        Dim result As New List(Of XElement)
        Dim BusAddrBlock = GetAddressBlock(recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_ADDRESS_STREET), recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_ADDRESS_CITY),
                                           recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_ADDRESS_STATE_OR_PROVINCE), recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_ADDRESS_POSTAL_CODE),
                                           recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_ADDRESS_COUNTRY))
        If BusAddrBlock IsNot Nothing Then
            result.Add(GetAddress("Business Address", BusAddrBlock))
        End If
        Dim HomeAddrBlock = GetAddressBlock(recipient.AnsiProp(TagTypes.Strings.PR_HOME_ADDRESS_STREET), recipient.AnsiProp(TagTypes.Strings.PR_HOME_ADDRESS_CITY),
                                           recipient.AnsiProp(TagTypes.Strings.PR_HOME_ADDRESS_STATE_OR_PROVINCE), recipient.AnsiProp(TagTypes.Strings.PR_HOME_ADDRESS_POSTAL_CODE),
                                           recipient.AnsiProp(TagTypes.Strings.PR_HOME_ADDRESS_COUNTRY))
        If HomeAddrBlock IsNot Nothing Then
            result.Add(GetAddress("Home Address", HomeAddrBlock))
        End If
        Dim OtherAddrBlock = GetAddressBlock(recipient.AnsiProp(TagTypes.Strings.PR_OTHER_ADDRESS_STREET), recipient.AnsiProp(TagTypes.Strings.PR_OTHER_ADDRESS_CITY),
                                           recipient.AnsiProp(TagTypes.Strings.PR_OTHER_ADDRESS_STATE_OR_PROVINCE), recipient.AnsiProp(TagTypes.Strings.PR_OTHER_ADDRESS_POSTAL_CODE),
                                           recipient.AnsiProp(TagTypes.Strings.PR_OTHER_ADDRESS_COUNTRY))
        If OtherAddrBlock IsNot Nothing Then
            result.Add(GetAddress("Other Address", OtherAddrBlock))
        End If
        Return result.ToArray
    End Function

    ''' <summary>
    ''' Returns two elements. Index 0 is the visible body with the picture row, tab strip and
    ''' contact panel; index 1 is the hidden container holding the organization, phone, notes and
    ''' members panels that DoTab moves into outerdiv.
    ''' </summary>
    Private Function BODY(ab As COM.IAddrBook, recipient As Recipient) As XElement()
        ' Default picture used when the recipient has no thumbnail photo.
        Dim PicBlock As XElement = <img src="data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAEgAAABICAYAAABV7bNHAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAASdEVYdFNvZnR3YXJlAEdyZWVuc2hvdF5VCAUAAARBSURBVHhe7ZwHTyMxEIXv//+bUJLQQkcBAgolEHoVKA1ET2g+PeRIq73J2rs74xzWPulJSCH2zIfjMuvwJ5fLqcyDnQEyOANkcAbI4AyQwRkggzNABmeADM4AGTx0QFNTU6pSqahqtfrjpaUlNT09Tf7uMDwUQIBycnKier2eGqSnpydVr9dVsVgk23Blp4DGxsbU2dmZRmCnj48Ptb+///Neqk1pOwM0Ozv7MyqS6u7ubiijyQkgwIn6ONnq9fVVlUolsg8piwPCfPP29qZTTK/n52dVKBTIviQsDqjVaunU+IQ2R0ZGyP64LQoIy7aU0DbVJ7fFAI2Pj7PMO4OEjy36oPrmtBigra0tnYqc9vb2yL45LQao0+noNOSECZvqm9MigLBf+f7+1mnIClsIKgYuiwBaW1vT4ctre3ubjIHLIoBwhnKl8/NzMgYuiwC6vLzU4csLRxAqBi6LALq5udHhy+vl5YWMgcsigG5vb3X48sJei4qByyKArq6udPjywgGWioHLIoAODw91+PJ6eHggY+CyCKDNzU0dvrww31ExcFkE0MzMjA5fXthSUDFwWQQQjNXFhRYXF8n+uSwGyMVmERO0dF1IDNDk5KT6+vrSqcioVquRfXNaDBAsuZrhaYeL0qsoIBS0ut2uTolXOzs7ZJ/cFgUEr6yssJc+UGvyoibdN/7aXMLqODExQfYjYSeAYJRH0wp1aNfP7Z0BgtfX19X7+7tON56azabTkdO3U0AwVp6LiwudtlkYNdJVwyiLAAKE+fl5NTc3R74OYzRgH9Nut//ZL2Geub6+VhsbG5GT8ejoqFpYWFCrq6titWk2QEgYu2fsboPCCCiXy+R7wo4CGjbA4KlGUKgNoZqJ16j3JHFqQDiY2lQQT09P2a6w4CNn2qVjZHKASgwIyWLExDlO4PpLmo8CRmmj0dCt2QmTO449VHs2TgQon8+r+/t7HUI8ASiW/DijCXMNRk3SFRC7ecyJVNsmxwaExPAkIa0wN+3u7kb+dTHaABO/m1aAlGSbEBuQRL0Zky1GJJ5xoX38nHS0RAntxp0HYwFaXl7WXf1exb3wEAuQxGUo18LIjDOKrAG5rDNLCw8VqBwpWwPCVVxfhHmOypGyNSDsJ3wRVkUqR8rWgCSv0w1DmDKoPMO2AoTDp2/CQZjKNWwrQDjT+KaDgwMy17CtAIG2b0I5hco1bCtAPq1gfdlevLICFKcC+Ftke/HKCpBPS3xfePBI5Rq2FaDHx0fdrF9CGYXKN2grQKDto2y+f2YEhOKYr7KpgRsB+XRIDQvlGyrnoI2AfKgBDRIeZFI5B20E5OMmsS+b75wZAaFu7KuwAaZyDtoI6Pj4WDfnn46OjsicgzYCcnkp3LVwQqByDtoIyIc69CDZ3LE2AkrzzwD+d+EIReUctBHQ5+enbs4/4SoflXPQkYB83kVD5u955NRf/QQBiWfLZfAAAAAASUVORK5CYII="/>

        Dim Pic = New MemoryStream
        ' A stored thumbnail is decoded with System.Drawing and re-encoded as PNG, so the data URI
        ' below can declare image/png whatever format was stored.
        If recipient.HasProp(Tags.PR_EMS_AB_THUMBNAIL_PHOTO, False) Then
            Using picStream = recipient.PropStream(Tags.PR_EMS_AB_THUMBNAIL_PHOTO, True)
                ' The image is disposed before its source stream, because Image.FromStream needs
                ' that stream open for the image's whole lifetime.
                Using senderPic = Drawing.Image.FromStream(picStream)
                    senderPic.Save(Pic, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End Using
            PicBlock = <img src=<%= "data:image/png;base64," & Convert.ToBase64String(Pic.ToArray) %>/>
        End If
        Dim RecipAddress As String = ""
        ' For EX recipients the contact panel labels EmailAddress as the X500 address, so the SMTP
        ' address property is preferred when it exists. Other address types use EmailAddress
        ' directly.
        If recipient.AddressType.Equals("ex", StringComparison.OrdinalIgnoreCase) Then
            If recipient.HasPropID(Tags.PR_SMTP_ADDRESS) Then
                RecipAddress = recipient.AnsiProp(TagTypes.Strings.PR_SMTP_ADDRESS)
            Else
                RecipAddress = recipient.EmailAddress
            End If
        Else
            RecipAddress = recipient.EmailAddress
        End If
        Dim manager As Recipient
        ' The manager is read through the recipient's address-book entry opened with the session.
        ' It may be Nothing, in which case the Manager row is left out.
        Using mrab = recipient.OpenFromAddressBook(_sess)
            manager = mrab.Manager(ab)
        End Using
        Dim namediv As XElement
        If Not String.IsNullOrEmpty(recipient.DisplayName) Then
            namediv = <div id="displayname" class="propandlabel">
                          <div><%= recipient.DisplayName %></div>
                      </div>
        End If
        ' Dim result(1) sets an upper bound of 1, giving two slots.
        Dim result(1) As XElement
        ' The mailto address goes through EscapeJsString so quotes or spaces cannot end the
        ' JavaScript string; the XML layer separately escapes the attribute value. The Members tab
        ' appears only for distribution lists, while the membersdetail panel is built for every
        ' recipient.
        result(0) = <body>
                        <div id="outerdiv" class="fxc">
                            <div id="picrow" class="fxr">
                                <div id="senderpic">
                                    <div id="sender_colorbar"><div id="sender_color"></div></div>
                                    <div id="sender_image"><%= PicBlock %></div>
                                </div>
                                <div id="recipient" class="fxc">
                                    <div id="recipientname"><%= recipient.DisplayName %></div>
                                    <div id="recipaddress"><%= RecipAddress %></div>
                                    <div id="recipactions" class="fxr">
                                        <div id="mailto" class="tipit" data-tiptext="Click to send email to:" onclick=<%= "window.location.href='mailto:" & EscapeJsString(RecipAddress) & "'" %>></div>
                                    </div>
                                </div>
                            </div>
                            <div id="detailtabs" class="fxr" onclick="DoTab(this)">
                                <div id="contacttab"><span>CONTACT</span></div>
                                <div id="orgtab"><span>ORGANIZATION</span></div>
                                <div id="phonetab"><span>PHONE/FAX</span></div>
                                <div id="notestab"><span>NOTES</span></div>
                                <%= If(recipient.ObjectType = Flags.PR_OBJECT_TYPE.MAPI_DISTLIST, <div id="memberstab"><span>MEMBERS</span></div>, Nothing) %>
                            </div>

                            <div id="contactdetail" class="detailtab">
                                <div id="nameblock" class="detailblock">
                                    <%= GetPropElement("Display Name", recipient.DisplayName) %>
                                    <%= GetPropElement("Prefix", recipient.AnsiProp(TagTypes.Strings.PR_DISPLAY_NAME_PREFIX)) %>
                                    <%= GetPropElement("First Name", recipient.AnsiProp(TagTypes.Strings.PR_GIVEN_NAME)) %>
                                    <%= GetPropElement("Middle Name", recipient.AnsiProp(TagTypes.Strings.PR_MIDDLE_NAME)) %>
                                    <%= GetPropElement("Middle Initial", recipient.AnsiProp(TagTypes.Strings.PR_MIDDLE_NAME), 0, 1) %>
                                    <%= GetPropElement("Last Name", recipient.AnsiProp(TagTypes.Strings.PR_SURNAME)) %>
                                    <%= GetPropElement("Suffix", recipient.AnsiProp(TagTypes.Strings.PR_EMS_AB_NAME_SUFFIX)) %>
                                    <%= GetPropElement("Generational Qualifier", recipient.AnsiProp(TagTypes.Strings.PR_EMS_AB_GENERATION_QUALIFIER)) %>
                                </div>
                                <div id="internetblock" class="detailblock">
                                    <%= GetPropElement("Primary SMTP Address", recipient.AnsiProp(TagTypes.Strings.PR_SMTP_ADDRESS)) %>
                                    <%= GetPropElement("Forwarding Address", recipient.AnsiProp(TagTypes.Strings.PR_EMS_AB_TARGET_ADDRESS)) %>
                                    <%= GetPropElement("Exchange Addresss (X500)", recipient.EmailAddress) %>
                                    <%= GetProxyAddresses(recipient.StringArrayProp(TagTypes.MV_Uni.PR_EMS_AB_PROXY_ADDRESSES)) %>
                                    <%= GetPropElement("Web Addresses", recipient.StringArrayProp(TagTypes.MV_Uni.PR_EMS_AB_WWW_HOME_PAGE)) %>
                                </div>
                                <div id="physicalblock" class="detailblock">
                                    <%= GetPhysicalAddresses(recipient) %>
                                </div>
                            </div>
                        </div>
                    </body>
        ' ttip remains the last child of this container because DoTab reinserts panels in front of
        ' it.
        result(1) = <div id="hidden">
                        <div id="ttip"><%= "" %></div>
                        <div id="orgdetail" class="detailtab">
                            <div id="orgblock" class="detailblock">
                                <%= GetPropElement("Company", recipient.AnsiProp(TagTypes.Strings.PR_COMPANY_NAME)) %>
                                <%= GetPropElement("Department", recipient.AnsiProp(TagTypes.Strings.PR_DEPARTMENT_NAME)) %>
                                <%= GetPropElement("Office", recipient.AnsiProp(TagTypes.Strings.PR_OFFICE_LOCATION)) %>
                                <%= GetPropElement("Title", recipient.AnsiProp(TagTypes.Strings.PR_TITLE)) %>
                                <%= GetPropElement("Employee Number", recipient.AnsiProp(TagTypes.Strings.PR_EMS_AB_EMPLOYEE_NUMBER)) %>
                                <%= GetPropElement("Employee Type", recipient.AnsiProp(TagTypes.Strings.PR_EMS_AB_EMPLOYEE_TYPE)) %>
                                <%= GetPropElement("Admin Description", recipient.StringArrayProp(TagTypes.MV_Uni.PR_ADMIN_DESCRIPTION)) %>
                                <%= GetPropElement("Admin Display Name", recipient.AnsiProp(TagTypes.Strings.PR_ADMIN_DISPLAY_NAME)) %>
                            </div>
                            <div id="relationblock" class="detailblock">
                                <%= GetPropElement("Manager", If(manager Is Nothing, Nothing, $"{manager.DisplayName} <{manager.AnsiProp(TagTypes.Strings.PR_SMTP_ADDRESS)}>")) %>
                                <%= GetPropElement("Assistant", recipient.AnsiProp(TagTypes.Strings.PR_ASSISTANT)) %>
                            </div>
                        </div>
                        <div id="phonedetail" class="detailtab">
                            <div id="phoneblock" class="detailblock">
                                <%= GetPropElement("Business Phone", recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_TELEPHONE_NUMBER)) %>
                                <%= GetPropElement("Additional Business Phone", recipient.StringArrayProp(TagTypes.MV_Uni.PR_BUSINESS2_TELEPHONE_NUMBER)) %>
                                <%= GetPropElement("Home Phone", recipient.AnsiProp(TagTypes.Strings.PR_HOME_TELEPHONE_NUMBER)) %>
                                <%= GetPropElement("Additional Home Phone", recipient.StringArrayProp(TagTypes.MV_Uni.PR_HOME2_TELEPHONE_NUMBER)) %>
                                <%= GetPropElement("Pager", recipient.AnsiProp(TagTypes.Strings.PR_PAGER_TELEPHONE_NUMBER)) %>
                                <%= GetPropElement("Additional Pager", recipient.StringArrayProp(TagTypes.MV_Uni.PR_EMS_AB_PAGER_OTHER)) %>
                                <%= GetPropElement("Fax", recipient.AnsiProp(TagTypes.Strings.PR_PRIMARY_FAX_NUMBER)) %>
                                <%= GetPropElement("Business Fax", recipient.AnsiProp(TagTypes.Strings.PR_BUSINESS_FAX_NUMBER)) %>
                                <%= GetPropElement("Home Fax", recipient.AnsiProp(TagTypes.Strings.PR_HOME_FAX_NUMBER)) %>
                                <%= GetPropElement("Assistant Phone", recipient.AnsiProp(TagTypes.Strings.PR_ASSISTANT_TELEPHONE_NUMBER)) %>
                            </div>
                        </div>
                        <div id="notesdetail" class="detailtabfill">
                            <div id="notesblock" class="detailblockfill">
                                <div>Notes</div>
                                <div><pre><br/><%= recipient.StringArrayProp(TagTypes.MV_Uni.PR_EMS_AB_NOTES) %></pre></div>
                            </div>
                        </div>
                        <div id="membersdetail" class="detailtabfill">
                            <div id="membersblock" class="detailblockfill">
                                <div>Members</div>
                                <%= GetDistListMembers(ab, recipient) %>
                            </div>
                        </div>
                    </div>
        Return result
    End Function

End Module
End Namespace

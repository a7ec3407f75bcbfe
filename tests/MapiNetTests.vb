Imports System.Runtime.InteropServices
Imports Mapi.NET
Imports Mapi.NET.EIDs
Imports Mapi.NET.Structs
Imports Mapi.NET.Wrappers

' Mapi.NET (005 + 007) over the mapi32 stand-in (stubs/mapi32): tags, native property values,
' entry IDs, source keys, the query parser, a logon with no profile and a date restriction.
Public Class MapiNetTests

    ''' <summary>
    ''' Each tag keeps the property ID in its high 16 bits and the property type in its low 16 bits;
    ''' for example, &amp;H37001F is ID &amp;H37 with type &amp;H1F, a Unicode string.
    ''' </summary>
    <Theory>
    <InlineData("PR_SUBJECT", &H37001FUI)>
    <InlineData("PR_MESSAGE_SIZE", &HE080003UI)>
    <InlineData("PR_HASATTACH", &HE1B000BUI)>
    <InlineData("PR_ENTRYID", &HFFF0102UI)>
    <InlineData("PR_CLIENT_SUBMIT_TIME", &H390040UI)>
    Public Sub PropTagFromNameAndBack(name As String, value As UInteger)
        Dim tag = PropTag.FromPropName(name)
        Assert.Equal(value, CUInt(tag))
        ' The name produced by ToString parses back to the same tag.
        Assert.Equal(value, CUInt(PropTag.FromPropName(tag.ToString)))
        ' A hex form such as "0x0037001F" parses too, and the "all" format must include the name
        ' in its text.
        Assert.Equal(value, CUInt(PropTag.FromPropName("0x" & value.ToString("X8"))))
        Assert.Contains(name, tag.ToString("all"))
    End Sub

    <Fact>
    Public Sub PropTagAnsiNameAndShortName()
        ' The ANSI-suffixed name gives the same tag value as PR_SUBJECT rather than a tag with the
        ' ANSI type.
        Assert.Equal(CUInt(Tags.PR_SUBJECT), CUInt(PropTag.FromPropName("PR_SUBJECT_A")))
        ' A lowercase name without the PR_ prefix or underscores also resolves.
        Assert.Equal(CUInt(Tags.PR_MESSAGE_CLASS), CUInt(PropTag.FromPropName("messageclass")))
        ' An unknown name yields a tag with ID 0 instead of throwing.
        Assert.Equal(0US, PropTag.FromPropName("PR_NO_SUCH_TAG").ID)
    End Sub

    <Fact>
    Public Sub RegistryPropIDOfNamedPropertyGivesItsRegistryName()
        ' &H8001001F has ID &H8001 and type &H001F; the registry name writes the type first and
        ' then the ID, giving "001F8001".
        Dim named = CType(&H8001001FUI, Profiles.RegistryProfile.PropID)
        Assert.Equal("001F8001", named.ToRegistryName)
        ' Parsing the same digits with an "S" prefix returns the full tag.
        Assert.Equal(&H8001001FUI, CType(CType("S001F8001", Profiles.RegistryProfile.PropID), UInteger))
    End Sub

    <Fact>
    Public Sub RegistryPropReadsBackTheGuidItStored()
        ' Everything is written under HKCU\BackEndTests, and the Finally removes the whole tree
        ' even when an assertion fails.
        Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("BackEndTests\RegistryProp")
        Try
            ' Type &H48 in the low 16 bits is the MAPI GUID type, so a Guid is stored and AsGuid
            ' reads it back.
            Dim prop As New Profiles.RegistryProfile.Prop(key, CType(&H66090048UI, Profiles.RegistryProfile.PropID))
            Dim g As New Guid("0123456789abcdef0123456789abcdef")
            prop.Value = g
            Assert.Equal(g, prop.AsGuid)
        Finally
            key.Close()
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("BackEndTests")
        End Try
    End Sub

    ''' <summary>
    ''' One row per MAPI property type: IDs run upward from &amp;H6600, and the low 16 bits give the
    ''' type that matches the .NET value, e.g. &amp;H66010003 (type &amp;H3) pairs with an Integer,
    ''' while the &amp;H1000 bit marks the array forms.
    ''' </summary>
    Public Shared Iterator Function NativeValues() As IEnumerable(Of Object())
        Yield {&H66000002UI, CShort(-12)}
        Yield {&H66010003UI, 123456789}
        Yield {&H66020004UI, 1.5F}
        Yield {&H66030005UI, 2.25R}
        Yield {&H6604000BUI, True}
        Yield {&H66050014UI, 1234567890123L}
        Yield {&H6606001EUI, "ansi text"}
        Yield {&H6607001FUI, "unicode text " & ChrW(&H263A)}
        Yield {&H66080040UI, New Date(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc)}
        Yield {&H66090048UI, New Guid("0123456789abcdef0123456789abcdef")}
        Yield {&H660A0102UI, New Byte() {1, 2, 3, 0, 255}}
        Yield {&H660B1002UI, New Short() {1, -2, 3}}
        Yield {&H660C1003UI, New Integer() {10, 20, 30}}
        Yield {&H660D1005UI, New Double() {0.5, -7.25}}
        Yield {&H660E1014UI, New Long() {1L, Long.MaxValue}}
        Yield {&H660F101FUI, New String() {"a", "bc", ""}}
        Yield {&H66101048UI, New Guid() {Guid.Empty, New Guid("fedcba98765432100123456789abcdef")}}
        Yield {&H66111102UI, New Byte()() {New Byte() {1}, New Byte() {2, 3}}}
    End Function

    <Theory>
    <MemberData(NameOf(NativeValues))>
    Public Sub PropValueToNativeSPropValueAndBack(tag As UInteger, value As Object)
        ' The conversion to IntPtr writes a native SPropValue that this test owns and frees with
        ' MapiFreeBuffer in the Finally.
        Dim pv = PropValue.Factory(CType(tag, Tags), value)
        Dim ptr = CType(pv, IntPtr)
        Try
            ' SPropValue: ULONG ulPropTag, ULONG dwAlignPad, then the value union.
            Assert.Equal(tag, CUInt(Marshal.ReadInt32(ptr)))
            ' Reading the pointer back into a PropValue must give the same tag and an equal .NET
            ' value.
            Dim back = CType(ptr, PropValue)
            Assert.Equal(tag, CUInt(back.PropTag))
            Assert.Equal(value, back.Value)
            ' The low 16 bits select the type, and only these four types get their raw native
            ' layout checked.
            Select Case tag And &HFFFFUI
                Case &H1FUI
                    ' After 4 tag bytes and 4 pad bytes, the union starts at offset 8; for both
                    ' string types it holds a pointer to the text.
                    Assert.Equal(CStr(value), Marshal.PtrToStringUni(Marshal.ReadIntPtr(ptr, 8)))
                Case &H1EUI
                    Assert.Equal(CStr(value), Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(ptr, 8)))
                Case &H3UI
                    ' A 32-bit integer is stored inline at offset 8.
                    Assert.Equal(CInt(value), Marshal.ReadInt32(ptr, 8))
                Case &H102UI
                    Dim b = CType(value, Byte())
                    ' Binary is a count at offset 8 followed by a pointer, which sits at 8 +
                    ' IntPtr.Size: offset 16 on 64-bit, where it is aligned, and offset 12 on
                    ' 32-bit.
                    Assert.Equal(b.Length, Marshal.ReadInt32(ptr, 8))
                    Dim native(b.Length - 1) As Byte
                    Marshal.Copy(Marshal.ReadIntPtr(ptr, 8 + IntPtr.Size), native, 0, b.Length)
                    Assert.Equal(b, native)
            End Select
        Finally
            Mapi.NET.Unmanaged.__.MapiFreeBuffer(ptr)
        End Try
    End Sub

    ''' <summary>
    ''' One database GUID is shared by folder IDs, message IDs and source keys, so each parsed GUID
    ''' can be compared with it.
    ''' </summary>
    Private Shared ReadOnly DbGuid As New Guid("11223344-5566-7788-99aa-bbccddeeff00")

    Private Shared Function FolderIdBytes(counter As Long) As Byte()
        ' 4 flag bytes, store record key, folder type 1, database GUID, 6-byte counter, 2 pad bytes.
        Dim b(45) As Byte
        Buffer.BlockCopy(New Guid("a0a1a2a3-a4a5-a6a7-a8a9-aaabacadaeaf").ToByteArray, 0, b, 4, 16)
        b(20) = 1
        Buffer.BlockCopy(DbGuid.ToByteArray, 0, b, 22, 16)
        ' The counter goes in big-endian order: reversing the little-endian bytes of &H1234567890
        ' gives 00 00 00 12 34 56 78 90, and copying from index 2 puts 00 12 34 56 78 90 at
        ' offsets 38 to 43.
        Dim c = BitConverter.GetBytes(counter)
        Array.Reverse(c)
        Buffer.BlockCopy(c, 2, b, 38, 6)
        Return b
    End Function

    <Fact>
    Public Sub StoreEntryIDParsesAndRoundTrips()
        Dim made As New MailboxStoreEntryID("/o=Org/ou=Site/cn=Recipients/cn=user1", "SERVER01")
        ' ToArray writes the entry ID, and FromBytes picks the subclass from those bytes.
        Dim bytes = made.ToArray
        Dim eid = EntryID.FromBytes(bytes)
        Assert.Equal(EntryIDTypes.Store, eid.EntryIDType)
        Dim store = Assert.IsType(Of MailboxStoreEntryID)(eid)
        Assert.Equal("SERVER01", store.ServerShortName)
        Assert.Equal("/o=Org/ou=Site/cn=Recipients/cn=user1", store.MailboxX500)
        Assert.Equal("EMSMDB.DLL", store.DLLFileName)
        ' Converting the parsed ID back to a byte array must reproduce the bytes exactly.
        Assert.Equal(bytes, CType(eid, Byte()))

        ' FromHexString parses a hex text, and only the type it picks is checked here.
        Dim pub = EntryID.FromHexString("0000000038A1BB1005E5101AA1BB08002B2A56C20000454D534D44422E444C4C00000000000000001C830210AA6611CD9BC800AA002FC45A0600000000")
        Assert.IsType(Of PublicStoreEntryID)(pub)
    End Sub

    <Fact>
    Public Sub MailboxStoreEntryIDKeepsAShortDNBesideALongServerName()
        ' The server name is longer than the DN, and both must come back whole.
        Dim made As New MailboxStoreEntryID("/o=Org/cn=bob", "mailbox01.corp.contoso.com")
        Dim store = Assert.IsType(Of MailboxStoreEntryID)(EntryID.FromBytes(made.ToArray))
        Assert.Equal("mailbox01.corp.contoso.com", store.ServerShortName)
        Assert.Equal("/o=Org/cn=bob", store.MailboxX500)
    End Sub

    <Fact>
    Public Sub FolderAndMessageEntryIDsParseAndRoundTrip()
        Dim bytes = FolderIdBytes(&H1234567890L)
        Dim folder = Assert.IsType(Of ExchangeFolderEntryID)(EntryID.FromBytes(bytes))
        Assert.Equal(EntryIDTypes.ExchangeFolder, folder.EntryIDType)
        Assert.Equal(DbGuid, folder.FolderDatabaseGuid)
        Assert.Equal(&H1234567890L, folder.FolderGlobalCounter)
        ' The folder's source key is built from the same database GUID and counter.
        Assert.Equal(New PR_SOURCE_KEY(DbGuid, &H1234567890L), folder.AsSourceKey)
        Assert.Equal(bytes, folder.ToArray)

        ' CreateMessageID makes a message ID within this folder from a database GUID and a
        ' counter.
        Dim made = folder.CreateMessageID(DbGuid, 77L)
        Dim msgBytes = made.ToArray
        ' The message ID is 70 bytes, 24 more than the 46-byte folder ID.
        Assert.Equal(70, msgBytes.Length)
        Dim msg = Assert.IsType(Of ExchangeMessageEntryID)(EntryID.FromBytes(msgBytes))
        Assert.Equal(EntryIDTypes.ExchangeMessage, msg.EntryIDType)
        Assert.Equal(77L, msg.MessageGlobalCounter)
        Assert.Equal(DbGuid, msg.MessageDatabaseGuid)
        Assert.Equal(New PR_SOURCE_KEY(DbGuid, 77L), msg.AsSourceKey)
        Assert.Equal(msgBytes, msg.ToArray)
        ' The = operator compares by value, since its two operands come from separate parses.
        Assert.True(msg = EntryID.FromBytes(msgBytes))
    End Sub

    <Fact>
    Public Sub AddressEntryIDParsesAndRoundTrips()
        Dim dn = "/o=Org/ou=Site/cn=Recipients/cn=user2"
        ' Create builds an address book entry ID from the DN and the display type.
        Dim bytes = AddressBookEntryID.Create(dn, Enums.AddrEntryDisplayType.DT_MAILUSER).ToArray
        Dim eid = EntryID.FromBytes(bytes)
        Assert.Equal(EntryIDTypes.AddrEntry, eid.EntryIDType)
        Dim ab = Assert.IsType(Of AddressBookEntryID)(eid)
        Assert.Equal(dn, ab.X500)
        Assert.Equal(Enums.AddrEntryDisplayType.DT_MAILUSER, ab.DisplayType)
        ' BitConverter.ToString writes dash-separated pairs such as "00-01", which FromHexString
        ' must accept.
        Assert.Equal(bytes, EntryID.FromHexString(BitConverter.ToString(bytes)).ToArray)
    End Sub

    <Fact>
    Public Sub EntryIDThroughMapiBuffer()
        Dim bytes = FolderIdBytes(5L)
        Dim eid = EntryID.FromBytes(bytes)
        ' ToMapiBuffer copies the ID into native memory, which ReleasePtr frees in the Finally;
        ' FromPointer needs the length because the pointer alone carries none.
        Dim ptr = eid.ToMapiBuffer
        Try
            Dim back = EntryID.FromPointer(ptr, eid.Length)
            Assert.IsType(Of ExchangeFolderEntryID)(back)
            Assert.Equal(bytes, back.ToArray)
        Finally
            eid.ReleasePtr()
        End Try
    End Sub

    <Fact>
    Public Sub RowListForModifyTableFreesItsRows()
        Dim rows As New RowListForModifyTable()
        rows.Add(Enums.RowEntryFlags.Add, PropValue.Factory(Tags.PR_SUBJECT, "first"))
        rows.Add(Enums.RowEntryFlags.Add, PropValue.Factory(Tags.PR_SUBJECT, "second"))
        ' The native row list begins with its row count, so two Add calls give 2 at offset 0.
        Dim ptr = rows.ToLPRowList()
        Assert.Equal(2, Marshal.ReadInt32(ptr))
        ' Releases the native memory the list allocated for its rows.
        rows.FreeMapiBuffer()
    End Sub

    <Fact>
    Public Sub ProblemArrayAllocatedByTheNativeSideIsRead()
        ' MapiMarshaller`1 is reached by reflection and closed over Problem(); ICustomMarshaler
        ' instances come from a static GetInstance that takes a cookie string.
        Dim marshallerType = GetType(Problem).Assembly.GetType("Mapi.NET.Utils.MapiMarshaller`1").MakeGenericType(GetType(Problem()))
        Dim marshaller = CType(marshallerType.GetMethod("GetInstance").Invoke(Nothing, {""}), ICustomMarshaler)
        ' Room is allocated for one problem; the test fills ulIndex at offset 4 and ulPropTag at
        ' offset 8, leaving scode at 12.
        Dim ptr As IntPtr = LPSPropProblems.CreateInstance(1)
        ' SPropProblemArray: ULONG cProblem, then ulIndex, ulPropTag and scode per problem.
        Marshal.WriteInt32(ptr, 4, 2)
        Marshal.WriteInt32(ptr, 8, CInt(Tags.PR_SUBJECT))
        ' Assert.Single requires the marshaller to read exactly one problem, as the count says.
        Dim problem = Assert.Single(CType(marshaller.MarshalNativeToManaged(ptr), Problem()))
        Assert.Equal(2, problem.Index)
        Assert.Equal(Tags.PR_SUBJECT, problem.Tag)
    End Sub

    <Fact>
    Public Sub MarshalledStringReadsAWideStringThatStartsWithAnAsciiLetter()
        ' The same text is written once as UTF-16 and once as ANSI, and each must read back
        ' through the matching accessor.
        Dim wide = Marshal.StringToHGlobalUni("IPM.Note")
        Dim ansi = Marshal.StringToHGlobalAnsi("IPM.Note")
        Try
            Assert.Equal("IPM.Note", CType(wide, Mapi.NET.Utils.MarshalledString).AsUnicode)
            Assert.Equal("IPM.Note", CType(ansi, Mapi.NET.Utils.MarshalledString).AsAnsi)
        Finally
            Marshal.FreeHGlobal(wide)
            Marshal.FreeHGlobal(ansi)
        End Try
    End Sub

    <Fact>
    Public Sub AddressListThroughMapiBufferKeepsEveryRow()
        Dim list As New AddressList
        ' Two rows of two properties each, and the round trip through native memory must keep both
        ' rows in their order.
        list.Add(PropValue.Factory(Tags.PR_DISPLAY_NAME, "First"), PropValue.Factory(Tags.PR_RECIPIENT_TYPE, 1))
        list.Add(PropValue.Factory(Tags.PR_DISPLAY_NAME, "Second"), PropValue.Factory(Tags.PR_RECIPIENT_TYPE, 2))
        Dim back = AddressList.FromMapiBuffer(list.ToLPAdrList)
        Assert.Equal(2, back.Count)
        Assert.Equal("First", back(0)(0).String)
        Assert.Equal("Second", back(1)(0).String)
        ' back(1)(1) is the second row's recipient type.
        Assert.Equal(2, back(1)(1).Integer)
    End Sub

    <Fact>
    Public Sub LocalTimeZoneHeaderLengthReachesTheFirstRule()
        ' The header length counts every byte after it up to the first 68-byte rule.
        Dim bytes = TimeZoneRules.CreateLocal.ToBytes
        ' The 16-bit length sits at offset 2; for a 150-byte blob it must read 150 − 4 − 68 = 78.
        Assert.Equal(bytes.Length - 4 - 68, CInt(BitConverter.ToInt16(bytes, 2)))
    End Sub

    <Fact>
    Public Sub SourceKeyFrom22BytesAndBack()
        Dim b(21) As Byte
        Buffer.BlockCopy(DbGuid.ToByteArray, 0, b, 0, 16)
        ' The 6-byte counter is big-endian, so 00 00 01 02 03 04 is &H1020304.
        b(16) = 0 : b(17) = 0 : b(18) = 1 : b(19) = 2 : b(20) = 3 : b(21) = 4
        ' The 22 bytes are the 16-byte database GUID followed by the counter.
        Dim key = CType(b, PR_SOURCE_KEY)
        Assert.Equal(DbGuid, key.DatabaseGuid)
        Assert.Equal(&H1020304L, key.GlobalCounter)
        Assert.Equal(b, key.ToArray)
        Assert.Equal(b, CType(New PR_SOURCE_KEY(DbGuid, &H1020304L), Byte()))
        Dim seen As New HashSet(Of PR_SOURCE_KEY) From {key}
        ' The cloned array makes a new key object, which the HashSet finds only if equality and
        ' hashing go by content.
        Assert.Contains(CType(CType(b.Clone, Byte()), PR_SOURCE_KEY), seen)
    End Sub

    <Fact>
    Public Sub SplitPathKeepsABacktickEscapedDelimiterInTheName()
        ' Run on its own task so that a split that never ends fails the test instead of hanging it.
        Dim split = Threading.Tasks.Task.Run(Function() TokenizedFolderPath.SplitPath("\Sales`\EMEA\Reports"))
        Assert.True(split.Wait(5000))
        Assert.Equal({"Sales\EMEA", "Reports"}, split.Result)
    End Sub

    Private Shared Function Row(ParamArray values As (Tags, Object)()) As TableRow
        ' Passing True lets Activator use a non-public parameterless constructor, and each tag
        ' then gets a PropValue holding its value.
        Dim r = CType(Activator.CreateInstance(GetType(TableRow), True), TableRow)
        For Each v In values
            r(v.Item1) = PropValue.Factory(v.Item1, v.Item2)
        Next
        Return r
    End Function

    <Fact>
    Public Sub QueryParserTestsAnItemFilter()
        ' The group binds the OR before the AND, so a row matches when the subject is equal and
        ' either the size exceeds 1000 or the message has attachments.
        Dim query = QueryParser.Parser.Parse("PR_SUBJECT -eq ""Quarterly report"" -and (PR_MESSAGE_SIZE -gt 1000 -or PR_HASATTACH -eq true)")
        Dim hit = Row((Tags.PR_SUBJECT, "Quarterly report"), (Tags.PR_MESSAGE_SIZE, 500), (Tags.PR_HASATTACH, True))
        Dim big = Row((Tags.PR_SUBJECT, "Quarterly report"), (Tags.PR_MESSAGE_SIZE, 5000), (Tags.PR_HASATTACH, False))
        Dim miss = Row((Tags.PR_SUBJECT, "Lunch"), (Tags.PR_MESSAGE_SIZE, 5000), (Tags.PR_HASATTACH, True))
        Dim small = Row((Tags.PR_SUBJECT, "Quarterly report"), (Tags.PR_MESSAGE_SIZE, 500), (Tags.PR_HASATTACH, False))
        ' hit passes on attachments even though its size is 500, big passes on size without
        ' attachments, miss fails on subject, and small fails both parts of the group.
        Assert.True(query.Test(Nothing, hit))
        Assert.True(query.Test(Nothing, big))
        Assert.False(query.Test(Nothing, miss))
        Assert.False(query.Test(Nothing, small))

        ' -sw tests whether the subject starts with "Quar".
        Dim sw = QueryParser.Parser.Parse("PR_SUBJECT -sw ""Quar""")
        Assert.True(sw.Test(Nothing, hit))
        Assert.False(sw.Test(Nothing, miss))
        ' A parenthesis inside quotes is part of the criteria, and a bitwise test may come without "::".
        Assert.True(QueryParser.Parser.Parse("PR_SUBJECT -eq ""Q (draft)""").Test(Nothing, Row((Tags.PR_SUBJECT, "Q (draft)"))))
        ' 6 And 4 is 4, not zero, so -band 4 is true.
        Assert.True(QueryParser.Parser.Parse("PR_MESSAGE_FLAGS -band 4").Test(Nothing, Row((Tags.PR_MESSAGE_FLAGS, 6))))
    End Sub

    <Fact>
    Public Sub QueryParserTakesOneCharValuesJoinedGroupsAndTestsAfterAGroup()
        Dim row1 = Row((Tags.PR_IMPORTANCE, 2), (Tags.PR_SUBJECT, "b"), (Tags.PR_MESSAGE_SIZE, 5))
        ' A one-character value such as 2 is read whole.
        Assert.True(QueryParser.Parser.Parse("PR_IMPORTANCE -eq 2").Test(Nothing, row1))
        Dim grouped = QueryParser.Parser.Parse("(PR_SUBJECT -eq a -or PR_SUBJECT -eq b) -and PR_MESSAGE_SIZE -gt 10")
        ' The subject "b" satisfies the group, but size 5 is not greater than 10; with size 50 the
        ' query is true.
        Assert.False(grouped.Test(Nothing, row1))
        Assert.True(grouped.Test(Nothing, Row((Tags.PR_SUBJECT, "b"), (Tags.PR_MESSAGE_SIZE, 50))))
        ' ToString wraps the whole query in parentheses and writes -and as -And and recip( as
        ' RECIP(, keeping values as given.
        Assert.Equal("(PR_SUBJECT -eq x -And RECIP(PR_DISPLAY_NAME -eq Bob))", QueryParser.Parser.Parse("PR_SUBJECT -eq x -and recip(PR_DISPLAY_NAME -eq Bob)").ToString)
        ' attach:any( is written back as ATTACH(.
        Assert.Equal("(PR_SUBJECT -eq x -And ATTACH(PR_ATTACH_SIZE -gt 10))", QueryParser.Parser.Parse("PR_SUBJECT -eq x -and attach:any(PR_ATTACH_SIZE -gt 10)").ToString)
        Assert.Equal("((PR_SUBJECT -eq a -Or PR_SUBJECT -eq b) -And RECIP(PR_DISPLAY_NAME -eq Bob))", QueryParser.Parser.Parse("(PR_SUBJECT -eq a -or PR_SUBJECT -eq b) -and recip(PR_DISPLAY_NAME -eq Bob)").ToString)
    End Sub

    <Fact>
    Public Sub QueryParserGroupKeepsItsPrefixBeforeANestedGroup()
        ' The NOT prefix stays before its group even though the group holds a nested RECIP group,
        ' and names and values inside keep their case.
        Dim negated = QueryParser.Parser.Parse("not(size -gt 10 -and recip(pr_email_address -ew @contoso.test))")
        Assert.Equal("(NOT(size -gt 10 -And RECIP(pr_email_address -ew @contoso.test)))", negated.ToString)
        Assert.Equal("(CASE(PR_SUBJECT -eq x -And RECIP(PR_DISPLAY_NAME -eq Bob)))", QueryParser.Parser.Parse("case(PR_SUBJECT -eq x -and recip(PR_DISPLAY_NAME -eq Bob))").ToString)
    End Sub

    <Fact>
    Public Sub QueryParserNotNegatesTheWholeGroup()
        Dim query = QueryParser.Parser.Parse("not(PR_SUBJECT -eq a -and PR_MESSAGE_SIZE -gt 10)")
        ' Subject "a" with size 50 makes the group true, so NOT gives false; subject "b" makes the
        ' group false, so NOT gives true.
        Assert.False(query.Test(Nothing, Row((Tags.PR_SUBJECT, "a"), (Tags.PR_MESSAGE_SIZE, 50))))
        Assert.True(query.Test(Nothing, Row((Tags.PR_SUBJECT, "b"), (Tags.PR_MESSAGE_SIZE, 50))))
    End Sub

    <Fact>
    Public Sub LogonWithoutProfileFailsWithMapiException()
        ' A profile that does not exist makes the Session constructor fail with the LogonFailed
        ' MAPI error.
        Dim ex = Assert.Throws(Of MapiException)(Function() New Session("NoSuchProfile"))
        Assert.Equal(Enums.Mapi_Error.LogonFailed, ex.Error)
    End Sub

    <Fact>
    Public Sub DateCompareTakesTheFileTimeEpochForTheMinimumDate()
        Dim res As New Wrappers.Restrictions.RestrictionBuilder
        ' Date.MinValue lies before the FILETIME epoch, so the stored value becomes
        ' Date.FromFileTimeUtc(0) instead.
        res.AddDateCompare(Tags.PR_LAST_MODIFICATION_TIME, Date.MinValue, Enums.Operators.GreaterOrEqual)
        Assert.Equal(Date.FromFileTimeUtc(0), res.FirstNode.Properties("value"))
        res = New Wrappers.Restrictions.RestrictionBuilder
        res.BeginNot()
        res.AddPropExistsCompare(Tags.PR_SUBJECT)
        ' After BeginNot and a property-exists test, adding a date compare is refused with
        ' NotSupportedException.
        Assert.Throws(Of NotSupportedException)(Sub() res.AddDateCompare(Tags.PR_LAST_MODIFICATION_TIME, Date.Now, Enums.Operators.GreaterOrEqual))
    End Sub
End Class

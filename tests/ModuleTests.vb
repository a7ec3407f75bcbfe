Imports System.Security

' 014's classes that do not derive from System.Management.Automation (which Mono lacks): the props
' parser that Get-TrackingInfo and Export-TrackingTable read tracking tables with, and the
' credential cache that Show-CachedCredential lists.
Public Class ModuleTests

    ' A props file as the engine writes it (009 MapiSyncEngine.SetupAndLaneMonitor.vb), one line per AppendLine.
    Private Shared Function PropsText(newLine As String) As String
        ' Joins the lines with the given separator and adds one more at the end, so the parser
        ' sees a trailing line break in both CRLF and LF form. The hash lines mix letter case
        ' ("1F", "2a"), and the test expects them back as 31 and 42.
        Return String.Join(newLine, {
            "SourceStoreID      = 0f8fad5b-d9cb-469f-a165-70867728950e",
            "SourceStoreIDHash  = 1F",
            "SourceStoreType    = Mailbox",
            "SourceStoreName    = Box A",
            "SourceStoreX500    = /o=Org/cn=a",
            "SourceStoreServer  = mail.example.test",
            "TargetStoreID      = 7c9e6679-7425-40de-944b-e07fc1f90ae7",
            "TargetStoreIDHash  = 2a",
            "TargetStoreType    = PST",
            "TargetStoreName    = Old/ mail",
            "TargetStoreFile    = C:\pst\old.pst",
            "TargetStoreEntryID = 0001"}) & newLine
    End Function

    ''' <summary>
    ''' ParseProps reaches the converter through reflection. The assembly is loaded by name, and the
    ''' True argument makes GetType throw if the type is absent. The binding flags include
    ''' NonPublic, so a non-public constructor that takes the whole props text is also found.
    ''' </summary>
    Private Shared Function ParseProps(text As String) As Object
        Dim t = Reflection.Assembly.Load("MapiSyncPS").GetType("MapiSyncPS.TrackingTablePropsConverter", True)
        Return Activator.CreateInstance(t, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, {text}, Nothing)
    End Function

    ''' <summary>
    ''' GetField with no binding flags finds only public fields. A renamed field, or one turned into
    ''' a property, returns Nothing, and the test then fails with a null reference rather than an
    ''' assertion message.
    ''' </summary>
    Private Shared Function Field(obj As Object, name As String) As Object
        Return obj.GetType.GetField(name).GetValue(obj)
    End Function

    <Theory>
    <InlineData(vbCrLf)>
    <InlineData(vbLf)>
    Public Sub TrackingTablePropsConverter_ReadsEveryLine(newLine As String)
        Dim props = ParseProps(PropsText(newLine))

        ' The keys and the fields they fill differ. SourceStoreIDHash fills SourceStoreHash, and
        ' TargetStoreFile fills TargetStorePST. In the ToString name, the "/" of "Old/ mail"
        ' becomes "_".
        Assert.Equal(New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"), Field(props, "SourceStoreID"))
        Assert.Equal(31L, Field(props, "SourceStoreHash"))
        Assert.Equal("Mailbox", Field(props, "SourceStoreType"))
        Assert.Equal("Box A", Field(props, "SourceStoreName"))
        Assert.Equal("mail.example.test", Field(props, "SourceStoreServer"))
        Assert.Equal(42L, Field(props, "TargetStoreHash"))
        Assert.Equal("C:\pst\old.pst", Field(props, "TargetStorePST"))
        Assert.Equal("0001", Field(props, "TargetStoreEntryID"))
        ' The export file name of Export-TrackingTable.
        Assert.Equal("[Mailbox]Box A == [PST]Old_ mail", props.ToString)
    End Sub

    <Fact>
    Public Sub TrackingTablePropsConverter_PublicFoldersTakeFixedName()
        ' Uses LF-only lines, has no trailing break and omits most keys. For a PublicFolders
        ' source, the stored name "x" is ignored, and the type name takes its place in ToString.
        Dim props = ParseProps("SourceStoreType = PublicFolders" & vbLf & "SourceStoreName = x" & vbLf & "TargetStoreType = Mailbox" & vbLf & "TargetStoreName = B")
        Assert.Equal("[PublicFolders]PublicFolders == [Mailbox]B", props.ToString)
    End Sub

    ''' <summary>
    ''' Writes each entry as three strings with BinaryWriter's length prefixes: server, username,
    ''' password. There is no header or count, so two such buffers laid end to end still read as one
    ''' longer stream.
    ''' </summary>
    Private Shared Function CacheBytes(ParamArray entries As String()()) As Byte()
        Using ms As New MemoryStream, w As New BinaryWriter(ms, Encoding.UTF8)
            For Each e In entries
                w.Write(e(0)) : w.Write(e(1)) : w.Write(e(2))
            Next
            w.Flush()
            Return ms.ToArray
        End Using
    End Function

    <Fact>
    Public Sub CustomCredentialCache_AppendedEntriesReplaceEarlierOnes()
        ' The service appends an update to its cache file, so two caches in a row read as one.
        Dim first = CacheBytes({"srv1", "user1", "pw1"}, {"srv2", "user2", ""})
        Dim appended = CacheBytes({"SRV1", "user1b", "pw1b"}, {"srv3", "user3", "pw3"})
        Dim cache = CustomCredentialCache.Load(first.Concat(appended).ToArray)

        Assert.Equal(3, cache.Count)
        Dim entries = cache.ToDictionary(Function(e) e.Server.ToLower)
        Assert.Equal("user1b", entries("srv1").Username)
        Assert.Equal("pw1b", entries("srv1").Password)
        Assert.Equal("", entries("srv2").Password)
        Assert.Equal("user3", entries("srv3").Username)
    End Sub

    <Fact>
    Public Sub CustomCredentialCache_EmptyCacheHasNoEntries()
        ' An empty buffer gives an empty cache, not an exception.
        Assert.Equal(0, CustomCredentialCache.Load(New Byte() {}).Count)
    End Sub
End Class

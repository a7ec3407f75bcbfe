Imports System.Diagnostics
Imports System.Xml.Linq
Imports ServiceSettings
Imports XmlEventLogger

Public Class SettingsAndLoggingTests

    Public Enum Sources
        Main
    End Enum

    Public Class ProductSettings
        Inherits SettingsManager.UserAssemblyProductSettings

        Public Enum SettingNames
            TestValue
        End Enum
    End Class

    <Fact>
    Public Sub ValueWrittenIsReadThroughNewInstance()
        Dim first As New SyncServiceSettings()
        ' The old values are read through the untyped Value so the Finally block can restore them,
        ' since settings persist in a shared file beyond this run.
        Dim oldConcurrency = first.Value("MaxTaskConcurrency"), oldPort = first.Value("RpcPort")
        Try
            first.MaxTaskConcurrency = 7
            first.RpcPort = 51234
            ' A fresh instance sees what the first one wrote, so values are stored, not held per
            ' instance. RpcPort is a UShort, hence 51234US.
            Dim second As New SyncServiceSettings()
            Assert.Equal(7, second.MaxTaskConcurrency)
            Assert.Equal(51234US, second.RpcPort)
            Assert.Equal(7, second(SyncServiceSettings.SettingNames.MaxTaskConcurrency))
            ' The value stands in the machine-wide file that other processes read.
            Dim stored = XDocument.Load(SettingsManager.CustomSettings.SettingsFile).Root.Elements("Setting").Single(Function(e) e.@Name = "SyncService\MaxTaskConcurrency")
            ' The file stores the value as text, under a name prefixed with "SyncService\".
            Assert.Equal("7", stored.Value)
            ' A change made to the file from outside (another process) is seen by an existing instance.
            stored.Value = "9"
            stored.Document.Save(SettingsManager.CustomSettings.SettingsFile)
            Assert.Equal(9, first.MaxTaskConcurrency)
        Finally
            ' Restores through Value(name), which takes back whatever object was read before,
            ' including Nothing.
            first.Value("MaxTaskConcurrency") = oldConcurrency
            first.Value("RpcPort") = oldPort
        End Try
    End Sub

    <Fact>
    Public Sub DefaultComesBackWhereNothingIsStored()
        Dim settings As New SyncServiceSettings()
        ' A child named by a new GUID has nothing stored, so GetValue returns the default passed
        ' in (42).
        Dim child = settings.ChildSettings(Guid.NewGuid().ToString())
        Assert.Equal(42, child.GetValue("Missing", 42))
        ' The UShort default comes back converted to the requested Integer: 65535.
        Assert.Equal(65535, settings.GetValue(Of Integer)("NoSuchSetting" & Guid.NewGuid().ToString("N"), UShort.MaxValue))
        Dim old = settings.Value("WorkerProcessName")
        Try
            ' Storing Nothing clears the value, and the property falls back to its built-in
            ' default "MapiDataSync".
            settings.Value("WorkerProcessName") = Nothing
            Assert.Equal("MapiDataSync", New SyncServiceSettings().WorkerProcessName)
        Finally
            settings.Value("WorkerProcessName") = old
        End Try
    End Sub

    <Fact>
    Public Sub EverySettingNameHasAValue()
        Dim settings As New SyncServiceSettings()
        ' Every member of SettingNames yields a non-null Value, whether stored or defaulted.
        ' CheckServiceStatus comes back typed as Boolean, not as text.
        For Each n In [Enum].GetValues(GetType(SyncServiceSettings.SettingNames)).OfType(Of SyncServiceSettings.SettingNames)
            Assert.NotNull(settings.Value(n))
        Next
        Assert.IsType(Of Boolean)(settings.Value(SyncServiceSettings.SettingNames.CheckServiceStatus))
    End Sub

    <Fact>
    Public Sub ProductSettingsKeepNamedValues()
        Dim first As New ProductSettings()
        Try
            ' The enum member itself serves as the setting name. Storing Nothing in the Finally
            ' block clears it, so the later GetValue returns its default of 3.
            first.Value(ProductSettings.SettingNames.TestValue) = 1.5
            Assert.Equal(1.5, New ProductSettings().GetValue(ProductSettings.SettingNames.TestValue, 0.0))
        Finally
            first.Value(ProductSettings.SettingNames.TestValue) = Nothing
        End Try
        Assert.Equal(3, first.GetValue(ProductSettings.SettingNames.TestValue, 3))
    End Sub

    ''' <summary>
    ''' The log holds a run of E2ETraceEvent elements with no single root, so it cannot be loaded as
    ''' one document. It is split at each closing tag and each piece is parsed with the tag put
    ''' back. RemoveEmptyEntries drops the empty piece after the last tag.
    ''' </summary>
    Private Shared Function Entries(file As String) As List(Of XElement)
        Const endTag = "</E2ETraceEvent>"
        Return IO.File.ReadAllText(file).Split({endTag}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) XElement.Parse(s & endTag)).ToList()
    End Function

    <Fact>
    Public Sub LoggedEntryIsFoundInItsFile()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Try
            ' The size cap is 1 MB, and the listener array is empty. "TestLog" has no extension,
            ' and the file is found as "TestLog.svclog", with LogPath giving the folder.
            Dim logger As New EventLogger(Of Sources)(1024 * 1024, New FileInfo(Path.Combine(dir, "TestLog")), New TraceListener() {})
            logger.Log(TraceEventType.Warning, Sources.Main, "first entry", -1, False)
            ' A markup element is logged. Its stored ApplicationData is only its text, "second
            ' entry", without the tags.
            logger.Log(TraceEventType.Information, Sources.Main, <gray>second <cyan>entry</cyan></gray>)
            logger.Tracer(Sources.Main).TraceEvent(TraceEventType.Error, 5, "third entry")
            Assert.Equal(dir, logger.LogPath.FullName)
            Dim found = Entries(Path.Combine(dir, "TestLog.svclog"))
            Assert.Equal(3, found.Count)
            Assert.Equal("E2ETraceEvent", found(0).Name.LocalName)
            ' Elements are matched by LocalName because the entries carry a namespace.
            Dim sys = found(0).Elements.First(Function(e) e.Name.LocalName = "System")
            Assert.Equal("Main", sys.Elements.First(Function(e) e.Name.LocalName = "Source").@Name)
            Assert.Equal("Warning", sys.Elements.First(Function(e) e.Name.LocalName = "SubType").@Name)
            Assert.Equal("first entry", found(0).Elements.First(Function(e) e.Name.LocalName = "ApplicationData").Value)
            Assert.Equal("second entry", found(1).Elements.First(Function(e) e.Name.LocalName = "ApplicationData").Value)
            Assert.Equal("third entry", found(2).Elements.First(Function(e) e.Name.LocalName = "ApplicationData").Value)
        Finally
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LogPastItsSizeRollsOver()
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Try
            ' 40 entries of over 200 characters each exceed the 4096-byte cap several times. The
            ' test expects several files, each within the cap, the base name among them, and all
            ' 40 entries present across them.
            Dim logger As New EventLogger(Of Sources)(4096, New FileInfo(Path.Combine(dir, "Roll.svclog")))
            For i = 1 To 40
                logger.Log(TraceEventType.Information, Sources.Main, $"entry {i} {New String("x"c, 200)}")
            Next
            Dim files = Directory.GetFiles(dir, "*.svclog")
            Assert.True(files.Length > 1)
            Assert.Contains(Path.Combine(dir, "Roll.svclog"), files)
            Assert.All(files, Sub(f) Assert.True(New FileInfo(f).Length <= 4096))
            Assert.Equal(40, files.Sum(Function(f) Entries(f).Count))
        Finally
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub
End Class

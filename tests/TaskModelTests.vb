Imports System.Diagnostics
Imports MapiSyncTask

Public Class TaskModelTests

    ''' <summary>
    ''' Builds any MailboxDescriptor type with the same fields; the tests use it for
    ''' PublicFolderDescriptor and ArchiveDescriptor too. The Creds text is parsed on assignment,
    ''' and MailboxToMailboxComesBackEqual reads the password back as "p:w". So the colons after the
    ''' user part stay inside the password.
    ''' </summary>
    Private Shared Function Mailbox(Of T As {New, MailboxDescriptor})(address As String) As T
        Return New T With {.MailboxAddress = address, .AutoDiscoverHost = "mail.example.test", .ProfileTemplate = "tpl", .Creds = "NoEncryption:user@example.test:p:w"}
    End Function

    ''' <summary>
    ''' Sets every part of the task that RoundTrip later checks, so each of these must survive
    ''' serialization.
    ''' </summary>
    Private Shared Sub Fill(task As SyncTask, source As StoreDescriptor, target As StoreDescriptor)
        task.Source = source
        task.Target = target
        ' "1:" gives the queue position, and "=:" marks the merge option with no subfolders, as
        ' FolderSyncPairSpecParses shows. " == " separates the source path from the target path.
        task.StartingFolders.Add(CType("1:Inbox\Sub", FolderSyncPair))
        task.StartingFolders.Add(CType("2:=:Sent Items == Archive\Sent", FolderSyncPair))
        task.FolderExclusions.AddFilter("Deleted Items\Old")
        ' "rx:" marks a regular expression; the line above is a plain filter.
        task.FolderExclusions.AddFilter("rx:^Junk")
        task.FolderExclusions.AddExactPath("A\\B\C")
        ' The last argument is the item rights. RoundTrip expects "ASC ATM" for Inbox\Sub and
        ' "ATC" for any path matching ^Calendar.
        task.FolderSpecificRights.AddExactPath("Inbox\Sub", "\", "ASC ATC PPS", "ASC ATM")
        task.FolderSpecificRights.AddPathPattern("^Calendar", "OneWay", "ATC")
        task.SyncRights.Folders = "ASC ATC ASD RSFT PPT"
        task.SyncRights.Items = "ASC ATC ATM"
        task.SyncOptions.StartSyncOnOrAfter = New Date(2030, 1, 2)
        task.SyncOptions.FixCalendarItems = False
        task.SyncOptions.DisableTargetMapiHttp = True
        ' The later date is passed first. Only RangeTop is compared after the round trip.
        task.SyncOptions.ItemSyncRange = DateRangeOption.CreateDateInstance(New Date(2029, 12, 31), New Date(2020, 1, 1))
        task.SourceItemFilter.ItemProps.Add("PR_SUBJECT")
        task.SourceItemFilter.FilterScript = "$true"
        task.TargetItemFilter.FoldersExcluded = "^Junk"
        task.TargetItemFilter.AttachmentDataConversion = ItemFilter.AttachConvert.AsUtf8Text
    End Sub

    ''' <summary>
    ''' Serializes, reads back and serializes again, and requires identical bytes, so any field
    ''' written but read differently shows up here. It then spot-checks the type, ID, text form,
    ''' rights and exclusions set by Fill, and returns the copy for each test's own checks.
    ''' </summary>
    Private Shared Function RoundTrip(task As SyncTask) As SyncTask
        Dim first = task.ToStream().ToArray()
        Dim back = SyncTask.FromStream(New MemoryStream(first))
        Assert.Equal(first, back.ToStream().ToArray())
        Assert.Equal(task.GetType(), back.GetType())
        Assert.Equal(task.TaskID, back.TaskID)
        Assert.Equal(task.ToString(), back.ToString())
        Assert.Equal(2, back.FolderSpecificRights.Count)
        Assert.Equal("ASC ATM", back.FolderSpecificRights.ItemRightsFromPath("Inbox\Sub").ToString())
        Assert.Equal("ATC", back.FolderSpecificRights.ItemRightsFromPath("Calendar\X").ToString())
        Assert.True(back.FolderExclusions.PathMatchExact("A\\B\C"))
        Assert.Equal(task.SyncOptions.ItemSyncRange.RangeTop, back.SyncOptions.ItemSyncRange.RangeTop)
        Return back
    End Function

    <Fact>
    Public Sub MailboxToMailboxComesBackEqual()
        Dim task As New SyncTask(Of MailboxDescriptor, MailboxDescriptor)
        Fill(task, Mailbox(Of MailboxDescriptor)("a@example.test"), Mailbox(Of MailboxDescriptor)("b@example.test"))
        Dim back = RoundTrip(task)
        Assert.Equal("p:w", back.SourceOf(Of MailboxDescriptor)().Creds.Password)
        Assert.Equal(Security.FormattedEncryptionTypes.NoEncryption, back.Source.Creds.Encryption)
    End Sub

    <Fact>
    Public Sub MailboxToPstComesBackEqual()
        Dim task As New SyncTask(Of MailboxDescriptor, PstDescriptor)
        ' The password is set on the descriptor after an empty credential is attached. After the
        ' round trip, it comes back through the target's Creds.
        Dim pst As New PstDescriptor With {.PSTFile = New FileInfo("/tmp/x.pst"), .CreateIfNotExist = False, .Creds = New Security.FormattedCredential}
        pst.Password = "secret"
        Fill(task, Mailbox(Of MailboxDescriptor)("a@example.test"), pst)
        Dim back = RoundTrip(task)
        Assert.Equal("secret", back.TargetOf(Of PstDescriptor)().Creds.Password)
        Assert.Equal("Mailbox-to-PST", back.TaskTypeString)
    End Sub

    <Fact>
    Public Sub PublicFolderToMailboxComesBackEqual()
        Dim task As New SyncTask(Of PublicFolderDescriptor, MailboxDescriptor)
        Fill(task, Mailbox(Of PublicFolderDescriptor)("pf@example.test"), Mailbox(Of MailboxDescriptor)("b@example.test"))
        RoundTrip(task)
    End Sub

    <Fact>
    Public Sub PstToPstIsRefused()
        Dim task As New SyncTask(Of PstDescriptor, PstDescriptor)
        Dim pst = Function() New PstDescriptor With {.PSTFile = New FileInfo("/tmp/x.pst")}
        task.Source = pst()
        task.Target = pst()
        ' A PST-to-PST task fails with NotSupportedException somewhere in the write-then-read
        ' inside the lambda.
        Assert.Throws(Of NotSupportedException)(Function() SyncTask.FromStream(task.ToStream()))
    End Sub

    <Fact>
    Public Sub ServiceTaskItemComesBackEqualThroughItsSerializer()
        Dim task As New SyncTask(Of MailboxDescriptor, ArchiveDescriptor)
        Fill(task, Mailbox(Of MailboxDescriptor)("a@example.test"), Mailbox(Of ArchiveDescriptor)("a@example.test"))
        Dim item As New ServiceTaskItem With {.TaskName = "t", .State = ServiceTaskItem.WorkStatus.CompletedSuccess,
            .Created = New Date(2024, 1, 1), .Started = New Date(2024, 1, 2), .StartOnOrAfter = New Date(2024, 1, 3),
            .QueuePosition = 4, .SessionID = Guid.NewGuid(), .SyncTask = task, .ResetCount = 1, .StalledRestartCount = 6,
            .CompletedStats = New ServiceTaskItem.TaskCompleteStats With {.TotalItemsProcessed = 9, .TargetItemModifySkippedDeniedBySyncOption = 3}}
        ' Uses the descriptor's serializer, the one the object store applies to queue rows. Again
        ' it requires identical bytes on a second pass.
        Dim serializer = ServiceTaskItem.Descriptor.Serializer
        Dim bytes = serializer.ToBytes(item)
        Dim back = serializer.FromBytes(bytes)
        Assert.Equal(bytes, serializer.ToBytes(back))
        Assert.Equal(ServiceTaskItem.WorkStatus.CompletedSuccess, back.State)
        Assert.Equal(item.SessionID, back.SessionID)
        Assert.Equal(task.TaskID, back.SyncTask.TaskID)
        Assert.Equal(3, back.CompletedStats.TargetItemModifySkippedDeniedBySyncOption)
        Assert.Equal(6, back.StalledRestartCount)
    End Sub

    <Fact>
    Public Sub FolderSyncPairSpecParses()
        ' The surrounding quotes are stripped. "12:" sets the position, and "=:" gives
        ' MergeWithTarget with Subfolders False.
        Dim pair = CType("'12:=:Inbox\Sub == Archive\Old'", FolderSyncPair)
        Assert.Equal(12, pair.QueuePosition)
        Assert.False(pair.Subfolders)
        Assert.Equal("Inbox\Sub", pair.SourceFolderPath)
        Assert.Equal("Archive\Old", pair.TargetFolderPath)
        Assert.Equal(FolderSyncPair.FolderCreateOptions.MergeWithTarget, pair.TargetFolderOption)
        ' "////:" sets "/" as the delimiter and turns Subfolders on. With a single path, the
        ' target path is that path, and its option is CreateFullPath.
        pair = CType("////:Inbox/Sub", FolderSyncPair)
        Assert.True(pair.Subfolders)
        Assert.Equal("/", pair.PathDelimiter)
        Assert.Equal("Inbox/Sub", pair.TargetFolderPath)
        Assert.Equal("CreateFullPath", pair.TargetFolderOption.ToString())
    End Sub

    <Fact>
    Public Sub FolderSyncPairAddedByPathsSplitsAtBackslash()
        Dim pairs As New FolderSyncPairs
        ' Adding a pair by two paths takes the backslash as delimiter.
        pairs.Add("Inbox\Sub", "Archive\Sub")
        Assert.Equal("\", pairs.First().PathDelimiter)
    End Sub

    <Fact>
    Public Sub PairWithoutPositionIsAppendedAfterTheLastPosition()
        Dim pairs As New FolderSyncPairs
        ' A pair without a position is numbered after the highest one, so "Notes" gets 3.
        pairs.Add({CType("1:Inbox", FolderSyncPair), CType("2:Sent", FolderSyncPair), CType("Notes", FolderSyncPair)})
        Assert.Equal({1, 2, 3}, pairs.Select(Function(p) p.QueuePosition))
    End Sub

    <Fact>
    Public Sub ExactExclusionCoversSubfoldersButNotASiblingWithALongerName()
        Dim filters As New FolderFilters
        ' An exact path matches itself and its children by whole segments: "Inbox\Old\2020"
        ' matches, but "Inbox\Older" does not.
        filters.AddExactPath("Inbox\Old")
        Assert.True(filters.PathMatchSelfOrChildren("Inbox\Old\2020"))
        Assert.False(filters.PathMatchSelfOrChildren("Inbox\Older"))
        ' Both the delimiter form and the "rx:" form can be removed by the same text they were
        ' added with; RemoveFilter returns True when it finds one.
        For Each f In {"////:Inbox/Old", "rx:^Inbox\\Old$"}
            filters.AddFilter(f)
            Assert.True(filters.RemoveFilter(f))
        Next
    End Sub

    <Theory>
    <InlineData("ASC ATC ASD ATD ASM ATM PPLM")>
    <InlineData("ASC ASD RSFT PPS")>
    <InlineData("ATC ATD RTFS PPT")>
    <InlineData("RSFT RTFS")>
    <InlineData("NONE")>
    Public Sub AllowedFolderActionsTextAndBitMaskAgree(text As String)
        ' Text to mask to text must give the same string, and so must a second parse of that
        ' string, for each case including NONE.
        Dim fromText = CType(text, AllowedFolderActions)
        Dim fromMask = AllowedFolderActions.FromBitMask(fromText.ToBitMask())
        Assert.Equal(fromText.ToString(), fromMask.ToString())
        Assert.Equal(fromText.ToString(), CType(fromMask.ToString(), AllowedFolderActions).ToString())
    End Sub

    <Theory>
    <InlineData("ATD RSFT")>
    <InlineData("RTFS ASD")>
    Public Sub AllowedFolderActionsRefuseWhatTheBitMaskCannotHold(text As String)
        ' These cross ATD with RSFT and ASD with RTFS, which is refused with FormatException. The
        ' other order, ASD with RSFT or ATD with RTFS, parses above.
        Assert.Throws(Of FormatException)(Function() CType(text, AllowedFolderActions))
    End Sub

    <Fact>
    Public Sub RuleAddedWithoutRightsIsSavedAndLoaded()
        Dim rights As New AllowedActionsCollection
        ' A rule given only a pattern, with no rights, is still written and read back, and still
        ' matches.
        rights.AddPathPattern("^Calendar")
        Dim back As New AllowedActionsCollection
        back.LoadFromStream(New MemoryStream(rights.ToStream().ToArray()))
        Assert.True(back.ContainsMatchingPath("Calendar\X"))
    End Sub

    <Fact>
    Public Sub WorkStatesAreOrderedAsTheCallersCompareThem()
        ' Callers compare work states with < and >, so these orderings must hold. Every finished
        ' state sorts above Complete.
        Assert.True(ServiceTaskItem.WorkStatus.NotStarted <= ServiceTaskItem.WorkStatus.Created AndAlso ServiceTaskItem.WorkStatus.Reset <= ServiceTaskItem.WorkStatus.Created AndAlso ServiceTaskItem.WorkStatus.Queued <= ServiceTaskItem.WorkStatus.Created)
        Assert.True(ServiceTaskItem.WorkStatus.Created < ServiceTaskItem.WorkStatus.Starting AndAlso ServiceTaskItem.WorkStatus.InProcess < ServiceTaskItem.WorkStatus.Paused)
        Assert.True(ServiceTaskItem.WorkStatus.Paused < ServiceTaskItem.WorkStatus.Complete_NoChanges AndAlso ServiceTaskItem.WorkStatus.DeadException < ServiceTaskItem.WorkStatus.Complete)
        For Each finished In {ServiceTaskItem.WorkStatus.CompletedSuccess, ServiceTaskItem.WorkStatus.CompletedIncompleteUserCancelled, ServiceTaskItem.WorkStatus.CompletedIncompleteTemporaryError, ServiceTaskItem.WorkStatus.CompletedHasUnscannedContent, ServiceTaskItem.WorkStatus.Failed, ServiceTaskItem.WorkStatus.aborted_by_user}
            Assert.True(finished > ServiceTaskItem.WorkStatus.Complete)
        Next
        ' The text forms of these StoreTypes differ from the member names used in code.
        Assert.Equal("Archive", SyncTask.StoreTypes.ArchiveMailbox.ToString())
        Assert.Equal("Mailbox", SyncTask.StoreTypes.ExchangeServer.ToString())
    End Sub

    <Fact>
    Public Sub AnotherProcessEnvironmentIsRead()
        ' Starts "sleep 5" with one extra variable. Reading is retried up to 50 times at 100 ms
        ' each, about 5 seconds, before the process is killed.
        Dim info As New ProcessStartInfo("sleep", "5") With {.UseShellExecute = False}
        info.EnvironmentVariables("HttpRPCPort") = "4711"
        Using p = Process.Start(info)
            ' Until the child has replaced the forked image, /proc shows the parent's environment.
            Dim vars = ProcessEnvironmentTable.TryReadEnvironmentVariables(p)
            For i = 1 To 50
                If vars.ContainsKey("HttpRPCPort") Then Exit For
                Threading.Thread.Sleep(100)
                vars = ProcessEnvironmentTable.TryReadEnvironmentVariables(p)
            Next
            p.Kill()
            Assert.True(vars.ContainsKey("HttpRPCPort"))
            Assert.Equal("4711", vars("HttpRPCPort"))
            ' A missing name gives Nothing through the indexer instead of throwing.
            Assert.Null(vars("NoSuchVariable"))
        End Using
    End Sub

    <Fact>
    Public Sub FolderStatisticsCountPerFolder()
        Dim stats As New FolderStatistics
        ' One increment followed by two DecrementToZero calls leaves 0, not -1. "INBOX" reaches
        ' the same counters as "Inbox", so c sees 7, and an unused folder such as "Sent" reads 0.
        Dim c = stats.Stat("Inbox").ItemCounters
        c.Increment(FolderStatistics.ItemStats.ItemsInProgress)
        c.DecrementToZero(FolderStatistics.ItemStats.ItemsInProgress)
        c.DecrementToZero(FolderStatistics.ItemStats.ItemsInProgress)
        stats.Stat("INBOX").ItemCounters.SetCounter(FolderStatistics.ItemStats.ItemsSourceFolder, 7)
        Assert.Equal(0, c.Counter(FolderStatistics.ItemStats.ItemsInProgress))
        Assert.Equal(7, c.Counter(FolderStatistics.ItemStats.ItemsSourceFolder))
        Assert.Equal(0, stats.Stat("Sent").ItemCounters.Counter(FolderStatistics.ItemStats.ItemsSourceFolder))
    End Sub
End Class

Imports System.Data.NoSQL.ObjectStore

''' <summary>
''' Each test object gets its own temp folder in _dir, and Dispose deletes it. xUnit builds a new
''' instance for every test, so stores made by different tests never share files.
''' </summary>
Public Class ObjectStoreTests
  Implements IDisposable

  Public Enum JobState As Byte
    Waiting = 1
    Running = 2
  End Enum

  Public Class Job
    Public Name As String
    Public Priority As Integer
    Public State As JobState
    Public Key As Byte()
  End Class

  ''' <summary>
  ''' Maps the State member to a Byte column by a plain cast, so the stored value is the enum's
  ''' number. MemberName ties the converter to the member "State".
  ''' </summary>
  Public Class StateConverter
    Inherits MemberValueConverter(Of JobState, Byte)
    Public Overrides ReadOnly Property MemberName As String
      Get
        Return "State"
      End Get
    End Property
    Public Overrides Function ConvertTo(value As JobState) As Byte
      Return CByte(value)
    End Function
    Protected Overrides Function ConvertFrom(value As Byte) As JobState
      Return CType(value, JobState)
    End Function
  End Class

  ''' <summary>
  ''' Writes Name, Priority, the State byte, then the key's length and its bytes; FromBytes reads
  ''' them back in that same order. A Nothing Key is written as length 0 and comes back as an empty
  ''' array, not Nothing. Changing the order on one side only makes existing rows unreadable.
  ''' </summary>
  Public Class JobSerializer
    Inherits ObjectSerializer(Of Job)
    Public Overrides Function ToBytes(obj As Job) As Byte()
      Using ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(obj.Name) : w.Write(obj.Priority) : w.Write(CByte(obj.State))
        w.Write(If(obj.Key, {}).Length) : w.Write(If(obj.Key, {}))
        Return ms.ToArray
      End Using
    End Function
    Public Overrides Function FromBytes(bytes As Byte()) As Job
      Using r As New BinaryReader(New MemoryStream(bytes))
        Return New Job With {.Name = r.ReadString, .Priority = r.ReadInt32, .State = CType(r.ReadByte, JobState), .Key = r.ReadBytes(r.ReadInt32)}
      End Using
    End Function
  End Class

  Public Class JobDescriptor
    Inherits ObjectDescriptor(Of Job)
    Public Sub New(uniqueKey As Boolean)
      ' Name, Priority and State are the columns that filters and groupings below refer to. Key
      ' becomes a unique member only when uniqueKey is True; ByteArrayKeyStaysUniquePerValue
      ' relies on that so that adding the same key updates the row in place.
      MyBase.New({"Name", "Priority", "State"}, False)
      If uniqueKey Then SetUniqueMembers("Key")
      AddMemberConverter(New StateConverter)
      Serializer = New JobSerializer
    End Sub
  End Class

  Public Class JobWithoutPriorityDescriptor
    Inherits ObjectDescriptor(Of Job)
    Public Sub New()
      MyBase.New({"Name", "State"}, False)
      ' Adds an alteration naming Priority with Nothing. RemovedColumnLeavesTheOtherColumns opens
      ' a table first built with Priority through this descriptor and expects its rows, and the
      ' Name and State columns, to stay queryable.
      ColumnAlterations.Add(New ColumnAlteration("Priority", Nothing))
      AddMemberConverter(New StateConverter)
      Serializer = New JobSerializer
    End Sub
  End Class

  ''' <summary>
  ''' The "N" format gives the GUID as 32 hex digits with no dashes, so every instance gets a fresh
  ''' folder name.
  ''' </summary>
  Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ostest_" & Guid.NewGuid.ToString("N"))

  Private Function NewJob(name As String, priority As Integer, Optional state As JobState = JobState.Waiting, Optional key As Byte() = Nothing) As Job
    Return New Job With {.Name = name, .Priority = priority, .State = state, .Key = key}
  End Function

  <Fact>
  Public Sub StoreKeepsTakesAndCountsItems()
    ' The third argument is the password; Nothing opens the store without one, as
    ' WrongPasswordFailsInTheConstructor contrasts.
    Using store As New ObjectStore("TaskQueue", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Queue", New JobDescriptor(False))
        Dim idA = tbl.AddOrUpdate(NewJob("a", 1))
        Dim idB = tbl.AddOrUpdate(NewJob("b", 5))
        Assert.NotEqual(Guid.Empty, idA)
        Assert.Equal(2L, tbl.Count)
        Assert.True(tbl.Contains(idB))
        Assert.Equal("b", tbl(idB).Name)

        Dim seen As New List(Of String)
        ' ProcessItems calls the delegate for each row matching the filter, with @p bound from the
        ' name/value tuple. Only "b" (priority 5) passes Priority > 2.
        tbl.ProcessItems(Sub(objID As Guid, obj As Job, tag As Object, ByRef cancel As Boolean) seen.Add(obj.Name), "Priority > @p", ("p", 2))
        Assert.Equal({"b"}, seen.ToArray)
        ' A placeholder may stand twice for one parameter.
        Assert.Equal(1L, tbl.Count("Priority > @p and Priority < @p + 10", ("p", 2)))

        ' TakeOneItem removes the matching row as it returns it, which is why the count drops to 1
        ' and idA is no longer contained.
        Dim taken = tbl.TakeOneItem("Name = @n", ("n", "a"))
        Assert.Equal(idA, taken.Value.ObjID)
        Assert.Equal(1L, tbl.Count)
        Assert.False(tbl.Contains(idA))
      End Using
    End Using
    ' The store opens again with its table and item.
    Using store As New ObjectStore("TaskQueue", _dir, Nothing)
      Assert.True(File.Exists(Path.Combine(_dir, "TaskQueue.obs")))
      Assert.NotEqual(0UL, store.IdentityHash)
      ' CreateTable on a name that already exists opens the stored table rather than an empty one,
      ' so the one item left from before is counted.
      Using tbl = store.CreateTable(Of Job)("Queue", New JobDescriptor(False))
        Assert.Equal(1L, tbl.Count)
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub WrongPasswordFailsInTheConstructor()
    Using store As New ObjectStore("plain", _dir, Nothing)
    End Using
    ' Opening a store made without a password, but now giving one, must throw. The Dispose call
    ' closes the store should the constructor succeed.
    Assert.ThrowsAny(Of Exception)(Sub() Call New ObjectStore("plain", _dir, "secret").Dispose())
    ' A file that is not readable as a plain store (as one under a password) fails without one.
    File.WriteAllBytes(Path.Combine(_dir, "locked.obs"), Enumerable.Range(0, 4096).Select(Function(i) CByte((i * 7 + 3) Mod 256)).ToArray)
    Assert.ThrowsAny(Of Exception)(Sub() Call New ObjectStore("locked", _dir, Nothing).Dispose())
  End Sub

  <Fact>
  Public Sub ByteArrayKeyStaysUniquePerValue()
    Using store As New ObjectStore("keys", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Keyed", New JobDescriptor(True))
        For i = 1 To 3
          ' The three keys differ only in their first byte. The lookups below pass a new array, so
          ' keys match by content, not by array identity.
          tbl.AddOrUpdate(NewJob("k" & i, i, key:={CByte(i), 9, 9}))
        Next
        Assert.Equal(3L, tbl.Count)
        Dim hit = tbl.GetItems("Key = @k", ("k", New Byte() {2, 9, 9}))
        Assert.Equal("k2", Assert.Single(hit).Value.Name)
        ' The same key again updates its row.
        tbl.AddOrUpdate(NewJob("k2 again", 7, key:={2, 9, 9}))
        Assert.Equal(3L, tbl.Count)
        Assert.Equal("k2 again", tbl.GetItems("Key = @k", ("k", New Byte() {2, 9, 9})).Single.Value.Name)
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub RemovedColumnLeavesTheOtherColumns()
    Using store As New ObjectStore("alter", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Jobs", New JobDescriptor(False))
        tbl.AddOrUpdate(NewJob("a", 1, JobState.Running))
        tbl.AddOrUpdate(NewJob("b", 2))
      End Using
    End Using
    Using store As New ObjectStore("alter", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Jobs", New JobWithoutPriorityDescriptor)
        Assert.Equal(2L, tbl.Count)
        ' The parameter is passed as the enum, while the column holds the converted byte.
        Assert.Equal("a", tbl.GetItems("State = @State", ("State", JobState.Running)).Single.Value.Name)
        Assert.Equal("b", tbl.GetItems("Name = @n", ("n", "b")).Single.Value.Name)
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub CountOfGroupsByMember()
    Using store As New ObjectStore("groups", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Jobs", New JobDescriptor(False))
        tbl.AddOrUpdate(NewJob("a", 1, JobState.Waiting))
        tbl.AddOrUpdate(NewJob("b", 1, JobState.Running))
        tbl.AddOrUpdate(NewJob("c", 2, JobState.Waiting))
        ' "state" in lower case still finds the State column. Each group's Values(0) holds the
        ' grouped value and Count holds its rows: Waiting covers a and c (2), Running covers b
        ' (1).
        Dim byState = tbl.CountOf("state", "state").ToDictionary(Function(g) CType(g.Values(0), JobState), Function(g) g.Count)
        Assert.Equal(2L, byState(JobState.Waiting))
        Assert.Equal(1L, byState(JobState.Running))
        Dim byPriority = tbl.CountOf("Priority", "Priority").ToDictionary(Function(g) CInt(g.Values(0)), Function(g) g.Count)
        Assert.Equal(2L, byPriority(1))
        Assert.Equal(1L, byPriority(2))
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub IndexedValuesAreFilledFromTheirColumns()
    Using store As New ObjectStore("values", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Jobs", New JobDescriptor(False))
        tbl.AddOrUpdate(NewJob("a", 1))
        tbl.AddOrUpdate(NewJob("b", 5))
        ' Only the named indexed columns are filled in on the returned objects. The order is not
        ' fixed, so it is sorted before comparing.
        Assert.Equal({1, 5}, tbl.IterateIndexedValues({"Priority"}).Select(Function(j) j.Priority).OrderBy(Function(p) p).ToArray)
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub ThreadsShareOneStore()
    Using store As New ObjectStore("threads", _dir, Nothing)
      Using tbl = store.CreateTable(Of Job)("Jobs", New JobDescriptor(False))
        ' Four threads each add ten jobs to the same table, with priorities 1 to 10. That gives 40
        ' rows in total and exactly one row per thread at priority 3.
        Dim workers = Enumerable.Range(0, 4).Select(Function(n) New Threading.Thread(
          Sub()
            For i = 1 To 10
              tbl.AddOrUpdate(NewJob($"t{n}-{i}", i))
            Next
          End Sub)).ToArray
        For Each w In workers : w.Start() : Next
        For Each w In workers : w.Join() : Next
        Assert.Equal(40L, tbl.Count)
        Assert.Equal(4, tbl.GetItems("Priority = @p", ("p", 3)).Count)
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Errors are swallowed, so a file still held open does not fail the test run.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      Directory.Delete(_dir, True)
    Catch
    End Try
  End Sub
End Class

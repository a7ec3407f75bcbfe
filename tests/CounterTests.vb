Imports ProgressAndPerformanceManger

''' <summary>
''' Counters and messengers are addressed by enum values. Two instances got from one manager for the
''' same enum share their values.
''' </summary>
Public Class CounterTests
    Public Enum TestCounters
        First
        Second
    End Enum

    ''' <summary>
    ''' Gives a counter name a negative value, to check that a counter at -1 is kept apart from the
    ''' others.
    ''' </summary>
    Public Enum SignedCounters
        Below = -1
        Zero
        Above
    End Enum

    <Fact>
    Public Sub ValueSetThroughOneInstanceIsReadThroughAnother()
        Dim mgr As New CounterAndMessengerManager()
        Dim writer = mgr.GetCounter(Of TestCounters)(False)
        writer.SetCounter(TestCounters.Second, 7)
        writer.IncrementCounter(TestCounters.Second, 5)
        Dim reader = mgr.GetCounter(Of TestCounters)(False)
        ' Set to 7 and then incremented by 5 through the writer, so the second instance reads 12.
        Assert.Equal(12, reader.CounterOf(Of Integer)(TestCounters.Second))
        Assert.Contains(mgr, Function(i) i.AsCounter IsNot Nothing AndAlso i.InstanceTypeName = NameOf(TestCounters))
    End Sub

    <Fact>
    Public Sub CounterNamedByANegativeEnumValueKeepsItsValue()
        Dim counters = New CounterAndMessengerManager().GetCounter(Of SignedCounters)(False)
        counters.SetCounter(SignedCounters.Below, 3)
        counters.IncrementCounter(SignedCounters.Below, 4)
        ' 3 set plus 4 added gives 7, held under the -1 name like any other counter.
        Assert.Equal(7, counters.CounterOf(Of Integer)(SignedCounters.Below))
    End Sub

    <Fact>
    Public Sub MessengerInitialisesAndCarriesAMessageToAnotherInstance()
        Dim mgr As New CounterAndMessengerManager()
        Dim writer = mgr.GetMessenger(Of TestCounters)(False)
        ' The messages are initialised before the first SetMessage call.
        writer.InitializeMessages()
        writer.SetMessage(TestCounters.Second, "hello")
        Dim reader = mgr.GetMessenger(Of TestCounters)(False)
        Assert.Equal("hello", reader(TestCounters.Second).Text)
        ' A message that was never set reads back with length 0.
        Assert.Equal(0, reader(TestCounters.First).Length)
        ' The manager lists its instances. The messenger is listed under the enum's name with
        ' ProcessID 0.
        Assert.Contains(mgr, Function(i) i.AsMessenger IsNot Nothing AndAlso i.InstanceTypeName = NameOf(TestCounters) AndAlso i.ProcessID = 0)
    End Sub
End Class

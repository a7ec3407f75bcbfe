Imports ProgressAndPerformanceManger

Public Class CounterTests
    Public Enum TestCounters
        First
        Second
    End Enum

    <Fact>
    Public Sub ValueSetThroughOneInstanceIsReadThroughAnother()
        Dim mgr As New CounterAndMessengerManager()
        Dim writer = mgr.GetCounter(Of TestCounters)(False)
        writer.SetCounter(TestCounters.Second, 7)
        writer.IncrementCounter(TestCounters.Second, 5)
        Dim reader = mgr.GetCounter(Of TestCounters)(False)
        Assert.Equal(12, reader.CounterOf(Of Integer)(TestCounters.Second))
    End Sub
End Class

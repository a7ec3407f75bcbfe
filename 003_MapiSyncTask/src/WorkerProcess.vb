''' <summary>
''' Holds a task Guid together with an integer PID, as two public fields.
''' </summary>
Public Class WorkerProcess
	Public TaskID As Guid
	Public PID As Integer
End Class

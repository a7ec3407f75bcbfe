' Client for the local sync service's HTTP RPC endpoint, which connects with the AuthID
' environment variable and reconnects when the auth token has expired or is missing.
' IncrementDataProcessed reports processed bytes to the service, then blocks on a named system
' event until processing may continue, and logs long waits. Disposal disconnects, closes the event
' and sets a flag that lets a pending wait end.
Imports HttpRPC
Imports ServiceSettings
Imports System.Threading
Imports XmlEventLogger

Public Class RpcToSvc
	Inherits HttpRpcClient
	Implements IDisposable

	Private _cancelDelay As CancellationToken
	Private _logger As EventLogger(Of EventSources)
	Private _dataThrottleEvent As EventWaitHandle

	Public Sub New(settings As SyncServiceSettings, logger As EventLogger(Of EventSources))
		MyBase.New(".", settings.RpcPort, "mapisyncsvc")
		Me._logger = logger
		' OpenExisting throws if no event with this name exists, so another process must create it
		' before this client is constructed.
		Me._dataThrottleEvent = EventWaitHandle.OpenExisting("SuperExMerge-DataThrottlingManager-Event")
	End Sub

	Public Function ConnectToSvc() As Boolean
		Return Me.Connect(System.Environment.GetEnvironmentVariable("AuthID"), False)
	End Function

	''' <summary>
	''' Both flags are set and passed on to the base handler after a fresh Connect, so that the
	''' failed call is retried with the new token.
	''' </summary>
	Protected Overrides Sub onAuthTokenExpired(ByRef suppressException As Boolean, ByRef retryRequest As Boolean)
		suppressException = True

		retryRequest = True
		Me.ConnectToSvc()
		MyBase.onAuthTokenExpired(suppressException, retryRequest)
	End Sub

	Protected Overrides Sub onAuthTokenNotFound(ByRef suppressException As Boolean, ByRef retryRequest As Boolean)
		suppressException = True
		retryRequest = True
		Me.ConnectToSvc()
		MyBase.onAuthTokenNotFound(suppressException, retryRequest)

	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	''' <summary>
	''' In the normal case the loop body runs once, because every path that completes the Try
	''' reaches Exit While. Only the two auth-token exceptions restart it, and they re-send the
	''' increment after the hooks above have reconnected.
	''' </summary>
	Public Sub IncrementDataProcessed(ByVal size As UInt64)
		While (True)
			Try
				Dim result = CDbl(Me.[Get]("IncrementDataProcessed", size))

				Dim waitStart = DateTime.Now
				' A zero timeout only tests the event: if it is unset, processing is throttled, so
				' the warning is logged once before blocking.
				If (Not Me._dataThrottleEvent.WaitOne(0)) Then
					Me._logger.Log(TraceEventType.Warning, EventSources.Main, "Processing is being throttled and will resume when the processed amount goes below the maximum...", -1, False)
				End If
				' Waits in five-second slices so that disposal is noticed between them. Once the
				' event has been disposed, its ObjectDisposedException is caught below and also
				' ends the loop.
				Do Until Me._dataThrottleEvent.WaitOne(5000)
					If disposedValue Then
						Exit While
					End If
				Loop
				Dim timeBlocked = DateTime.Now.Subtract(waitStart)
				' For example, a 90-second block is over 60 seconds and is logged as 1.50 minutes;
				' blocks of 5 seconds or less are not logged.
				If (timeBlocked.TotalSeconds > 5) Then
					Dim msg = ""
					If (timeBlocked.TotalSeconds > 3600) Then

						msg = String.Format("{0:N2} hours", timeBlocked.TotalSeconds / 3600)
					ElseIf (timeBlocked.TotalSeconds > 60) Then

						msg = String.Format("{0:N2} minutes", timeBlocked.TotalSeconds / 60)
					Else
						msg = String.Format("{0:N2} seconds", timeBlocked.TotalSeconds)
					End If
					Me._logger.Log(TraceEventType.Warning, EventSources.Main, String.Format("Processing encountered a micro-delay of {0} due to license throttling.", msg), -1, False)
				End If

			Catch yerror As RpcAuthTokenExpiredException
				Continue While
			Catch nfError As RpcAuthTokenNotFoundException
				Continue While
			Catch odError As ObjectDisposedException When Me.disposedValue
				Exit While
			Catch thisError As Exception
				' Any other exception is appended to a text file in the application folder and
				' then swallowed, and the increment is not retried.
				System.IO.File.AppendAllText($"{My.Application.Info.DirectoryPath}\UnhandledExceptions.txt", $"{(Now.ToString("s") & ":: " & Process.GetCurrentProcess().ProcessName)} - Current Method: RpcToSvc.IncrementDataProcessed{vbCrLf & vbTab & thisError.ToString() & vbCrLf & vbCrLf & vbCrLf}")
			End Try
			Exit While
		End While

		Return
	End Sub

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' The flag is set before the event is disposed, so a thread blocked in
		' IncrementDataProcessed treats the resulting ObjectDisposedException as shutdown.
		If Not Me.disposedValue Then
			If disposing Then
				Try
					Me.Disconnect()
				Catch ex As Exception

				End Try
				Me.disposedValue = True
				Me._dataThrottleEvent.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub

#End Region

End Class

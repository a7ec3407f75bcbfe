Imports System.IO
Imports System.Xml.Linq

Namespace XmlEventLogger

    ''' <summary>
    ''' A program's log: each entry is written to a .svclog file as an E2ETraceEvent by
    ''' System.Diagnostics.XmlWriterTraceListener, and passed to the further listeners given. Each
    ''' entry is on disk when Log returns, so other processes read the file while it grows. When an
    ''' entry would take the file past its size, the file is first renamed to
    ''' "{yyyyMMdd-HHmmss-fff}[-n]-{name}.svclog" in the same folder and a new file is begun.
    ''' </summary>
    Public Class EventLogger(Of TEnum)

        Private ReadOnly _maxSize As Long
        Private ReadOnly _file As FileInfo
        Private ReadOnly _buffer As New MemoryStream
        Private ReadOnly _xml As XmlWriterTraceListener
        Private ReadOnly _listeners As TraceListener()
        Private ReadOnly _lock As New Object

        ''' <param name="logFile">The log file; .svclog is added to a name that lacks it.</param>
        Public Sub New(maxSizeBytes As Long, logFile As FileInfo, Optional listeners As TraceListener() = Nothing)
            _maxSize = maxSizeBytes
            _file = If(logFile.Extension.Equals(".svclog", StringComparison.OrdinalIgnoreCase), logFile, New FileInfo(logFile.FullName & ".svclog"))
            _file.Directory.Create()
            _xml = New XmlWriterTraceListener(_buffer)
            _listeners = If(listeners, New TraceListener() {})
        End Sub

        ''' <summary>
        ''' The folder of the log file.
        ''' </summary>
        Public ReadOnly Property LogPath As DirectoryInfo
            Get
                Return _file.Directory
            End Get
        End Property

        ''' <param name="flag">Asks for the entry to be kept at once. Every entry is written through
        ''' when Log returns, so it changes nothing here.</param>
        Public Sub Log(type As TraceEventType, source As TEnum, message As String, Optional eventId As Integer = 0, Optional flag As Boolean = False)
            Write(source.ToString, type, eventId, message)
        End Sub

        ''' <summary>
        ''' Logs the text of the element; its tags (colours) are left out.
        ''' </summary>
        Public Sub Log(type As TraceEventType, source As TEnum, message As XElement, Optional eventId As Integer = 0, Optional flag As Boolean = False)
            Write(source.ToString, type, eventId, message.Value)
        End Sub

        ''' <summary>
        ''' A trace source named after source whose events go to this log.
        ''' </summary>
        Public Function Tracer(source As TEnum) As TraceSource
            Dim ts As New TraceSource(source.ToString, SourceLevels.All)
            ts.Listeners.Clear()
            ts.Listeners.Add(New Forwarder(Me))
            Return ts
        End Function

        Private Sub Write(source As String, type As TraceEventType, eventId As Integer, message As String)
            SyncLock _lock
                Dim cache As New TraceEventCache
                _buffer.SetLength(0)
                _xml.TraceEvent(cache, source, type, eventId, message)
                _xml.Flush()
                _file.Refresh()
                If _file.Exists AndAlso _file.Length > 0 AndAlso _file.Length + _buffer.Length > _maxSize Then
                    Dim rolled As String, n = 0
                    Do
                        rolled = Path.Combine(_file.DirectoryName, $"{Date.Now:yyyyMMdd-HHmmss-fff}{If(n > 0, $"-{n}", "")}-{_file.Name}")
                        n += 1
                    Loop While File.Exists(rolled)
                    Try
                        File.Move(_file.FullName, rolled)
                    Catch ex As IOException
                    End Try
                End If
                Using fs As New FileStream(_file.FullName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete)
                    _buffer.WriteTo(fs)
                End Using
                For Each l In _listeners
                    l.TraceEvent(cache, source, type, eventId, message)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Passes a trace source's events to the log.
        ''' </summary>
        Private Class Forwarder
            Inherits TraceListener

            Private ReadOnly _logger As EventLogger(Of TEnum)

            Public Sub New(logger As EventLogger(Of TEnum))
                _logger = logger
            End Sub

            Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String)
                _logger.Write(source, eventType, id, message)
            End Sub

            Public Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, format As String, ParamArray args() As Object)
                _logger.Write(source, eventType, id, If(args Is Nothing, format, String.Format(format, args)))
            End Sub

            Public Overrides Sub TraceData(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, data As Object)
                _logger.Write(source, eventType, id, Convert.ToString(data))
            End Sub

            Public Overrides Sub TraceData(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, ParamArray data() As Object)
                _logger.Write(source, eventType, id, String.Join(", ", If(data, {})))
            End Sub

            Public Overrides Sub Write(message As String)
                _logger.Write(Name, TraceEventType.Information, 0, message)
            End Sub

            Public Overrides Sub WriteLine(message As String)
                Write(message)
            End Sub
        End Class
    End Class
End Namespace

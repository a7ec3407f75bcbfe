' Reads a service-model trace log backwards and writes its newest entries as PowerShell objects.
' ProcessRecord takes the given file, or else the most recently written .svclog under the logging
' path. It then scans 32-byte windows from the end for the closing event tag, and each tag found
' marks where the following entry begins. WriteEntry reads the bytes from the stream's position up
' to the end offset it is given, parses them as XML and maps the System fields and ApplicationData
' text onto note properties.
Imports System.IO
Imports System.Management.Automation
Imports System.Text

<Cmdlet(VerbsCommon.Get, "LogEntries", DefaultParameterSetName:="Recent")>
Public Class GetLogEntries
    Inherits BaseCmdlet

    Const endTag = "</E2ETraceEvent>"
    ''' <summary>
    ''' Must equal the byte length of endTag, since both the window scan and the position arithmetic
    ''' use it.
    ''' </summary>
    Const endTagLen = 16

    <Parameter(Mandatory:=False, Position:=0, ParameterSetName:="Recent")>
    <Parameter(Mandatory:=True, ParameterSetName:="Count", Position:=0, ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True)>
    <Parameter(Mandatory:=True, ParameterSetName:="All", Position:=0, ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True)>
    <ValidateNotNull>
    Public Property LogFile As FileInfo

    <Parameter(Mandatory:=False, Position:=1, ParameterSetName:="Count")>
    Public Property Count As Integer = 10

    <Parameter(Mandatory:=False, ParameterSetName:="All")>
    Public Property All As SwitchParameter

    <Parameter(Mandatory:=False, Position:=1, ParameterSetName:="Recent")>
    Public Property SyncTasksOnly As SwitchParameter

    Protected Overrides Sub ProcessRecord()

        ' A Count of 0, like -All, means no limit.
        If Count = 0 Then Count = Integer.MaxValue
        If All.ToBool Then Count = Integer.MaxValue

        If ParameterSetName = "Recent" AndAlso LogFile Is Nothing Then
            'get most recent logs and start displaying those.
            'look for any logfiles under any sync task folders, choose the latest one.
            'otherwise, look for most recent error log.
            Dim latestLogFiles = IO.Directory.GetFiles(settings.SyncLoggingPath, "*.svclog", SearchOption.AllDirectories).Select(Of FileInfo)(Function(__) New FileInfo(__))
            ' Keeps only sync-task logs by dropping files in a folder named Logging and any
            ' FailedItems log.
            If SyncTasksOnly.ToBool Then latestLogFiles = latestLogFiles.Where(Function(__) Not __.Directory.Name.Equals("Logging", StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                             Not __.Name.EndsWith("FailedItems.svclog", StringComparison.OrdinalIgnoreCase))
            If latestLogFiles.Any Then
                ' The newest file by LastWriteTime wins; if no .svclog is found, LogFile stays
                ' Nothing and nothing is written.
                Dim latestLogFile = latestLogFiles.OrderByDescending(Function(__) __.LastWriteTime).FirstOrDefault
                If latestLogFile IsNot Nothing Then LogFile = latestLogFile
            End If
        End If

        If LogFile IsNot Nothing AndAlso LogFile.Exists Then
            ' FileShare.ReadWrite lets the log be read while another process keeps writing it.
            Using lstream As FileStream = LogFile.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim readr As New BinaryReader(lstream, Encoding.UTF8)
                Dim eof = lstream.Length
                Dim entriesCnt = 0

                ' Starting 48 bytes before the end leaves the file's last 16 bytes out of the
                ' first window. When the file ends with an end tag, the first tag found is
                ' therefore the one before it, and the bytes after that tag up to eof form the
                ' last entry. A file of 48 bytes or less starts at 0, so the loop body never runs.
                lstream.Position = Math.Max(0, eof - endTagLen - 32)
                While lstream.Position > 0
                    'check block for our end tag
                    Dim s_add = Encoding.ASCII.GetString(readr.ReadBytes(32))
                    Dim added = s_add.IndexOf(endTag, StringComparison.OrdinalIgnoreCase)
                    If added >= 0 Then
                        ' Leaves the position just past the tag. With the tag at index 10 of the
                        ' window, it moves back 32 - 26 = 6 bytes, to window start + 26.
                        lstream.Position -= 32 - (added + endTagLen)
                        'we found one, time to extract and write the entry.
                        Dim nextEof = lstream.Position
                        WriteEntry(lstream, readr, eof)
                        ' The found tag closes the previous entry, so its end becomes the end
                        ' offset for the next one.
                        eof = nextEof
                        lstream.Position = nextEof
                        entriesCnt += 1
                        If entriesCnt >= Count Then Exit While
                    End If
                    'didn't find the tag, reverse the stream back to creat a 16-byte overlap.
                    If lstream.Position - (32 + endTagLen) < 0 Then
                        'only display this log entry and break.
                        lstream.Position = 0
                        WriteEntry(lstream, readr, eof)
                        Exit While
                    End If
                    ' Stepping back 48 from the window's end starts the next window 16 bytes
                    ' before the current one. The 16-byte overlap means a tag split across two
                    ' windows still lies whole in one of them.
                    lstream.Position -= 32 + endTagLen
                End While
            End Using
        End If
        ' Errors are ignored for hosts without a usable UI.
        If Host.UI IsNot Nothing Then
            Try
                Host.UI.WriteLine()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub WriteEntry(s As FileStream, rdr As BinaryReader, eof As Long)
        ' Reads from the current position up to eof; the caller restores the position afterwards.
        Dim entryDocument = XElement.Parse(Encoding.UTF8.GetString(rdr.ReadBytes(CInt(eof - s.Position))))

        Dim output As New PSObject
        ' The log name is the path with the extension and the logging root removed, so
        ' <root>\TaskA\Sync.svclog becomes TaskA\Sync.
        output.AddNote("Log", LogFile.FullName.Replace(LogFile.Extension, "").Replace(settings.SyncLoggingPath & "\", ""))

        For Each element In entryDocument.Nodes.OfType(Of XElement)
            If element.Name.LocalName.Equals("System", StringComparison.OrdinalIgnoreCase) Then
                For Each sysData In element.Nodes.OfType(Of XElement)
                    ' Lowercasing makes the match case-insensitive; other System children are
                    ' ignored.
                    Select Case sysData.Name.LocalName.ToLower
                        Case "eventid" : output.AddNote("EventID", Long.Parse(sysData.Value))
                        Case "subtype" : output.AddNote("EventTypeName", sysData.Attribute("Name").Value)
                        Case "level" : output.AddNote("EventType", Long.Parse(sysData.Value))
                        Case "timecreated" : output.AddNote("TimeStamp", DateTime.Parse(sysData.Attribute("SystemTime").Value).ToLocalTime)
                        Case "source" : output.AddNote("Source", sysData.Attribute("Name").Value)
                        Case "execution" : output.AddNote("ProcessName", sysData.Attribute("ProcessName").Value)
                        Case "computer" : output.AddNote("Computer", sysData.Value)
                    End Select
                Next
            ElseIf element.Name.LocalName.Equals("ApplicationData", StringComparison.OrdinalIgnoreCase) Then
                output.AddNote("Message", element.Value)
            End If
        Next

        output.SetDefaultDisplayProps(New String() {"Log", "TimeStamp", "EventTypeName", "Message"})
        WriteObject(output)
    End Sub

End Class

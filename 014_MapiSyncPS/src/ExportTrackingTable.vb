' Exports a sync tracking table and its queued sync tasks to a folder, then removes them from the
' loader's queue tables and from disk. BeginProcessing resolves the task-store folder, creates the
' export folder and asks for confirmation; ProcessRecord does nothing once that prompt has been
' declined. Each task of the table found in the loader tables is written to its own .task.export
' file. The props text and the data files then go into one .tracking.export file as a BinaryWriter
' record stream with bodies compressed by SevenZipHelper. A Windows service is paused, where
' possible, for the whole export and resumed in a Finally block.
Imports System.IO
Imports System.Management.Automation
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports Ellerix.CommonClasses.Compression
Imports ServiceSettings

<Cmdlet(VerbsData.Export, "TrackingTable")>
Public Class ExportTrackingTable
    Inherits PSCmdlet

    ''' <summary>
    ''' Supplies TaskQueuePath, whose SyncTasks subfolder holds every tracking-table and task file.
    ''' </summary>
    Dim Settings As New SyncServiceSettings
    Dim _storePath As String
    ''' <summary>
    ''' Passed ByRef as the yes-to-all flag of every ShouldContinue call; once True, later prompts
    ''' are skipped.
    ''' </summary>
    Dim yta As Boolean
    ''' <summary>
    ''' Passed ByRef as the no-to-all flag; ProcessRecord does nothing while it is True.
    ''' </summary>
    Dim nta As Boolean

    Protected Overrides Sub BeginProcessing()
        MyBase.BeginProcessing()

        _storePath = Path.Combine(Settings.TaskQueuePath, "SyncTasks")

        ' The export folder is created before the prompt, so it exists even if the user then
        ' declines.
        If Not ExportTo.Exists Then ExportTo.Create()
        ' Declining sets nta so that ProcessRecord skips its work; a No to All reply already sets
        ' it through the ByRef argument.
        If Not ShouldContinue("This cmdlet will export and remove all sync tasks associated with the tracking table as well as removing the tracking table itself.", "Continue with export?", yta, nta) Then
            nta = True
            StopProcessing()
        End If
    End Sub

    Protected Overrides Sub ProcessRecord()
        ' When the prompt in BeginProcessing was declined, with No or No to All, all work is skipped.
        If Not nta Then

            ' Every file whose name starts with the ID is part of this table: the props file,
            ' task-linked queue files and data files. When nothing matches, the cmdlet quietly
            ' does nothing.
            Dim _trackTableFiles = System.IO.Directory.GetFiles(_storePath, $"{SyncTrackingID}*")

            'SyncTrackingID key should match the tracking table submission ID of incoming/outgoing migrations.
            If _trackTableFiles.Length <> 0 Then 'tracking table exists

                'tracking table consists of: LocalStoreId, LocalMailboxId, SyncTrackingID, ADTargetDC, LocalADDN, RemoteMailboxGuid, Table-Generation Time
                Dim propFilePath = _trackTableFiles.FirstOrDefault(Function(__) __.EndsWith(".!props.txt"))
                If Not String.IsNullOrEmpty(propFilePath) Then
                    Dim _trackTableProps As New TrackingTablePropsConverter(File.ReadAllText(propFilePath))
                    Dim exportFn As String = Path.Combine(ExportTo.FullName, $"{_trackTableProps.ToString}.tracking.export")
                    ' This check runs before any task is exported, so a clash stops the cmdlet
                    ' with nothing written or removed.
                    If File.Exists(exportFn) Then
                        If Not OverwriteExisting.ToBool Then Throw New IOException("An export file already exists with the same name, and the -OverwriteExisting switch was not provided.")
                    End If

                    ' Task-linked files are named hex=hex.<32 hex digits>.queue.obs; only these
                    ' identify this table's sync tasks.
                    Dim taskFiles = _trackTableFiles.Where(Function(__) Regex.IsMatch(__, "[a-fA-F0-9]+=[a-fA-F0-9]+\.[a-fA-F0-9]{32}\.queue\.obs$"))
                    ' Takes the second dot-separated segment, expected to be the 32-hex-digit task
                    ' ID that is parsed into a Guid below.
                    Dim taskIds = taskFiles.Select(Function(__) __.Split("."c)(1))
                    Dim localTaskCount As Integer

                    ' Holds only the IDs of tasks actually exported, so only those are removed
                    ' from the loader tables later.
                    Dim _tskQueueTable As New List(Of Guid) 'used to batch-remove sync tasks from queue database.
                    Dim svpause As ServiceController = Nothing
                    ' The export goes on whether or not the service could be paused, or has a
                    ' service control manager at all.
                    Try
                        ' Any failure to create or pause the controller is swallowed, and the
                        ' Finally block still tries to resume it.
                        svpause = New ServiceController With {.ServiceName = "SuperExMerge"}
                        svpause.Pause()
                    Catch ex As Exception

                    End Try
                    ' Whatever ends the export, the paused service is resumed.
                    Try

                    For Each _taskId In taskIds
                        ' A task missing from the queue table is looked up in the working table.
                        ' One there with a Process attached is running, and the IOException ends
                        ' the export before anything is removed from the tables.
                        Dim _curTask = Loader._ostTaskQueueTable(New Guid(_taskId))
                        If _curTask Is Nothing Then
                            _curTask = Loader._ostTaskWorkingTable(New Guid(_taskId))
                            If _curTask IsNot Nothing AndAlso _curTask.Process IsNot Nothing Then 'working item
                                Throw New IOException($"A sync task with an ID of '{_taskId}' is current in use can cannot be exported.")
                            End If
                        End If
                        If _curTask IsNot Nothing Then
                            ' The prompt comes once, before the first task is written, unless Yes
                            ' to All was chosen. Declining returns with nothing removed, and the
                            ' Finally block still resumes the service.
                            If localTaskCount = 0 AndAlso Not yta AndAlso Not Me.ShouldContinue($"Attempting to export task with ID: {_taskId}", "Continue Export?", yta, nta) AndAlso Not yta Then
                                Return
                            End If

                            ' Task exports are named TaskName.taskId.task.export; FileMode.Create
                            ' below truncates an existing one when overwriting is allowed.
                            Dim taskfile = Path.Combine(ExportTo.FullName, $"{_curTask.TaskName}.{_taskId}.task.export")
                            If File.Exists(taskfile) Then
                                If Not OverwriteExisting.ToBool Then Throw New IOException($"An export file already exists for this task, {_taskId}, and the -OverWriteExisting switch was not provided.  Cannot export the task or the tracking table.")
                            End If

                            Using fs As New FileStream(taskfile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                                _curTask.SyncTask.ToStream.CopyTo(fs)
                                fs.Flush()
                            End Using
                            localTaskCount += 1
                            _tskQueueTable.Add(New Guid(_taskId))
                        End If
                    Next

                    ' Because of short-circuit order, the tracking-table prompt appears only when
                    ' no task was exported and Yes to All wasn't given. With at least one task
                    ' exported, removal goes ahead without asking.
                    If localTaskCount <> 0 OrElse yta OrElse Me.ShouldContinue($"Export tracking table with ID: {SyncTrackingID}?", "Continue Export?", yta, nta) OrElse yta Then
                        Loader._ostTaskQueueTable.RemoveItems(_tskQueueTable)
                        Loader._ostTaskWorkingTable.RemoveItems(_tskQueueTable)
                        'remove all partial export files with a wildcard that matches task ID.
                        For Each _streamparts In taskFiles
                            ' The trailing wildcard also deletes any file whose name begins with
                            ' the task file's name.
                            For Each f In IO.Directory.GetFiles(_storePath, $"{IO.Path.GetFileName(_streamparts)}*")
                                Try
                                    IO.File.Delete(f)
                                Catch ex As Exception
                                    WriteWarning($"Unable to remove the task-linked tracking file for the sync task with ID: {_streamparts.Split("."c)(1)}.")
                                End Try
                            Next
                        Next
                        ' Layout: props file name and text as length-prefixed strings, then for
                        ' each data file its name, a Boolean chunked flag and compressed bodies
                        ' each preceded by an Int64 length, then an end-marker string.
                        Using tfstream As New FileStream(exportFn, FileMode.Create, FileAccess.ReadWrite, FileShare.None, 4096)
                            Dim fstream As New BinaryWriter(tfstream)
                            fstream.Write(Path.GetFileName(propFilePath))
                            fstream.Write(File.ReadAllText(propFilePath))

                            'export the tracking table data files
                            For Each trackFile In _trackTableFiles
                                ' Only names ending in .tracking.obs, with or without -wal, count
                                ' as data files; props and queue files are skipped.
                                If Not Regex.IsMatch(trackFile, "\.tracking.obs(?:-wal)*$", RegexOptions.IgnoreCase) Then Continue For

                                fstream.Write(Path.GetFileName(trackFile))

                                'write file to tracking table.
                                Dim content As New FileInfo(trackFile)
                                ' Files over 1,048,576 bytes are compressed in 512,000-byte
                                ' pieces. For example, 1,200,000 bytes gives pieces of 512,000,
                                ' 512,000 and 176,000, each written as an Int64 length plus
                                ' compressed bytes.
                                If content.Length > 1048576 Then
                                    fstream.Write(True)
                                    Dim togo = content.Length
                                    Using cstream = content.Open(FileMode.Open, FileAccess.Read, FileShare.None)
                                        While togo
                                            If togo > 512000 Then
                                                'Read file until half a mb left in stream
                                                Dim buf(512000 - 1) As Byte
                                                cstream.Read(buf, 0, 512000)
                                                Dim tstream As New MemoryStream(buf)
                                                tstream = SevenZipHelper.Compress(tstream)
                                                fstream.Write(tstream.Length)
                                                tstream.CopyTo(tfstream, 4096)

                                                togo -= 512000
                                            Else
                                                Dim buf(togo - 1) As Byte
                                                cstream.Read(buf, 0, togo)
                                                Dim tstream As New MemoryStream(buf)
                                                tstream = SevenZipHelper.Compress(tstream)
                                                fstream.Write(tstream.Length)
                                                tstream.CopyTo(tfstream, 4096)
                                                togo = 0
                                            End If
                                        End While
                                        ' A zero Int64 length ends the piece list of a chunked
                                        ' file, so a reader loops until it reads 0.
                                        fstream.Write(CLng(0))
                                    End Using
                                Else
                                    ' Small files are written as one compressed body with a single
                                    ' Int64 length and no terminator.
                                    fstream.Write(False)
                                    'vb.net likes to open the file and not let go, so not using a using statement fixes this issue for a small file
                                    Dim tstream As New MemoryStream(IO.File.ReadAllBytes(trackFile))
                                    tstream = SevenZipHelper.Compress(tstream)
                                    fstream.Write(tstream.Length)
                                    ' Rewinds so that CopyTo starts at the beginning of the
                                    ' compressed stream.
                                    tstream.Position = 0
                                    tstream.CopyTo(tfstream, 4096)
                                End If
                            Next

                            fstream.Write("\\\\END-OF-FILE\\\\")
                            tfstream.Flush()
                        End Using

                        'purge tracking table from disk
                        For Each trackTableFile In _trackTableFiles
                            Try
                                File.Delete(trackTableFile)
                            Catch ex As Exception
                                WriteWarning($"Unable to delete a tracking table component from disk. [{Path.GetFileName(trackTableFile)}]")
                            End Try
                        Next
                    End If
                    Finally
                        Try
                            ' Resume errors are ignored so that they can't replace an exception
                            ' raised by the export itself.
                            svpause?.Continue()
                        Catch ex As Exception

                        End Try
                        svpause?.Dispose()
                    End Try
                Else
                    ' Tracking files exist but no .!props.txt was found, so the export name and
                    ' header can't be built.
                    Throw New ApplicationException($"Could not find the tracking table description file.  There is an issue with the tracking table for the SyncTrackingID provided.  Please contact support.")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Can bind from a pipeline object's SyncTrackingID property; files are matched by it as a name
    ''' prefix.
    ''' </summary>
    <Parameter(Position:=0, Mandatory:=True, ValueFromPipelineByPropertyName:=True)>
    <ValidateSyncTrackingID>
    Public Property SyncTrackingID As String
    <Parameter(Position:=1, Mandatory:=True)>
    <StringToDirectoryInfoTransform>
    Public Property ExportTo As IO.DirectoryInfo
    ''' <summary>
    ''' Governs both the tracking export file and each task export file.
    ''' </summary>
    <Parameter(Mandatory:=False)>
    Public Property OverwriteExisting As SwitchParameter

End Class

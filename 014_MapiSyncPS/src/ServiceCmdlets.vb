' Three cmdlets: one installs a license from a file, one rebuilds a tracking table on disk from an
' export file, and one renumbers task queue positions. Import-License reads the whole license as a
' single length-prefixed string and asks before replacing an installed license unless Force is
' given. Import-TrackingTable resolves its store folder once in BeginProcessing, and every file it
' writes goes through GetStoreFilePath under that folder. The export holds a properties file name
' and its text, then named column files whose contents are compressed. Reset-QueuePosition keeps
' counters across ProcessRecord calls, so piped IDs get consecutive slots, and EndProcessing
' reports the total.
Imports System.Management.Automation
Imports MapiSyncTask
Imports System.IO
Imports System.ServiceProcess
Imports Mapi.NET
Imports MapiSyncEngine
Imports ServiceSettings
Imports ProgressAndPerformanceManger
Imports System.Data.NoSQL.ObjectStore
Imports System.Text.RegularExpressions
Imports Ellerix.CommonClasses.Compression

<Cmdlet(VerbsData.Import, "License")>
Public Class ImportLicense
    Inherits PSCmdlet

    <Parameter(Mandatory:=True, Position:=0)>
    <ValidateNotNullOrEmpty>
    Public Property FileName As String

    <Parameter(Mandatory:=False)>
    Public Property Force As SwitchParameter

    Protected Overrides Sub ProcessRecord()

        Dim f As New FileInfo(FileName)

        If Not f.Exists Then Throw New FileNotFoundException("The filename provided does not exist or cannot be accessed.")

        ' An empty file is rejected here because ReadString on an empty stream would fail with a
        ' less useful end-of-stream error.
        If f.Length = 0 Then Throw New FormatException("The file is an empty file.")

        Using fs As FileStream = f.OpenRead
            Dim sData As String
            ' ReadString reads a 7-bit encoded length prefix and then that many UTF-8 bytes, so
            ' the file must have been written as a single BinaryWriter string.
            sData = (New BinaryReader(fs)).ReadString


            If CurrentLicense.LicenseID <> Guid.Empty Then 'Validate that there is a license installed, and if interactive, and not force, confirm before overwriting
                If Not Force.ToBool AndAlso
                            Not ShouldContinue("This action will overwrite the current license.", "Install this license?") Then Return
            End If

            ' The ID is read before the import, so the value saved afterwards is the one that was
            ' in place before this license.
            Dim sPreviousID As Guid = CurrentLicense.LicenseID
            ' A False result is reported only as a warning, and no previous ID is saved.
            If be.ImportLicense(sData) Then
                be.StringValue("PreviousLicenseID", False) = sPreviousID.ToString
                WriteObject("The license was imported.")
            Else
                WriteWarning("The exported license has already been applied to this host once before and cannot be applied again.")
            End If
        End Using

    End Sub

End Class

<Cmdlet(VerbsData.Import, "TrackingTable")>
Public Class ImportTrackingTable
    Inherits BaseCmdlet

    <Parameter(Mandatory:=True, Position:=0, ValueFromPipeline:=True)>
    <StringToFileInfoTransform>
    Public Property FileName As FileInfo

    <Parameter(Mandatory:=False)>
    Public Property OverwriteExisting As SwitchParameter

    Private Settings As New SyncServiceSettings
    Private _storePath As String

    Protected Overrides Sub BeginProcessing()
        MyBase.BeginProcessing()

        ' If this folder is missing, BeginProcessing throws and no pipeline record is processed.
        _storePath = Path.Combine(Settings.TaskQueuePath, "SyncTasks")
        If Not Directory.Exists(_storePath) Then Throw New PSInvalidOperationException("Cannot import the tracking table.  The installation of SuperExMerge is corrupted.")

    End Sub

    Protected Overrides Sub ProcessRecord()
        If Not FileName.Exists Then Throw New PSArgumentException("The filename provided does not exist.")

        If (FileName.Length < 4) Then Throw New PSArgumentException("The filename provided is not a tracking table export.")

        ' FileShare.None stops other writers from changing the export while it is parsed.
        Using fs As FileStream = FileName.Open(FileMode.Open, FileAccess.Read, FileShare.None)
            Using br As New BinaryReader(fs)

                'read the first string, make sure it ends with props.txt, then use that to determine base name
                Dim sPropFileName As String = br.ReadString
                If Not sPropFileName.EndsWith(".!props.txt") Then Throw New PSArgumentException("The filename provided does not contain tracking table data.")
                ' The name comes from the file, so it is resolved through GetStoreFilePath to keep
                ' it inside the store folder.
                Dim propFilePath As String = GetStoreFilePath(sPropFileName)
                ' The base name is the text before the first dot. For example, "T1.!props.txt"
                ' gives "T1", and the check below then looks for files matching "T1*".
                Dim tableBaseName As String = sPropFileName.Substring(0, sPropFileName.IndexOf("."))

                ' Any file in the store whose name starts with the base name counts as an existing
                ' table. Only OverwriteExisting lets the import continue.
                If Directory.GetFiles(_storePath, String.Format("{0}*", tableBaseName)).Length <> 0 Then
                    If Not OverwriteExisting.ToBool Then Throw New PSArgumentException("A tracking table already exists for the import file provided.")
                End If

                Dim strProperties As String = br.ReadString
                Dim TrackingProps As New TrackingTablePropsConverter(strProperties)

                ' The properties text is written exactly as read. It was also parsed above so it
                ' can be returned as the result object.
                File.WriteAllText(propFilePath, strProperties)

                Dim sColFileName As String
                ' Each record is a file name, a chunked flag, and then the compressed data. The
                ' loop stops at the end of the stream or at the end marker string.
                Do While fs.Position < fs.Length
                    sColFileName = br.ReadString
                    If sColFileName = "\\\\END-OF-FILE\\\\" Then Exit Do
                    Using writer As New FileStream(GetStoreFilePath(sColFileName), FileMode.Create, FileAccess.Write, FileShare.None)
                        Dim intCount As Long
                        ' Chunked form: Int64 length, then that many compressed bytes, repeated
                        ' until a length of 0. Each chunk is decompressed and appended in order.
                        ' For example, the lengths 500, 320, 0 write two decompressed chunks.
                        If br.ReadBoolean Then
                            intCount = br.ReadInt64
                            Do Until intCount = 0
                                ' CInt limits a chunk to Integer.MaxValue bytes. A larger length
                                ' throws OverflowException.
                                Dim ms As New MemoryStream(CInt(intCount))
                                ms.Write(br.ReadBytes(CInt(intCount)), 0, CInt(intCount))
                                DirectCast(SevenZipHelper.Decompress(ms), MemoryStream).CopyTo(writer)

                                intCount = br.ReadInt64
                            Loop
                        Else
                            ' Unchunked form: one Int64 length and one compressed block.
                            intCount = br.ReadInt64()
                            Dim ms As New MemoryStream
                            ms.Write(br.ReadBytes(CInt(intCount)), 0, CInt(intCount))
                            DirectCast(SevenZipHelper.Decompress(ms), MemoryStream).CopyTo(writer)
                            writer.Flush()
                        End If
                    End Using
                Loop

                Dim wo As New PSObject(TrackingProps)

                ' The default view of the returned object shows only the source and target store
                ' names.
                SetDefaultDisplayProps(wo, New String() {"SourceStoreName", "TargetStoreName"})
                WriteObject(wo)
            End Using
        End Using

    End Sub

    Private Function GetStoreFilePath(fileName As String) As String
        ' The base path always ends with a separator. Without it, the prefix check below would
        ' also accept a sibling folder such as "SyncTasksX".
        Dim basePath As String = Path.GetFullPath(_storePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(Path.Combine(basePath, fileName))
        ' Path.GetFullPath resolves ".." segments first. A name such as "..\x" therefore resolves
        ' outside the base path and is rejected.
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then Throw New PSArgumentException("The filename provided does not contain tracking table data.")
        Return fullPath
    End Function
End Class

<Cmdlet(VerbsCommon.Reset, "QueuePosition", DefaultParameterSetName:="NoParameters")>
Public Class ResetQueuePosition
    Inherits BaseCmdlet

    ''' <summary>
    ''' These fields keep their values across ProcessRecord calls. updated feeds the summary in
    ''' EndProcessing, and processCount gives each piped ID its slot.
    ''' </summary>
    Private updated, processCount As Integer

    <Parameter(Mandatory:=True, Position:=0, ParameterSetName:="AllTasks")>
    Public Property ResetAllTasks As SwitchParameter

    <Parameter(Mandatory:=True, Position:=0, ParameterSetName:="SelectedTasks",
               ValueFromPipeline:=True, ValueFromPipelineByPropertyName:=True)>
    <TaskConverter>
    Public Property TaskID As Guid

    <Parameter(Mandatory:=False, Position:=1, ParameterSetName:="AllTasks")>
    <Parameter(Mandatory:=False, Position:=1, ParameterSetName:="SelectedTasks")>
    Public Property StartingPosition As Integer

    <Parameter(Mandatory:=False, Position:=2, ParameterSetName:="AllTasks")>
    <Parameter(Mandatory:=False, Position:=2, ParameterSetName:="SelectedTasks")>
    Public Property Interval As Byte

    Protected Overrides Sub BeginProcessing()
        MyBase.BeginProcessing()

        ForceVerbose = True

        ' Interval is a Byte, so 0 to 255. A value of 0 would give every task the same position,
        ' so it is treated as 1.
        If Interval = 0 Then Interval = 1

        ' With no parameters at all, every task is renumbered.
        If ParameterSetName = "NoParameters" Then ResetAllTasks = True

    End Sub

    Protected Overrides Sub ProcessRecord()
        Dim ids As New List(Of Guid)

        If ResetAllTasks.ToBool Then

            ' Insert(0) reverses the enumeration order. If the enumeration gives A, B, C, then
            ' with StartingPosition 10 and Interval 5, C gets 10, B gets 15 and A gets 20.
            _ostTaskQueueTable.ProcessItems(Sub(id As Guid, item As ServiceTaskItem, ByVal tag As Object, ByRef cancel As Boolean) ids.Insert(0, id))

            Dim taskItem As ServiceTaskItem

            For i As Integer = 0 To ids.Count - 1
                ' Each task is read again by ID. Missing tasks are skipped, and one failure only
                ' produces a warning so the loop goes on.
                Try
                    taskItem = _ostTaskQueueTable(ids(i))
                    If taskItem IsNot Nothing Then
                        taskItem.QueuePosition = (i * Interval) + StartingPosition
                        _ostTaskQueueTable.AddOrUpdate(ids(i), taskItem)
                        updated += 1
                    End If
                Catch ex As Exception
                    WriteWarning(String.Format("The task {0} could not be updated: {1}", ids(i).ToString, ex.Message))

                End Try
            Next
        Else
            ' An empty ID does not use a slot because processCount is not incremented.
            If TaskID = Guid.Empty Then
                WriteWarning(String.Format("The pipeline provided a TaskID that was empty, {0}, and was skipped.", TaskID.ToString))
            Else
                Dim taskItem As ServiceTaskItem = _ostTaskQueueTable(TaskID)
                If taskItem IsNot Nothing Then
                    ' Position = processCount × Interval + StartingPosition. For the third piped
                    ' ID with Interval 2 and StartingPosition 100, this gives 2 × 2 + 100 = 104.
                    ' IDs that are not found in the queue still use a slot.
                    taskItem.QueuePosition = (processCount * Interval) + StartingPosition
                    _ostTaskQueueTable.AddOrUpdate(TaskID, taskItem)
                    updated += 1
                End If
                processCount += 1
            End If
        End If

    End Sub

    Protected Overrides Sub EndProcessing()
        MyBase.EndProcessing()

        If updated = 0 Then
            WriteVerbose("No tasks were updated.  Check parameters and make sure that there are tasks in the task queue.")
        Else
            WriteVerbose(String.Format("Updated {0:n0} tasks", updated))
        End If

    End Sub

    ''' <summary>
    ''' Turns the pipeline input into Guids. It accepts a collection of objects that each have a
    ''' Guid TaskID note property, a PSObject that wraps a Guid or SyncTask or has a TaskID
    ''' property, or a bare SyncTask. Anything else is returned unchanged for normal parameter
    ''' binding.
    ''' </summary>
    Friend Class TaskConverterAttribute
        Inherits ArgumentTransformationAttribute

        Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object

            If TypeOf inputData Is IEnumerable AndAlso CType(inputData, IEnumerable).OfType(Of PSObject).Count <> 0 Then
                Dim items As IEnumerable(Of PSObject) = CType(inputData, IEnumerable).OfType(Of PSObject)

                ' The array is returned only when every item has a Guid TaskID note property.
                ' Otherwise the input falls through unchanged.
                If items.All(Function(__) __.Properties.Match("TaskID", PSMemberTypes.NoteProperty).Count AndAlso TypeOf __.Properties("TaskID").Value Is Guid) Then
                    Return items.Select(Function(__)
                                        Dim taskId = __.Properties("TaskID").Value
                                        If taskId Is Nothing Then
                                            Return Nothing
                                        Else
                                            Return CType(taskId, Guid)
                                        End If
                                    End Function).ToArray
                End If

            ElseIf TypeOf inputData Is PSObject Then
                Dim pso As PSObject = inputData

                If TypeOf pso.BaseObject Is Guid Then
                    Return pso.BaseObject
                ElseIf TypeOf pso.BaseObject Is SyncTask Then
                    Return DirectCast(pso.BaseObject, SyncTask).TaskID
                ElseIf pso.Properties.Match("TaskID").Count Then
                    Return pso.Properties("TaskID").Value
                End If

            ElseIf TypeOf inputData Is SyncTask Then
                Return DirectCast(inputData, SyncTask).TaskID
            End If

            Return inputData
        End Function

    End Class

End Class

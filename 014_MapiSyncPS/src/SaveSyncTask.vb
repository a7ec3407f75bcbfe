' Serializes a SyncTask and writes its bytes to a .task file, once per pipeline input. The target
' is either an explicit file or a folder, in which case ProcessRecord builds the name from the
' task's store types, log file names and ID. Three nested transformer attributes turn the bound
' input into FileInfo, DirectoryInfo and SyncTask values before ProcessRecord runs. An existing
' file is replaced only with -OverwriteExistingFile.
Imports MapiSyncTask
Imports System.IO
Imports System.Management.Automation

<Cmdlet("Save", "SyncTask")>
Public Class SaveSyncTask
    Inherits PSCmdlet

    <Parameter(Mandatory:=True, _
        Position:=0, _
        ValueFromPipeline:=True, _
        ValueFromPipelineByPropertyName:=True)>
    <ValidateNotNull()>
    <TaskTransformer()>
    Public Property Task As SyncTask

    <Parameter(Mandatory:=True, _
        Position:=1, _
        ParameterSetName:="FileName")>
    <FileTransformer()>
    Public Property FileName As FileInfo

    <Parameter(Mandatory:=True, _
        Position:=1, _
        ParameterSetName:="FolderName")>
    <FolderTransformer()>
    Public Property FolderPath As DirectoryInfo

    <Parameter(Mandatory:=False)>
    Public Property OverwriteExistingFile As SwitchParameter

    Protected Overrides Sub ProcessRecord()
        If Me.ParameterSetName = "FolderName" Then
            ' Example: source store type A with log a.log and target B with b.log give '[A] a.log
            ' to [B] b.log - <TaskID>.task'. The task ID keeps names for the same pair of stores
            ' apart.
            Me.FileName = New FileInfo(Path.Combine(FolderPath.FullName, $"[{Me.Task.SourceStoreType.ToString}] {Me.Task.Source.LogFileName} to [{Me.Task.TargetStoreType.ToString}] {Me.Task.Target.LogFileName} - {Me.Task.TaskID.ToString}.task"))
        End If

        If Me.FileName.Exists Then
            If Not Me.OverwriteExistingFile.ToBool Then
                Me.WriteWarning($"A files already exists with this name: {Me.FileName.FullName}")
                ' An exception from ProcessRecord ends the cmdlet, so tasks still waiting in the
                ' pipeline are not saved.
                Throw New System.IO.IOException("A file already exists with the provided name.  Use -OverwriteExistingFile to replace it.")
            End If
        End If
        ' WriteAllBytes creates the file, or replaces its contents when overwrite was allowed
        ' above.
        System.IO.File.WriteAllBytes(Me.FileName.FullName, Me.Task.ToStream.ToArray)
    End Sub

    Private Class FileTransformerAttribute
        Inherits System.Management.Automation.ArgumentTransformationAttribute

        ''' <summary>
        ''' A string becomes a FileInfo, and a path the FileInfo constructor rejects throws from
        ''' there unchanged. A FileInfo passes through, and any other type is refused with a
        ''' metadata exception.
        ''' </summary>
        Public Overrides Function Transform(engineIntrinsics As System.Management.Automation.EngineIntrinsics, inputData As Object) As Object
            If TypeOf inputData Is String Then
                Dim result As FileInfo

                Try
                    result = New FileInfo(inputData.ToString)
                Catch ex As Exception
                    Throw
                End Try

                Return result
            ElseIf TypeOf inputData Is FileInfo Then
                Return inputData
            Else
                Throw New ArgumentTransformationMetadataException("The inputData for the FileName parameter is not or could not be converted to a filesystem path.")
            End If
        End Function
    End Class

    Private Class FolderTransformerAttribute
        Inherits System.Management.Automation.ArgumentTransformationAttribute

        ''' <summary>
        ''' This runs during parameter binding, so a missing folder is created even if the save
        ''' later fails or is refused. Both string and DirectoryInfo input get this treatment.
        ''' </summary>
        Public Overrides Function Transform(engineIntrinsics As System.Management.Automation.EngineIntrinsics, inputData As Object) As Object
            If TypeOf inputData Is String Then
                Try
                    Dim result As New DirectoryInfo(inputData.ToString)
                    If result.Exists Then
                        Return result
                    Else
                        Try
                            result.Create()
                            Return result
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                Catch ex As Exception
                    Throw
                End Try
            ElseIf TypeOf inputData Is DirectoryInfo Then
                If CType(inputData, DirectoryInfo).Exists Then
                    Return inputData
                Else
                    Try
                        CType(inputData, DirectoryInfo).Create()
                        Return inputData
                    Catch ex As Exception
                        Throw
                    End Try
                End If
            Else
                Throw New ArgumentTransformationMetadataException("The inputData for the Folder parameter is not or could not be converted to a file system folder.")
            End If
        End Function
    End Class

    Private Class TaskTransformerAttribute
        Inherits System.Management.Automation.ArgumentTransformationAttribute

        ''' <summary>
        ''' Unwraps a PSObject whose Task property holds a SyncTask, so objects that carry a task in
        ''' a property can be piped in. Any other input comes back untouched, and the binder's own
        ''' conversion to SyncTask decides it.
        ''' </summary>
        Public Overrides Function Transform(engineIntrinsics As System.Management.Automation.EngineIntrinsics, inputData As Object) As Object
            If TypeOf inputData Is SyncTask Then
                Return inputData
            ElseIf TypeOf inputData Is PSObject Then
                Dim dataObject As PSObject = inputData
                ' Match returns the properties named Task, and a nonzero count converts to True.
                If dataObject.Properties.Match("Task").Count() Then
                    Dim taskProperty As PSPropertyInfo = dataObject.Properties("Task")
                    If TypeOf taskProperty.Value Is SyncTask Then
                        Return taskProperty.Value
                    End If
                End If
                Return inputData
            Else
                Return inputData
            End If
        End Function
    End Class
End Class

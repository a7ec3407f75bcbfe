Imports System.Management.Automation
Imports MapiSyncTask

''' <summary>
''' Creates a new folder exclusion rule.
''' </summary>
<Cmdlet(VerbsCommon.[New], "FolderExclusion")>
Public Class NewFolderExclusion
    Inherits PSCmdlet


    ''' <summary>
    ''' The specific path to the folder that should be excluded in the following format: \Top1\Top2\FolderPath. The backslash character acts as a delimiter and may be changed using the PathDelimiter parameter.
    ''' </summary>
    <Parameter(Mandatory:=True, Position:=0, ParameterSetName:="path")>
    <ValidateNotNullOrEmpty()>
    Public Property FolderPath As String


    ''' <summary>
    ''' The text that will separate each level of folders, typically a backslash.
    ''' </summary>
    <Parameter(Mandatory:=False, Position:=1)>
    <ValidateNotNullOrEmpty()>
    Public Property PathDelimiter As String = "\"


    ''' <summary>
    ''' If you do not want a specific path, you can instead do a wildcard text pattern such as Draft or MySpecial*Folder. The asterisk (*) symbol is the wildcard character.
    ''' </summary>
    <Parameter(Mandatory:=True, ParameterSetName:="pattern")>
    <ValidateNotNullOrEmpty()>
    Public Property Pattern As String


    ''' <summary>
    ''' Each call writes exactly one rule. FolderPath and Pattern belong to different parameter
    ''' sets, so they can never be bound together.
    ''' </summary>
    Protected Overrides Sub ProcessRecord()
        Dim f As New FolderFilter()

        Select Case MyBase.ParameterSetName
            Case "path"
                f.IsPattern = False
                f.Value = FolderPath
                ' The delimiter is kept only for path rules. PathDelimiter belongs to every
                ' parameter set, so with Pattern it is accepted but ignored.
                f.PathDelimiter = PathDelimiter

            Case "pattern"
                f.IsPattern = True
                ' The wildcard text is stored as given and is not checked here.
                f.Value = Pattern
        End Select

        MyBase.WriteObject(f)
    End Sub

End Class

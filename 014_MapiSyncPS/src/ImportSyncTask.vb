' Reads a saved file, deserializes it with SyncTask.FromStream and writes the resulting object,
' reporting parse failures as non-terminating errors.
Imports System.Management.Automation
Imports System.IO
Imports MapiSyncTask

''' <summary>
''' Imports a saved SyncTask from disk.
''' </summary>
<Cmdlet(VerbsData.Import, "SyncTask")>
Public Class ImportSyncTask
    Inherits PSCmdlet


    ''' <summary>
    ''' The file to import as a SyncTask.
    ''' </summary>
    <Parameter(Mandatory:=True, Position:=0)>
    Public Property FileName As String


    Protected Overrides Sub ProcessRecord()
        ' Backticks are PowerShell escape characters, so they are stripped before the path is
        ' resolved to a provider path, which also handles relative paths.
        FileName = FileName.Replace("`", "")
        FileName = MyBase.SessionState.Path.GetUnresolvedProviderPathFromPSPath(FileName)

        ' A missing or empty file produces no output and no error.
        If File.Exists(FileName) Then
            Dim data = File.ReadAllBytes(FileName)

            If data.Length > 0 Then
                Try
                    Dim o = SyncTask.FromStream(New MemoryStream(data))
                    MyBase.WriteObject(o)
                Catch ex As Exception
                    MyBase.WriteError(New IncompleteParseException("Unable to parse the data in the file to a SyncTask object.", ex).AsErrorRecord())
                End Try
            End If
        End If
    End Sub

End Class

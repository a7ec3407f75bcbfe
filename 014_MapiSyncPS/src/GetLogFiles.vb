' Lists .svclog files under the logging path whose names match a wildcard, as objects with name,
' type, size and last-modified time. Files directly in the logging root are typed ServiceLog; any
' other file takes the name of its folder's parent.
Imports System.IO
Imports System.Management.Automation

<Cmdlet(VerbsCommon.Get, "LogFiles")>
Public Class GetLogFiles
    Inherits BaseCmdlet

    <Parameter(Mandatory:=False, Position:=0)>
    Public Property Name As String

    Protected Overrides Sub ProcessRecord()

        ' With no name given, every .svclog file in the root and its subfolders is listed.
        If String.IsNullOrEmpty(Name) Then Name = "*"

        Dim logFiles = IO.Directory.GetFiles(settings.SyncLoggingPath, $"{Name}.svclog", IO.SearchOption.AllDirectories).Select(Of FileInfo)(Function(__) New FileInfo(__))

        If Not logFiles.Any Then
            WriteWarning("No log files were found for the given name or pattern.")
            Return
        End If

        For Each lf In logFiles

            Dim logFileObject As New PSObject()

            logFileObject.AddNote("Name", lf.Name.Replace(lf.Extension, ""))
            If lf.DirectoryName.Equals(settings.SyncLoggingPath, StringComparison.OrdinalIgnoreCase) Then
                logFileObject.AddNote("Type", "ServiceLog")
            Else
                ' For example, <root>\TaskA\Logs\x.svclog reports the type TaskA.
                logFileObject.AddNote("Type", lf.Directory.Parent.Name)
            End If
            logFileObject.AddNote("Size", lf.Length)
            logFileObject.AddNote("LastModified", lf.LastWriteTime)
            ' Keeping the FileInfo lets output be piped into Get-LogEntries, which binds LogFile
            ' by property name.
            logFileObject.AddNote("LogFile", lf)


            logFileObject.SetDefaultDisplayProps(New String() {"Name", "Type", "Size", "LastModified"})
            WriteObject(logFileObject)
        Next
    End Sub

End Class

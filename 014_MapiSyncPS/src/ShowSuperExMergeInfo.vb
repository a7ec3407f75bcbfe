' Gathers environment details into one PSObject: the version from Version.ini, the size of the
' task queue folder, Outlook's version and bitness, and the MSO version when it can be read.
Imports System.Text.RegularExpressions
Imports System.Management.Automation
Imports System.ServiceProcess
Imports System.Reflection
Imports System.IO
Imports Ellerix.Common.Core
Imports Exchange
Imports MapiSyncTask
Imports Mapi.NET
Imports Exchange.ServiceReference.Mrs2010
Imports Ellerix.Common.Utils

<Cmdlet(VerbsCommon.Show, "SuperExMergeInfo")>
Public Class ShowSuperExMergeInfo
  Inherits System.Management.Automation.PSCmdlet

#Region "Protected Methods"

  Protected Overrides Sub ProcessRecord()

    ' Version.ini is looked for two levels above the assembly's folder: for an assembly in
    ' C:\A\B\C, the search runs in C:\A.
    Dim vFile As IO.FileInfo = (New IO.FileInfo(Me.GetType.Assembly.Location)).Directory.Parent.Parent.GetFiles("Version.ini").FirstOrDefault
    Dim psObj As New System.Management.Automation.PSObject

    If vFile IsNot Nothing Then

      Dim vData As String = IO.File.ReadAllText(vFile.FullName)
      Dim verValue As String = Regex.Match(vData, "[0-9]+\.[0-9]+\.[0-9]+\.[0-9]+").Value

      Dim vNum As New Version(verValue)

      psObj.AddNote("Product Version", vNum)

    End If

    Dim dir = New DirectoryInfo("c:\ProgramData\Ellerix\SuperExMerge\TaskQueue")

    ' Sums the lengths of all files under the folder recursively; OfType drops the directory
    ' entries, and a missing folder reports 0.
    psObj.AddNote("Task Queue Size (bytes)", If(dir.Exists, dir.EnumerateFileSystemInfos("*.*", SearchOption.AllDirectories).OfType(Of FileInfo).Sum(Function(fi) fi.Length), 0L))

    psObj.AddNote("Outlook Version", AutoDiscoverUtils.OutlookExe.Item2)
    psObj.AddNote("Outlook Platform", AutoDiscoverUtils.OutlookExeBitness)

    ' This fails on Office 365 because of URL format.  I would expect us to potentially hit a few other snags, so we need to try/catch.
    Try
      ' If reading this throws, the note is left out and the remaining values are still written.
      psObj.AddNote("MSO Version", AutoDiscoverUtils.MsoDLL.Item2)
    Catch

    End Try

    WriteObject(psObj)

  End Sub

#End Region


End Class

' Builds a license request string from four length-validated contact fields, breaks it into
' 32-character lines, writes it to the pipeline and tries to copy it to the clipboard.
Imports System.Text
Imports System.Windows.Forms
Imports System.Management.Automation
Imports System.Security.Permissions
Imports System.Security

''' <summary>
''' Creates a new license request key.
''' </summary>
<Cmdlet(VerbsCommon.[New], "LicenseRequest")>
Public Class NewLicenseRequest
    Inherits PSCmdlet


    <Parameter(Mandatory:=True, Position:=0)>
    <ValidateLength(3, 255)>
    Public Property CompanyName As String


    <Parameter(Mandatory:=True, Position:=1)>
    <ValidateLength(3, 255)>
    Public Property ContactName As String


    <Parameter(Mandatory:=True, Position:=2)>
    <ValidateLength(3, 255)>
    Public Property ContactEmail As String


    <Parameter(Mandatory:=True, Position:=3)>
    <ValidateLength(3, 32)>
    Public Property ContactPhone As String


    Protected Overrides Sub ProcessRecord()
        Dim request As String = New Almevan.Dmett("Ellerix", "SuperExMerge").CreateRequest(CompanyName, ContactName, ContactEmail, ContactPhone)
        Dim sb As New StringBuilder(request)

        ' One line break goes after every full 32 characters, and each earlier insert shifts the
        ' later positions by two. Length 70 gives c = 2 with inserts at 32 and 66, leaving lines
        ' of 32, 32 and 6 characters. Length 64 ends with a trailing break.
        Dim c As Integer = request.Length \ 32

        For i1 = 1 To c
            sb.Insert(32 * i1 + (i1 - 1) * 2, vbCrLf)
        Next

        MyBase.WriteObject(sb.ToString())

        'attempts to write the request code to the clipboard for convenience
        Dim t = MyBase.Host.UI
        If t IsNot Nothing AndAlso t.RawUI IsNot Nothing Then
            Try
                ' Any exception from this read or from the clipboard is swallowed, so the copy is
                ' best effort.
                Dim u = MyBase.Host.UI.RawUI.BackgroundColor 'need to access the background color to see if the clipboard is supported
                Clipboard.SetText(sb.ToString())
                MyBase.Host.UI.WriteVerboseLine("Automatically copied the request code to the clipboard for convenience.")

            Catch ex As Exception

            End Try
        End If
    End Sub


End Class

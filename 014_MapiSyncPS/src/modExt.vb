' Extension helpers that shape .NET values for PowerShell output: they turn exceptions into error
' records, attach note properties, choose the default displayed properties and make strings usable
' as file names. The methods share no state and need no call order.
Imports System.Management.Automation

Public Module modExt

    <System.Runtime.CompilerServices.Extension()>
    Public Function AsErrorRecord(ex As System.Exception, Optional affectedObject As Object = Nothing, Optional errorID As String = Nothing, Optional Cat As ErrorCategory = ErrorCategory.NotSpecified) As ErrorRecord

' When errorID is Nothing, the exception's Source becomes the error ID.
Return New ErrorRecord(ex, If(errorID, ex.Source), Cat, affectedObject)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddNote(ps As PSObject, PropName As String, value As Object)

' A Nothing object is skipped without error.
If ps IsNot Nothing  Then
ps.Properties.Add(New PSNoteProperty(PropName, value))
    End If
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetDefaultDisplayProps(pso As PSObject, ParamArray PropNames As String())
        Dim defPropSet As New PSPropertySet("DefaultDisplayPropertySet", PropNames)
        Dim comMemSetMembers As PSMemberInfo() = {defPropSet}

        ' Any exception from Add, such as when the object already has a PSStandardMembers set, is
        ' swallowed and never reaches the caller.
        Try
            pso.Members.Add(New PSMemberSet("PSStandardMembers", comMemSetMembers))
        Catch ex As Exception
        End Try

    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToSafeFileName(s As String) As String
        ' Each invalid character becomes "_"; on Windows "a/b:c" returns "a_b_c".
        If System.IO.Path.GetInvalidFileNameChars().Any(Function(__) s.Contains(__)) Then
            For Each c As Char In System.IO.Path.GetInvalidFileNameChars
                s = s.Replace(c, "_")
            Next
        End If
        Return s
    End Function
End Module

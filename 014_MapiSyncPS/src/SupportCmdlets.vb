' Cmdlets that create filter and action objects for sync tasks and clear MAPI profiles from the
' LocalSystem account. New-ItemFilter checks each property name against PropTag.FromPropName
' through its validator attribute. It then checks in BeginProcessing that at least one property
' list is set and that both folder patterns compile as regular expressions. Each ProcessRecord
' then builds one ItemFilter from the bound values. Remove-ServiceProfiles narrows the requested
' names to profiles that exist, asks once for the whole batch, and then deletes and rechecks each
' profile.
Imports System.Management.Automation
Imports System.ServiceProcess
Imports System.Security.Principal
Imports Mapi.NET.Profiles
Imports Mapi.NET
Imports Mapi.NET.Structs
Imports MapiSyncEngine
Imports System.Text.RegularExpressions
Imports MapiSyncTask
Imports MapiSyncTask.ItemFilter

<Cmdlet(VerbsCommon.[New], "FolderSpecificAllowedActionsCollection")>
Public Class NewFolderSpecificAllowedActionsCollection
    Inherits PSCmdlet

    Protected Overrides Sub ProcessRecord()
        ' The collection is emitted empty. The caller fills it afterwards.
        WriteObject(New AllowedActionsCollection)
    End Sub

End Class

<Cmdlet(VerbsCommon.[New], "ItemFilter")>
Public Class NewItemFilter
    Inherits PSCmdlet

    ''' <summary>
    ''' Accepts a single string, an IEnumerable or an IEnumerator. Every element must be non-null
    ''' and map to a property whose ID is not 0, and empty input is rejected. Arguments of any other
    ''' type pass without checks.
    ''' </summary>
    Private Class MapiPropValidator
        Inherits ValidateArgumentsAttribute

        Protected Overrides Sub Validate(ByVal arguments As Object, ByVal engineIntrinsics As EngineIntrinsics)

            If arguments Is Nothing Then
                Throw New ValidationMetadataException("ArgumentIsNull")
            End If

            Dim s As String = TryCast(arguments, String)
            Dim ie As IEnumerable = Nothing

            If s Is Nothing Then

                ie = TryCast(arguments, IEnumerable)

                If ie Is Nothing Then

                    Dim e As IEnumerator = TryCast(arguments, IEnumerator)
                    If e IsNot Nothing Then
                        Dim count As Integer = 0
                        While e.MoveNext()
                            count += 1
                            If e.Current Is Nothing Then
                                Throw New ValidationMetadataException("ArgumentIsNull")
                            Else
                                ' FromPropName returning ID 0 is treated as "no such MAPI
                                ' property".
                                If PropTag.FromPropName(CStr(e.Current)).ID = 0 Then Throw New ValidationMetadataException(String.Format("Argument value of '{0}' does not map to a MAPI property.", e.Current))
                            End If
                        End While
                        If count = 0 Then
                            Throw New ValidationMetadataException("ArgumentIsEmpty")
                        End If
                    End If

                Else
                    Dim count As Integer = 0
                    For Each obj As Object In ie
                        count += 1

                        If obj Is Nothing Then Throw New ValidationMetadataException("ArgumentIsNull")
                        s = TryCast(obj, String)
                        If s IsNot Nothing AndAlso String.IsNullOrEmpty(s) Then
                            Throw New ValidationMetadataException("ArgumentCollectionContainsEmpty")
                        ElseIf PropTag.FromPropName(s).ID = 0 Then
                            Throw New ValidationMetadataException(String.Format("Argument value of '{0}' does not map to a MAPI property.", s))
                        End If
                    Next
                    If count = 0 Then Throw New ValidationMetadataException("ArgumentIsEmpty")
                End If

            Else
                If String.IsNullOrEmpty(s) Then Throw New ValidationMetadataException("ArgumentIsEmpty")

                If PropTag.FromPropName(s).ID = 0 Then
                    Throw New ValidationMetadataException(String.Format("Argument value of '{0}' does not map to a MAPI property.", arguments))
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The chosen value is copied into ItemFilter.AttachmentDataConversion. When the parameter is
    ''' omitted, it is None (0).
    ''' </summary>
    Public Enum AttachConvert As Integer
        None = 0
        AnsiText = 1
        UnicodeText = 2
        Utf8Text = 3
    End Enum

    <Parameter(Mandatory:=False)>
    <MapiPropValidator>
    Public Property ItemProps As String()

    <Parameter(Mandatory:=False)>
    <MapiPropValidator>
    Public Property RecipientProps As String()

    <Parameter(Mandatory:=False)>
    <MapiPropValidator>
    Public Property AttachmentProps As String()

    <Parameter(Mandatory:=True)>
    <ValidateNotNullOrEmpty>
    Public Property FilterScript As ScriptBlock

    <Parameter(Mandatory:=False)>
    Public Property FolderIncludePattern As String

    <Parameter(Mandatory:=False)>
    Public Property FolderExcludePattern As String

    <Parameter(Mandatory:=False)>
    Public Property AttachmentConversion As AttachConvert

    Protected Overrides Sub BeginProcessing()
        MyBase.BeginProcessing()

        ' The nested checks throw only when all three property lists are null or empty.
        If ItemProps Is Nothing OrElse ItemProps.Length = 0 Then
            If RecipientProps Is Nothing OrElse RecipientProps.Length = 0 Then
                If AttachmentProps Is Nothing OrElse AttachmentProps.Length = 0 Then Throw New PSArgumentException("At least one of the property parameters must contain a property to analyze.")
            End If
        End If

        If Not String.IsNullOrEmpty(FolderIncludePattern) Then
            Try
                ' The Regex is built only to check the pattern and is then discarded. Its parse
                ' error message is passed on in the argument exception.
                Dim regEx As New Regex(FolderIncludePattern)
            Catch ex As Exception
                Throw New PSArgumentException(String.Format("The FolderIncludePattern is invalid for a Regex pattern. {0}", ex.Message))
            End Try
        End If

        If Not String.IsNullOrEmpty(FolderExcludePattern) Then
            Try
                Dim regEx As New Regex(FolderExcludePattern)
            Catch ex As Exception
                Throw New PSArgumentException(String.Format("The FolderExcludePattern is invalid for a Regex pattern. {0}", ex.Message))
            End Try
        End If

    End Sub

    Protected Overrides Sub ProcessRecord()
        Dim itmf As New ItemFilter
        itmf.AttachmentDataConversion = AttachmentConversion

        ' The sets are case-insensitive, so names that differ only in case are stored once. Each
        ' set is created even when its parameter is omitted, so the filter never holds a null set.
        itmf.AttachmentProps = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If AttachmentProps IsNot Nothing Then
            For Each prop As String In AttachmentProps
                itmf.AttachmentProps.Add(prop)
            Next
        End If

        itmf.ItemProps = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If ItemProps IsNot Nothing Then
            For Each prop As String In ItemProps
                itmf.ItemProps.Add(prop)
            Next
        End If

        itmf.RecipientProps = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If RecipientProps IsNot Nothing Then
            For Each prop As String In RecipientProps
                itmf.RecipientProps.Add(prop)
            Next
        End If

        ' The script is stored as its source text, not as a ScriptBlock object.
        itmf.FilterScript = FilterScript.ToString
        itmf.FoldersIncluded = FolderIncludePattern
        itmf.FoldersExcluded = FolderExcludePattern

        Dim pso As New PSObject(itmf)

        WriteObject(pso)
    End Sub

End Class

<Cmdlet(VerbsCommon.Remove, "ServiceProfiles")>
Public Class RemoveServiceProfiles
    Inherits PSCmdlet
    <Parameter(Mandatory:=False, Position:=0)>
    Public Property ProfilesToRemove As String()

    <Parameter(Mandatory:=False)>
    Public Property Force As SwitchParameter

    Protected Overrides Sub ProcessRecord()
        ' Profiles are read from the registry profile store of the LocalSystem account.
        Dim pm As New RegistryProfile.Profiles(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing))

        ' With no names, all existing profiles are targeted. Otherwise only existing names are
        ' kept, with case-insensitive deduplication. For example, "A", "a" and "Missing" become
        ' one entry.
        If ProfilesToRemove Is Nothing OrElse ProfilesToRemove.Length = 0 Then
            ProfilesToRemove = pm.GetProfileNames.ToArray
        Else
            Dim [set] As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
            For Each s As String In ProfilesToRemove
                If pm.Exists(s, False) Then
                    [set].Add(s)
                End If
            Next

            ProfilesToRemove = [set].ToArray
        End If

        'nothing to do...
        If ProfilesToRemove Is Nothing OrElse ProfilesToRemove.Length = 0 Then Return

        ' One prompt covers the whole batch and shows how many profiles will be removed. Force
        ' skips it.
        If Not Force.IsPresent Then
            If Not ShouldContinue(String.Format("Continue to remove {0} MAPI profiles from the SuperExmerge service?", ProfilesToRemove.Length),
                                 "Confirm profile removal") Then Return
        End If

        For Each s As String In ProfilesToRemove
            ' Existence is checked again because a profile may have gone since the list was built.
            If pm.Exists(s, False) Then
                Try
                    ' A failed delete is written as a non-terminating error. The check that
                    ' follows still warns if the profile remains.
                    RegistryProfile.Profiles.DeleteProfile(s, pm)
                Catch ex As Exception
                    WriteError(AsErrorRecord(ex, Nothing, Nothing, ErrorCategory.NotSpecified))
                End Try
                If Not pm.Exists(s, False) Then
                    WriteVerbose(String.Format("Profile '{0}' has been removed.", s))
                Else
                    WriteWarning(String.Format("An issue occurred removing the profile named '{0}'.", s))
                End If
            End If
        Next

    End Sub
End Class

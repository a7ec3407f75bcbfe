Imports System.Management.Automation
Imports System.Text.RegularExpressions

''' <summary>
''' Verifies the string content to be used as a SyncTrackingID.
''' </summary>
Friend Class ValidateSyncTrackingIDAttribute
    Inherits ValidateArgumentsAttribute

    ''' <summary>
    ''' <para type="description">Verifies the string content to be used as a SyncTrackingID.</para>
    ''' </summary>
    ''' <param name="arguments">The String input data to validate.</param>
    ''' <param name="engineIntrinsics">The EngineIntrinsics context.</param>
    Protected Overrides Sub Validate(arguments As Object, engineIntrinsics As EngineIntrinsics)

        If arguments Is Nothing Then
            Throw New System.Management.Automation.ValidationMetadataException("SyncTrackingID Argument Is Null")
        End If

        ' Non-string arguments are not checked here and pass validation.
        If TypeOf arguments Is String Then

            ' Whitespace such as " " gets past this check but fails the pattern.
            If String.IsNullOrEmpty(CType(arguments, String)) Then
                Throw New System.Management.Automation.ValidationMetadataException(
                                "SyncTrackingID is null or empty.")
            End If

            ' The pattern is anchored, so the whole text must match it. For
            ' example, "x1a=2by" fails.
            If Not Regex.IsMatch(arguments.ToString, "^[a-fA-F0-9]+=[a-fA-F0-9]+\z") Then
                Throw New System.Management.Automation.ValidationMetadataException(
                    "SyncTrackingID is not in the correct format.")
            End If
        End If

    End Sub

End Class

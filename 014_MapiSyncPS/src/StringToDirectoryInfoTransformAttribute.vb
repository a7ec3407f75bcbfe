Imports System.Management.Automation

''' <summary>
''' Transforms a string into a DirectoryInfo object.
''' </summary>
Friend Class StringToDirectoryInfoTransformAttribute
    Inherits System.Management.Automation.ArgumentTransformationAttribute

    ''' <summary>
    ''' Transforms String input data into a DirectoryInfo object.
    ''' </summary>
    ''' <param name="engineIntrinsics">The EngineIntrinsics context.</param>
    ''' <param name="inputData">The string input data to transform.</param>
    ''' <returns>The transformed DirectoryInfo object.</returns>
    Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics,
                                        inputData As Object) As Object

        ' The loop runs at most twice: once to unwrap a PSObject holding a string, and once to
        ' convert that string.
        Do
            ' Anything that reaches this point without being returned ends in this exception or
            ' the one after the loop.
            If inputData Is Nothing Then
                Throw New System.Management.Automation.ValidationMetadataException(
                    "The inputData is null.")
            End If

            '  The input data is a string.
            If TypeOf inputData Is String Then
                ' Remove GRAVE ACCENT (backtick) characters.
                inputData = inputData.ToString().Replace("`", "")
                ' Backticks are stripped before this point, so "C:\My`Dir" becomes "C:\MyDir". The
                ' path is not checked for existence. Input made only of backticks becomes empty,
                ' and the constructor rejects an empty path.
                Return New IO.DirectoryInfo(inputData)
            End If

            '   The input data is a DirectoryInfo object.
            If TypeOf inputData Is IO.DirectoryInfo Then
                ' An existing DirectoryInfo is returned as the same instance.
                Return inputData
            End If

            ' The input data is a PSObject, try to extract the BaseObject.
            If TypeOf inputData Is System.Management.Automation.PSObject Then

                ' Extract the BaseObject
                Dim objectData = CType(inputData, System.Management.Automation.PSObject).BaseObject

                ' The BaseObject is a string.  Loop to transform it.
                If TypeOf objectData Is String Then

                    ' On the next pass the string branch converts this value.
                    inputData = objectData

                    ' The BaseObject is a DirectoryInfo object.
                ElseIf TypeOf objectData Is IO.DirectoryInfo Then
                    Return objectData

                    ' The BaseObject could not be transformed.
                Else

                    Exit Do

                End If
            Else

                ' Any other type, such as an object array, falls through to the exception below.
                Exit Do

            End If

            ' Re-Loop to process the extracted BaseObject.
        Loop

        ' The InputData was either not a String/DirectoryInfo or could not be extracted.
        Throw New System.Management.Automation.ValidationMetadataException(
            "The inputData is not or could not be converted to a DirectoryInfo object")
    End Function
End Class

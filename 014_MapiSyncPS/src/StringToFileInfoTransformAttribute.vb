Imports System.Management.Automation

''' <summary>
''' Transforms a string into a FileInfo object.
''' </summary>
Friend Class StringToFileInfoTransformAttribute
    Inherits System.Management.Automation.ArgumentTransformationAttribute

    ''' <summary>
    ''' Transforms String input data into a FileInfo object.
    ''' </summary>
    ''' <param name="engineIntrinsics">The EngineIntrinsics context.</param>
    ''' <param name="inputData">The string input data to transform.</param>
    ''' <returns>The transformed FileInfo object.</returns>
    Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics,
                                        inputData As Object) As Object

        ' The loop runs at most twice: once to unwrap a PSObject holding a string, and once to
        ' convert that string.
        Do
            If inputData Is Nothing Then
                Throw New System.Management.Automation.ValidationMetadataException(
                    "The inputData is null.")
            End If

            '  The input data is a string.
            If TypeOf inputData Is String Then
                ' Remove GRAVE ACCENT (backtick) characters.
                inputData = inputData.ToString().Replace("`", "")
                ' Backticks are stripped before this point, so "C:\a`b.txt" becomes "C:\ab.txt".
                ' The file is not checked for existence. Input made only of backticks becomes
                ' empty, and the constructor rejects an empty path.
                Return New IO.FileInfo(inputData)
            End If

            '   The input data is a FileInfo object.
            If TypeOf inputData Is IO.FileInfo Then
                ' An existing FileInfo is returned as the same instance.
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

                    ' The BaseObject is a FileInfo object.
                ElseIf TypeOf objectData Is IO.FileInfo Then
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

        ' The InputData was either not a String/FileInfo or could not be extracted.
        Throw New System.Management.Automation.ValidationMetadataException(
            "The inputData is not or could not be converted to a DirectoryInfo object")
    End Function
End Class

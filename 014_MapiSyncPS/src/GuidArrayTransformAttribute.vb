Imports System.Management.Automation

''' <summary>
''' Transforms input data into an array of GUID values.
''' </summary>
Friend Class GuidArrayTransformAttribute
    Inherits System.Management.Automation.ArgumentTransformationAttribute

    ''' <summary>
    ''' Transforms input data into an array of GUID values.
    ''' </summary>
    ''' <param name="engineIntrinsics">The EngineIntrinsics context.</param>
    ''' <param name="inputData">The input data to transform.</param>
    ''' <returns>The transformed GUID array.</returns>
    Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics,
                                        inputData As Object) As Object
        ' The loop can take several passes, for example PSObject, then its TaskID value, then a
        ' wrapped Guid, then an array.
        Do

            If inputData Is Nothing Then
                Throw New System.Management.Automation.ValidationMetadataException(
                    "The inputData is null.")
            End If

            '  The input data is a String
            If TypeOf inputData Is String Then
                ' A single value always becomes a one-element array. Guid.Parse throws
                ' FormatException for a malformed string, not ValidationMetadataException.
                Return {Guid.Parse(inputData.ToString())}

                '  The input data is a String array
            ElseIf TypeOf inputData Is String() Then

                Dim convertedData As New List(Of Guid)

                For Each stringObj As String In CType(inputData, String())
                    ' One malformed element fails the whole array, and no partial result is
                    ' returned.
                    convertedData.Add(Guid.Parse(stringObj))
                Next

                Return convertedData.ToArray

                '  The input data is a Guid
            ElseIf TypeOf inputData Is Guid Then

                Return {CType(inputData, Guid)}

                '  The input data is already a GUID array.
            ElseIf TypeOf inputData Is Guid() Then

                ' An existing Guid array is returned as the same instance.
                Return inputData

                ' The input data is a PSObject, try to extract the BaseObject.
            ElseIf TypeOf inputData Is System.Management.Automation.PSObject Then

                ' Extract the BaseObject
                With CType(inputData, System.Management.Automation.PSObject)

                    ' The BaseObject is a string, guid value, guid array or string array, then loop to transform it.
                    If TypeOf .BaseObject Is String OrElse
                        TypeOf .BaseObject Is String() OrElse
                        TypeOf .BaseObject Is Guid OrElse
                        TypeOf .BaseObject Is Guid() Then
                        inputData = .BaseObject

                        '   The object has a TaskID property, loop to transform its value.
                    ElseIf .Properties.Any(Function(x As PSPropertyInfo)
                                               ' The name is matched ignoring case, so "taskid" or
                                               ' "TaskId" also qualify.
                                               Return x.Name.Equals("TaskID", StringComparison.OrdinalIgnoreCase)
                                           End Function) Then

                        ' If the TaskID value is null, the null check on the next pass throws.
                        inputData = .Properties("TaskID").Value

                        '   The BaseObject could not be transformed.
                    Else

                        Exit Do

                    End If

                End With

                ' The input data could not be transformed.
            Else

                ' Other types, including object arrays and lists, end in the exception below.
                Exit Do

            End If

            ' Re-Loop to process the extracted BaseObject.
        Loop

        ' The InputData could not be converted or extracted.
        Throw New System.Management.Automation.ValidationMetadataException(
            "The inputData is not or could not be converted to a list of GUID values.")
    End Function

End Class

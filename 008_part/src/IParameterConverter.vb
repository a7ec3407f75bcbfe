''' <summary>
''' Converts a (CMD run-time) parameter value to its run-time equivalent.
''' </summary>
Public Interface IParameterConverter

    ''' <summary>
    ''' The (CMD run-time) parameter name handled by this converter.
    ''' </summary>
    ReadOnly Property ParameterName As String

    ''' <summary>
    ''' Converts the specified parameter value (string).
    ''' </summary>
    ''' <param name="value">(CMD) property value (string) to convert.</param>
    Function Convert(ByVal value As String) As Object

End Interface

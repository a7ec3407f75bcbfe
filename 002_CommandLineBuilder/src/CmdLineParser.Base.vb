''' <summary>
''' Parses a command line of the form <c>-name value -name "a value" -switch</c> against the
''' registered required and optional parameter names. A name with no value following it is a switch
''' and reads as "True".
''' </summary>
Public Class CmdLineParser

  Protected _parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
  Protected _requiredParameters As New List(Of String)
  Protected _optionalParameters As New List(Of String)

  ''' <summary>Parameters whose value is a credential in its string form (user:password or Cached:name).</summary>
  Public ReadOnly Property CredentialParameters As New List(Of String)

  Protected Sub SetRequiredParameters(names As String())
    _requiredParameters.AddRange(names)
  End Sub

  Protected Sub SetOptionalParameters(names As String())
    _optionalParameters.AddRange(names)
  End Sub

  Public Sub SetCredentialParameters(ParamArray names As String())
    CredentialParameters.Clear()
    CredentialParameters.AddRange(names)
  End Sub

  ''' <summary>The value given for a parameter, or Nothing when it was not given.</summary>
  Default Public Property Parameter(name As String) As String
    Get
      Dim value As String = Nothing
      _parameters.TryGetValue(name, value)
      Return value
    End Get
    Set(value As String)
      _parameters(name) = value
    End Set
  End Property

  Public Function ContainsParameter(name As String) As Boolean
    Return _parameters.ContainsKey(name)
  End Function

  ''' <summary>
  ''' Reads the parameters from a command line. Throws ArgumentException for a name that is not
  ''' registered, a missing required parameter, or a credential value that is not in its string form.
  ''' </summary>
  Public Sub Parse(cmdLine As String)
    _parameters.Clear()
    Dim tokens = Text.RegularExpressions.Regex.Matches(If(cmdLine, ""), """([^""]*)""|(\S+)").Cast(Of Text.RegularExpressions.Match)().ToList()
    For i = 0 To tokens.Count - 1
      If Not tokens(i).Groups(2).Success OrElse Not tokens(i).Value.StartsWith("-") Then _
          Throw New ArgumentException($"Unexpected value '{tokens(i).Value}' on the command line.")
      Dim name = tokens(i).Value.Substring(1)
      If Not _requiredParameters.Concat(_optionalParameters).Contains(name, StringComparer.OrdinalIgnoreCase) Then _
          Throw New ArgumentException($"Unknown parameter '-{name}'.")
      Dim value = "True"
      If i + 1 < tokens.Count AndAlso (tokens(i + 1).Groups(1).Success OrElse Not tokens(i + 1).Value.StartsWith("-")) Then
        i += 1
        value = If(tokens(i).Groups(1).Success, tokens(i).Groups(1).Value, tokens(i).Value)
      End If
      _parameters(name) = value
    Next

    For Each name In _requiredParameters
      If String.IsNullOrEmpty(Parameter(name)) Then Throw New ArgumentException($"The required parameter '-{name}' is missing.")
    Next
    For Each name In CredentialParameters
      If ContainsParameter(name) AndAlso Not Parameter(name).Contains(":") Then _
          Throw New ArgumentException($"The credential given for '-{name}' is empty or incomplete.")
    Next
  End Sub

End Class

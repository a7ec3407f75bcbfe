''' <summary>
''' Typed front ends over the string-keyed CmdLineParser base, where enum member names act as
''' parameter names. Construction registers RequiredParams names as required first, then the
''' two-enum class registers OptionalParams names as optional. Indexers and lookups turn enum values
''' into names with ToString and delegate to the base.
''' </summary>
Public Class CmdLineParser(Of RequiredParams, OptionalParams)
  Inherits CmdLineParser(Of RequiredParams)

  ''' <summary>
  ''' In .NET, an exception from a shared constructor reaches the caller wrapped in a
  ''' TypeInitializationException on first use of the closed type.
  ''' </summary>
  Shared Sub New()
    If Not GetType(RequiredParams).IsEnum() Then _
        Throw New ArgumentException("The 'RequiredParams' generic argument must be an Enum type.")

    If Not GetType(OptionalParams).IsEnum() Then _
        Throw New ArgumentException("The 'OptionalParams' generic argument must be an Enum type.")
  End Sub

  Public Sub New()
    SetOptionalParameters([Enum].GetNames(GetType(OptionalParams)))
  End Sub

  Default Public Overloads Property Parameter(ByVal param As OptionalParams) As String
    Get
      ' A member such as Verbose is read under the key "Verbose".
      Return MyBase.Parameter(param.ToString)
    End Get
    Set(ByVal value As String)
      MyBase.Parameter(param.ToString) = value
    End Set
  End Property

  Public Overloads Function ContainsParameter(parameterName As OptionalParams) As Boolean
    Return _parameters.ContainsKey(parameterName.ToString)
  End Function

End Class

Public Class CmdLineParser(Of RequiredParams)

  Inherits CmdLineParser

  Public Sub New()
    SetRequiredParameters([Enum].GetNames(GetType(RequiredParams)))
  End Sub

  Shared Sub New()
    If Not GetType(RequiredParams).IsEnum() Then _
        Throw New ArgumentException("The 'RequiredParams' generic argument must be an Enum type.")
  End Sub

  Default Public Overloads Property Parameter(param As RequiredParams) As String
    Get
      Return MyBase.Parameter(param.ToString)
    End Get
    Set(ByVal value As String)
      MyBase.Parameter(param.ToString) = value
    End Set
  End Property

  Public Overloads Sub SetCredentialParameters(ParamArray param As RequiredParams())
    ' Clearing first makes each call replace the credential list; calling with no arguments leaves
    ' it empty.
    CredentialParameters.Clear()
    For Each p As RequiredParams In param
      Me.CredentialParameters.Add(p.ToString)
    Next
  End Sub

  Public Overloads Function ContainsParameter(parameterName As RequiredParams) As Boolean
    Return _parameters.ContainsKey(parameterName.ToString)
  End Function

End Class

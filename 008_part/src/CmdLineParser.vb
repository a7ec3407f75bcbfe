''' <summary>
''' Two generic layers map enum members onto the string parameter names of the base CmdLineParser.
''' The constructors chain: the one-argument layer registers every RequiredParams name, then the
''' two-argument layer registers every OptionalParams name. The shared constructors reject non-enum
''' type arguments, which surfaces as a TypeInitializationException on first use. The indexers and
''' ContainsParameter convert a member with ToString, so member names must match the registered
''' names exactly.
''' </summary>
Public Class CmdLineParser(Of RequiredParams, OptionalParams)
	Inherits CmdLineParser(Of RequiredParams)

	Shared Sub New()
		If Not GetType(RequiredParams).IsEnum Then Throw New ArgumentException("The 'RequiredParams' generic argument must be an Enum type.")
		If Not GetType(OptionalParams).IsEnum Then Throw New ArgumentException("The 'OptionalParams' generic argument must be an Enum type.")
	End Sub

	Public Sub New()
		MyBase.SetOptionalParameters([Enum].GetNames(GetType(OptionalParams)))
	End Sub

	Default Overloads Property Parameter(param As OptionalParams) As String
		Get
			Return MyBase.Parameter(param.ToString())
		End Get
		Set(value As String)
			MyBase.Parameter(param.ToString()) = value
		End Set
	End Property

	Public Overloads Function ContainsParameter(parameterName As OptionalParams) As Boolean
		Return _parameters.ContainsKey(parameterName.ToString())
	End Function
End Class

Public Class CmdLineParser(Of RequiredParams)
	Inherits CmdLineParser

	Shared Sub New()
		If Not GetType(RequiredParams).IsEnum Then Throw New ArgumentException("The 'RequiredParams' generic argument must be an Enum type.")
	End Sub

	Public Sub New()
		MyBase.SetRequiredParameters([Enum].GetNames(GetType(RequiredParams)))
	End Sub

	Default Overloads Property Parameter(param As RequiredParams) As String
		Get
			Return MyBase.Parameter(param.ToString())
		End Get
		Set(value As String)
			MyBase.Parameter(param.ToString()) = value
		End Set
	End Property

	''' <summary>
	''' Replaces the credential list rather than appending to it, so a call with no arguments leaves
	''' the list empty.
	''' </summary>
	Public Sub SetCredentialParameters(ParamArray param() As RequiredParams)
		MyBase.CredentialParameters.Clear()

		For Each paramItem As RequiredParams In param
			MyBase.CredentialParameters.Add(paramItem.ToString())
		Next
	End Sub

	Public Overloads Function ContainsParameter(parameterName As RequiredParams) As Boolean
		Return _parameters.ContainsKey(parameterName.ToString())
	End Function
End Class

' Adapts a .NET delegate into an SQLite function through SQLiteFunctionEx. Invoke runs any
' converter registered for an argument position and then calls the delegate dynamically. When no
' delegate is set, the call falls back to the base Invoke.
Imports System.Data.SQLite

Public Class TableFunction
    Inherits SQLiteFunctionEx

    Public Delegate Function ParameterConverter(dataToConvert As Object) As Object

    Public Sub New(name As String, functionDelegate As [Delegate])
        MyBase.New
        Me.FunctionDelegate = functionDelegate
        Me.Name = name
    End Sub

    ''' <summary>
    ''' Converters come as (paramIndex, convertFunction) pairs; if an index repeats, the later
    ''' converter replaces the earlier one.
    ''' </summary>
    Public Sub New(name As String, functionDelegate As [Delegate], ParamArray converters As (paramIndex As Integer, convertFunction As ParameterConverter)())
        MyBase.New()
        Me.FunctionDelegate = functionDelegate
        If converters IsNot Nothing AndAlso converters.Length <> 0 Then
            For Each conv In converters
                Me._converters(conv.paramIndex) = conv.convertFunction
            Next
        End If
        Me.Name = name
    End Sub

    Public Property Name As String

    Public ReadOnly Property ParamCount As Integer
        Get
            ' Counts the parameters of the delegate's method, so it throws NullReferenceException
            ' while FunctionDelegate is Nothing.
            Return Me.FunctionDelegate.Method.GetParameters.Length
        End Get
    End Property

    Public FunctionDelegate As [Delegate]
    ''' <summary>
    ''' Maps a zero-based argument position to its converter; positions without an entry pass
    ''' through unchanged.
    ''' </summary>
    Friend _converters As New Dictionary(Of Integer, ParameterConverter)

    Public Sub AddParameterConverter(paramIndex As Integer, converter As ParameterConverter)
        Me._converters(paramIndex) = converter
    End Sub

    Public Overrides Function Invoke(args() As Object) As Object

        If Me.FunctionDelegate IsNot Nothing Then
            ' The argument count must equal the delegate's parameter count exactly, so a
            ' two-parameter delegate called with three arguments throws. Converted values
            ' overwrite entries of args in place before DynamicInvoke.
            If Me.FunctionDelegate.Method.GetParameters.Length = args.Length Then
                For i = 0 To args.Length - 1
                    If Me._converters.ContainsKey(i) Then args(i) = Me._converters(i).Invoke(args(i))
                Next
                Return Me.FunctionDelegate.DynamicInvoke(args)
            Else
                Throw New InvalidOperationException("The function delegate does not have the same number of parameters as the arguments provided.")
            End If
        End If

        Return MyBase.Invoke(args)
    End Function
End Class

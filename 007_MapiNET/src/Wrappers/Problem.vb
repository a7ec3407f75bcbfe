' Holds one entry of a property-problem report, with its index, property tag and MAPI error code,
' converted from an SPropProblem.
Imports System.Runtime.Remoting
Imports Mapi.NET.COM
Imports Mapi.NET.Flags

Namespace Wrappers

    Public Class Problem
        Public Index As Integer
        Public Tag As Tags
        Public ErrorCode As Enums.Mapi_Error
        Public Sub New()

        End Sub

        Public ReadOnly Property ErrorString As String
            Get
                ' Gives the enum member name, or the number as text when the code is not a defined
                ' Mapi_Error.
                Return ErrorCode.ToString
            End Get
        End Property

        Public Shared Widening Operator CType(o As Structs.SPropProblem) As Problem
            Return New Problem With {.ErrorCode = o.ErrorCode, .Index = o.Index, .Tag = o.Tag}
        End Operator
    End Class

End Namespace

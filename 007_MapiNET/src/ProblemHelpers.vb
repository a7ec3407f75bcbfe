' Defines exceptions that carry a Mapi_Error code. The base class builds its message from the code
' and keeps the code across serialization. The subclass fixes the code to PropertyProblems and
' adds an HResult for each failing tag.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Mapi.NET.Enums
Imports Mapi.NET.Structs

''' <summary>
''' _e is written to SerializationInfo, so after deserialization Error holds the original
''' value.
''' </summary>
<Serializable()>
Public Class MapiException
    Inherits Exception

    Protected ReadOnly _e As Mapi_Error

    Public Sub New(e As Mapi_Error)
        ' The enum's name comes first, then its hexadecimal value in brackets.
        MyBase.New("MapiError: " & e.ToString & " [0x" & e.ToString("X"c) & "]")
        _e = e
    End Sub

    Public Sub New(message As String, e As Mapi_Error)
        MyBase.New(message)
        _e = e
    End Sub

    Public Sub New(message As String, innerException As Exception, e As Mapi_Error)
        MyBase.New(message, innerException)
        _e = e
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        ' The key must match the one GetObjectData writes, or GetValue throws.
        _e = CType(info.GetValue("MapiError", GetType(Mapi_Error)), Mapi_Error)
    End Sub

    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("MapiError", _e, GetType(Mapi_Error))
    End Sub

    Public ReadOnly Property [Error] As Mapi_Error
        Get
            Return _e
        End Get
    End Property

    Public ReadOnly Property ErrorString As String
        Get
            ' The value is lowercase hex padded to eight digits, so a value of 4 gives
            ' "[0x00000004]" followed by the enum name.
            Return String.Format("[0x{0}] {1}", _e.ToString("x").PadLeft(8, "0"c), _e.ToString())
        End Get
    End Property
End Class

Public Class MapiPropertiesException
    Inherits MapiException

    Protected ReadOnly _problems As Dictionary(Of Tags, HResult)

    Public Sub New(problems As Dictionary(Of Tags, HResult))
        ' The caller's dictionary is kept by reference, so later changes by the caller show
        ' through Problems.
        MyBase.New(Mapi_Error.PropertyProblems)
        _problems = problems
    End Sub

    Public Sub New(message As String, problems As Dictionary(Of Tags, HResult))
        MyBase.New(message, Mapi_Error.PropertyProblems)
        _problems = problems
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public ReadOnly Property Problems As Dictionary(Of Tags, HResult)
        Get
            Return _problems
        End Get
    End Property
End Class

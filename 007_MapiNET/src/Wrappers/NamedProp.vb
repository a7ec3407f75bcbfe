' Identifies a MAPI named property by a property-set GUID and either a string name (MNID_STRING)
' or a numeric name (MNID_ID), with an optional property type. Only instances from the
' parameterless constructor, including each read of Null, keep IsNull True; both naming
' constructors clear it. The array conversion lets callers write a named property as a two- or
' three-element literal with the GUID first or second.
Imports Mapi.NET.Flags
Imports Mapi.NET.Enums


Namespace Wrappers

    Public Class NamedProp

        Public Guid As Guid
        Public Kind As NamedPropKind
        Public StringName As String
        Public NumericName As Integer
        Public ReadOnly IsNull As Boolean = True

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Returns a fresh instance on every read, so two reads of Null are different objects.
        ''' </summary>
        Public Shared ReadOnly Property Null As NamedProp
            Get
                Return New NamedProp()

            End Get
        End Property

        Public PropType As Enums.PROP_TYPE
        ''' <summary>
        ''' Omitting pt leaves the property type at its zero value.
        ''' </summary>
        Public Sub New(guid As Guid, name As String, Optional pt As Enums.PROP_TYPE = Nothing)
            Me.Guid = guid
            Kind = NamedPropKind.MNID_STRING
            StringName = name
            PropType = pt
            IsNull = False
        End Sub

        Public Sub New(guid As Guid, name As Integer, Optional pt As Enums.PROP_TYPE = Nothing)
            Me.Guid = guid
            Kind = NamedPropKind.MNID_ID
            NumericName = name
            PropType = pt
            IsNull = False
        End Sub

        Public Shared Widening Operator CType(value As Object()) As NamedProp
            ' A Nothing array gives a null property; an empty array passes the length checks and
            ' ends at the final throw.
            If value Is Nothing Then Return New NamedProp()

            If value.Length = 1 Then Throw New InvalidCastException("Cannot convert an array of 1 elements to a NamedProp.")
            If value.Length > 3 Then Throw New InvalidCastException("Cannot convert an array of more than 3 elements to a NamedProp.")

            ' Either order works: {guid, "Keywords"} and {"Keywords", guid} give the same
            ' string-named property, and {guid, 5} a numeric one. The name must be exactly a
            ' String or Integer, so a Long or Short name, or two GUIDs, fall through to the throw.
            If value.Length = 2 Then
                If TypeOf value(0) Is Guid Then
                    Dim guid As Guid = value(0)
                    If TypeOf value(1) Is String Then
                        Return New NamedProp(guid, CStr(value(1)), Nothing)
                    End If
                    If TypeOf value(1) Is Integer Then
                        Return New NamedProp(guid, CInt(value(1)), Nothing)
                    End If
                ElseIf TypeOf value(1) Is Guid Then
                    Dim guid As Guid = value(1)
                    If TypeOf value(0) Is String Then
                        Return New NamedProp(guid, CStr(value(0)), Nothing)
                    End If
                    If TypeOf value(0) Is Integer Then
                        Return New NamedProp(guid, CInt(value(0)), Nothing)
                    End If
                End If
            End If

            If value.Length = 3 Then
                If TypeOf value(0) Is Guid Then
                    Dim guid As Guid = value(0)
                    If TypeOf value(1) Is String Then
                        ' The third element is taken as the property type, converted at run time.
                        Return New NamedProp(guid, CStr(value(1)), value(2))
                    End If
                    If TypeOf value(1) Is Integer Then
                        Return New NamedProp(guid, CInt(value(1)), value(2))
                    End If
                ElseIf TypeOf value(1) Is Guid Then
                    Dim guid As Guid = value(1)
                    If TypeOf value(0) Is String Then
                        Return New NamedProp(guid, CStr(value(0)), value(2))
                    End If
                    If TypeOf value(0) Is Integer Then
                        Return New NamedProp(guid, CInt(value(0)), value(2))
                    End If
                End If
            End If

            Throw New InvalidCastException("Cannot convert the array to a NamedProp.  The 2 elements must be a GUID and a STRING or INTEGER")
        End Operator

    End Class

End Namespace

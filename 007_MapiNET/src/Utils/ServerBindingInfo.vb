' Describes a server that a MAPI connection binds to, as a host entry plus a connection type, with
' equality based on host name and addresses. The hash uses only the host name, ignoring case, so
' instances that compare equal hash alike.
Imports System.Net

Namespace Utils
    Public Class ServerBindingInfo
        Private Sub New()
        End Sub
        Friend Sub New(server As IPHostEntry, connectionType As MapiServerBindingHook.ConnectionType)
            Me.Server = server
            Me.ConnectionType = connectionType
        End Sub
        Public ReadOnly Property Server As IPHostEntry
        Public ReadOnly Property ConnectionType As MapiServerBindingHook.ConnectionType
        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(Server.HostName)
        End Function
        ''' <summary>
        ''' Equal when the host names match ignoring case and either both address lists are Nothing
        ''' or every address of the other instance appears in this one. The test runs one way only,
        ''' so an instance whose addresses are a subset of this one's counts as equal.
        ''' ConnectionType is not compared.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Not TypeOf obj Is ServerBindingInfo Then Return False
            With DirectCast(obj, ServerBindingInfo)
                If .Server.HostName.Equals(Server.HostName, StringComparison.OrdinalIgnoreCase) Then
                    If .Server.AddressList Is Nothing AndAlso Server.AddressList Is Nothing Then
                        Return True
                    Else
                        If .Server.AddressList Is Nothing OrElse Server.AddressList Is Nothing Then
                            Return False
                        Else
                            If Not .Server.AddressList.Except(Server.AddressList).Any Then
                                Return True
                            End If
                        End If
                    End If
                End If
                Return False
            End With
        End Function
    End Class
End Namespace

Namespace My

    ''' <summary>
    ''' The module's My.Computer, with the Name that ValidateLicense reads. pwsh's
    ''' Microsoft.VisualBasic has no Microsoft.VisualBasic.Devices.Computer.
    ''' </summary>
    <HideModuleName>
    Friend Module MyComputer
        Friend ReadOnly Property Computer As New ComputerName

        Friend Class ComputerName
            Public ReadOnly Property Name As String
                Get
                    Return Environment.MachineName
                End Get
            End Property
        End Class
    End Module
End Namespace

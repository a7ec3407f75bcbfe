Imports System.Runtime.CompilerServices

Namespace ExtensionsAndUtils
    ''' <summary>
    ''' The string comparison the folder processor uses for folder paths.
    ''' </summary>
    Public Module StringExtensions
        <Extension>
        Public Function EqualsIgnoreCase(value As String, other As String) As Boolean
            Return String.Equals(value, other, StringComparison.OrdinalIgnoreCase)
        End Function
    End Module
End Namespace

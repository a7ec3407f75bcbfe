Namespace EnEx.CustomExceptions.NonPublic
    ''' <summary>Thrown when an array element in a frozen stream is not closed by an element end marker.</summary>
    Public Class EndOfArrayElementException
        Inherits Exception

        Public Sub New(marker As String)
            MyBase.New("An array element end marker was expected, found: " & marker)
        End Sub
    End Class
End Namespace

Namespace EnEx.Serialization.Interfaces
    ''' <summary>Marks a field whose base-type private fields FZ writes too.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class HasHiddenFields
        Inherits Attribute
    End Class
End Namespace

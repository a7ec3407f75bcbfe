' GetMessageView returns Nothing, so callers never receive an XElement.
Namespace Web.MessageView

    Friend Module MessageView
        Public Function GetMessageView() As XElement
            Return Nothing
        End Function

    End Module
End Namespace

' Unicode PST provider that only forwards construction to AnsiPstProvider.
Namespace Profiles
  Public Class UnicodePstProvider
    Inherits AnsiPstProvider
    Public Sub New(profileName As String, props As Wrappers.TableRow)
      MyBase.New(profileName, props)
    End Sub
  End Class
End Namespace

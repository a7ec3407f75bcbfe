' Unicode PST service that only forwards construction to AnsiPstService.
Namespace Profiles
  Public Class UnicodePstService
    Inherits AnsiPstService
    Public Sub New(profileName As String, props As Wrappers.TableRow)
      MyBase.New(profileName, props)
    End Sub
  End Class
End Namespace

Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The module's resources (My Project\Resources.resx, embedded as MapiSyncPS.Resources). The
    ''' images are kept as base64 text of PNG files and made into bitmaps when read.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MapiSyncPS.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ascii() As String
            Get
                Return ResourceManager.GetString("ascii")
            End Get
        End Property

        Friend ReadOnly Property CollapseChevronDown_16x() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(Convert.FromBase64String(ResourceManager.GetString("CollapseChevronDown_16x"))))
            End Get
        End Property

        Friend ReadOnly Property CollapseChevronLeft_16x() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(Convert.FromBase64String(ResourceManager.GetString("CollapseChevronLeft_16x"))))
            End Get
        End Property
    End Module
End Namespace

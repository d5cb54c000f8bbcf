Namespace My.Resources

    ''' <summary>
    ''' The project's images, read from Resources.resx (blank placeholders for the chart's toolbar).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("CommonTools.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Copy() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Copy"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property down() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("down"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MapPanel() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MapPanel"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property hand() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("hand"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zoom_in() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zoom_in"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property settings() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("settings"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zoom_preview() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zoom_preview"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module

End Namespace

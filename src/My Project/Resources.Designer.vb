Namespace My.Resources

    ''' <summary>
    ''' The project's images, read from Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("GUI.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property scanner110x110() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("scanner110x110"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Screen100x100() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Screen100x100"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property process110x110() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("process110x110"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property remove40x40() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("remove40x40"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Add40x40() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Add40x40"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property exit40x40() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("exit40x40"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CorporateLogo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CorporateLogo"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

Namespace My.Resources

    ''' <summary>
    ''' The program's images: the menu icons and the splash (blank placeholders for now).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WelsaLix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property application_view_list() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("application_view_list"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property application_delete() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("application_delete"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Copy_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Copy_16x16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Text_Document_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Text_Document_16x16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property disk() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("disk"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property delete() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("delete"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property color_wheel() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("color_wheel"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Info() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Info"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Picture_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Picture_16x16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Actions_application_exit_icon16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Actions_application_exit_icon16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GarletraV64() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GarletraV64"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GarletraV128() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GarletraV128"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

Namespace My.Resources

    ''' <summary>
    ''' Typed access to the images of My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("myCONTROL.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Button_Blau() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Blau"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Blau_off_blau() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Blau_off_blau"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Blau_on_grün() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Blau_on_grün"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Gelb() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Gelb"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Grün() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Grün"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Rot1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Rot1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Blau_RUND_UP() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Blau_RUND_UP"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Blau_RUND_DOWN1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Blau_RUND_DOWN1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Fader_Knopf_weiss_hor_Klein1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Fader_Knopf_weiss_hor_Klein1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Hintergrund_PANEL() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Hintergrund_PANEL"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

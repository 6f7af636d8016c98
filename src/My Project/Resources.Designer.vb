Namespace My.Resources
    ''' <summary>The plug-in's resources, from Resources.resx.</summary>
    Friend Module Resources
        Private ReadOnly resourceMan As New Global.System.Resources.ResourceManager("SMS_Gateway_Clickatell_PI.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property Clickatell() As Global.System.Drawing.Bitmap
            Get
                Return CType(resourceMan.GetObject("Clickatell"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

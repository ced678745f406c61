Namespace My.Resources

    ''' <summary>
    ''' The plug-in's resources, read from My Project\Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("IxnoNex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The plug-in's logo.
        ''' </summary>
        Friend ReadOnly Property Syririo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Syririo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace

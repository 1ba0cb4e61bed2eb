Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("PedidoSiteServer.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Pausar() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Pausar"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Play() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Play"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace

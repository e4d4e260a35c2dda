Namespace My.Resources

    ''' <summary>
    ''' The project's images, read from My Project/Resources.resx. The images are blank placeholders.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("modEntities.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property notificaciones() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("notificaciones", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property orden_entrega_entregadas_on() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("orden_entrega_entregadas_on", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property orden_entrega_nuevas_on() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("orden_entrega_nuevas_on", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property orden_entrega_parciales_on() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("orden_entrega_parciales_on", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property orden_finalizada() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("orden_finalizada", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property vacio() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("vacio", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

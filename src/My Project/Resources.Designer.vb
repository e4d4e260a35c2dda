Namespace My.Resources

    ''' <summary>
    ''' The project's images, each one a blank 1x1 bitmap.
    ''' </summary>
    Friend Module Resources


        Friend ReadOnly Property notificaciones() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property

        Friend ReadOnly Property orden_entrega_entregadas_on() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property

        Friend ReadOnly Property orden_entrega_nuevas_on() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property

        Friend ReadOnly Property orden_entrega_parciales_on() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property

        Friend ReadOnly Property orden_finalizada() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property

        Friend ReadOnly Property vacio() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property
    End Module
End Namespace

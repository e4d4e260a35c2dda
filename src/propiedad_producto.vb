Public Class propiedad_producto
End Class

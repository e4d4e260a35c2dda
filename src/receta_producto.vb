Public Class receta_producto
End Class

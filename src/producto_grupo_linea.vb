Public Class producto_grupo_linea
End Class

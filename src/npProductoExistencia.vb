Public Class npProductoExistencia
End Class

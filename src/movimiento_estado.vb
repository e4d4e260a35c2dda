Public Class movimiento_estado
End Class

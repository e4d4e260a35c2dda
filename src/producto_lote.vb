Public Class producto_lote
End Class

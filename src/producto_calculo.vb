Public Class producto_calculo
End Class

Public Class orden_producto_stk
End Class

''' <summary>
''' What there is of a product (not stored): a stock item with its quantity, or a quantity row of a
''' product kept by quantity (producto_cantidad). combo lists the existence of its products with it.
''' </summary>
Public Class npProductoExistencia
    Public Property Producto_stk As producto_stk
    Public Property Producto_cantidad As producto_cantidad
    Public Property cantidad As Decimal

    Public Sub New(ByVal ps As producto_stk, ByVal cantidad As Decimal)
        Producto_stk = ps
        Me.cantidad = cantidad
    End Sub
    Public Sub New(ByVal pc As producto_cantidad)
        Producto_cantidad = pc
        cantidad = pc.cantidad
    End Sub
End Class

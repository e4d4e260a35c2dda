''' <summary>
''' A row of the price grid of a product (see producto.npProductoComponentes) whose components are
''' the scheduled ones (producto_calculo_programacion).
''' </summary>
Public Class npProductoComponentesProgramacion
    Inherits producto.npProductoComponentes

    Public Sub New(ByVal prod As producto, ByVal LP As lista_precio, ByVal ProveedorCodigo As proveedor, ByVal intProveedorCodigoId As Integer, ByVal strTipoCalculo As String, ByVal mostrarListaPrecios As Boolean)
        MyBase.New(prod, LP, ProveedorCodigo, intProveedorCodigoId, strTipoCalculo, mostrarListaPrecios)
        vStrProductoCalculo = prod.vStrProductoCalculoProgramacion(intProveedorCodigoId, strTipoCalculo, LP.id, mostrarListaPrecios)
    End Sub
End Class

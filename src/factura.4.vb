Imports modEntidadesBasicas
Imports modRecursos

Partial Public Class factura

    ''' <summary>
    ''' Builds the invoice's grouped detail table. dr is only passed on to getDetalleLinea for each
    ''' row's description.
    ''' </summary>
    Private Function DetalleLineaServicioGroup(dr As Integer) As String

        ' Read once, so every row in the query computes its discount under the same mode.
        Dim modoCotizacion As Boolean = factura.modo_cotizacion

        ' Lines merge only when every key matches, including cantidad, so merged lines always
        ' share one unit quantity. Quantities, discounts, interest and subtotals are summed, and
        ' every other field comes from the group's first line. For example, three lines of 4 units
        ' become one row with cant 12.
        Dim lFacturaLinea =
            (From l In ObtenerLineasDetallesSinDesglose
             Where l.linea_desglose_det Or
             l.sum_gasto_det
             Group By l.factura_id, l.cantidad, l.descripcion, l.v_DepositoProd,
                        l.vDescripcionCompleta, l.precio, l.suntuario,
                        l.iva, l.v_ImporteIva, l.producto_id,
                        l.producto_stk_id, l.producto_stk, l.producto,
                        l.orden_id, l.servicio_id, l.vAdicPorcPromocion,
                        l.promocion_linea_id, l.vCodigoCompleto,
                        l.cod_bar, l.v_LibroDiario,
                        l.orden, l.servicio, l.vServicio, l.trabajo_precio_id,
                        l.Factura Into Group
             Select factura_id = Group.First.factura_id,
                    cant = Group.Sum(Function(x) x.cantidad),
                    descripcion = Group.First.descripcion,
                    v_DepositoProd = Group.First.v_DepositoProd,
                    v_cantidad = Group.Sum(Function(x) x.cantidad).ToString("G29"),
                    descrip = Group.First.vDescripcionCompleta,
                    precio = Group.First.precio,
                    bonificacion = Group.Sum(Function(x) x.bonificacion),
                    vBonificacionUnitaria =
                        If(modoCotizacion,
                        ObtenerBonificacion(modoCotizacion, Group.First.precio,
                            Group.Sum(Function(x) x.cantidad),
                            Group.Sum(Function(x) x.bonificacion),
                            Group.Sum(Function(x) x.vAdicPorcPromocion)),
                        Group.Sum(Function(x) x.bonificacion)),
                    interes = Group.Sum(Function(x) x.interes),
                    v_Subtotal = Group.Sum(Function(x) x.v_Subtotal),
                    suntuario = Group.First.suntuario,
                    iva = Group.First.iva,
                    vImporteIva = Group.First.vImporteIva,
                    producto_id = Group.First.producto_id,
                    producto_stk_id = Group.First.producto_stk_id,
                    Producto_stk = Group.First.Producto_stk,
                    Producto = Group.First.Producto,
                    orden_id = Group.First.orden_id,
                    servicio_id = Group.First.servicio_id,
                    vAdicPorcPromocion = Group.First.vAdicPorcPromocion,
                    promocion_linea_id = Group.First.promocion_linea_id,
                    v_CodigoBarra = Group.First.vCodigoCompleto,
                    cod_bar = Group.First.cod_bar,
                    v_LibroDiario = Group.First.v_LibroDiario,
                    Orden = Group.First.Orden,
                    Servicio = Group.First.Servicio,
                    vServicio = Group.First.vServicio,
                    trabajo_precio_id = Group.First.trabajo_precio_id,
                    FacturaLinea = Group.First,
                    lstLineas = Group.ToList(),
                    Factura = Group.First.Factura,
                    Promocion_linea = Group.First.Promocion_linea,
                    vDescripcionTipo = Group.First.Promocion_linea.vDescripcionTipo,
                    gasto_tipo_id = Group.First.gasto_tipo_id,
                    vGastoTipo = Group.First.vGastoTipo,
                    v_deposito_id = Group.First.v_deposito_id,
                    vDepositoProducto = Group.First.vDepositoProducto,
                    v_v_DepositoNombre = Group.First.v_v_DepositoNombre,
                    factura_linea_id = Group.First.id,
                    vCentroCosto = Group.First.vCentroCosto,
                    DepositoLinea = Group.First.Deposito,
                    vDepositoLinea = Group.First.Deposito.nombre,
                    v_PrecioBonificado = Group.First.v_PrecioBonificado,
                    vUnidad = Group.First.vUnidad,
                    vCantBultos = If(Group.First.Producto.vPropiedadProductoBultoValor _
                            <> 0, Math.Round(Group.Sum(Function(x) x.cantidad) /
                                Group.First.Producto.vPropiedadProductoBultoValor, 4,
                                    MidpointRounding.AwayFromZero),
                            Group.Sum(Function(x) x.cantidad)),
                    contrato_id = Group.First.contrato_id,
                    vRemitoLineaIdAdic = Group.First.vRemitoLineaIdAdic,
                    vRemitoDirectoLineaAdic = Group.First.vRemitoDirectoLineaAdic,
                    vDescLinea = getDetalleLinea(Group.First,
                                                Group.Sum(Function(x) x.cantidad),
                                                    dr)).ToList

        ' The grouped list was already materialised by ToList, so the query and each
        ' getDetalleLinea call run once, before this branch, and both generarTabla calls receive
        ' the same rows. Those rows already depend on the mode: in quote mode
        ' vBonificacionUnitaria came from ObtenerBonificacion, and otherwise it holds the summed
        ' bonificacion. The early Return hands back the quote-mode table at once. The other branch
        ' sets the result by assigning to the function name, which is returned when End Function
        ' is reached. Both calls pass the mode flag on to the table builder.
        If factura.modo_cotizacion Then

            ' In quote mode, rows are distinguished by description rather than by promotion, and
            ' the table uses its default sizes.
            Return t_pdf_factura_linea.generarTabla(,
                             Diferenciar:=t_pdf_factura_linea.
                              Diferenciar.descripcion,
                                    modoCotizacion:=factura.modo_cotizacion,
                                lineas:=lFacturaLinea)
        End If


        ' 9.5 * 2.83465 turns 9.5 mm into points (about 26.93), since 2.83465 is the number of
        ' points in one millimetre.
        DetalleLineaServicioGroup =
        t_pdf_factura_linea.generarTabla(, 9.5 * 2.83465, 5,
                             Diferenciar:=t_pdf_factura_linea.Diferenciar.promocion,
                             modoCotizacion:=factura.modo_cotizacion,
                                lineas:=lFacturaLinea)


    End Function

End Class

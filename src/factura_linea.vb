' Holds one invoice line and works out its amounts converted through the line's Moneda: the IVA
' and suntuario parts, the interest, the discount's tax share and several subtotals. Most amounts
' come in pairs, where the plain property calls the "AFecha" variant with no date; no date means
' Moneda.Cotizar and a date means Moneda.CotizarAFecha. The tax amounts return 0 unless
' Factura.conciliado is true. Extra prices in lst_Factura_Linea_Precio are added using the line's
' own iva and suntuario rates, each converted through its own Moneda. Every property reads
' Factura, Moneda or lst_Factura_Linea_Precio, so these must be set before any amount is read.
Imports modEntidades
Imports modFunciones
Partial Public Class factura_linea
    Private _id As Int32
    Private _cantidad As Decimal
    Private _descripcion As String
    Private _bonificacion As Decimal
    Private _precio As Decimal
    Private _iva As Decimal
    Private _suntuario As Decimal
    Private _cod_bar As String
    Private _vencimiento As Date
    Private _nro_remito As String
    Private _interes As Decimal
    Private _factura_id As Int32
    Private _producto_stk_id As Int32
    Private _orden_id As Int32
    Private _promocion_linea_id As Int32
    Private _moneda_id As Int32
    Private _presupuesto_linea_id As Int32
    Private _prefactura_linea_id As Int32
    Private _servicio_id As Int32
    Private _combo_id As Int32
    Private _producto_id As Int32
    Private _gasto_tipo_id As Int32
    Private _sucursal_id As Int32
    Private _entidad_id As Int32
    Private _trabajo_precio_id As Int32
    Private _adicionales As String
    Private _deposito_id As Int32
    Private _contrato_id As Integer
    Private _costo As Decimal
    Private _EstadoFila As Char
    Private _Factura As factura
    Private _Producto_stk As producto_stk
    Private _Deposito As deposito
    Private _Promocion_linea As promocion_linea
    Private _Moneda As moneda
    Private _Orden As orden
    Private _FacturaPendiente As factura_pendiente
    Private _Servicio As servicio
    Private _Combo As combo
    Private _Producto As producto
    Private _Gasto_tipo As gasto_tipo
    Private _Pedido_linea As pedido_linea
    Private _Cheque_Movimiento As cheque_movimiento
    Private _Sucursal As sucursal
    Private _Entidad As entidad
    Private _TrabajoPrecio As trabajo_precio
    Private _PresupuestoLinea As presupuesto_linea
    Private _Contrato As contrato
    Private _PrefacturaLinea As prefactura_linea
    Private _lst_Garantia As List(Of garantia)
    Private _lst_CredDeb As List(Of cred_deb)
    Private _lst_Producto_stk As List(Of producto_stk)
    Private _lst_Factura_Linea_Precio As List(Of factura_linea_precio)
    Private _lst_Remito_Linea As List(Of remito_linea)
    Private _lst_Factura_Linea_Orden As List(Of factura_linea_orden)
    Private _lst_Factura_Linea_Remito_Linea As List(Of factura_linea_remito_linea)
    Private _lst_ordencompra_linea_comprobante_linea As List(Of ordencompra_linea_comprobante_linea)
    Private _ProductoCantidad As producto_cantidad
    ''' <summary>
    ''' Declared with only Shared, these name fields are private to the class and writable, unlike
    ''' vNombreAdicOrden further down, which is public and read-only.
    ''' </summary>
    Shared _vNombreAdicUtilidad As String = "utilidad"
    Shared _vNombreAdicIVA As String = "IVA"
    Shared _vNombreAdicPrecioCalculadoNuevo As String = "precio_calculado_nuevo"
    Shared _vNombreAdicPrecioFijoNuevo As String = "precio_fijo_nuevo"
    Shared _vNombreAdicCodProv As String = "cod_prov"
    Shared _vNombreAdicFacturaAnticipoId As String = "factura_anticipo_id"
    Shared _vNombreAdicTipoBonificacion As String = "tipo_bonif"
    Shared _vNombreAdicValorBonificacion As String = "valor_bonif"
    Shared _vNombreAdicRemitoLineaId As String = "remito_linea_id"
    Shared _vNombreAdicProductoPromocion As String = "producto_id"
    Shared _vNombreAdicPromocionLineaID As String = "promocion_linea_id"
    Shared _vNombreAdicGarantiaProducto As String = "garantia_producto_id"
    Private _vCostoBrutoAct As Decimal
    Private _vCostoBrutoSinBonifAct As Decimal
    Private _v_ivaAct As Decimal
    Private _vPrecioVtaAct As Decimal
    Shared _vNombreAdicMonedaIdFleteImp As String = "moneda_id_flete_imp"
    Shared _vNombreAdicMonedaIdFletePorc As String = "moneda_id_flete_porc"
    Private _seleccionadoAct As Boolean
    Private _seleccionadoCal As Boolean
    Private _seleccAplicarBonif As Boolean
    Private _seleccAplicarTipoProdCalculo As Boolean
    Private _vListaTipoProdCalculoActualizar As List(Of tipo_producto_calculo)
    Private _vListaPrecioActualizar As List(Of lista_precio)
    Shared _vNombreAdicTipoIva As String = "tipo_iva"
    Shared _vNombreAdiccVencimientoLote As String = "vencimiento_lote"
    Private _npVencimientoLote As Date
    Private _CredDeb As cred_deb
    Private _libro_diario_tmp As libro_diario
    Private _lst_OrdenEntregaLinea As List(Of orden_entrega_linea)
    Private _lst_ReciboLinea As List(Of recibo_linea)
    Public Shared ReadOnly vNombreAdicOrden As String = "nro_orden"
    Private _vDescripcionResguardo As String
    Private _v_LibroDiario As libro_diario
    Private _vFacturaLinea As factura_linea
    Private _vCantidadPendienteParcialRL As Decimal
    Private _v_gasto_tipo As gasto_tipo
    Private _v_Ingreso_Tipo As ingreso_tipo
    Private _v_Remito As remito
    Private _vNPPrefacturaLinea As prefactura_linea
    ''' <summary>
    ''' Converts the interest at the current rate and, unlike the tax amounts, does not check
    ''' Factura.conciliado.
    ''' </summary>
    Public ReadOnly Property vInteresPeso() As Decimal
        Get
            Return Moneda.Cotizar(interes)
        End Get
    End Property

    ''' <summary>
    ''' Treats the interest as IVA-inclusive and extracts its IVA share; for example interes 121 and
    ''' iva 21 give 121*21/121 = 21. Suntuario is not part of this denominator, unlike the line IVA
    ''' further down.
    ''' </summary>
    Public ReadOnly Property vMontoIvaInteresPeso() As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If

            Return Moneda.Cotizar(interes * iva / (100 + iva))
        End Get
    End Property

    ''' <summary>
    ''' Default property keyed by a nullable date; a missing date falls back to the current rate,
    ''' the same result as vMontoIvaInteresPeso.
    ''' </summary>
    Default Public ReadOnly Property vMontoIvaInteresPesoCotizadoAFecha(ByVal fh As Date?) As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            If Not fh.HasValue Then
                Return Moneda.Cotizar(interes * iva / (100 + iva))
            End If
            Return Moneda.CotizarAFecha(interes * iva / (100 + iva), fh)
        End Get
    End Property
    <Obsolete("Usar v_montoIvaPeso")>
    Public ReadOnly Property v_montoIva() As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            ' IVA share of a price that already includes both taxes; cantidad 2, precio 121, iva
            ' 21 and suntuario 0 give 242*21/121 = 42.
            Return (cantidad * precio * iva) / (100 + iva + suntuario)
        End Get
    End Property
    <Obsolete("Usar v_montoSuntuarioPeso")>
    Public ReadOnly Property v_montoSuntuario() As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            Return (cantidad * precio * suntuario) / (100 + iva + suntuario)
        End Get
    End Property

    ''' <summary>
    ''' Net IVA at the current rate: the line IVA, less the discount's IVA, plus the interest's IVA.
    ''' </summary>
    Public ReadOnly Property vMontoTotalIvaPeso() As Decimal
        Get
            Return vMontoTotalIvaPesoAFecha(Nothing)
        End Get
    End Property

    Public ReadOnly Property vMontoTotalIvaPesoAFecha(fechahora As Date?) As Decimal
        Get
            ' All three terms use the same date and each returns 0 for an unsettled invoice, so
            ' the total is 0 then too.
            Return Me.v_montoIvaPesoCotizadoAFecha(fechahora) - Me.v_iva_bonificacionCotizadoAFecha(fechahora) + Me.vMontoIvaInteresPesoCotizadoAFecha(fechahora)
        End Get
    End Property

    Public ReadOnly Property v_montoIvaPeso() As Decimal
        Get
            Return v_montoIvaPesoCotizadoAFecha(Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Line IVA plus the IVA inside each extra price, converted at the current rate or at the given
    ''' date.
    ''' </summary>
    Public ReadOnly Property v_montoIvaPesoCotizadoAFecha(fechahora As Date?) As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            If Not fechahora.HasValue Then
                Dim vMontoIva As Decimal = Moneda.Cotizar((cantidad * precio * iva) / (100 + iva + suntuario))

                ' Keeps only extra prices whose row state is not "D" and whose own conciliado flag
                ' is set; each is converted with its own currency but taxed at this line's rates.
                Dim vMontoSumaIvaPreciosAdicionales As Decimal = lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D" And x.conciliado).Sum(Function(x) x.Moneda.Cotizar(x.importe * iva / (100 + iva + suntuario)))
                Return vMontoIva + vMontoSumaIvaPreciosAdicionales
            End If

            Dim vMontoIvaACotizarAFechas As Decimal = Moneda.CotizarAFecha((cantidad * precio * iva) / (100 + iva + suntuario), fechahora)
            Return vMontoIvaACotizarAFechas + lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D" And x.conciliado).Sum(
                Function(flp)
                    Return flp.Moneda.CotizarAFecha(flp.importe * iva / (100 + iva + suntuario), fechahora)
                End Function
                )
        End Get
    End Property

    ''' <summary>
    ''' Currency-specific IVA with no conversion; M is untyped, so M.id is resolved late.
    ''' </summary>
    Public ReadOnly Property v_montoIva(ByVal M) As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            ' The main amount counts only when the line's currency is M. Extra prices are picked
            ' only by currency, whatever their row state or conciliado flag. IIf evaluates both
            ' branches, so the division always runs.
            Return CDec(IIf(moneda_id = M.id, (cantidad * precio * iva) / (100 + iva + suntuario), 0) + lst_Factura_Linea_Precio.Where(Function(flp) flp.Moneda.id = M.id).Sum(Function(flp) (flp.importe * iva) / (100 + iva + suntuario)))
        End Get
    End Property
    Public ReadOnly Property v_montoSuntuarioPeso() As Decimal
        Get
            Return v_montoSuntuarioPesoCotizadoAFecha(Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Same scheme as v_montoIvaPesoCotizadoAFecha, taking the suntuario share instead of the IVA
    ''' share.
    ''' </summary>
    Public ReadOnly Property v_montoSuntuarioPesoCotizadoAFecha(fechahora As Date?) As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            If Not fechahora.HasValue Then
                ' Suntuario share of the line; with cantidad 1, precio 110, iva 0 and suntuario 10
                ' it is 110*10/110 = 10 before conversion.
                Dim vMontoSuntuarioCotizado As Decimal = Moneda.Cotizar((cantidad * precio * suntuario) / (100 + iva + suntuario))
                Dim vMontoSumaSuntuarioPreciosAdicionales As Decimal = lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D" And x.conciliado).Sum(Function(x) x.Moneda.Cotizar(x.importe * suntuario / (100 + iva + suntuario)))
                Return vMontoSuntuarioCotizado + vMontoSumaSuntuarioPreciosAdicionales
            End If

            Dim vMontoSuntuario As Decimal = Moneda.CotizarAFecha((cantidad * precio * suntuario) / (100 + iva + suntuario), fechahora)

            Return vMontoSuntuario + lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D" And x.conciliado).Sum(
                Function(flp)
                    Return flp.Moneda.CotizarAFecha(flp.importe * suntuario / (100 + iva + suntuario), fechahora)
                End Function
                )
        End Get
    End Property

    ''' <summary>
    ''' Unconverted suntuario in currency M, following the same currency rule as v_montoIva(M).
    ''' </summary>
    Public ReadOnly Property v_montoSuntuario(ByVal M) As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            Return CDec(IIf(moneda_id = M.id, (cantidad * precio * suntuario) / (100 + iva + suntuario), 0) + lst_Factura_Linea_Precio.Where(Function(flp) flp.Moneda.id = M.id).Sum(Function(flp) (flp.importe * suntuario) / (100 + iva + suntuario)))
        End Get
    End Property

    Public ReadOnly Property v_iva_bonificacion() As Decimal
        Get
            Return v_iva_bonificacionCotizadoAFecha(Nothing)
        End Get
    End Property
    ''' <summary>
    ''' The discount's IVA share. Lines with a producto_stk_id convert the discount first and then
    ''' take the share, while lines without one take the share and then convert it.
    ''' </summary>
    Public ReadOnly Property v_iva_bonificacionCotizadoAFecha(fh As Date?) As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            ' Assigning to the property name sets its return value, so a negative producto_stk_id
            ' skips both branches and returns 0.
            v_iva_bonificacionCotizadoAFecha = 0

            If producto_stk_id > 0 Then
                If Not fh.HasValue Then
                    ' For example, a converted discount of 12.1 with iva 21 and suntuario 0 gives
                    ' 12.1*21/121 = 2.1.
                    v_iva_bonificacionCotizadoAFecha = (Moneda.Cotizar(bonificacion) * iva) / (100 + iva + suntuario)
                Else
                    v_iva_bonificacionCotizadoAFecha = (Moneda.CotizarAFecha(bonificacion, fh) * iva) / (100 + iva + suntuario)
                End If

            End If

            If producto_stk_id = 0 Then
                If Not fh.HasValue Then
                    v_iva_bonificacionCotizadoAFecha = Moneda.Cotizar(bonificacion * iva / (100 + iva + suntuario))
                Else
                    v_iva_bonificacionCotizadoAFecha = Moneda.CotizarAFecha(bonificacion * iva / (100 + iva + suntuario), fh)
                End If

            End If

            Return v_iva_bonificacionCotizadoAFecha
        End Get
    End Property


    ''' <summary>
    ''' Suntuario share of the discount at the current rate. It has no dated variant and is 0 unless
    ''' producto_stk_id is positive.
    ''' </summary>
    Public ReadOnly Property v_suntuario_bonificacion() As Decimal
        Get
            If Not Factura.conciliado Then
                Return 0
            End If
            v_suntuario_bonificacion = 0

            If producto_stk_id > 0 Then
                v_suntuario_bonificacion = (Moneda.Cotizar(bonificacion) * suntuario) / (100 + iva + suntuario)
            End If
            Return v_suntuario_bonificacion
        End Get
    End Property
    ''' <summary>
    ''' Gross line amount after discount and interest, plus the extra prices that are not in state
    ''' "D". There is no conciliado check here, on the invoice or on the extra prices.
    ''' </summary>
    Public ReadOnly Property vSubtotalAFecha(Optional ByVal fechahora As Date = Nothing) As Decimal
        Get
            ' An omitted Date parameter holds the default Date value, and this comparison detects
            ' it; passing that same minimum date explicitly also selects the current rate.
            If fechahora = Nothing Then
                ' Quantity times price, the discount and the interest are converted separately
                ' before being combined.
                Return (Moneda.Cotizar(cantidad * precio) -
                    Moneda.Cotizar(bonificacion) +
                    Moneda.Cotizar(interes)) +
                    lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(
                    Function(flp) flp.Moneda.Cotizar(flp.importe)
                    )
            End If
            Return (Moneda.CotizarAFecha(cantidad * precio, fechahora) -
               Moneda.CotizarAFecha(bonificacion, fechahora) +
                    Moneda.CotizarAFecha(interes, fechahora)) +
                    lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(
                    Function(flp)
                        Return flp.Moneda.CotizarAFecha(flp.importe, fechahora)
                    End Function
                    )
        End Get
    End Property
    Public ReadOnly Property v_Subtotal() As Decimal
        Get
            Return vSubtotalAFecha()
        End Get
    End Property
    ''' <summary>
    ''' Same as vSubtotalAFecha but priced on v_CantidadPendienteRemitoLinea instead of cantidad.
    ''' The full discount, the interest and the extra prices are still applied.
    ''' </summary>
    Public ReadOnly Property vSubtotalAFechaParcial(Optional ByVal fechahora As Date = Nothing) As Decimal
        Get
            If fechahora = Nothing Then
                Return (Moneda.Cotizar(v_CantidadPendienteRemitoLinea * precio) -
                    Moneda.Cotizar(bonificacion) +
                    Moneda.Cotizar(interes)) +
                    lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(
                    Function(flp) flp.Moneda.Cotizar(flp.importe)
                    )
            End If
            Return (Moneda.CotizarAFecha(v_CantidadPendienteRemitoLinea * precio, fechahora) -
               Moneda.CotizarAFecha(bonificacion, fechahora) + Moneda.CotizarAFecha(interes, fechahora)) +
                   lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(
                   Function(flp)
                       Return flp.Moneda.CotizarAFecha(flp.importe, fechahora)
                   End Function
                   )
        End Get
    End Property
    Public ReadOnly Property v_SubtotalParcial() As Decimal
        Get
            Return vSubtotalAFechaParcial()
        End Get
    End Property
    ''' <summary>
    ''' Removes both taxes by scaling; a subtotal of 121 with iva 21 and suntuario 0 gives
    ''' 121*100/121 = 100.
    ''' </summary>
    Public ReadOnly Property vSubtotalSinIva() As Decimal
        Get
            Return v_Subtotal * (100 / (100 + iva + suntuario))
        End Get
    End Property
    Public ReadOnly Property v_SubtotalBruto() As Decimal
        Get
            Return v_SubtotalBrutoAFecha()
        End Get
    End Property

    ''' <summary>
    ''' Only the unit price depends on the date. The net discount and interest are the same in both
    ''' branches.
    ''' </summary>
    Public ReadOnly Property v_SubtotalBrutoAFecha(Optional ByVal fechahora As Date = Nothing) As Decimal
        Get
            If (fechahora = Nothing) Then
                ' Quantity times the net unit price, less the net discount, plus the net interest.
                Return (cantidad * v_PrecioSinIva) - v_BonificacionSinIva + v_InteresSinIva
            Else
                Return (cantidad * v_PrecioSinIvaAFecha(fechahora)) - v_BonificacionSinIva + v_InteresSinIva
            End If

        End Get
    End Property


    ''' <summary>
    ''' Passing Nothing turns into the default Date, so this always takes the current-rate branch of
    ''' v_SubtotalCotizadoAFecha.
    ''' </summary>
    Public ReadOnly Property v_Subtotal(ByVal conciliado As Boolean) As Decimal
        Get
            Return Me.v_SubtotalCotizadoAFecha(conciliado, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The main amount, less the discount, counts only when the invoice's settled flag equals
    ''' conciliado, while extra prices are picked by their own flag. Interest is left out.
    ''' </summary>
    Public ReadOnly Property v_SubtotalCotizadoAFecha(ByVal conciliado As Boolean, ByVal fechahora As Date) As Decimal
        Get
            ' An unset fechahora equals Nothing, so this branch converts at the current rate.
            If fechahora = Nothing Then
                ' IIf returns Object, so vCotizarFactura is an Object and the addition below is
                ' resolved late. Both branches of IIf are evaluated, so the conversions run even
                ' when the flags differ.
                Dim vCotizarFactura = IIf(Factura.conciliado = conciliado, Moneda.Cotizar(cantidad * precio) - Moneda.Cotizar(bonificacion), 0)
                ' Extra prices are picked only by their conciliado flag, including rows in state
                ' "D"; for conciliado False on a settled invoice, only the unsettled extra prices
                ' are added.
                Dim vSumaCotiazrFacturaLinPrec = lst_Factura_Linea_Precio.FindAll(Function(x) x.conciliado = conciliado).Sum(Function(x) x.Moneda.Cotizar(x.importe))
                Return (vCotizarFactura + vSumaCotiazrFacturaLinPrec)

            End If
            ' Dated counterpart of the branch above, converting each part with CotizarAFecha at
            ' fechahora.
            Return (IIf(Factura.conciliado = conciliado, Moneda.CotizarAFecha(cantidad * precio, fechahora) - Moneda.CotizarAFecha(bonificacion, fechahora), 0) +
                lst_Factura_Linea_Precio.FindAll(Function(x) x.conciliado = conciliado).Sum(Function(x) x.Moneda.CotizarAFecha(x.importe, fechahora)))
        End Get
    End Property
End Class

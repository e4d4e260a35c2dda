' Computes derived amounts for an invoice line and exposes its stored fields and related objects.
' The amount properties combine quantity, unit price, discount (bonificacion) and interest with
' the line's extra price entries in lst_Factura_Linea_Precio, sometimes converting them through
' Moneda.Cotizar and sometimes filtering them by currency. Related objects load lazily on first
' read. Some are read from the database through ClsVariablesSesion.Instancia.getConn, and others
' are found in the cached lists of ClsEnumerados.Instancia. The result stays in its backing field
' after that, so changing an id after the object has been read does not reload it unless the
' object property is also reassigned or set to Nothing.
Imports MySql.Data.MySqlClient
Imports System.Collections.Generic
Imports Newtonsoft.Json
Partial Public Class factura_linea
    Public ReadOnly Property v_SubtotalSinBonificacion As Decimal
        Get
            ' Adds three parts: the base amount cantidad*precio converted by the line's own
            ' Moneda, the interest converted the same way, and each price entry not marked "D"
            ' converted by that entry's own Moneda. Bonificacion is not subtracted here. For
            ' example, cantidad 2, precio 50 and interes 10 give Cotizar(100) + Cotizar(10) plus
            ' the converted entries.
            Return Moneda.Cotizar((cantidad * precio)) +
                    Moneda.Cotizar(interes) +
                    lst_Factura_Linea_Precio.FindAll(
                        Function(x) x.EstadoFila <> "D").Sum(
                            Function(x) x.Moneda.Cotizar(x.importe))
        End Get
    End Property
    Public ReadOnly Property v_Subtotal(M As moneda) As Decimal
        Get
            ' Returns only the part of the line held in currency M, without conversion. The base
            ' (quantity*price - discount + interest) counts only when the line's moneda_id equals
            ' M.id, and price entries are kept by moneda_id alone, whatever their EstadoFila. IIf
            ' evaluates both branches and returns Object, which is coerced to Decimal. Example: a
            ' line in currency 2 with cantidad 3, precio 10, bonificacion 5 and interes 0 gives 25
            ' plus its currency-2 entries for M.id 2, and only the matching entries for any other
            ' M.
            Return IIf(Me.moneda_id = M.id, (cantidad * precio) - bonificacion + interes, 0) +
                lst_Factura_Linea_Precio.Where(
                            Function(f)
                                Return f.moneda_id = M.id
                            End Function).Select(Function(flp) flp.importe).Sum()
        End Get
    End Property
    Public ReadOnly Property v_Subtotal(M As moneda, conciliado As Boolean) As Decimal
        Get
            ' Same as the one-argument version, except that the base also requires the parent
            ' Factura's conciliado flag to equal the argument; the price entries are not filtered
            ' by that flag. Because And does not short-circuit, Factura is loaded even when the
            ' currency does not match.
            Return IIf(Me.moneda_id = M.id And Me.Factura.conciliado = conciliado, (cantidad * precio) - bonificacion + interes, 0) +
                lst_Factura_Linea_Precio.Where(
                            Function(f)
                                Return f.moneda_id = M.id
                            End Function).Select(Function(flp) flp.importe).Sum()
        End Get
    End Property
    Public ReadOnly Property v_Subtotal_Redon As Decimal
        Get
            ' Math.Round on a Decimal with two digits uses banker's rounding, so 10.125 becomes
            ' 10.12 and 10.135 becomes 10.14.
            Return Math.Round(v_Subtotal, 2)
        End Get
    End Property
    Public ReadOnly Property v_SubtotalReal As Decimal
        Get
            ' Plain quantity times price minus discount, in the line's own currency: no interest,
            ' no conversion and no price entries.
            Return (cantidad * precio) - bonificacion
        End Get
    End Property
    Public ReadOnly Property v_SubtotalReal_Redon As Decimal
        Get
            Return Math.Round(v_SubtotalReal, 2)
        End Get
    End Property
    Public ReadOnly Property MonedaImporte As String
        Get
            ' CStr formats precio with the current culture, so the decimal separator follows the
            ' machine settings.
            Return Moneda.simbolo + " " + CStr(precio)
        End Get
    End Property
    Public ReadOnly Property v_PrecioBonificado As Decimal
        Get
            ' A zero quantity returns 0 to avoid dividing by zero; negative quantities still
            ' divide.
            If cantidad <> 0 Then
                ' Per-unit price in pesos, minus the per-unit discount, plus the per-unit
                ' interest. Example: PrecioPeso 100, bonificacion 20, interes 4 and cantidad 4
                ' give 100 - 5 + 1 = 96.
                Return (PrecioPeso - (bonificacion / cantidad)) + (interes / cantidad)
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property vImportePromocionFactura As Decimal
        Get
            ' Only the candidate names are lowercased before the prefix test, so the match is
            ' case-insensitive only when vNombreAdicPromocionFactura is itself lowercase.
            Dim vLstNombresPromocionesFactura As List(Of String) = vLstNombresAdicionales.FindAll(Function(x) x.ToLower.StartsWith(vNombreAdicPromocionFactura))
            Dim vImporte As Decimal = 0
            For Each str As String In vLstNombresPromocionesFactura
                Dim adicAdic2 As String = getAdicional(str)
                ' Values that are not numeric are skipped silently; IsNumeric and CDec both follow
                ' the current culture's number format.
                If IsNumeric(adicAdic2) Then
                    ' Each stored value is negated before it is summed, so stored values "15" and
                    ' "abc" give -15.
                    vImporte += CDec(adicAdic2) * -1
                End If
            Next
            Return vImporte
        End Get
    End Property
    Public ReadOnly Property vSubtotalMenosPromocionFactura As Decimal
        Get
            ' Since vImportePromocionFactura is already negated, subtracting it adds the stored
            ' promotion values back; a stored 15 makes this 15 more than v_Subtotal.
            Return Me.v_Subtotal - Me.vImportePromocionFactura
        End Get
    End Property
    Public ReadOnly Property vPorcentajeDto As Decimal
        Get
            If Me.precio <> 0 Then
                ' Simplifies to v_Subtotal / precio - 1 and yields a fraction, not a percentage.
                ' With cantidad 1, a subtotal of 90 and a precio of 100, the result is -0.1.
                ' Because the subtotal includes the quantity, larger quantities raise the ratio.
                Return ((((v_Subtotal / precio) * 100) - 100) / 100)
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property v_FacturaTotal As Decimal
        Get
            ' Reading this loads the parent Factura through the lazy Factura getter if it has not
            ' been loaded yet.
            Return Factura.v_TotalFactura
        End Get
    End Property
    Public ReadOnly Property v_FacturaTotalEnCambios As Decimal
        Get
            Return Factura.v_TotalEnCambios
        End Get
    End Property
    Public ReadOnly Property vStrPrecioCotizadoSinIva As String
        Get
            ' A zero rate on the invoice yields an empty string, so no converted price is shown.
            If Factura.vCotizacionAdic <> 0 Then
                Dim strSimb As String = Factura.vMonedaCargaAdic.simbolo
                ' The currency whose id is 1 is shown as "U$S" instead of its stored symbol.
                If Factura.vMonedaCargaAdic.id = 1 Then
                    strSimb = "U$S"
                End If
                ' Converts the peso price without tax at the invoice's rate and rounds away from
                ' zero, so 10.125 shows as 10.13, unlike the banker's rounding used by the other
                ' rounded properties.
                Return String.Format("{0}{1}", strSimb, Math.Round(moneda.CotizarDePeso(Me.v_PrecioSinIva, Factura.vCotizacionAdic), 2, MidpointRounding.AwayFromZero))
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_PrecioSinIva As Decimal
        Get
            ' Calls the dated version with no date, which makes the peso conversion use Cotizar
            ' instead of CotizarAFecha.
            Return Me.v_PrecioSinIvaAFecha()
        End Get
    End Property
    Public ReadOnly Property v_PrecioSinIvaAFecha(Optional ByVal fechahora As Date = Nothing) As Decimal
        Get
            ' With a positive quantity, the price entries (those not marked "D") are spread per
            ' unit. Example: a gross peso price of 80, entries totalling 40 and cantidad 4 give
            ' 90.
            If cantidad > 0 Then
                Return vPrecioBrutoPesosAFecha(fechahora) + (lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(fp) fp.v_importePesoSinIvaAFecha(fechahora)) / cantidad)
            Else
                ' With zero or negative quantity, the entry total is added whole, so the same
                ' example gives 120.
                Return vPrecioBrutoPesosAFecha(fechahora) + lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(fp) fp.v_importePesoSinIvaAFecha(fechahora))
            End If

        End Get
    End Property
    Public ReadOnly Property vPrecioBruto As Decimal
        Get
            ' Removes the IVA and suntuario percentages from the tax-inclusive price, in the
            ' line's own currency. Example: precio 121 with iva 21 and suntuario 0 gives 100.
            Return precio / (1 + ((iva + suntuario) / 100))
        End Get
    End Property
    Public ReadOnly Property vPrecioBrutoPesos As Decimal
        Get
            Return Me.vPrecioBrutoPesosAFecha()
        End Get
    End Property
    Public ReadOnly Property vPrecioBrutoPesosAFecha(Optional ByVal fechahora As Date = Nothing) As Decimal
        Get
            ' A Date compared to Nothing is compared to its default value (midnight, 1 January
            ' year 1), so passing that value explicitly also takes the undated path.
            If fechahora = Nothing Then
                Return Moneda.Cotizar(precio / (1 + ((iva + suntuario) / 100)))
            Else
                ' Same gross price as vPrecioBruto, but converted at the rate for the given date.
                Return Moneda.CotizarAFecha(precio / (1 + ((iva + suntuario) / 100)), fechahora)
            End If

        End Get
    End Property
    Public ReadOnly Property v_BonificacionSinIva As Decimal
        Get
            ' Removes the tax parts of the discount, which are computed by v_iva_bonificacion and
            ' v_suntuario_bonificacion.
            Return bonificacion - v_iva_bonificacion - v_suntuario_bonificacion
        End Get
    End Property
    Public ReadOnly Property v_BonificacionPorcentajeSinIva As Decimal
        Get
            ' A zero quantity or price returns 0 before the division.
            If cantidad * precio = 0 Then Return 0
            ' Percentage of the untaxed discount over cantidad*precio. Example: a discount of 12.1
            ' whose tax parts total 2.1, over a base of 100, gives 10.
            Return ((bonificacion - v_iva_bonificacion - v_suntuario_bonificacion) * 100) / (cantidad * precio)
        End Get
    End Property
    Public ReadOnly Property v_BonificacionPorcentaje As Decimal
        Get
            If cantidad * precio = 0 Then Return 0
            ' Example: bonificacion 15 with cantidad 3 and precio 50 gives 15*100/150 = 10.
            Return (bonificacion * 100) / (cantidad * precio)
        End Get
    End Property
    Public ReadOnly Property vBonificacionPorcentaje As String
        Get
            ' Rounds with banker's rounding and formats with the current culture, so 12.345
            ' becomes "12.34%".
            Return String.Format("{0}%", Math.Round(v_BonificacionPorcentaje, 2))
        End Get
    End Property
    Public ReadOnly Property v_InteresSinIva As Decimal
        Get
            ' Interest minus the IVA part reported by vMontoIvaInteresPeso.
            Return interes - vMontoIvaInteresPeso
        End Get
    End Property

#Region " Getter & Setter "
    ''' <summary>
    ''' The accessors from here down to costo read and write their backing fields directly, with no
    ''' validation and no side effects.
    ''' </summary>
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    Public Property cantidad() As Decimal
        Get
            Return _cantidad
        End Get
        Set(ByVal value As Decimal)
            _cantidad = value
        End Set
    End Property
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    Public Property bonificacion() As Decimal
        Get
            Return _bonificacion
        End Get
        Set(ByVal value As Decimal)
            _bonificacion = value
        End Set
    End Property
    Public Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(ByVal value As Decimal)
            _precio = value
        End Set
    End Property
    Public Property iva() As Decimal
        Get
            Return _iva
        End Get
        Set(ByVal value As Decimal)
            _iva = value
        End Set
    End Property
    Public Property suntuario() As Decimal
        Get
            Return _suntuario
        End Get
        Set(ByVal value As Decimal)
            _suntuario = value
        End Set
    End Property
    Public Property cod_bar() As String
        Get
            Return _cod_bar
        End Get
        Set(ByVal value As String)
            _cod_bar = value
        End Set
    End Property
    Public Property vencimiento() As Date
        Get
            Return _vencimiento
        End Get
        Set(ByVal value As Date)
            _vencimiento = value
        End Set
    End Property
    Public Property nro_remito() As String
        Get
            Return _nro_remito
        End Get
        Set(ByVal value As String)
            _nro_remito = value
        End Set
    End Property
    Public Property interes() As Decimal
        Get
            Return _interes
        End Get
        Set(ByVal value As Decimal)
            _interes = value
        End Set
    End Property
    Public Property factura_id() As Int32
        Get
            Return _factura_id
        End Get
        Set(ByVal value As Int32)
            _factura_id = value
        End Set
    End Property
    Public Property producto_stk_id() As Int32
        Get
            Return _producto_stk_id
        End Get
        Set(ByVal value As Int32)
            _producto_stk_id = value
        End Set
    End Property
    Public Property orden_id() As Int32
        Get
            Return _orden_id
        End Get
        Set(ByVal value As Int32)
            _orden_id = value
        End Set
    End Property
    Public Property promocion_linea_id() As Int32
        Get
            Return _promocion_linea_id
        End Get
        Set(ByVal value As Int32)
            _promocion_linea_id = value
        End Set
    End Property
    Public Property moneda_id() As Int32
        Get
            Return _moneda_id
        End Get
        Set(ByVal value As Int32)
            _moneda_id = value
        End Set
    End Property
    Public Property presupuesto_linea_id() As Int32
        Get
            Return _presupuesto_linea_id
        End Get
        Set(ByVal value As Int32)
            _presupuesto_linea_id = value
        End Set
    End Property
    Public Property prefactura_linea_id() As Int32
        Get
            Return _prefactura_linea_id
        End Get
        Set(ByVal value As Int32)
            _prefactura_linea_id = value
        End Set
    End Property
    Public Property producto_id() As Int32
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Int32)
            _producto_id = value
        End Set
    End Property
    Public Property deposito_id() As Int32
        Get
            Return _deposito_id
        End Get
        Set(ByVal value As Int32)
            _deposito_id = value
        End Set
    End Property
    Public Property servicio_id() As Int32
        Get
            Return _servicio_id
        End Get
        Set(ByVal value As Int32)
            _servicio_id = value
        End Set
    End Property
    Public Property combo_id() As Int32
        Get
            Return _combo_id
        End Get
        Set(ByVal value As Int32)
            _combo_id = value
        End Set
    End Property
    Public Property gasto_tipo_id() As Int32
        Get
            Return _gasto_tipo_id
        End Get
        Set(ByVal value As Int32)
            _gasto_tipo_id = value
        End Set
    End Property
    Public Property sucursal_id() As Int32
        Get
            Return _sucursal_id
        End Get
        Set(ByVal value As Int32)
            _sucursal_id = value
        End Set
    End Property
    Public Property entidad_id() As Int32
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Int32)
            _entidad_id = value
        End Set
    End Property
    Public Property trabajo_precio_id() As Int32
        Get
            Return _trabajo_precio_id
        End Get
        Set(ByVal value As Int32)
            _trabajo_precio_id = value
        End Set
    End Property
    Public Property contrato_id() As Int32
        Get
            Return _contrato_id
        End Get
        Set(ByVal value As Int32)
            _contrato_id = value
        End Set
    End Property
    Public Property costo() As Decimal
        Get
            Return _costo
        End Get
        Set(ByVal value As Decimal)
            _costo = value
        End Set
    End Property
    ''' <summary>
    ''' Raw text of the extra values; vImportePromocionFactura reads entries from it through
    ''' vLstNombresAdicionales and getAdicional.
    ''' </summary>
    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property
    ''' <summary>
    ''' The amount properties above treat rows whose EstadoFila is "D" as excluded in the FindAll
    ''' filters, but the v_Subtotal overloads do not check it.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Public Property Factura() As Factura
        Get
            ' On first read an empty Factura is created and cached. It is filled from the database
            ' only when factura_id is positive, so an unsaved line gets a blank parent.
            If _Factura Is Nothing Then
                _Factura = New Factura()
                If _factura_id > 0 Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal value As Factura)
            _Factura = value
        End Set
    End Property
    Public Property Producto_stk() As Producto_stk
        Get
            ' Same lazy pattern: the empty instance is cached even when producto_stk_id is 0, and
            ' later id changes are ignored until the property is reassigned.
            If _Producto_stk Is Nothing Then
                _Producto_stk = New Producto_stk()
                If _producto_stk_id > 0 Then
                    _Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto_stk
        End Get
        Set(ByVal value As Producto_stk)
            _Producto_stk = value
        End Set
    End Property
    Public Property ProductoCantidad() As producto_cantidad
        Get
            If _ProductoCantidad Is Nothing Then
                _ProductoCantidad = New producto_cantidad()
                ' Nothing is read from the database here. The object is built from this line's own
                ' fields, and only for lines with no stock item that point to a product that is
                ' not stock-tracked. AndAlso keeps Producto, which is a database load, from being
                ' read when producto_id is 0.
                If Me.producto_stk_id = 0 AndAlso Me.producto_id > 0 AndAlso Not Producto.es_producto_stk Then
                    _ProductoCantidad.producto_id = Me.producto_id
                    _ProductoCantidad.deposito_id = Me.deposito_id
                    ' Values are copied at first read, so later changes to cantidad or deposito_id
                    ' do not reach the cached object.
                    _ProductoCantidad.cantidad = Me.cantidad
                End If
            End If
            Return _ProductoCantidad
        End Get
        Set(ByVal value As producto_cantidad)
            _ProductoCantidad = value
        End Set
    End Property
    Public Property Deposito() As Deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New Deposito()
                If _deposito_id > 0 Then
                    _Deposito.FillBydeposito(_deposito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Deposito
        End Get
        Set(ByVal value As Deposito)
            _Deposito = value
        End Set
    End Property
    Public Property Promocion_linea() As Promocion_linea
        Get
            If _Promocion_linea Is Nothing Then
                _Promocion_linea = New Promocion_linea()
                If _promocion_linea_id > 0 Then
                    ' Looked up in the cached promotion list instead of the database; if no entry
                    ' matches, the empty instance created above is kept.
                    Dim objProdPromLinea As Promocion_linea = ClsEnumerados.Instancia.lstPromocionLinea.Find(
                                                                                                Function(x) x.id = Me.promocion_linea_id)
                    If objProdPromLinea IsNot Nothing Then
                        _Promocion_linea = objProdPromLinea
                    End If
                End If
            End If
            Return _Promocion_linea
        End Get
        Set(ByVal value As Promocion_linea)
            _Promocion_linea = value
        End Set
    End Property
    Public Property Orden() As Orden
        Get
            If _Orden Is Nothing Then
                _Orden = New Orden()
                If _orden_id > 0 Then
                    ' Filled in place from the database only for a positive orden_id.
                    _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden
        End Get
        Set(ByVal value As Orden)
            _Orden = value
        End Set
    End Property
    Public Property FacturaPendiente() As factura_pendiente
        Get
            If _FacturaPendiente Is Nothing Then
                _FacturaPendiente = New factura_pendiente()
                ' Keyed by this line's own id, not by a foreign key, so a line that has not been
                ' saved gets an empty object.
                If Me.id > 0 Then
                    _FacturaPendiente.FillByfactura_pendiente(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _FacturaPendiente
        End Get
        Set(ByVal value As factura_pendiente)
            _FacturaPendiente = value
        End Set
    End Property
    Public Property Moneda() As Moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New Moneda()
                If moneda_id > 0 Then
                    ' Taken from the cached currency list. An unmatched or zero moneda_id leaves a
                    ' new blank Moneda, and the subtotal properties then convert through that
                    ' blank object.
                    Dim objMoneda As Moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = Me.moneda_id)
                    If objMoneda IsNot Nothing Then
                        _Moneda = objMoneda
                    End If
                End If
            End If
            Return _Moneda
        End Get
        Set(ByVal value As Moneda)
            _Moneda = value
        End Set
    End Property
    Public Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio()
                If _servicio_id > 0 Then
                    ' Found in the cached service list by the backing field; no database call is
                    ' made.
                    Dim objProdServicio As servicio = ClsEnumerados.Instancia.lstServicio.Find(Function(x) x.id = _servicio_id)
                    If objProdServicio IsNot Nothing Then
                        _Servicio = objProdServicio
                    End If
                End If
            End If
            Return _Servicio
        End Get
        Set(ByVal value As servicio)
            _Servicio = value
        End Set
    End Property
    Public Property Producto() As Producto
        Get
            If _Producto Is Nothing Then
                _Producto = New Producto()
                If _producto_id > 0 Then
                    ' Loaded from the database; ProductoCantidad reads this getter to check
                    ' es_producto_stk.
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As Producto)
            _Producto = value
        End Set
    End Property
    Public Property Combo() As combo
        Get
            If _Combo Is Nothing Then
                _Combo = New combo()
                If _combo_id > 0 Then
                    ' Filled in place from the database only when combo_id is positive.
                    _Combo.FillByCombo(_combo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Combo
        End Get
        Set(ByVal value As combo)
            _Combo = value
        End Set
    End Property
    Public Property Gasto_tipo() As gasto_tipo
        Get
            If _Gasto_tipo Is Nothing Then
                _Gasto_tipo = New gasto_tipo()
                If _gasto_tipo_id > 0 Then
                    ' Searches lst_Gasto_tipoTodos, the cached list of expense types, by the
                    ' backing field.
                    Dim objGasto_tipo As gasto_tipo = ClsEnumerados.Instancia.lst_Gasto_tipoTodos.Find(Function(x) x.id = _gasto_tipo_id)
                    If objGasto_tipo IsNot Nothing Then
                        _Gasto_tipo = objGasto_tipo
                    End If
                End If
            End If
            Return _Gasto_tipo
        End Get
        Set(ByVal value As gasto_tipo)
            _Gasto_tipo = value
        End Set
    End Property
    Public Property Pedido_linea() As pedido_linea
        Get
            If _Pedido_linea Is Nothing Then
                _Pedido_linea = New pedido_linea()
                If _id > 0 Then
                    ' Replaces the new instance with the object that FillByFacturaLinea returns,
                    ' unlike most loaders here, which fill their instance in place. The query is
                    ' keyed by this line's own id.
                    _Pedido_linea = _Pedido_linea.FillByFacturaLinea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Pedido_linea
        End Get
        Set(ByVal value As pedido_linea)
            _Pedido_linea = value
        End Set
    End Property
    Public Property Cheque_Movimiento() As cheque_movimiento
        Get
            If _Cheque_Movimiento Is Nothing Then
                _Cheque_Movimiento = New cheque_movimiento()
                If Me.id > 0 Then
                    ' Filled in place, keyed by this line's id instead of a foreign key.
                    _Cheque_Movimiento.FillByFacturaLinea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cheque_Movimiento
        End Get
        Set(ByVal value As cheque_movimiento)
            _Cheque_Movimiento = value
        End Set
    End Property
    Public Property Sucursal() As sucursal
        Get
            If _Sucursal Is Nothing Then
                _Sucursal = New sucursal()
                ' Unlike the other loaders, this tests for a non-zero id instead of a positive
                ' one, so a negative sucursal_id also triggers a search of the cached branch list.
                If _sucursal_id <> 0 Then
                    Dim objSucursal As sucursal = ClsEnumerados.Instancia.lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If objSucursal IsNot Nothing Then
                        _Sucursal = objSucursal
                    End If
                End If
            End If
            Return _Sucursal
        End Get
        Set(ByVal value As sucursal)
            _Sucursal = value
        End Set
    End Property
    Public Property Entidad() As entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New entidad()
                If _entidad_id > 0 Then
                    _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Entidad
        End Get
        Set(ByVal value As entidad)
            _Entidad = value
        End Set
    End Property
    Public Property TrabajoPrecio() As trabajo_precio
        Get
            If _TrabajoPrecio Is Nothing Then
                _TrabajoPrecio = New trabajo_precio()
                ' Uses the trabajo_precio_id property rather than its field; both hold the same
                ' value.
                If trabajo_precio_id > 0 Then
                    _TrabajoPrecio.FillBytrabajo_precio(trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _TrabajoPrecio
        End Get
        Set(ByVal value As trabajo_precio)
            _TrabajoPrecio = value
        End Set
    End Property
    Public Property PresupuestoLinea() As presupuesto_linea
        Get
            If _PresupuestoLinea Is Nothing Then
                _PresupuestoLinea = New presupuesto_linea()
                If _presupuesto_linea_id > 0 Then
                    ' Filled in place from the database only when presupuesto_linea_id is
                    ' positive.
                    _PresupuestoLinea.FillBypresupuesto_linea(_presupuesto_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _PresupuestoLinea
        End Get
        Set(ByVal value As presupuesto_linea)
            _PresupuestoLinea = value
        End Set
    End Property
    Public Property Contrato() As contrato
        Get
            If _Contrato Is Nothing Then
                _Contrato = New contrato()
                If _contrato_id > 0 Then
                    _Contrato.FillBycontrato(_contrato_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Contrato
        End Get
        Set(ByVal value As contrato)
            _Contrato = value
        End Set
    End Property
    Public Property PrefacturaLinea() As prefactura_linea
        Get
            If _PrefacturaLinea Is Nothing Then
                _PrefacturaLinea = New prefactura_linea()
                If _prefactura_linea_id > 0 Then
                    ' Filled in place from the database only when prefactura_linea_id is positive.
                    _PrefacturaLinea.FillByprefactura_linea(_prefactura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _PrefacturaLinea
        End Get
        Set(ByVal value As prefactura_linea)
            _PrefacturaLinea = value
        End Set
    End Property
    Public Property lst_Garantia() As List(Of garantia)
        Get
            ' The collections below share one pattern. An empty list is cached first, and it is
            ' replaced by the database result only when the line has a positive id. An unsaved
            ' line therefore gets a list that callers can add to, and it persists in the field.
            If _lst_Garantia Is Nothing Then
                _lst_Garantia = New List(Of garantia)
                If Me.id > 0 Then
                    _lst_Garantia = garantia.FillListByFactura_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Garantia
        End Get
        Set(ByVal value As List(Of garantia))
            _lst_Garantia = value
        End Set
    End Property
    Public Property lst_CredDeb() As List(Of cred_deb)
        Get
            If _lst_CredDeb Is Nothing Then
                _lst_CredDeb = New List(Of cred_deb)
                If Me.id > 0 Then
                    ' Credit and debit records linked to this line, loaded by the line's id.
                    _lst_CredDeb = cred_deb.FillListByFactura_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_CredDeb
        End Get
        Set(ByVal value As List(Of cred_deb))
            _lst_CredDeb = value
        End Set
    End Property
    Public Property lst_Producto_stk() As List(Of producto_stk)
        Get
            If _lst_Producto_stk Is Nothing Then
                _lst_Producto_stk = New List(Of producto_stk)
                If Me.id > 0 Then
                    ' Stock items linked to this line, loaded by the line's id.
                    _lst_Producto_stk = producto_stk.FillListByFactura_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Producto_stk
        End Get
        Set(ByVal value As List(Of producto_stk))
            _lst_Producto_stk = value
        End Set
    End Property
    Public Property lst_Factura_Linea_Precio() As List(Of factura_linea_precio)
        Get
            ' This list feeds every subtotal and price property above, so reading any of them on a
            ' saved line triggers this load once. Replacing the list through the setter changes
            ' their results right away.
            If _lst_Factura_Linea_Precio Is Nothing Then
                _lst_Factura_Linea_Precio = New List(Of factura_linea_precio)
                If Me.id > 0 Then
                    _lst_Factura_Linea_Precio = factura_linea_precio.FillListByFactura_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Precio
        End Get
        Set(ByVal value As List(Of factura_linea_precio))
            _lst_Factura_Linea_Precio = value
        End Set
    End Property
    Public Property lst_Remito_Linea() As List(Of remito_linea)
        Get
            If _lst_Remito_Linea Is Nothing Then
                _lst_Remito_Linea = New List(Of remito_linea)
                If Me.id > 0 Then
                    ' Loaded through FillListByFacturaLinea, keyed by this line's id like the
                    ' other lists.
                    _lst_Remito_Linea = remito_linea.FillListByFacturaLinea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Remito_Linea
        End Get
        Set(ByVal value As List(Of remito_linea))
            _lst_Remito_Linea = value
        End Set
    End Property
    Public Property lst_Factura_Linea_Orden() As List(Of factura_linea_orden)
        Get
            If _lst_Factura_Linea_Orden Is Nothing Then
                _lst_Factura_Linea_Orden = New List(Of factura_linea_orden)
                If Me.id > 0 Then
                    ' Order links for this line, loaded once and cached like the other lists.
                    _lst_Factura_Linea_Orden = factura_linea_orden.FillListByFactura_linea(Me.id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Orden
        End Get
        Set(ByVal value As List(Of factura_linea_orden))
            _lst_Factura_Linea_Orden = value
        End Set
    End Property
#End Region


End Class

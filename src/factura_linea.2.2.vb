' Computes the money figures for an invoice line and exposes its stored fields and related
' records. The figures are subtotals filtered by currency or reconciliation flag, converted
' through the line's Moneda, prices net of iva and suntuario, and discount percentages. Related
' objects are created lazily on first read and cached in backing fields. Those keyed by an id
' greater than zero are filled from the database with the session connection, and others are
' looked up in ClsEnumerados lists. Many computed figures read Moneda, Factura and
' lst_Factura_Linea_Precio, so their first evaluation may run queries, and extra price entries are
' added on top of cantidad * precio.
Imports MySql.Data.MySqlClient
Partial Public Class factura_linea

    Public ReadOnly Property v_SubtotalCotizadoAFecha(conciliado As Boolean, fechahora As Date) As Decimal
        Get
            ' A Date compared with Nothing matches the default Date value, so an unset fechahora
            ' selects current rates through Cotizar instead of CotizarAFecha.
            If fechahora = Nothing Then 'Cotizado a hoy
                ' IIf is a function, so both branches are evaluated and Cotizar runs even when the
                ' flag does not match. The line's own amount counts only if its Factura has the
                ' requested conciliado value, while each extra price entry is tested against its
                ' own Factura. Interest is not included here. Example: cantidad 2, precio 100,
                ' bonificacion 20 gives Cotizar(200) - Cotizar(20) plus the converted importe of
                ' the matching entries.
                Return IIf(Factura.conciliado = conciliado, Moneda.Cotizar(cantidad * precio) - Moneda.Cotizar(bonificacion), 0) + lst_Factura_Linea_Precio.FindAll(Function(x) x.Factura.conciliado = conciliado).Sum(Function(x) x.Moneda.Cotizar(x.importe))
            Else 'Cotizado a la fecha
                ' Same sum as above, but every amount is converted at the rates for fechahora.
                Return IIf(Factura.conciliado = conciliado, Moneda.CotizarAFecha(cantidad * precio, fechahora) - Moneda.CotizarAFecha(bonificacion, fechahora), 0) + lst_Factura_Linea_Precio.FindAll(Function(x) x.Factura.conciliado = conciliado).Sum(Function(x) x.Moneda.CotizarAFecha(x.importe, fechahora))
            End If
        End Get
    End Property

    Public ReadOnly Property v_SubtotalSinBonificacion() As Decimal
        Get
            ' Adds interest and ignores bonificacion, so this exceeds the discounted subtotal by
            ' the converted discount. Extra price entries whose EstadoFila is "D" are skipped.
            Return Moneda.Cotizar(cantidad * precio) + Moneda.Cotizar(interes) + lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(x) x.Moneda.Cotizar(x.importe))
        End Get
    End Property

    Public ReadOnly Property v_Subtotal(M As moneda) As Decimal
        Get
            ' No conversion happens: each amount is included only when its own moneda_id equals
            ' M.id. Example: a line in currency 1 with cantidad 3, precio 10, bonificacion 5,
            ' interes 2 yields 27 for M.id 1, plus currency 1 entries. For M.id 2 it yields only
            ' the currency 2 entries.
            Return IIf(moneda_id = M.id, (cantidad * precio) - bonificacion + interes, 0) + lst_Factura_Linea_Precio.Where(Function(flp) flp.moneda_id = M.id).Select(Function(flp) flp.importe).Sum()
        End Get
    End Property

    Public ReadOnly Property v_Subtotal(M As moneda, conciliado As Boolean) As Decimal
        Get
            ' And does not short-circuit, so Factura is loaded even when the currency differs. A
            ' line amount needs both the matching currency and the matching conciliado flag.
            Return IIf(moneda_id = M.id And Factura.conciliado = conciliado, (cantidad * precio) - bonificacion + interes, 0) + lst_Factura_Linea_Precio.Where(Function(flp) flp.moneda_id = M.id And flp.Factura.conciliado = conciliado).Select(Function(flp) flp.importe).Sum()
        End Get
    End Property

    ''' <summary>
    ''' Redondeado
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property v_Subtotal_Redon() As Decimal
        Get
            ' Math.Round without a MidpointRounding argument rounds halves to even, so 10.125
            ' becomes 10.12 and 10.135 becomes 10.14.
            Return Math.Round(v_Subtotal, 2)
        End Get
    End Property

    Public ReadOnly Property v_SubtotalReal() As Decimal
        Get
            ' Raw amount in the line's own currency, without interest, extra price entries or
            ' conversion. Example: 2 * 100 - 20 = 180.
            Return cantidad * precio - bonificacion
        End Get
    End Property

    ''' <summary>
    ''' Redondeado
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property v_SubtotalReal_Redon() As Decimal
        Get
            ' Rounds halves to even, like v_Subtotal_Redon.
            Return Math.Round(v_SubtotalReal, 2)
        End Get
    End Property

    Public ReadOnly Property MonedaImporte() As String
        Get
            ' precio is appended unrounded using the default Decimal-to-string conversion of the
            ' current culture, after the symbol and a space.
            Return Moneda.simbolo & " " & precio
        End Get
    End Property

    Public ReadOnly Property v_PrecioBonificado() As Decimal
        Get
            ' A zero quantity returns 0 rather than dividing by zero. Negative quantities still
            ' divide.
            If cantidad <> 0 Then
                ' Spreads the discount and interest over each unit. Example: cantidad 4,
                ' bonificacion 20, interes 8 gives PrecioPeso - 5 + 2.
                Return PrecioPeso - (bonificacion / cantidad) + (interes / cantidad)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property vImportePromocionFactura() As Decimal
        Get
            ' Accumulates the negated numeric values of every adicional whose lower-cased name
            ' starts with vNombreAdicPromocionFactura.
            Dim var As Decimal = 0

            'buscamos el adicional promocion y sacamos el importe, lo multiplicamos por -1 y restamos
            For Each adic As String In vLstNombresAdicionales.FindAll(Function(x) x.ToLower.StartsWith(vNombreAdicPromocionFactura))
                Dim vAdic As String = getAdicional(adic)
                ' Non-numeric adicional values are skipped silently. Example: values "-50" and
                ' "abc" give a total of 50.
                If IsNumeric(vAdic) Then
                    ' CDec and IsNumeric follow the current culture's number format.
                    var += CDec(vAdic) * -1
                End If
            Next

            Return var
        End Get
    End Property

    Public ReadOnly Property vSubtotalMenosPromocionFactura() As Decimal
        Get
            ' Because the promotion value was negated, a stored "-50" turns a subtotal of 300 into
            ' 250, while a stored "50" turns it into 350.
            Return v_Subtotal - vImportePromocionFactura
        End Get
    End Property

    Public ReadOnly Property vPorcentajeDto As Decimal
        Get
            ' A zero precio returns 0 to avoid dividing by zero.
            If precio <> 0 Then
                ' Simplifies to v_Subtotal / precio - 1. Example: v_Subtotal 90 and precio 100
                ' gives -0.1. With cantidad 2 and v_Subtotal 180 it gives 0.8, since the full
                ' subtotal is compared with a unit price.
                Return ((v_Subtotal / precio) * 100 - 100) / 100
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property v_FacturaTotal() As Decimal
        Get
            ' Reading this may load the invoice through the lazy Factura property.
            Return Factura.v_TotalFactura
        End Get
    End Property

    Public ReadOnly Property v_FacturaTotalEnCambios() As Decimal
        Get
            Return Factura.v_TotalEnCambios
        End Get
    End Property

    Public ReadOnly Property vStrPrecioCotizadoSinIva() As String
        Get
            ' With no cotización on the invoice the text is empty rather than a zero amount.
            If Factura.vCotizacionAdic <> 0 Then
                Dim vStrSimbolo As String = Factura.vMonedaCargaAdic.simbolo
                ' Currency id 1 is shown with the fixed symbol U$S instead of its own simbolo.
                If Factura.vMonedaCargaAdic.id = 1 Then
                    vStrSimbolo = "U$S"
                End If

                ' The net unit price is converted with the invoice rate and rounded halves away
                ' from zero, so 12.345 becomes 12.35. Symbol and number have no space between
                ' them, as in U$S12.35.
                Return String.Format("{0}{1}", vStrSimbolo, Math.Round(moneda.CotizarDePeso(v_PrecioSinIva, Factura.vCotizacionAdic), 2, MidpointRounding.AwayFromZero))
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property v_PrecioSinIva() As Decimal
        Get
            ' Passes the default date, so current rates are used.
            Return v_PrecioSinIvaAFecha()
        End Get
    End Property

    Public ReadOnly Property v_PrecioSinIvaAFecha(Optional fechahora As Date = Nothing) As Decimal
        Get
            ' For a positive quantity the extra price entries are turned into a per-unit amount.
            ' Example: cantidad 4 and entries summing 20 add 5. Entries with EstadoFila "D" are
            ' excluded.
            If cantidad > 0 Then 'Estandar
                Dim precioSinIvaActual As Decimal = vPrecioBrutoPesosAFecha(fechahora) + (lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(x) x.EliminadoFecha(fechahora)) / cantidad)
                Return precioSinIvaActual
            Else 'Validar negativa
                ' For zero or negative quantities the entry sum is added whole, which also avoids
                ' dividing by zero.
                Dim precioSinIvaActual As Decimal = vPrecioBrutoPesosAFecha(fechahora) + lst_Factura_Linea_Precio.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(x) x.EliminadoFecha(fechahora))
                Return precioSinIvaActual
            End If
        End Get
    End Property

    Public ReadOnly Property vPrecioBruto() As Decimal
        Get
            ' Removes iva and suntuario percentages together, in the line's own currency. Example:
            ' precio 122, iva 22, suntuario 0 gives 122 / 1.22 = 100.
            Return precio / (1 + ((iva + suntuario) / 100))
        End Get
    End Property

    Public ReadOnly Property vPrecioBrutoPesos() As Decimal
        Get
            Return vPrecioBrutoPesosAFecha()
        End Get
    End Property

    Public ReadOnly Property vPrecioBrutoPesosAFecha(Optional fechahora As Date = Nothing) As Decimal
        Get
            ' An unset date converts at current rates, and a given date converts at the rates for
            ' that date.
            If fechahora = Nothing Then
                Return Moneda.Cotizar(precio / (1 + ((iva + suntuario) / 100)))
            Else
                Return Moneda.CotizarAFecha(precio / (1 + ((iva + suntuario) / 100)), fechahora)
            End If
        End Get
    End Property

    Public ReadOnly Property v_BonificacionSinIva() As Decimal
        Get
            ' Takes both tax portions out of the discount amount.
            Return ((bonificacion - v_iva_bonificacion) - v_suntuario_bonificacion)
        End Get
    End Property

    Public ReadOnly Property v_BonificacionPorcentajeSinIva() As Decimal
        Get
            ' A zero gross line total returns 0 instead of dividing by zero.
            If cantidad * precio = 0 Then
                Return 0
            Else
                Dim bonificacionSinIva = ((bonificacion - v_iva_bonificacion) - v_suntuario_bonificacion)
                ' The numerator excludes taxes but the denominator is the gross cantidad * precio.
                ' Example: net discount 10 over 2 * 50 gives 10.
                Return (bonificacionSinIva * 100) / (cantidad * precio)
            End If
        End Get
    End Property

    Public ReadOnly Property v_BonificacionPorcentaje() As Decimal
        Get
            If cantidad * precio = 0 Then
                Return 0
            Else
                ' Example: bonificacion 20 over 2 * 100 gives 10, meaning 10 percent.
                Return (bonificacion * 100) / (cantidad * precio)
            End If
        End Get
    End Property

    Public ReadOnly Property vBonificacionPorcentaje() As String
        Get
            ' Rounds halves to even and formats with the current culture, as in "10.5%".
            Return String.Format("{0}%", Math.Round(v_BonificacionPorcentaje, 2))
        End Get
    End Property

    Public ReadOnly Property v_InteresSinIva() As Decimal
        Get
            ' Takes the interest tax amount off the interest.
            Return interes - vMontoIvaInteresPeso
        End Get
    End Property

    Public Property id As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property

    Public Property cantidad As Decimal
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

    Public Property vencimiento() As DateTime
        Get
            Return _vencimiento
        End Get
        Set(ByVal value As DateTime)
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

    Public Property adicionales() As String
        Get
            Return _adicionales
        End Get
        Set(ByVal value As String)
            _adicionales = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Public Property Factura() As factura
        Get
            ' The invoice is loaded only once. Changing factura_id after the first read does not
            ' reload it unless the setter assigns a new object.
            If _Factura Is Nothing Then
                _Factura = New factura
                ' An id of zero or less leaves an empty new factura cached, never Nothing.
                If Not _factura_id <= 0 Then
                    _Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura
        End Get
        Set(ByVal value As factura)
            _Factura = value
        End Set
    End Property

    Public Property Producto_stk() As producto_stk
        Get
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                If Not _producto_stk_id <= 0 Then
                    _Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto_stk
        End Get
        Set(ByVal value As producto_stk)
            _Producto_stk = value
        End Set
    End Property

    Public Property ProductoCantidad() As producto_cantidad
        Get
            If _ProductoCantidad Is Nothing Then
                _ProductoCantidad = New producto_cantidad
                ' Quantity data is filled only for a line with no stock item, a positive
                ' producto_id and a product that is not es_producto_stk. The check reads Producto,
                ' which may query the database.
                If Me.producto_stk_id = 0 AndAlso Me.producto_id > 0 Then
                    If Not Producto.es_producto_stk Then
                        _ProductoCantidad.producto_id = Me.producto_id
                        _ProductoCantidad.deposito_id = Me.deposito_id
                        ' The quantity is copied on first read, so later changes to cantidad are
                        ' not reflected in the cached object.
                        _ProductoCantidad.cantidad = Me.cantidad
                    End If
                End If
            End If
            Return _ProductoCantidad
        End Get
        Set(ByVal value As producto_cantidad)
            _ProductoCantidad = value
        End Set
    End Property

    Public Property Deposito() As deposito
        Get
            If _Deposito Is Nothing Then
                _Deposito = New deposito
                If Not _deposito_id <= 0 Then
                    _Deposito.FillBydeposito(_deposito_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Deposito
        End Get
        Set(ByVal value As deposito)
            _Deposito = value
        End Set
    End Property

    Public Property Promocion_linea() As promocion_linea
        Get
            If _Promocion_linea Is Nothing Then
                _Promocion_linea = New promocion_linea
                If Not promocion_linea_id <= 0 Then
                    ' Taken from the cached enumerated list rather than the database. When no
                    ' match is found, the empty new object stays cached.
                    Dim exPromocionLinea As promocion_linea = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x) x.id = promocion_linea_id)
                    If exPromocionLinea IsNot Nothing Then
                        _Promocion_linea = exPromocionLinea
                    End If
                End If
            End If
            Return _Promocion_linea
        End Get
        Set(ByVal value As promocion_linea)
            _Promocion_linea = value
        End Set
    End Property

    Public Property Orden() As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                If Not _orden_id <= 0 Then
                    _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden
        End Get
        Set(ByVal value As orden)
            _Orden = value
        End Set
    End Property

    Public Property FacturaPendiente() As factura_pendiente
        Get
            If _FacturaPendiente Is Nothing Then
                _FacturaPendiente = New factura_pendiente
                ' Loaded by this line's own id rather than by a separate foreign key.
                If Not id <= 0 Then
                    _FacturaPendiente.FillByfactura_pendiente(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _FacturaPendiente
        End Get
        Set(ByVal value As factura_pendiente)
            _FacturaPendiente = value
        End Set
    End Property

    Public Property Moneda() As moneda
        Get
            If _Moneda Is Nothing Then
                _Moneda = New moneda
                If Not moneda_id <= 0 Then
                    ' Found in the cached currency list. An unknown or non-positive moneda_id
                    ' leaves an empty moneda on which the Cotizar calls above then run.
                    Dim exMoneda As moneda = ClsEnumerados.Instancia.lst_Moneda.Find(Function(x) x.id = moneda_id)
                    If exMoneda IsNot Nothing Then
                        _Moneda = exMoneda
                    End If
                End If
            End If
            Return _Moneda
        End Get
        Set(ByVal value As moneda)
            _Moneda = value
        End Set
    End Property

    Public Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                If Not _servicio_id <= 0 Then
                    Dim exServicio As servicio = ClsEnumerados.Instancia.lstServicio.Find(Function(x) x.id = _servicio_id)
                    If exServicio IsNot Nothing Then
                        _Servicio = exServicio
                    End If
                End If
            End If
            Return _Servicio
        End Get
        Set(ByVal value As servicio)
            _Servicio = value
        End Set
    End Property

    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If Not _producto_id <= 0 Then
                    _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal value As producto)
            _Producto = value
        End Set
    End Property

    Public Property Combo() As combo
        Get
            If _Combo Is Nothing Then
                _Combo = New combo
                If Not _combo_id <= 0 Then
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
                _Gasto_tipo = New gasto_tipo
                If Not _gasto_tipo_id <= 0 Then
                    Dim exGastoTipo As gasto_tipo = ClsEnumerados.Instancia.lst_Gasto_tipoTodos.Find(Function(x) x.id = _gasto_tipo_id)
                    If exGastoTipo IsNot Nothing Then
                        _Gasto_tipo = exGastoTipo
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
                _Pedido_linea = New pedido_linea
                If Not _id <= 0 Then
                    ' Unlike the other lookups, the cached value is replaced by whatever
                    ' FillByFacturaLinea returns.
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
                _Cheque_Movimiento = New cheque_movimiento
                If Not Me.id <= 0 Then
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
                _Sucursal = New sucursal
                ' Only zero is excluded here, so a negative sucursal_id still searches the list.
                If Not _sucursal_id = 0 Then
                    Dim exSucursal As sucursal = ClsEnumerados.Instancia.Lst_Sucursal.Find(Function(x) x.id = _sucursal_id)
                    If exSucursal IsNot Nothing Then
                        _Sucursal = exSucursal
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
                _Entidad = New entidad
                If Not _entidad_id <= 0 Then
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
                _TrabajoPrecio = New trabajo_precio
                If Not trabajo_precio_id <= 0 Then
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
                _PresupuestoLinea = New presupuesto_linea
                If Not _presupuesto_linea_id <= 0 Then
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
                _Contrato = New contrato
                If Not _contrato_id <= 0 Then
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
                _PrefacturaLinea = New prefactura_linea
                If Not _prefactura_linea_id <= 0 Then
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
            If _lst_Garantia Is Nothing Then
                _lst_Garantia = New List(Of garantia)
                If Not id <= 0 Then
                    ' The empty list is replaced by the returned list when the line has a positive
                    ' id.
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
                If Not id <= 0 Then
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
                If Not id <= 0 Then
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
            If _lst_Factura_Linea_Precio Is Nothing Then
                _lst_Factura_Linea_Precio = New List(Of factura_linea_precio)
                ' A line not yet saved gets an empty list that stays cached, so entries added to
                ' it are seen by the subtotal and price calculations.
                If id > 0 Then
                    _lst_Factura_Linea_Precio = factura_linea_precio.FillListByFactura_linea(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Factura_Linea_Precio
        End Get
        Set(value As List(Of factura_linea_precio))
            _lst_Factura_Linea_Precio = value
        End Set
    End Property

End Class

' Extends producto with a stock-unit view: each instance is one physical item linked to a base
' producto through producto_id, and most descriptive, cost and price values delegate to that
' loaded Producto. Related lists (combo, calculation rows, properties) load lazily on first read
' using the session connection, unless CargarRelaciones has already filled them in bulk for a
' whole list. Pricing depends on the calculation rows: when a row for the session company defines
' the price, the base product's sale price is used; otherwise the price is cost plus utilidad.
' Location and stock status come from the latest movement, read from lst_Movimiento in memory or
' queried in SQL by isStock.
Imports modFunciones
Imports MySql.Data.MySqlClient

Partial Public Class producto_stk
    Inherits producto
    Private _lstProductoCalculo As List(Of producto_calculo)
    Private _v_PrecioMayorista As Decimal
    ''' <summary>
    ''' Quantity of units this item stands for; it multiplies cost in _SubtotalCosto and price in
    ''' vTotalPrecioPublico.
    ''' </summary>
    Private _cantidad As Integer
    Private _vPrecioActualizado As Decimal
    Private _vCostoActualizado As Decimal
    Private _vDias_alarma As String
    Private _vDiasExcedidoAlarma As Double
    Private _vDetalleAlarma As String
    ''' <summary>
    ''' Raw alarm overrun in hours; vDiasExcedidoAlarma and vDetalleAlarma are both derived from it.
    ''' </summary>
    Private _vHorasExcedidasAlarma As Integer
    ''' <summary>
    ''' Combo parent holder; its getter replaces Nothing with a new producto_stk, so readers never
    ''' receive Nothing.
    ''' </summary>
    Private _vNpComboPadre As producto_stk
    Private _vUltimoIngreso As String

    'Columnas
    Private _id As Integer
    Private _costo As Decimal
    Private _precio As Decimal
    Private _utilidad As Decimal
    Private _vendido As Integer
    Private _propio As Boolean
    Private _conciliado As Boolean
    Private _suntuario As Boolean
    Private _iva As Decimal
    Private _producto_id As Integer
    Private _proveedor_id As Integer
    Private _factura_linea_id As Integer

    'CAMPOS PARA TRABAJAR. Contienen Propietades y metodos extras
    Private _EstadoFila As Char
    Private _Producto As producto
    Private _Proveedor As proveedor
    Private _Factura_linea As factura_linea
    Private _lst_CostoMaterial As List(Of costo_material)
    Private _lst_Movimiento As List(Of movimiento)
    Private _lst_OrdenProductoU As List(Of orden_producto_stk)
    Private _lst_PropiedadProducto_stk As List(Of propiedad_producto_stk)
    Private _lst_RemitoLinea As List(Of remito_linea)


    ''' <summary>
    ''' Loads Combo on first read and reports True only if that combo has a producto_id. When this
    ''' item's own producto_id is 0, no branch returns, so VB gives the default False.
    ''' </summary>
    Public ReadOnly Property v_EsCombo As Boolean
        Get
            'Si se encuentra el combo relacionado a este producto
            If Me.producto_id > 0 Then
                If Me.Combo.producto_id > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public Property Combo As combo
        Get
            ' Lazy load: the combo is created and filled once, and stays cached even if it is
            ' empty. With producto_id 0 an empty combo is kept without querying.
            If _Combo Is Nothing Then
                _Combo = New combo
                If Me.producto_id > 0 Then
                    _Combo.FillByCombo(Me.producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Combo
        End Get
        Set(value As combo)
            _Combo = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the inherited member so that this item keeps its own cached list. CargarRelaciones
    ''' can assign the base product's list here, so both objects then share the same list instance.
    ''' </summary>
    Public Shadows Property lstProductoCalculo As List(Of producto_calculo)
        Get
            If Me._lstProductoCalculo Is Nothing Then
                Me._lstProductoCalculo = New List(Of producto_calculo)
                If Me.producto_id > 0 Then
                    ' The trailing 0 is passed unchanged to the loader. A producto_id of 0 leaves
                    ' an empty list cached, and later reads do not retry the load.
                    Me._lstProductoCalculo = producto_calculo.FillListByProductoEmpresaSesion(Me.producto_id, ClsVariablesSesion.Instancia.getConn, 0)
                End If
            End If
            Return Me._lstProductoCalculo
        End Get
        Set(value As List(Of producto_calculo))
            Me._lstProductoCalculo = value
        End Set
    End Property

    Public Property v_PrecioMayorista As Decimal
        Get
            Dim Mayorista As Decimal = 0
            ' Applies only when there is exactly one promotion line, it is active and its
            ' description contains "mayorista" in any case; otherwise the result is 0.
            If Me.lst_Promocion_linea.Count = 1 AndAlso Me.lst_Promocion_linea.First.Promocion.vPromocionActiva AndAlso Me.lst_Promocion_linea.First.Promocion.descripcion.ToLower.Contains("mayorista") Then
                With Me.lst_Promocion_linea.First
                    ' Example: a sale price of 200 with PORCENTAJE and descuento 10 gives 200 - 20
                    ' = 180; with any other tipo, descuento 10 gives 190.
                    If .tipo = "PORCENTAJE" Then
                        'Descuento Porcentaje
                        Mayorista = Me.ObtenerPrecioVta(Me.lstProductoCalculo, False, 0, 0) - (Me.ObtenerPrecioVta(Me.lstProductoCalculo, False, 0, 0) * .descuento / 100)
                    Else
                        'Descuento Pesos
                        Mayorista = Me.ObtenerPrecioVta(Me.lstProductoCalculo, False, 0, 0) - .descuento
                    End If
                End With
            End If
            Return Mayorista

        End Get
        Set(value As Decimal)
            ' The getter always recomputes from the promotion and never reads this stored value.
            Me._v_PrecioMayorista = value
        End Set
    End Property

    Public ReadOnly Property vPrecioMayoristaPc As Decimal
        Get
            Return Me.Producto.vPrecioMayoristaPc
        End Get
    End Property

    Public Property lst_PropiedadProducto As List(Of propiedad_producto)
        Get
            If Me._lst_PropiedadProducto Is Nothing Then
                Me._lst_PropiedadProducto = New List(Of propiedad_producto)
                If Me.producto_id > 0 Then
                    Me._lst_PropiedadProducto = propiedad_producto.FillListByProducto(Me.producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return Me._lst_PropiedadProducto
        End Get
        Set(value As List(Of propiedad_producto))
            Me._lst_PropiedadProducto = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the base product's property values with this item's own name=valor pairs, such as
    ''' "Color=Rojo, Talle=M". An empty list on both sides gives "".
    ''' </summary>
    Public ReadOnly Property v_Propiedades As String
        Get
            Dim Pr As String = ""
            For Each ppp As propiedad_producto In Me.lst_PropiedadProducto
                Pr += ppp.vNombreValor & ", "
            Next
            For Each pps As propiedad_producto_stk In Me.lst_PropiedadProducto_stk
                Pr += pps.Propiedad.nombre & "=" & pps.valor & ", "
            Next

            If Pr.Length > 0 Then
                ' Drops the final ", " separator that the loops leave after the last entry.
                Pr = Pr.Substring(0, Pr.Length - 2)
            End If
            Return Pr
        End Get
    End Property


    ''' <summary>
    ''' Default indexed property, so indexing a producto_stk by a proveedor returns the base
    ''' product's barcode for that supplier.
    ''' </summary>
    Default Public Overrides ReadOnly Property vCodBarProv(Proveedor As proveedor) As String
        Get
            Return Me.Producto.vCodBarProv(Proveedor)
        End Get
    End Property

    Public Overrides ReadOnly Property vCodBarProveedores As String
        Get
            Return Me.Producto.vCodBarProveedores
        End Get
    End Property

    Public Overrides ReadOnly Property vCodigoLegajoProveedores As String
        Get
            Return Me.Producto.vCodigoLegajoProveedores
        End Get
    End Property

    'Devuelve el costo para convertir en cada moneda
    Public ReadOnly Property vCostoVariableFechaVentaPeso(FechaVenta As Date) As Decimal
        Get
            ' Converts each material's quantity through its currency at FechaVenta and rounds each
            ' term to 2 decimals before adding. An empty material list gives 0.
            Dim CostoPesos As Decimal
            If Me.lst_CostoMaterial.Count > 0 Then
                For Each Cm In Me.lst_CostoMaterial
                    CostoPesos += Math.Round(Cm.Material.Moneda.CotizarAFecha(Cm.cantidad, FechaVenta), 2)
                Next
            End If
            Return CostoPesos
        End Get
    End Property

    Public Property vHorasExcedidasAlarma As Integer
        Get
            Return Me._vHorasExcedidasAlarma
        End Get
        Set(v As Integer)
            Me._vHorasExcedidasAlarma = v
        End Set
    End Property

    Public ReadOnly Property vDiasExcedidoAlarma As Double
        Get
            ' Integer division with / yields a Double: 36 hours gives 1.5 days.
            Return Me._vHorasExcedidasAlarma / 24
        End Get
    End Property

    Public Property vDias_alarma As String
        Get
            Return Me._vDias_alarma
        End Get
        Set(v As String)
            Me._vDias_alarma = v
        End Set
    End Property
    Public ReadOnly Property vDetalleAlarma As String
        Get
            Return FuncUtiles.FechasAmigables(Me.vHorasExcedidasAlarma, "")
        End Get
    End Property

    ''' <summary>
    ''' Costo por unidad de producto unicamente, sin multiplicar por la cantidad de items
    ''' </summary>
    Public ReadOnly Property v_costoMaterial As String
        Get
            ' Same text as the subtotal with a quantity of 1, meaning the cost of one unit.
            Return Me.v_costoMaterialSubtotal(1)
        End Get
    End Property

    ''' <summary>
    ''' Costo por la cantidad de productos cantidad
    ''' </summary>
    Public ReadOnly Property v_costoMaterialSubtotal(cant As Integer) As String
        Get
            ' Produces one formatted entry per costo_material, joined with ", ". With no materials
            ' the result is an empty string.
            Return String.Join(", ", From c As costo_material In Me.lst_CostoMaterial Select c.v_costoSubtotal(cant))
        End Get
    End Property

    ''' <summary>
    ''' En siguientes versiones, cuando se elimine de la DB se eliminara de aquí también
    ''' </summary>
    <Obsolete("Si cod_bar es vacío, devuelve el del proveedor. No es correcto mezclar.")>
    Public ReadOnly Property v_CodigoBarra As String
        Get
            ' A barcode that is blank or one character long after trimming is treated as absent,
            ' and the supplier barcode is returned instead.
            If Me.cod_bar.Trim.Length <= 1 Then
                Return Me.cod_bar_proveedor
            Else
                Return Me.cod_bar
            End If
        End Get
    End Property

    Public Property cantidad As Integer
        Get
            Return _cantidad
        End Get
        Set(value As Integer)
            _cantidad = value
        End Set
    End Property
    Public ReadOnly Property _SubtotalCosto As Decimal
        Get
            Return Me.cantidad * Me.costo
        End Get
    End Property

    Public ReadOnly Property v_cod_bar_humano As String
        Get
            Return codigoHumano()
        End Get
    End Property

    Public ReadOnly Property v_CostoVariable As Decimal
        Get
            'La tabla producto_calculo siempre define si se trata de
            'utilidad plana o precio plano
            Dim CostoVariable As Decimal = 0
            ' Checks the base product's calculation rows for one with proveedor_id 0, the session
            ' company, and a type that defines the price. If found, the gross cost of the base
            ' product is used; otherwise the material costs are summed. If neither applies, the
            ' result is 0.
            If ((Me.Producto.lstProductoCalculo).Exists(Function(x) x.proveedor_id = 0 And
                                                                        x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And
                                                                        x.Tipo_producto_calculo.vDefinePrecio)) Then
                CostoVariable = Me.vCostoBruto
            ElseIf Me.lst_CostoMaterial.Count > 0 Then
                'Para calcular precio con la moneda
                For Each Cm In Me.lst_CostoMaterial
                    CostoVariable += Cm.v_costo
                Next
            End If

            Return CostoVariable

        End Get
    End Property

    Public ReadOnly Property vTotalPrecioPublico As Decimal
        Get
            Return Me.cantidad * Me.v_PrecioPublico
        End Get
    End Property

    Public ReadOnly Property v_PrecioPublico As Decimal
        Get
            Dim precioFinal As Decimal = 0

            ' This check uses this item's own lstProductoCalculo, whereas v_CostoVariable checks
            ' Producto's list. After CargarRelaciones both lists are the same instance.
            If (Me.lstProductoCalculo).Exists(Function(x) x.proveedor_id = 0 And
                                                          x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And
                                                          x.Tipo_producto_calculo.vDefinePrecio) Then
                If Me.listaPrecioId > 0 Then
                    ' Passes this item's price list to the base product before vPrecioVta is read,
                    ' so the sale price is computed for that list.
                    Me.Producto.listaPrecioId = Me.listaPrecioId
                End If
                precioFinal = Me.vPrecioVta


            ElseIf Me.vPrecioVta = 0 Then
                ' Fallback chain when there is no sale price. First, variable cost plus utilidad:
                ' 100 with utilidad 30 gives 130.00. Next, a stored precio. Last, column costo
                ' plus utilidad.
                If Me.v_CostoVariable <> 0 Then
                    precioFinal = Math.Round(Me.v_CostoVariable * (1 + Me.utilidad / 100), 2)
                Else
                    If Me.precio = 0 Then
                        precioFinal = (Me.costo * (1 + Me.utilidad / 100))
                    Else
                        precioFinal = Me.precio
                    End If
                End If
            Else
                precioFinal = Me.vPrecioVta
            End If
            ' PRECIO_REDONDO is read on every call, with default "0". When it is 1, Math.Round to
            ' 0 decimals uses banker's rounding: 130.5 becomes 130 and 131.5 becomes 132.
            If CBool(parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO")) Then
                Return Math.Round(precioFinal, 0)
            Else
                Return precioFinal
            End If
        End Get
    End Property

    Public ReadOnly Property v_FcNro As String
        Get
            Return Me.Factura_linea.Factura.nro_factura
        End Get
    End Property
    Public ReadOnly Property v_FechaCompra As Date
        Get
            Return Me.Factura_linea.Factura.fecha
        End Get
    End Property
    Public ReadOnly Property v_Proveedor As String
        Get
            Return Me.Proveedor.razon_social
        End Get
    End Property
    Public ReadOnly Property vProveedorLegajo As String
        Get
            Return Me.Proveedor.legajo
        End Get
    End Property
    Public ReadOnly Property v_Sector As String
        Get
            Return Me.vUltimoMovimiento.Deposito.v_SectorNombre
        End Get
    End Property
    Public ReadOnly Property v_Sucursal As String
        Get
            Return Me.vUltimoMovimiento.Deposito.v_SucursalNombre
        End Get
    End Property

    Public ReadOnly Property v_SectorSucursal As String
        Get
            ' A latest movement with id 0 means the item has no movements, so "sin sector" is
            ' shown. Otherwise the text is sector name followed by company and branch in
            ' parentheses.
            Return If(Me.vUltimoMovimiento.id = 0, "sin sector", Me.vUltimoMovimiento.Deposito.v_SectorNombre & " (" & Me.vUltimoMovimiento.Deposito.Sector.v_EmpresaSucursal & ")")
        End Get
    End Property
    Public ReadOnly Property v_Deposito As String
        Get
            Return Me.vUltimoMovimiento.Deposito.nombre
        End Get
    End Property

    Public ReadOnly Property vUltimoMovimiento As movimiento
        Get
            'Devuelve el ultimo movimiento para este producto_stk
            Return If(Me.lst_Movimiento.Count > 0, Me.lst_Movimiento.OrderBy(Function(mov) mov.fechahora).Last, New movimiento())
        End Get
    End Property

    Public ReadOnly Property vFoto() As foto
        Get
            ' Uses the last photo in the base product's list. With no photos it returns a new
            ' foto.
            Return If(Me.Producto.lst_Foto.Count > 0, Me.Producto.lst_Foto.Last, New foto())
        End Get
    End Property

    Public ReadOnly Property vCantImagenes() As Integer
        Get
            Return Me.Producto.lst_Foto.Count
        End Get
    End Property

    Public ReadOnly Property vSucursal() As String
        Get
            Return Me.vUltimoMovimiento.Deposito.Sector.v_EmpresaSucursal
        End Get
    End Property

    Public ReadOnly Property v_deposito_id() As Integer
        Get
            Return Me.vUltimoDeposito.id
        End Get
    End Property

    Public ReadOnly Property vUltimoDeposito As deposito
        Get
            'Devuelve el ultimo deposito para este producto_stk desde el movimiento
            Return Me.vUltimoMovimiento.Deposito
        End Get
    End Property

    Public ReadOnly Property v_ProductoDescripcion As String
        Get
            Return Me.Producto.descripcion
        End Get
    End Property

    Public Property vPrecioActualizado As Decimal
        Get
            Return _vPrecioActualizado
        End Get
        Set(ByVal value As Decimal)
            _vPrecioActualizado = value
        End Set
    End Property

    Public ReadOnly Property v_lst_UltimasPropiedadesProducto_stk As List(Of propiedad_producto_stk)
        Get
            ' For each property id, keeps only the entries whose timestamp equals the newest one
            ' for that id, and skips properties that are dadaDeBaja. Two entries that share the
            ' newest timestamp are both kept.
            Return (From pps In Me.lst_PropiedadProducto_stk
                    Where pps.Propiedad.vDadaDeBaja = False AndAlso
                    Me.lst_PropiedadProducto_stk.Where(Function(pps2) pps2.Propiedad.id = pps.Propiedad.id).OrderByDescending(Function(pps2) pps2.fecha_hora).First.fecha_hora = pps.fecha_hora).ToList
        End Get
    End Property

    Public ReadOnly Property v_lstPropiedadesProductoStk(fecha As Date) As List(Of propiedad_producto_stk)
        Get
            Try
                ' Compares only the date parts, so any time on that day matches. Any exception
                ' returns an empty list.
                Return Me.lst_PropiedadProducto_stk.Where(Function(pps) pps.fecha_hora.Date = fecha.Date).ToList
            Catch ex As Exception
                Return New List(Of propiedad_producto_stk)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Funcion que devuelve todas las propiedades_producto_stk cargadas entre las fechas 'desde', 'hasta'.
    ''' Además del producto_stk debe incluir la ultima propiedady que esta entre las fechas
    ''' </summary>
    Public ReadOnly Property v_lstPropiedadesProductoStk(desde As Date, hasta As Date) As List(Of propiedad_producto_stk)
        Get
            Try
                Dim nLst As New List(Of propiedad_producto_stk)
                For Each prop In Me.lst_PropiedadProducto_stk
                    ' Collects the entries for the same property whose date falls within
                    ' desde..hasta, inclusive on both ends, newest first. The current entry is
                    ' kept only if it has the newest timestamp.
                    Dim Lp = Me.lst_PropiedadProducto_stk.Where(Function(pp) pp.Propiedad.id = prop.Propiedad.id AndAlso pp.fecha_hora.Date >= desde.Date AndAlso pp.fecha_hora.Date <= hasta.Date).OrderByDescending(Function(pps) pps.fecha_hora)
                    ' Example: Talle entries on the 1st and 5th with a range from the 1st to the
                    ' 10th keep only the 5th. A range with no entries for that property keeps none
                    ' of them.
                    If Lp.Count > 0 AndAlso prop.fecha_hora = Lp.First.fecha_hora Then
                        nLst.Add(prop)
                    End If
                Next


                Return nLst
            Catch ex As Exception
                Return New List(Of propiedad_producto_stk)
            End Try
        End Get
    End Property

    Public ReadOnly Property vCostoBruto As Decimal
        Get
            Return Me.Producto.vCostoBruto
        End Get
    End Property

    Public ReadOnly Property vCostoBruto(cotizadoAFecha As Date) As Decimal
        Get
            Return Me.Producto.vCostoBruto(cotizadoAFecha)
        End Get
    End Property

    Public ReadOnly Property vPrecioVta As Decimal
        Get
            Return Me.Producto.vPrecioVta
        End Get
    End Property

    Public ReadOnly Property vIva As Decimal
        Get
            ' Passes only the calculation rows for the session company to ObtenerIVA. The
            ' remaining arguments are fixed values.
            Return Me.Producto.ObtenerIVA(Me.Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), True, 0, Date.MinValue, 0, 0)
        End Get
    End Property

    Public ReadOnly Property vUtilidad As Decimal
        Get
            ' When the session company has a row that defines the price, utilidad is derived from
            ' the calculation rows. Otherwise the stored utilidad column is returned.
            If Me.Producto.lstProductoCalculo.Exists(Function(x) x.proveedor_id = 0 And
                                                                x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And
                                                                x.Tipo_producto_calculo.vDefinePrecio) Then
                Return ObtenerUtilidad(Me.Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), True, Date.MinValue, 0, 0)
            Else
                Return Me.utilidad
            End If
        End Get
    End Property
    Public Property vNpComboPadre As producto_stk
        Get
            If Me._vNpComboPadre Is Nothing Then
                Me._vNpComboPadre = New producto_stk
            End If
            Return Me._vNpComboPadre
        End Get
        Set(value As producto_stk)
            Me._vNpComboPadre = value
        End Set
    End Property

    ''' <summary>
    ''' Copies descriptive and classification fields from the loaded base product onto the inherited
    ''' fields. Producto must already refer to the right product when this is called.
    ''' </summary>
    Public Sub DatosFromProducto()
        With Me.Producto
            Me.descripcion = .descripcion
            Me.cod_bar = .cod_bar
            Me.cod_bar_proveedor = .cod_bar_proveedor
            Me.detalles = .detalles
            Me.magnitud = .magnitud
            Me.baja = .baja
            Me.rubro_id = .rubro_id
            Me.marca_id = .marca_id
            Me.Rubro = .Rubro
        End With
    End Sub

#Region "Metodos de clase"

    ''' <summary>
    ''' Bulk loader for a list of items. It runs one query for all stock-property rows and one for
    ''' all distinct products, then cascades the product relations. After that it hands each item
    ''' references to its product's lists, so the lazy getters do not run a query per item.
    ''' </summary>
    Public Shared Sub CargarRelaciones(ByRef lstPS As List(Of producto_stk))
        'Productos
        If lstPS.Count > 0 Then
            Dim ProductosStockIds = lstPS.Select(Function(x) x.id).Distinct.ToList
            Dim ProductosIds = lstPS.Select(Function(x) x.producto_id).Distinct.ToList
            Dim lstPropProdStk = propiedad_producto_stk.FillListByProdStkIds(ProductosStockIds)
            Dim lstProductos = producto.FillListByIds(ProductosIds, ClsVariablesSesion.Instancia.getConn, Nothing)
            producto.CargarRelaciones(lstProductos)
            For Each ps In lstPS
                ' Each producto_id is expected to match a loaded product, because the lines that
                ' follow read ps.Producto directly.
                ps.Producto = lstProductos.Find(Function(p) p.id = ps.producto_id)
                ' Assigns shared references, not copies: the calculation rows, properties and
                ' branch rows become the same list instances that the base product holds.
                ps.lstProductoCalculo = ps.Producto.lstProductoCalculo
                ps.lst_PropiedadProducto = ps.Producto.lst_PropiedadProducto
                ps.lst_PropiedadProducto_stk = lstPropProdStk.FindAll(Function(x) x.producto_stk_id = ps.id)
                ps.lstProductoSucursal = ps.Producto.lstProductoSucursal
            Next

        End If
    End Sub
#End Region


#Region "Funciones"

    ''' <summary>
    ''' True when the item's latest movement has efecto INGRESO and its deposit belongs to the given
    ''' branch. A sucId of 0 or less falls back to the session branch.
    ''' </summary>
    Public ReadOnly Property isStock(Optional ByVal sucId As Object = 0) As Boolean
        Get
            Using cmd As New MySqlCommand()
                With cmd
                    .CommandText &= "SELECT COUNT(*) FROM producto_stk ps" & vbCrLf
                    ' Two ways to reach the latest movement. One is a precomputed last-movement
                    ' table, with STRAIGHT_JOIN fixing MySQL's join order. The other is a
                    ' correlated subquery that picks the newest movimiento by fechahora.
                    If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                        .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
                        .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
                    Else
                        .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                    End If
                    .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                    " JOIN deposito d ON d.id=m.deposito_id" & vbCrLf &
                    " JOIN sector s ON s.id=d.sector_id" & vbCrLf &
                    " WHERE me.efecto ='INGRESO' AND ps.id=?id AND s.sucursal_id=?sucursal_id"
                    .Parameters.AddWithValue("?id", Me.id)
                    If sucId > 0 Then
                        .Parameters.AddWithValue("?sucursal_id", sucId)
                    Else
                        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    End If
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    ' COUNT(*) is at most one row per item here, so any positive count means in
                    ' stock.
                    If .ExecuteScalar > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Same latest-movement test as the branch overload, but filtered by deposit id directly, so
    ''' the deposito and sector joins are not needed.
    ''' </summary>
    Public ReadOnly Property isStock(Dep As deposito) As Boolean
        Get
            Using cmd As New MySqlCommand()
                With cmd
                    .CommandText &= "SELECT COUNT(*) FROM producto_stk ps" & vbCrLf
                    If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                        .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
                        .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
                    Else
                        .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                    End If
                    .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
                    " WHERE me.efecto ='INGRESO' AND ps.id=?id AND m.deposito_id=?deposito_id"
                    .Parameters.AddWithValue("?id", Me.id)
                    .Parameters.AddWithValue("?deposito_id", Dep.id)
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    If .ExecuteScalar > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property


#End Region

End Class

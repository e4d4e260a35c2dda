' Extends the stock-item entity with computed values for display and pricing, and with lazy
' loaders for related data. Related lists (combo, calculation rows, product properties) are
' fetched from the session connection on first read and then cached. CargarRelaciones can fill
' those caches in bulk before they are read. Many values are forwarded to the parent Producto.
' Prices and costs depend on whether the session company has a price-defining calculation row with
' proveedor_id 0. Location and stock checks rely on the item's most recent movement, either from
' the loaded list or from a SQL query.
Imports modFunciones
Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Reading this triggers the lazy Combo load. The result is True when the loaded combo has a
    ''' positive producto_id. It stays at the default False when this item's producto_id is not
    ''' positive.
    ''' </summary>
    Public ReadOnly Property v_EsCombo As Boolean
        Get
            If producto_id > 0 Then
                If Combo.producto_id > 0 Then
                    v_EsCombo = True
                Else
                    v_EsCombo = False
                End If
            End If
        End Get
    End Property

    Public Property Combo As combo
        Get
            ' Built once and cached, so later changes to producto_id do not reload it unless the
            ' setter is used. An unsaved item (producto_id 0) keeps an empty combo and never
            ' queries.
            If _Combo Is Nothing Then
                _Combo = New combo
                If producto_id > 0 Then
                    _Combo.FillByCombo(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Combo
        End Get
        Set(value As combo)
            _Combo = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so code that holds this object as a producto reads the base
    ''' list, not this cache.
    ''' </summary>
    Public Shadows Property lstProductoCalculo As List(Of producto_calculo)
        Get
            If _lstProductoCalculo Is Nothing Then
                _lstProductoCalculo = New List(Of producto_calculo)
                If producto_id > 0 Then
                    ' The freshly created empty list is replaced by the query result. The setter
                    ' lets CargarRelaciones inject the list and skip this query.
                    _lstProductoCalculo = modEntities.producto_calculo.FillListByProductoEmpresaSesion(producto_id, ClsVariablesSesion.Instancia.getConn, 0)
                End If
            End If
            Return _lstProductoCalculo
        End Get
        Set(value As List(Of producto_calculo))
            _lstProductoCalculo = value
        End Set
    End Property

    Public Property v_PrecioMayorista As Decimal
        Get
            ' Applies only when there is exactly one promotion line and its promotion is active
            ' with "mayorista" in the description. Any other case yields 0, and the value stored
            ' by the setter is not used here.
            If lst_Promocion_linea.Count = 1 AndAlso lst_Promocion_linea.First.Promocion.vPromocionActiva = True AndAlso lst_Promocion_linea.First.Promocion.descripcion.ToLower.Contains("mayorista") Then
                Dim linea = lst_Promocion_linea.First
                If linea.tipo = "PORCENTAJE" Then
                    ' Percentage discount. For a sale price of 200 and descuento 10, the result is
                    ' 200 - 20 = 180. Any other tipo subtracts descuento as a fixed amount, giving
                    ' 190.
                    Return ObtenerPrecioVta(lstProductoCalculo, False, 0, 0) - (ObtenerPrecioVta(lstProductoCalculo, False, 0, 0) * linea.descuento / 100)
                Else
                    Return ObtenerPrecioVta(lstProductoCalculo, False, 0, 0) - linea.descuento
                End If
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            _v_PrecioMayorista = value
        End Set
    End Property
    Public ReadOnly Property vPrecioMayoristaPc As Decimal
        Get
            Return Producto.vPrecioMayoristaPc
        End Get
    End Property

    Public Property lst_PropiedadProducto As List(Of propiedad_producto)
        Get
            If _lst_PropiedadProducto Is Nothing Then
                _lst_PropiedadProducto = New List(Of propiedad_producto)
                If producto_id > 0 Then
                    _lst_PropiedadProducto = modEntities.propiedad_producto.FillListByProducto(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_PropiedadProducto
        End Get
        Set(value As List(Of propiedad_producto))
            _lst_PropiedadProducto = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the product-level properties and this item's stock properties into one line. The
    ''' trailing ", " is cut afterwards, so "a, b, " becomes "a, b". With no properties the result
    ''' is an empty string.
    ''' </summary>
    Public ReadOnly Property v_Propiedades As String
        Get
            Dim txt As String = ""
            For Each pp As propiedad_producto In lst_PropiedadProducto
                txt &= pp.vNombreValor & ", "
            Next
            For Each pps As propiedad_producto_stk In lst_PropiedadProducto_stk
                txt &= pps.Propiedad.nombre & "=" & pps.valor & ", "
            Next
            If txt.Length > 0 Then
                txt = txt.Substring(0, txt.Length - 2)
            End If
            Return txt
        End Get
    End Property
#Region "reorganizar"
    ''' <summary>
    ''' These members forward to the parent product, so supplier codes are the same for every stock
    ''' item of that product.
    ''' </summary>
    Overrides ReadOnly Property vCodBarProv(Proveedor As proveedor) As String
        Get
            Return Producto.vCodBarProv(Proveedor)
        End Get
    End Property

    Public Overrides ReadOnly Property vCodBarProveedores As String
        Get
            Return Producto.vCodBarProveedores
        End Get
    End Property
    Public Overrides ReadOnly Property vCodigoLegajoProveedores As String
        Get
            Return Producto.vCodigoLegajoProveedores
        End Get
    End Property
#End Region
    ReadOnly Property vCostoVariableFechaVentaPeso(FechaVenta As Date) As Decimal
        Get
            ' Each material's quantity is converted through its currency at the sale date and
            ' rounded to 2 decimals before adding. The total can therefore differ slightly from
            ' rounding the full sum once.
            vCostoVariableFechaVentaPeso = 0
            If lst_CostoMaterial.Count > 0 Then
                For Each cm In lst_CostoMaterial
                    vCostoVariableFechaVentaPeso += Math.Round(cm.Material.moneda.CotizarAFecha(cm.cantidad, FechaVenta), 2)
                Next
            End If
        End Get
    End Property
    Public Property vHorasExcedidasAlarma As Integer
    ''' <summary>
    ''' Hours turned into days, for example 36 hours gives 1.5.
    ''' </summary>
    Public ReadOnly Property vDiasExcedidoAlarma As Double
        Get
            Return vHorasExcedidasAlarma / 24
        End Get
    End Property
    Public Property vDias_alarma As String

    Public ReadOnly Property vDetalleAlarma() As String
        Get
            Return FuncUtiles.FechasAmigables(vHorasExcedidasAlarma, "")
        End Get
    End Property

    ReadOnly Property v_costoMaterial As String
        Get
            Return v_costoMaterialSubtotal(1)
        End Get
    End Property

    ReadOnly Property v_costoMaterialSubtotal(cant As Integer) As String
        Get
            Return String.Join(", ", lst_CostoMaterial.Select(Function(x) x.Material.producto_descripcion))
        End Get
    End Property

    <Obsolete("Si cod_bar es vacío, devuelve el del proveedor. No es correcto mezclar.")>
    Public ReadOnly Property v_CodigoBarra As String
        Get
            ' Only a trimmed code longer than one character counts. A single-character or blank
            ' cod_bar falls back to the supplier code.
            If cod_bar.Trim.Length > 1 Then
                Return cod_bar
            Else
                Return cod_bar_proveedor
            End If
        End Get
    End Property

    Public Property cantidad As Integer
    ''' <summary>
    ''' Quantity times unit cost, for example 3 × 12.50 = 37.50.
    ''' </summary>
    ReadOnly Property _SubtotalCosto As Decimal
        Get
            Return cantidad * costo
        End Get
    End Property

    ReadOnly Property v_cod_bar_humano As String
        Get
            Return codigoHumano()
        End Get
    End Property

    ReadOnly Property v_CostoVariable As Decimal
        Get
            v_CostoVariable = 0

            ' When the session company has a price-defining calculation row with proveedor_id 0,
            ' the cost comes from the product's gross cost. Otherwise it is the sum of this item's
            ' material costs, or 0 if there are none.
            If Producto.lstProductoCalculo.Exists(Function(x) x.proveedor_id = 0 And x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And x.Tipo_producto_calculo.vDefinePrecio) Then
                Return vCostoBruto
            Else
                If lst_CostoMaterial.Count > 0 Then
                    For Each cm In lst_CostoMaterial
                        v_CostoVariable += cm.v_costo
                    Next
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Recomputes v_PrecioPublico on every read, including its parameter lookup.
    ''' </summary>
    ReadOnly Property vTotalPrecioPublico As Decimal
        Get
            Return cantidad * v_PrecioPublico
        End Get
    End Property

    ''' <summary>
    ''' Cases are checked in order. A price-defining calculation row uses the product's sale price.
    ''' A zero sale price falls back to variable cost plus markup, then to cost plus markup if
    ''' precio is 0, then to the stored precio. Any non-zero sale price is used as is.
    ''' </summary>
    ReadOnly Property v_PrecioPublico As Decimal
        Get
            v_PrecioPublico = 0
            If lstProductoCalculo.Exists(Function(x) x.proveedor_id = 0 And x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And x.Tipo_producto_calculo.vDefinePrecio) Then
                ' Passes this item's price list to the parent before reading vPrecioVta, because
                ' that value comes from the parent product.
                If listaPrecioId > 0 Then
                    Producto.listaPrecioId = listaPrecioId
                End If
                v_PrecioPublico = vPrecioVta

            ElseIf vPrecioVta = 0 Then
                If v_CostoVariable <> 0 Then
                    ' Variable cost 100 with utilidad 30 gives 130.00.
                    Dim precio2 As Decimal = Math.Round(v_CostoVariable * (1 + utilidad / 100), 2)
                    v_PrecioPublico = precio2
                Else
                    If precio = 0 Then
                        ' Cost 80 with utilidad 25 gives 100.
                        v_PrecioPublico = costo * (1 + utilidad / 100)
                    Else
                        v_PrecioPublico = precio
                    End If

                End If
            Else
                v_PrecioPublico = vPrecioVta
            End If
            ' When PRECIO_REDONDO is 1, the price is rounded to whole units. Math.Round on a
            ' Decimal rounds midpoints to even, so 12.5 becomes 12 and 13.5 becomes 14.
            If CBool(parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO")) Then
                Return Math.Round(v_PrecioPublico, 0)
            Else
                Return v_PrecioPublico
            End If
        End Get
    End Property
    Public ReadOnly Property v_FcNro As String
        Get
            Return Factura_linea.Factura.nro_factura
        End Get
    End Property
    Public ReadOnly Property v_FechaCompra As DateTime
        Get
            Return Factura_linea.Factura.fecha
        End Get
    End Property
    Public ReadOnly Property v_Proveedor As String
        Get
            Return Proveedor.razon_social
        End Get
    End Property
    Public ReadOnly Property vProveedorLegajo As String
        Get
            Return Proveedor.legajo
        End Get
    End Property
    Public ReadOnly Property v_Sector As String
        Get
            Return vUltimoMovimiento.Deposito.v_SectorNombre
        End Get
    End Property
    Public ReadOnly Property v_Sucursal As String
        Get
            Return vUltimoMovimiento.Deposito.v_SucursalNombre
        End Get
    End Property
    Public ReadOnly Property v_SectorSucursal As String
        Get
            ' Uses an id of 0 on the latest movement to mean the item has no recorded movement.
            If vUltimoMovimiento.id = 0 Then
                Return "sin sector"
            Else
                Return vUltimoMovimiento.Deposito.v_SectorNombre & " (" & vUltimoMovimiento.Deposito.Sector.v_EmpresaSucursal & ")"
            End If
        End Get
    End Property
    Public ReadOnly Property v_Deposito As String
        Get
            Return vUltimoMovimiento.Deposito.nombre
        End Get
    End Property
    ''' <summary>
    ''' Location properties all go through this. The list is ordered by fechahora and the last
    ''' element is taken, which is the newest. Because OrderBy is stable, equal timestamps resolve
    ''' to the one listed last. With no movements a blank movimiento is returned instead of Nothing.
    ''' </summary>
    Public ReadOnly Property vUltimoMovimiento As movimiento
        Get
            If lst_Movimiento.Count > 0 Then
                Return lst_Movimiento.OrderBy(Function(mov) mov.fechahora).Last
            Else
                Return New movimiento
            End If
        End Get
    End Property
    Public ReadOnly Property vFoto As foto
        Get
            ' The last photo in the product's list is used. An empty list gives a blank foto.
            If Producto.lst_Foto.Count > 0 Then
                Return Producto.lst_Foto.Last
            Else
                Return New foto
            End If
        End Get
    End Property
    Public ReadOnly Property vCantImagenes As Integer
        Get
            Return Producto.lst_Foto.Count
        End Get
    End Property

    Public ReadOnly Property vSucursal As String
        Get
            Return vUltimoMovimiento.Deposito.Sector.v_EmpresaSucursal
        End Get
    End Property
    ReadOnly Property v_deposito_id As Integer
        Get
            Return vUltimoDeposito.id
        End Get
    End Property
    Public ReadOnly Property vUltimoDeposito As deposito
        Get
            Return vUltimoMovimiento.Deposito
        End Get
    End Property
    Public ReadOnly Property v_ProductoDescripcion As String
        Get
            Return Producto.descripcion
        End Get
    End Property

#Region "Planillas"
    Property vPrecioActualizado As Decimal


#End Region

#Region "PropiedadProductoStk"
    ''' <summary>
    ''' For each property, keeps the rows whose fecha_hora equals the newest fecha_hora for that
    ''' propiedad_id. Rows of retired properties are dropped. Several rows sharing that newest
    ''' timestamp are all kept. The inner scan runs once per row, so cost grows with the square of
    ''' the list size.
    ''' </summary>
    Public ReadOnly Property v_lst_UltimasPropiedadesProducto_stk As List(Of propiedad_producto_stk)
        Get
            Dim resultados2 As IEnumerable(Of propiedad_producto_stk) = lst_PropiedadProducto_stk.Where(
                Function(pps) pps.Propiedad.vDadaDeBaja = False AndAlso pps.fecha_hora = lst_PropiedadProducto_stk.Where(
                                Function(pps2) pps2.propiedad_id = pps.propiedad_id).OrderByDescending(
                                    Function(pps2) pps2.fecha_hora).First.fecha_hora
                )
            Return resultados2.ToList
        End Get
    End Property

    ''' <summary>
    ''' Exact timestamp match, including time of day. Any exception yields an empty list.
    ''' </summary>
    ReadOnly Property v_lstPropiedadesProductoStk(fecha As DateTime) As List(Of propiedad_producto_stk)
        Get
            Try
                Dim resultados2 As IEnumerable(Of propiedad_producto_stk) = lst_PropiedadProducto_stk.Where(
                    Function(pps) pps.fecha_hora = fecha
                )
                Return resultados2.ToList
            Catch ex As Exception
                Return New List(Of propiedad_producto_stk)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Compares date parts only, so both ends of the range are inclusive for the whole day.
    ''' </summary>
    ReadOnly Property v_lstPropiedadesProductoStk(desde As DateTime, hasta As DateTime) As List(Of propiedad_producto_stk)
        Get
            Try
                Dim resultados2 As New List(Of propiedad_producto_stk)
                For Each pps In lst_PropiedadProducto_stk
                    ' Candidates for the same property inside the range, excluding retired
                    ' properties, newest first. A row is kept only if its own timestamp equals the
                    ' newest one. That also means it falls in the range, and rows of retired
                    ' properties never match.
                    Dim ultimas = lst_PropiedadProducto_stk.Where(Function(pps2) Not pps2.Propiedad.vDadaDeBaja AndAlso pps2.propiedad_id = pps.propiedad_id AndAlso pps2.fecha_hora.Date >= desde.Date AndAlso pps2.fecha_hora.Date <= hasta.Date).OrderByDescending(Function(pps2) pps2.fecha_hora)
                    If ultimas.Count > 0 _
                        AndAlso pps.fecha_hora = ultimas.First.fecha_hora Then
                        'déjimelo en la lista.
                        resultados2.Add(pps)
                    End If
                Next

                Return resultados2
            Catch ex As Exception
                Return New List(Of propiedad_producto_stk)
            End Try
        End Get
    End Property
#End Region
    ReadOnly Property vCostoBruto As Decimal
        Get
            Return Producto.vCostoBruto
        End Get
    End Property
    ReadOnly Property vCostoBruto(cotizadoAFecha As Date) As Decimal
        Get
            Return Producto.vCostoBruto(cotizadoAFecha)
        End Get
    End Property

    Public ReadOnly Property vPrecioVta As Decimal
        Get
            Return Producto.vPrecioVta
        End Get
    End Property

    ''' <summary>
    ''' Passes only the calculation rows of the session company to the product's VAT calculation.
    ''' </summary>
    Public ReadOnly Property vIva As Decimal
        Get
            With Producto
                Return .ObtenerIVA(Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), True, 0, Date.MinValue, 0, 0)
            End With
        End Get
    End Property


    ReadOnly Property vUtilidad As Decimal
        Get

            ' Same company rule as v_CostoVariable. With a price-defining row the markup comes
            ' from the product's calculation. Otherwise the stored utilidad field is used.
            If Producto.lstProductoCalculo.Exists(Function(x) x.proveedor_id = 0 And x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id And x.Tipo_producto_calculo.vDefinePrecio) Then
                Return ObtenerUtilidad(Producto.lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), True, Date.MinValue, 0, 0)
            Else
                Return utilidad
            End If

        End Get
    End Property
    ''' <summary>
    ''' El stk_trazabilidad en notas parciales es este.
    ''' </summary>
    Public Property vNpComboPadre As producto_stk
        Get
            ' Never returns Nothing. A blank producto_stk is created and cached on the first read
            ' if none was set.
            If _vNpComboPadre Is Nothing Then
                _vNpComboPadre = New producto_stk
            End If
            Return _vNpComboPadre
        End Get
        Set(value As producto_stk)
            _vNpComboPadre = value
        End Set
    End Property

    ''' <summary>
    ''' Copies descriptive fields from the parent product onto this item. Rubro is copied along with
    ''' rubro_id so the two stay consistent.
    ''' </summary>
    Public Sub DatosFromProducto()
        With Producto
            descripcion = .descripcion
            cod_bar = .cod_bar
            cod_bar_proveedor = .cod_bar_proveedor
            detalles = .detalles
            magnitud = .magnitud
            baja = .baja
            rubro_id = .rubro_id
            marca_id = .marca_id
            Rubro = .Rubro
        End With
    End Sub
    ''' <summary>
    ''' Loads products and stock properties for the whole list with a few batch queries instead of
    ''' one lazy query per item. Afterwards, reading the lazy properties on each item does not hit
    ''' the database.
    ''' </summary>
    Public Shared Sub CargarRelaciones(ByRef lstPS As List(Of producto_stk))
        If lstPS.Count > 0 Then
            ' Distinct ids keep repeated items or shared products from inflating the IN lists.
            Dim pksIds = lstPS.Select(Function(x) x.id).Distinct.ToList
            Dim productoIds = lstPS.Select(Function(x) x.producto_id).Distinct.ToList
            Dim lstProdStkPropiedades = modEntities.propiedad_producto_stk.FillListByProdStkIds(pksIds)
            Dim lstProducto = modEntities.producto.FillListByIds(productoIds, ClsVariablesSesion.Instancia.getConn, Nothing)
            modEntities.producto.CargarRelaciones(lstProducto)
            For Each ps In lstPS
                ps.Producto = lstProducto.Find(Function(p) p.id = ps.producto_id)
                ' Assigns the product's list objects to this item, so both refer to the same lists
                ' and changes through one are seen by the other.
                ps.lstProductoCalculo = ps.Producto.lstProductoCalculo
                ps.lst_PropiedadProducto = ps.Producto.lst_PropiedadProducto
                ' Each item gets only the stock properties whose producto_stk_id matches its own
                ' id.
                ps.lst_PropiedadProducto_stk = lstProdStkPropiedades.FindAll(Function(x) x.producto_stk_id = ps.id)
                ps.lstProductoSucursal = ps.Producto.lstProductoSucursal
            Next
        End If
    End Sub

    ''' <summary>
    ''' Counts rows where this item's latest movement has an INGRESO effect and its deposit's sector
    ''' belongs to the given branch. The result is True only when that count is above 0.
    ''' </summary>
    Public ReadOnly Property isStock(Optional sucId As Object = 0) As Boolean
        Get
            Using cmm As New MySql.Data.MySqlClient.MySqlCommand
                With cmm
                    .CommandText &= "SELECT COUNT(*) FROM producto_stk ps" & vbNewLine
                    ' There are two ways to find the latest movement. One is a stored table of
                    ' latest movements, with STRAIGHT_JOIN forcing MySQL to read producto_stk
                    ' first. The other is a subquery that picks the movement with the newest
                    ' fechahora.
                    If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                        .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                        .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                    Else
                        .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
                    End If
                    .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbNewLine &
                        " JOIN deposito d ON d.id=m.deposito_id" & vbNewLine &
                        " JOIN sector s ON s.id=d.sector_id" & vbNewLine &
                        " WHERE me.efecto ='INGRESO' AND ps.id=?id AND s.sucursal_id=?sucursal_id"

                    .Parameters.AddWithValue("?id", Me.id)
                    ' A branch id of 0 or less means the session's own branch.
                    If sucId > 0 Then
                        .Parameters.AddWithValue("?sucursal_id", sucId)
                    Else
                        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    End If

                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Same latest-movement rule, but the check is against a specific deposit id instead of a
    ''' branch.
    ''' </summary>
    Public ReadOnly Property isStock(Dep As deposito) As Boolean
        Get
            Using cmm As New MySql.Data.MySqlClient.MySqlCommand
                With cmm
                    .CommandText &= "SELECT COUNT(*) FROM producto_stk ps" & vbNewLine
                    If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                        .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                        .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                    Else
                        .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
                    End If
                    .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbNewLine &
                        " WHERE me.efecto ='INGRESO' AND ps.id=?id AND m.deposito_id=?deposito_id"

                    .Parameters.AddWithValue("?id", Me.id)
                    .Parameters.AddWithValue("?deposito_id", Dep.id)

                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property

    ''' <summary>
    ''' True when this item's latest movement, chosen by newest fechahora, has an EGRESO effect and
    ''' is tied to the given remito. An older exit on that remito followed by a later movement gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property EstaEnRemito(remito_id As Integer) As Boolean
        Get
            Using cmm As New MySql.Data.MySqlClient.MySqlCommand
                With cmm
                    .CommandText &= "SELECT
	                                    COUNT(*)
                                    FROM
	                                    producto_stk ps
                                    JOIN movimiento m ON ps.id = m.producto_stk_id
                                    AND m.id = (
	                                    SELECT
		                                    id
	                                    FROM
		                                    movimiento
	                                    WHERE
		                                    producto_stk_id = ps.id
	                                    ORDER BY
		                                    fechahora DESC
	                                    LIMIT 1
                                    )
                                    JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
                                    WHERE
	                                    me.efecto = 'EGRESO'
                                    AND ps.id = ?id
                                    AND m.remito_id = ?remito_id"
                    .Parameters.AddWithValue("?id", Me.id)
                    .Parameters.AddWithValue("?remito_id", remito_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim dr As Object = .ExecuteScalar
                    If dr > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        End Get
    End Property
End Class

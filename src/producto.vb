' Extends the producto entity with lazily loaded related rows, derived prices, costs and supplier
' codes, and shared helpers that load relations for many products at once. Most prices and costs
' start from lstProductoCalculo, the product's price-component rows, usually filtered to the
' session company and passed to ObtenerPrecioVta, ObtenerPrecioMayorista, ObtenerCostoBruto or
' ObtenerIVA. A cached list stays until it is set again. Refresh clears every public settable
' property and reloads the product, while CargarRelaciones fills those lists for a whole set of
' products with one fill call per related table, so later getters need no further reads. The
' shared lstUltimosProdStock, once filled, answers every instance's last-stock lookup in place of
' the database.
Imports System.Data
Imports System.Drawing.Printing
Imports System.Reflection
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class producto
    ''' <summary>
    ''' Shared by all instances: when it holds any row, v_UltimoProductoStock searches only this
    ''' list and never the database, so a product missing from it yields Nothing.
    ''' </summary>
    Public Shared lstUltimosProdStock As List(Of producto_stk)

#Region "VariablesDeClase"
    Private _v_PrecioModificado As Decimal
    Private _v_Precio As Decimal
    ''' <summary>
    ''' Zero means no wholesale override was set; v_PrecioMayoristaModificado then derives its value
    ''' from v_PrecioModificado.
    ''' </summary>
    Private _v_PrecioMayoristaModificado As Decimal
    Private _v_PrecioMayorista As Decimal
#End Region

#Region "Relaciones y adicionales"
    Public Property stockminimo As Integer

    ''' <summary>
    ''' Delegates to _adicional, which holds the named extra values of the product.
    ''' </summary>
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub

    ''' <summary>
    ''' The price components of the product, of every company; loaded once, empty for an unsaved product.
    ''' </summary>
    Private _lstProductoCalculo As List(Of producto_calculo)
    Public Property lstProductoCalculo As List(Of producto_calculo)
        Get
            ' Loaded only on the first read. An unsaved product (id 0) caches an empty list, and
            ' that list is kept after the product is saved until it is reset to Nothing (as
            ' Refresh does) or replaced (as CargarRelaciones does).
            If _lstProductoCalculo Is Nothing Then
                _lstProductoCalculo = New List(Of producto_calculo)
                If id > 0 Then _lstProductoCalculo = producto_calculo.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProductoCalculo
        End Get
        Set(value As List(Of producto_calculo))
            _lstProductoCalculo = value
        End Set
    End Property

    Private _lstProductoCalculoProgramacion As List(Of producto_calculo_programacion)
    Public Property lstProductoCalculoProgramacion As List(Of producto_calculo_programacion)
        Get
            If _lstProductoCalculoProgramacion Is Nothing Then
                _lstProductoCalculoProgramacion = New List(Of producto_calculo_programacion)
                ' Same lazy rule as lstProductoCalculo: one read on first access, and only for a
                ' saved product.
                If id > 0 Then _lstProductoCalculoProgramacion = producto_calculo_programacion.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstProductoCalculoProgramacion
        End Get
        Set(value As List(Of producto_calculo_programacion))
            _lstProductoCalculoProgramacion = value
        End Set
    End Property

    ''' <summary>
    ''' The promotion lines that apply to the product.
    ''' </summary>
    Private _lst_Promocion_linea As List(Of promocion_linea)
    Public Property lst_Promocion_linea As List(Of promocion_linea)
        Get
            If _lst_Promocion_linea Is Nothing Then
                _lst_Promocion_linea = New List(Of promocion_linea)
                ' A list of exactly one line whose promotion mentions "mayorista" is what
                ' v_PrecioMayorista prices from.
                If id > 0 Then _lst_Promocion_linea = promocion_linea.FillListByProducto(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_Promocion_linea
        End Get
        Set(value As List(Of promocion_linea))
            _lst_Promocion_linea = value
        End Set
    End Property

    ''' <summary>
    ''' The last count of the product in a depot inventory (the stock control), or an empty line.
    ''' </summary>
    Private _npUltimoControlStock As inventario_deposito_producto
    Private ReadOnly Property npUltimoControlStock As inventario_deposito_producto
        Get
            ' Cached after the first read. The lookup runs even when id is 0;
            ' vFechaUltimoControlStock treats a result with id 0 as no count found.
            If _npUltimoControlStock Is Nothing Then _npUltimoControlStock = inventario_deposito_producto.FillUltimoByProducto(id, ClsVariablesSesion.Instancia.getConn)
            Return _npUltimoControlStock
        End Get
    End Property

    ''' <summary>
    ''' The supplier whose catalogue the product is seen in (an empty proveedor when none).
    ''' </summary>
    Private _ProveedorCatalogo As proveedor
    Public Property ProveedorCatalogo As proveedor
        Get
            ' Never returns Nothing, so vCodBarProvCatalogo can always pass it to vCodBarProv;
            ' with no catalogue supplier set, the empty proveedor's id usually matches no CODIGO
            ' row and cod_bar_proveedor is returned.
            If _ProveedorCatalogo Is Nothing Then _ProveedorCatalogo = New proveedor
            Return _ProveedorCatalogo
        End Get
        Set(value As proveedor)
            _ProveedorCatalogo = value
        End Set
    End Property
    Public ReadOnly Property vCodBarProvCatalogo As String
        Get
            Return vCodBarProv(ProveedorCatalogo)
        End Get
    End Property

    Public ReadOnly Property v_Marca As String
        Get
            Return MarKa.descripcion
        End Get
    End Property
    Public ReadOnly Property DescMarc As String
        Get
            ' Trim drops the trailing space when the brand description is empty, so "AGUA" with no
            ' brand gives "AGUA" rather than "AGUA ".
            Return (descripcion & " " & v_Marca).Trim
        End Get
    End Property
    Public ReadOnly Property StringRubro As String
        Get
            ' Builds the full category path from the root down, each level followed by a space
            ' (see ArmarStringRubro).
            Return ArmarStringRubro(Rubro)
        End Get
    End Property
    Public ReadOnly Property v_Propiedades As String
        Get
            ' Joins the name/value text of every property, for example "COLOR: ROJO, PESO: 2", in
            ' list order.
            Return String.Join(", ", lst_PropiedadProducto.Select(Function(x) x.vNombreValor))
        End Get
    End Property
    ''' <summary>
    ''' The unit of magnitud shortened to its first three letters, in lower case ("KILOGRAMO" gives "kil").
    ''' </summary>
    Public ReadOnly Property vMagnitudAbreviada As String
        Get
            ' Left returns the whole text when it has fewer than three characters.
            Return Left(magnitud, 3).ToLower
        End Get
    End Property

    ''' <summary>
    ''' The product's quantity rows in the depots of the session's branch.
    ''' </summary>
    Public ReadOnly Property v_lstProductoCantidadSucursal As List(Of producto_cantidad)
        Get
            ' Only the ids of the session branch's depots are kept; rows for depots of other
            ' branches are left out.
            Dim depositos = ClsEnumerados.Instancia.lst_DepositoSucursal.Select(Function(d) d.id).ToList
            Return lst_Producto_cantidad.FindAll(Function(x) depositos.Contains(x.deposito_id))
        End Get
    End Property
    ''' <summary>
    ''' The stock of the product in the session's branch: its units in stock, or for a product kept by
    ''' quantity the sum of its quantities.
    ''' </summary>
    Public ReadOnly Property vSucursalStock As Decimal
        Get
            If es_producto_stk Then
                ' For a product kept as stock units, each row found in the branch depots counts as
                ' one, so three rows give 3 whatever their content; the third argument is passed
                ' as 0.
                Return producto_stk.BuscarStockEnDepositos(id, ClsEnumerados.Instancia.lst_DepositoSucursal.Select(Function(d) d.id).ToList, 0).Count
            End If
            ' An empty list sums to 0.
            Return v_lstProductoCantidadSucursal.Sum(Function(x) x.cantidad)
        End Get
    End Property
    ''' <summary>
    ''' The number held by the product's property of that name (PESO, VOLUMEN), or 0.
    ''' </summary>
    Private Function ValorPropiedadNumerica(ByVal nombre As String) As Decimal
        ' Compares the upper-cased property name for equality with nombre, so nombre must already
        ' be in upper case.
        Dim pp As propiedad_producto = lst_PropiedadProducto.Find(Function(x) x.Propiedad.nombre.ToUpper = nombre)
        ' A value that IsNumeric rejects, such as "2kg", gives 0 instead of failing in CDec.
        If pp IsNot Nothing AndAlso IsNumeric(pp.valor) Then Return CDec(pp.valor)
        Return 0
    End Function
    Public ReadOnly Property vPropiedadProductoPesoValor As Decimal
        Get
            Return ValorPropiedadNumerica(propiedad.VALOR_PESO)
        End Get
    End Property
    Public ReadOnly Property vPropiedadProductoVolumenValor As Decimal
        Get
            Return ValorPropiedadNumerica(propiedad.VALOR_VOLUMEN)
        End Get
    End Property
    ''' <summary>
    ''' The gross cost of cant units, as currency text.
    ''' </summary>
    Public ReadOnly Property vStrCostoEstrategicoSubtotal(ByVal cant As Integer) As String
        Get
            ' Formats with the current culture's currency: a gross cost of 12.50 and cant 3 give
            ' 37.50 in that format.
            Return String.Format("{0:c}", vCostoBruto * cant)
        End Get
    End Property
#End Region

#Region "Propiedades"

    Public ReadOnly Property vPrecioMayoristaPc As Decimal
        Get
            Return vPrecioMayoristaPc(0)
        End Get
    End Property

    ''' <summary>
    ''' The sale price of the product from the session company's rows and its listaPrecioId, rounded
    ''' like the wholesale price when PRECIO_REDONDO is 1.
    ''' </summary>
    Public ReadOnly Property vPrecioVta As Decimal
        Get
            ' Only the session company's rows are priced, together with the product's own
            ' listaPrecioId.
            Dim precio = Me.ObtenerPrecioVta(lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id), False, 0, listaPrecioId)
            ' CBool of the parameter text: "1" rounds and the default "0" does not. Math.Round
            ' with no mode rounds halves to even, so 12.5 becomes 12 and 13.5 becomes 14.
            If CBool(parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO")) Then precio = Math.Round(precio, 0)
            Return precio
        End Get
    End Property

    Public ReadOnly Property vPrecioMayoristaPc(ByVal idProv As Integer) As Decimal
        Get
            ' Unlike vPrecioVta, no price list is passed here; idProv picks the supplier and 0
            ' means none in particular.
            Dim precioArticulo = Me.ObtenerPrecioMayorista(lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id),
                                                           False,
                                                           idProv)

            If CBool(parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO")) Then
                'SI, REDONDEARLOS
                precioArticulo = Math.Round(precioArticulo, 0)
            Else
                precioArticulo = precioArticulo
            End If

            Return precioArticulo
        End Get
    End Property

    Public ReadOnly Property vCostoBruto(ByVal idProv As Integer,
                                         Optional ByVal cotizadoAFecha As Date = Nothing,
                                         Optional ByVal monedaId As Integer = 0) As Decimal
        Get
            ' The date and currency go to ObtenerCostoBruto as given; a Nothing date is
            ' Date.MinValue in Visual Basic.
            Dim costoProducto As Decimal = Me.ObtenerCostoBruto(lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id),
                                                                False,
                                                                idProv,
                                                                cotizadoAFecha,
                                                                listaPrecioId,
                                                                monedaId)
            Return costoProducto
        End Get
    End Property

    ''' <summary>
    ''' Retorna el costo del producto deacuerdo a la fecha de cotizacion (ACTIVA O PASIVA) ya sea por proveedor y moneda
    ''' </summary>
    ''' <value>Valor retornado del costo bruto (Sin modificacion alguna de margenes)</value>
    ''' <returns>Costo del producto</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property vCostoBruto As Decimal
        Get
            ' Whichever overload the 0 binds to, the call ends with supplier 0, date Date.MinValue
            ' and currency 0.
            Return vCostoBruto(0)
        End Get

    End Property

    Public ReadOnly Property vCostoBruto(ByVal cotizadoAFecha As Object) As Decimal
        Get
            ' cotizadoAFecha must be convertible by CDate; anything else raises a cast error.
            Return vCostoBruto(0, CDate(cotizadoAFecha), 0)
        End Get
    End Property

    Public ReadOnly Property vCostoBruto(ByVal monedaId As Integer) As Decimal
        Get
            ' Keeps supplier 0 and the minimum date, and varies only the currency.
            Return vCostoBruto(0, Date.MinValue, monedaId)
        End Get
    End Property

    Public ReadOnly Property vCostoRecetaOBruto(Optional ByVal monedaId As Integer = 0) As Decimal
        Get
            ' A product with a recipe (producto_id set on Receta) takes the recipe's total cost;
            ' otherwise its own gross cost in the given currency.
            If Me.Receta.producto_id <> 0 Then
                Return Receta.vCostoTotal
            Else
                Return vCostoBruto(monedaId)
            End If
        End Get
    End Property

    Public ReadOnly Property vIva As Decimal
        Get
            Return vIva(0, Date.MinValue)
        End Get
    End Property

    Public ReadOnly Property vIva(ByVal idProv As Integer, Optional ByVal cotizadoAFecha As Date = Nothing) As Decimal
        Get
            ' Unlike the cost, this passes True as the second argument and fixes the last two
            ' arguments to 0.
            Dim costoProducto As Decimal = Me.ObtenerIVA(lstProductoCalculo.FindAll(Function(x) x.empresa_id = ClsVariablesSesion.Instancia.Empresa.id),
                                                         True,
                                                         idProv,
                                                         cotizadoAFecha,
                                                         0,
                                                         0)
            Return costoProducto
        End Get
    End Property

    Public ReadOnly Property vRubroConId As String
        Get
            ' Produces text such as "GASEOSAS (R12/P345)" from the category description, the
            ' category id and the product id.
            Return Rubro.descripcion & " (R" & rubro_id & "/P" & id & ")"
        End Get
    End Property

    ''' <summary>
    ''' The code this supplier gives the product: the texto of its CODIGO calculation row, else
    ''' cod_bar_proveedor.
    ''' </summary>
    Default Public Overridable ReadOnly Property vCodBarProv(Proveedor As proveedor) As String
        Get
            Dim pc As producto_calculo = Nothing
            ' The search is not limited to the session company: the first CODIGO row of that
            ' supplier in any company wins. With a Nothing supplier no search is made.
            If Proveedor IsNot Nothing Then pc = lstProductoCalculo.Find(Function(x) x.proveedor_id = Proveedor.id AndAlso x.Tipo_producto_calculo.tipo = "CODIGO")
            If pc IsNot Nothing Then Return pc.texto
            Return cod_bar_proveedor
        End Get
    End Property

    Public Overridable ReadOnly Property vCodBarProveedores As String
        Get
            ' Duplicate codes appear once: rows "A1", "A1" and "B2" give "A1 / B2".
            Return String.Join(" / ", lstProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "CODIGO").Select(Function(x) x.texto).Distinct)
        End Get
    End Property

    Public Overridable ReadOnly Property vCodigoLegajoProveedores As String
        Get
            ' Rows without a supplier are skipped, and each entry is prefixed by the supplier's
            ' legajo, as in "17: A1 / 20: B2".
            Return String.Join(" / ", lstProductoCalculo.FindAll(Function(x) x.Tipo_producto_calculo.tipo = "CODIGO" AndAlso x.proveedor_id > 0).Select(Function(x) x.Proveedor.legajo & ": " & x.texto).Distinct)
        End Get
    End Property

    Public ReadOnly Property v_UltimoProductoStock() As producto_stk
        Get
            ' With a non-empty shared cache, a product missing from it gives Nothing and there is
            ' no fallback read.
            If lstUltimosProdStock IsNot Nothing AndAlso lstUltimosProdStock.Count <> 0 Then
                Return lstUltimosProdStock.Find(Function(x) x.producto_id = id)
            Else
                Dim lstProd_STK As List(Of producto_stk) = New List(Of producto_stk)
                Dim lstProductoIds As New List(Of Integer)
                lstProductoIds.Add(id)

                ' Without the cache, every read of this property runs a new lookup; v_Precio reads
                ' it twice.
                lstProd_STK = producto_stk.BuscarUltimosProductoStockByIds(lstProductoIds)

                If lstProd_STK.Count <> 0 Then
                    Return lstProd_STK.First
                Else
                    Return Nothing
                End If

            End If
        End Get
    End Property

#Region "PRODUCTO_CALCULO"
    Public ReadOnly Property vStrProductoCalculo(ByVal idProv As Integer,
                                                 Optional ByVal strTipoCalculo As String = "",
                                                 Optional ByVal listaPrecioId As Integer = 0,
                                                 Optional ByVal mostrarListaPrecios As Boolean = False) As String
        Get
            ' The single-unit form: delegates with a quantity of 1.
            Return Me.vStrProductoCalculoSubtotal(idProv, 1,
                                                  strTipoCalculo,
                                                  listaPrecioId,
                                                  mostrarListaPrecios)
        End Get
    End Property

    Public ReadOnly Property vStrProductoCalculoProgramacion(ByVal idProv As Integer,
                                                             Optional ByVal strTipoCalculo As String = "",
                                                             Optional ByVal listaPrecioId As Integer = 0,
                                                             Optional ByVal mostrarListaPrecios As Boolean = False) As String
        Get
            Return Me.vStrProductoCalculoProgramacionSubtotal(idProv, 1,
                                                              strTipoCalculo,
                                                              listaPrecioId,
                                                              mostrarListaPrecios)
        End Get
    End Property

    Public ReadOnly Property vStrProductoCalculoSubtotal(ByVal idProv As Integer, ByVal cantidad As Integer,
                                                         Optional ByVal strTipoCalculo As String = "",
                                                         Optional ByVal listaPrecioId As Integer = 0,
                                                         Optional ByVal mostrarListaPrecios As Boolean = False) As String
        Get
            ' Formatting is done by producto_calculo over all cached rows, not only the session
            ' company's.
            Return producto_calculo.getStrProductoCalculoSubtotal(lstProductoCalculo, idProv, cantidad, strTipoCalculo, listaPrecioId, mostrarListaPrecios)
        End Get
    End Property

    Public ReadOnly Property vStrProductoCalculoProgramacionSubtotal(ByVal idProv As Integer, ByVal cantidad As Integer,
                                                         Optional ByVal strTipoCalculo As String = "",
                                                         Optional ByVal listaPrecioId As Integer = 0,
                                                         Optional ByVal mostrarListaPrecios As Boolean = False) As String
        Get
            ' Same as the calculation subtotal, but over the scheduled rows in
            ' lstProductoCalculoProgramacion.
            Return producto_calculo_programacion.getStrProductoCalculoProgramacionSubtotal(lstProductoCalculoProgramacion, idProv, cantidad, strTipoCalculo, listaPrecioId, mostrarListaPrecios)
        End Get
    End Property

    Public ReadOnly Property vLstProductoCalculo(ByVal idProv As Integer, ByVal incluirTexto As Boolean,
                                                 Optional ByVal strTipoCalculo As String = "") As List(Of producto_calculo)
        Get
            Return producto_calculo.getLstProductoCalculo(lstProductoCalculo, idProv, incluirTexto, strTipoCalculo)
        End Get
    End Property

    Public ReadOnly Property vStrProductoCalculo As String
        Get
            ' Uses supplier 0 and the default type, price list and display options.
            Return Me.vStrProductoCalculo(0)
        End Get
    End Property
#End Region

    Public ReadOnly Property vFechaUltimoControlStock As Date?
        Get
            ' With random stock control turned off in the configuration, no date is returned and
            ' the last count is never read.
            If cfg_Configuracion.Param_USA_CONTROL_ALEATORIO_STOCK Then
                ' An id of 0 means no count of this product was found.
                If npUltimoControlStock.id > 0 Then
                    Return npUltimoControlStock.fecha_carga
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property listaPrecioId() As Integer
        Get
            Return _listaPrecioId
        End Get
        Set(value As Integer)
            _listaPrecioId = value
        End Set
    End Property

    Public ReadOnly Property v_Unidad As String
        Get
            ' Takes the first property whose upper-cased name contains "UNIDADES", such as
            ' "UNIDADES POR CAJA", and returns its raw value text.
            Dim propProdUnidades As propiedad_producto = lst_PropiedadProducto.Find(Function(x) x.Propiedad.nombre.ToUpper.Contains("UNIDADES"))
            If propProdUnidades IsNot Nothing Then
                Return lst_PropiedadProducto.Find(Function(x) x.Propiedad.nombre.ToUpper.Contains("UNIDADES")).valor
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Retorna el valor del atributo de ingreso
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property v_Ingresar As Decimal
        Get
            Return _v_Ingrear
        End Get
        Set(value As Decimal)
            _v_Ingrear = value
        End Set
    End Property

    Public ReadOnly Property v_EsCombo As Boolean
        Get
            ' For an unsaved product the getter reaches its end without a Return and so yields
            ' False, the Boolean default.
            If id > 0 Then
                ' A combo whose producto_id is set but that is marked as dropped (vBaja) does not
                ' count.
                If Combo.producto_id > 0 AndAlso Combo.vBaja = False Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property vTieneCostosEnDolares As Boolean
        Get
            ' Matches the currency name exactly as "DOLAR" on every cached row, of any company.
            If lstProductoCalculo.Exists(Function(x) x.Moneda.nombre = "DOLAR") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#Region "Precio"

    Public Property v_PrecioModificado As Decimal
        Get
            Return _v_PrecioModificado
        End Get
        Set(value As Decimal)
            _v_PrecioModificado = value
        End Set
    End Property

    Public Property v_Precio As Decimal
        Get
            ' The public price comes from the last stock row; with none found the price is 0,
            ' whatever was assigned through the setter.
            If Me.v_UltimoProductoStock IsNot Nothing Then
                Return Me.v_UltimoProductoStock.v_PrecioPublico
            Else
                Return 0
            End If

        End Get
        Set(value As Decimal)
            _v_Precio = value
        End Set
    End Property

    Public Property v_PrecioMayoristaModificado As Decimal
        Get
            'Si setearon el precio mayorsita modificado uso ese valor
            If _v_PrecioMayoristaModificado > 0 Then
                ' An explicit wholesale override wins over any derived value.
                Return _v_PrecioMayoristaModificado
                'sino y el precio fue modificado. uso la diferencia. 
            ElseIf (v_PrecioModificado > 0 And _v_PrecioMayoristaModificado = 0) Then
                ' Keeps the normal retail-to-wholesale gap: a modified price of 110 with price 100
                ' and wholesale 90 gives 110 - (100 - 90) = 100.
                Return v_PrecioModificado - (v_Precio - v_PrecioMayorista)
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            _v_PrecioMayoristaModificado = value
        End Set
    End Property

    Public Property v_PrecioMayorista As Decimal
        Get
            ' Applies only when the product has exactly one promotion line and its promotion's
            ' description contains "mayorista" in any letter case; otherwise the wholesale price
            ' is 0.
            If Me.lst_Promocion_linea.Count = 1 AndAlso Me.lst_Promocion_linea.First.Promocion.descripcion.ToLower.Contains("mayorista") Then
                Dim prom_lin As promocion_linea = Me.lst_Promocion_linea.First
                Dim descuentoMayorista As Decimal = 0
                If prom_lin.tipo = "PORCENTAJE" Then
                    ' Percentage discount off the sale price, computed over all companies' rows
                    ' with price list 0: price 200 with descuento 15 gives 200 - 30 = 170.
                    descuentoMayorista = Me.ObtenerPrecioVta(lstProductoCalculo, False, 0, 0) - (Me.ObtenerPrecioVta(lstProductoCalculo, False, 0, 0) * prom_lin.descuento / 100)
                Else
                    ' Fixed-amount discount: price 200 with descuento 15 gives 185.
                    descuentoMayorista = Me.ObtenerPrecioVta(lstProductoCalculo, False, 0, 0) - prom_lin.descuento
                End If
                Return descuentoMayorista
            Else
                Return 0
            End If
        End Get
        Set(value As Decimal)
            _v_PrecioMayorista = value
        End Set
    End Property
#End Region

#End Region


    Private Function ArmarStringRubro(ByVal rub As rubro) As String
        ' Comparing an Integer with Nothing tests for 0, so a category whose parent id is 0 is a
        ' root.
        If rub.rubro_padre_id = Nothing Then
            Return rub.descripcion & " "
        Else
            ' Recurses to the parent first, so the root's description comes first: BEBIDAS >
            ' GASEOSAS gives "BEBIDAS GASEOSAS ". Each parent id must be present in lst_Rubro,
            ' since Item(0) of an empty result throws.
            Return ArmarStringRubro(ClsEnumerados.Instancia.lst_Rubro.Where(Function(x) x.id = rub.rubro_padre_id).ToList.Item(0)) & rub.descripcion & " "
        End If
    End Function



    ''' <summary>
    ''' Refresca los valores del producto desde la bd
    ''' </summary>
    Public Sub Refresh()
        ' id is captured first because the loop below resets every public settable property, which
        ' may include id itself.
        Dim pID As Integer = id
        For Each p As PropertyInfo In Me.GetType.GetProperties
            ' Assigning Nothing clears the cached lists, so their getters load again, and sets
            ' value-type properties to their defaults.
            If p.CanWrite AndAlso p.GetSetMethod.IsPublic Then
                p.SetValue(Me, Nothing, Nothing)
            End If
        Next

        ' Reloads the fields from the database by the captured id.
        Me.FillByproducto(pID, ClsVariablesSesion.Instancia.getConn)

    End Sub

    Public Shared Sub CargarRelaciones(ByRef lstProducto As List(Of producto))
        If lstProducto.Count > 0 Then
            ' One fill call per related table for all distinct product ids, instead of a read per
            ' product; the trailing arguments pass no further filters.
            Dim lstProdCalculo As List(Of producto_calculo) = producto_calculo.FillListByProductoIds(lstProducto.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn, 0, 0, Nothing, Date.MinValue, Nothing)
            Dim lstProdSucursal As List(Of producto_sucursal) = producto_sucursal.FillListByProductoIds(lstProducto.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            Dim lstPropiedadProducto As List(Of propiedad_producto) = propiedad_producto.FillListByProductoIds(lstProducto.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)

            ' Only suppliers referenced by the loaded calculation rows are read, each id once.
            Dim lstProveedor As List(Of proveedor) = proveedor.FillListByIDS(lstProdCalculo.FindAll(Function(x) x.proveedor_id > 0).Select(Function(x) x.proveedor_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            Dim lstFoto As List(Of foto) = foto.FillListByProductoIds(lstProducto.Select(Function(x) x.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn, Date.MinValue)
            Dim lstPropiedadValor As List(Of propiedad_valor) = propiedad_valor.FillListByPropiedadIds(lstPropiedadProducto.Select(Function(x) x.propiedad_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)

            For Each pp As propiedad_producto In lstPropiedadProducto
                ' Each property gets the values of its own property id, and the chosen value is
                ' then picked by propiedad_valor_id; a value id not in that list leaves
                ' Propiedad_valor as Nothing.
                pp.Propiedad.lst_PropiedadValor = lstPropiedadValor.FindAll(Function(x) x.propiedad_id = pp.Propiedad.id)
                pp.Propiedad_valor = pp.Propiedad.lst_PropiedadValor.Find(Function(x) x.id = pp.propiedad_valor_id)
            Next

            For Each prod As producto In lstProducto
                Dim lstProdCalculoProducto As List(Of producto_calculo) = lstProdCalculo.FindAll(Function(x) x.producto_id = prod.id)

                If lstProdCalculoProducto IsNot Nothing Then
                    ' Assigning the list here stops the lazy getter from querying this product
                    ' again.
                    prod.lstProductoCalculo = lstProdCalculoProducto
                Else
                    prod.lstProductoCalculo = New List(Of producto_calculo)
                End If

                'Cargamos todos los proveedores de los productoCalculos posibles
                For Each prodCalc As producto_calculo In prod.lstProductoCalculo
                    If prodCalc.proveedor_id > 0 Then
                        ' Attaches the supplier loaded above; rows with no supplier get an empty
                        ' proveedor so later code can read its fields.
                        prodCalc.Proveedor = lstProveedor.Find(Function(x) x.id = prodCalc.proveedor_id)
                    Else
                        prodCalc.Proveedor = New proveedor
                    End If
                Next

                Dim lstProdSucursalProducto As List(Of producto_sucursal) = lstProdSucursal.FindAll(Function(x) x.producto_id = prod.id)

                If lstProdSucursalProducto IsNot Nothing Then
                    prod.lstProductoSucursal = lstProdSucursalProducto
                Else
                    prod.lstProductoSucursal = New List(Of producto_sucursal)
                End If

                Dim lstPropiedadProductoProducto As List(Of propiedad_producto) = lstPropiedadProducto.FindAll(Function(x) x.producto_id = prod.id)
                If lstPropiedadProductoProducto IsNot Nothing Then
                    prod.lst_PropiedadProducto = lstPropiedadProductoProducto
                Else
                    prod.lst_PropiedadProducto = New List(Of propiedad_producto)
                End If

                ' Products without photos get an empty list from FindAll.
                prod.lst_Foto = lstFoto.FindAll(Function(x) x.producto_id = prod.id)
            Next

        End If
    End Sub

    Public Shared Sub CargarMovimientos(ByVal lstProdStk As List(Of producto_stk))
        Dim lstMovimientos = New List(Of movimiento)
        ' One read for all stock ids; each stock row then receives the movements whose
        ' producto_stk_id matches it.
        lstMovimientos = movimiento.FillListByProductoStkIds(lstProdStk.Select(Function(ps) ps.id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
        For Each Prod_Stk As producto_stk In lstProdStk
            Prod_Stk.lst_Movimiento = lstMovimientos.FindAll(Function(x) x.producto_stk_id = Prod_Stk.id)
        Next
    End Sub

    Shared Function getSourceProductoCalculo(ByVal lstProd As List(Of producto),
                                             Optional ByVal Proveedor As proveedor = Nothing,
                                             Optional ByVal ProveedorCodigo As proveedor = Nothing,
                                             Optional strTipoCalculo As String = "",
                                             Optional separarPorListaPrecio As Boolean = False,
                                             Optional mostrarListaPrecios As Boolean = False,
                                             Optional ByVal listaPrecioId As Integer = 0)

        Dim intProveedorCodigoId As Integer = 0
        ' The supplier id used for the code lookup comes from Proveedor, while ProveedorCodigo
        ' falls back to Proveedor when it is not given.
        If Proveedor IsNot Nothing Then intProveedorCodigoId = Proveedor.id
        If ProveedorCodigo Is Nothing Then ProveedorCodigo = Proveedor

        'Cargamos las listas de precios segun corresponda
        Dim lstLP As New List(Of lista_precio)
        ' A specific price list wins; an id not in lstListaPrecio is replaced by an empty
        ' lista_precio so one set of rows is still built.
        If listaPrecioId > 0 Then
            Dim lstp As lista_precio = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(lp) lp.id = listaPrecioId)
            If lstp Is Nothing Then lstp = New lista_precio

            lstLP.Add(lstp)
        ElseIf separarPorListaPrecio Then
            ' One set of rows per active price list.
            lstLP = ClsEnumerados.Instancia.lstListaPrecioActivas

        Else
            ' Without separation, a single empty price list gives one row per product.
            lstLP.Add(New lista_precio)
        End If

        Dim listComp As New List(Of npProductoComponentes)
        ' Rows are built for every pair of list and product: 2 lists and 3 products give 6 rows.
        For Each LP As lista_precio In lstLP
            For Each prod As producto In lstProd
                listComp.Add(New npProductoComponentes(prod, LP, ProveedorCodigo, intProveedorCodigoId, strTipoCalculo, mostrarListaPrecios))
            Next
        Next

        'Agrupo por producto y lista de precio
        Dim ObjetoAOrdenar = listComp.OrderBy(Function(x) x.id).ThenBy(Function(x) x.lista_precio_id).ToList
        ' Sorted by product id, then by price list, so a product's rows stay together; the result
        ' is wrapped in a SortList.
        Return New SortList(Of npProductoComponentes)(ObjetoAOrdenar)
    End Function

    Shared Function getSourceProductoCalculoProgramacion(ByVal lstProd As List(Of producto),
                                             Optional ByVal Proveedor As proveedor = Nothing,
                                             Optional ByVal ProveedorCodigo As proveedor = Nothing,
                                             Optional strTipoCalculo As String = "",
                                             Optional separarPorListaPrecio As Boolean = False,
                                             Optional mostrarListaPrecios As Boolean = False,
                                             Optional ByVal listaPrecioId As Integer = 0)

        Dim intProveedorCodigoId As Integer = 0
        If Proveedor IsNot Nothing Then intProveedorCodigoId = Proveedor.id
        If ProveedorCodigo Is Nothing Then ProveedorCodigo = Proveedor

        'Cargamos las listas de precios segun corresponda
        Dim lstLP As New List(Of lista_precio)
        ' Same price-list selection as getSourceProductoCalculo.
        If listaPrecioId > 0 Then
            Dim lstp As lista_precio = ClsEnumerados.Instancia.lstListaPrecio.Find(Function(lp) lp.id = listaPrecioId)
            If lstp Is Nothing Then lstp = New lista_precio

            lstLP.Add(lstp)
        ElseIf separarPorListaPrecio Then
            lstLP = ClsEnumerados.Instancia.lstListaPrecioActivas

        Else
            lstLP.Add(New lista_precio)
        End If

        Dim listComp As New List(Of npProductoComponentesProgramacion)
        For Each LP As lista_precio In lstLP
            For Each prod As producto In lstProd
                listComp.Add(New npProductoComponentesProgramacion(prod, LP, ProveedorCodigo, intProveedorCodigoId, strTipoCalculo, mostrarListaPrecios))
            Next
        Next

        'Agrupo por producto y lista de precio
        Dim ObjetoAOrdenar = listComp.OrderBy(Function(x) x.id).ThenBy(Function(x) x.lista_precio_id).ToList
        ' Same ordering as the non-scheduled source, over npProductoComponentesProgramacion rows.
        Return New SortList(Of npProductoComponentesProgramacion)(ObjetoAOrdenar)
    End Function

    Function getSourceProductoCalculo(Optional ByVal Proveedor As proveedor = Nothing)
        ' Wraps this product alone in a list, leaving the supplier for codes and the supplier id
        ' both set from Proveedor.
        Return getSourceProductoCalculo(New List(Of producto) From {Me}, Proveedor)
    End Function

    Public Function getSourceProdCalculoProveedores()
        ' Groups the session company's rows by supplier into text/value pairs, one per supplier id
        ' found.
        Dim lst = (From pc As producto_calculo In Me.lstProductoCalculo
                   Where pc.empresa_id = ClsVariablesSesion.Instancia.Empresa.id
                   Group pc By pc.proveedor_id Into Group
                   Select New With {
                   .texto = If(proveedor_id >= 1, proveedor_id & ": " & New proveedor().getFirstOrDefault(proveedor_id).razon_social, "PROVEDOR NO ASIGNADO"),
                   .val = CStr(proveedor_id)}).ToList

        Return lst
    End Function

    ''' <summary>
    ''' Indica si este articulo ya posee otro con el mismo codigo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property isExistCodigo As Boolean
        Get
            Using comm As MySqlCommand = New MySqlCommand
                ' Counts other products with the same barcode that have no baja set; the product's
                ' own row is excluded by id.
                comm.CommandText = ("" _
                            & "SELECT COUNT(*) FROM producto WHERE cod_bar=?cod_bar AND ISNULL(baja) AND id<>?id" & vbCrLf _
                            )

                With comm.Parameters
                    .AddWithValue("?cod_bar", cod_bar)
                    ' For an unsaved product (id 0), every active product with that barcode
                    ' counts.
                    .AddWithValue("?id", id)
                End With

                comm.Connection = ClsVariablesSesion.Instancia.getConn

                ' The scalar count is compared as a number; any match means the code is already
                ' taken.
                If comm.ExecuteScalar > 0 Then
                    Return True
                Else
                    Return False
                End If


            End Using
        End Get
    End Property

End Class

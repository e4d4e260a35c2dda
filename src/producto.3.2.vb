' Extends the producto class with shared finders and price helpers. Each finder builds a MySQL
' command from its inputs, fills a DataTable through a MySqlDataAdapter and passes the rows to
' CargarLista to produce producto objects. The highest-code lookups and the supplier ranking
' return a scalar or a raw DataTable instead. Instance methods compute prices: thin wrappers hand
' a type label to ObtenerCalculo or ObtenerCalculoHistorico, and the two sale-price methods then
' apply at most one promotion line and optional whole-number rounding. Some queries use the
' connection passed in, while others read ClsVariablesSesion.Instancia.getConn, which must already
' be usable when they run.
Imports modFunciones
Imports MySql.Data.MySqlClient
Imports modRecursos

Partial Public Class producto
#Region "Finds"
    ''' <summary>
    ''' Matches barcodes without regard to case, because both the column and every parameter are
    ''' upper-cased. Each code gets its own numbered parameter, so ["a","B"] yields "UPPER
    ''' (?codBar0),UPPER (?codBar1)". An empty list returns an empty list and never touches the
    ''' database.
    ''' </summary>
    Public Shared Function FillListByLstCodBar(lstCodBar As List(Of String), ByRef _Conexion As MysqlConnection) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)
            If lstCodBar.Count > 0 Then
                Dim incList As String = ""
                Dim i As Integer = 0
                For Each codBar As String In lstCodBar
                    incList &= "UPPER (?codBar" & i & "),"
                    _Comando.Parameters.AddWithValue("?codBar" & i, codBar)
                    i += 1
                Next
                ' Removes the trailing comma the loop leaves after the last entry; without it the
                ' IN list would end in ",)" and the SQL would not parse.
                If incList.Length > 0 Then
                    incList = incList.Remove(incList.Length - 1)
                End If
                With _Comando
                    .CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbCrLf
                    .CommandText &= "WHERE UPPER(p.cod_bar) IN (" & incList & ")  "
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(_Comando)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    ' CargarLista turns each row of dt into a producto and adds it to ListObjetos,
                    ' which is returned even when no rows matched.
                    CargarLista(dt, ListObjetos)
                End With
            End If
            Return ListObjetos
        End Using
    End Function
    ''' <summary>
    ''' Returns a list rather than a single product because several rows can share one barcode once
    ''' case is ignored; no match gives an empty list.
    ''' </summary>
    Public Shared Function FillListByCodBar(strCodBar As String, ByRef _Conexion As MysqlConnection) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbCrLf
                .CommandText &= "WHERE UPPER(p.cod_bar) = UPPER(?strCodBar)"
                .Parameters.AddWithValue("?strCodBar", strCodBar)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Comando)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, ListObjetos)
            End With
            Return ListObjetos
        End Using
    End Function

    ''' <summary>
    ''' Same numbered-parameter IN pattern as FillListByLstCodBar, but cod_bar_proveedor is compared
    ''' without UPPER, so case sensitivity depends on the column's collation.
    ''' </summary>
    Public Shared Function FillListByLstCodBarProveedor(lstCodBarProveedor As List(Of String), ByRef _Conexion As MysqlConnection) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)
            If lstCodBarProveedor.Count > 0 Then
                Dim incList As String = ""
                Dim i As Integer = 0
                For Each codBar As String In lstCodBarProveedor
                    incList &= "?codBarProv" & i & ","
                    _Comando.Parameters.AddWithValue("?codBarProv" & i, codBar)
                    i += 1
                Next
                If incList.Length > 0 Then
                    incList = incList.Remove(incList.Length - 1)
                End If
                With _Comando
                    .CommandText = "SELECT " & CAMPOS & " FROM producto p" & vbCrLf
                    .CommandText &= "WHERE p.cod_bar_proveedor IN (" & incList & ")  "
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(_Comando)
                    Dim dt As New DataTable
                    da.Fill(dt)
                    CargarLista(dt, ListObjetos)
                End With
            End If
            Return ListObjetos
        End Using
    End Function

    ''' <summary>
    ''' Lists products that are not deactivated (baja is NULL) and whose adicionales text contains
    ''' UNIDAD. They can optionally be narrowed to those whose 'pertenece' additional value holds
    ''' any of the given codes.
    ''' </summary>
    Public Shared Function GetAllProductosConSusFracciones(_Conexion As MysqlConnection, productoPertenece As String) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)

            With _Comando
                .CommandText = vbCrLf &
                    " SELECT " & CAMPOS & vbCrLf &
                    " FROM " & tabla & " " & modEntities.producto.prefijo & vbCrLf &
                    " WHERE ISNULL(p.baja) AND p.adicionales LIKE '%UNIDAD%' " & vbCrLf

                ' A comma list such as "A, B" becomes ?pertenece0="A" and ?pertenece1="B", joined
                ' as "( FIND_IN_SET(?pertenece0,...) OR FIND_IN_SET(?pertenece1,...))". The Select
                ' index matches the loop index, so parameter names line up. Pipes in the stored
                ' value are turned into commas so FIND_IN_SET can search it.
                If Not String.IsNullOrWhiteSpace(productoPertenece) Then
                    Dim valoresPertenece = productoPertenece.Split(",")
                    For i As Integer = 0 To valoresPertenece.Length - 1
                        .Parameters.AddWithValue("?pertenece" & i, valoresPertenece(i).Trim())
                    Next
                    .CommandText &= String.Format(" AND ({0})", String.Join(" OR", valoresPertenece.Select(Function(x, i) " FIND_IN_SET(?pertenece" & i & ", REPLACE(sfGetAdicional(p.adicionales, 'pertenece'),'|',','))")))
                End If
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Comando)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, ListObjetos)
            End With

            Return ListObjetos
        End Using
    End Function

    ''' <summary>
    ''' Returns the highest cod_bar, filtered by rubro and marca only when their id is positive;
    ''' with no matching rows the IF turns the NULL maximum into 0. Both arguments are read
    ''' directly, so neither may be Nothing, and the session connection is used.
    ''' </summary>
    Public Shared Function GetMayorCod_Bar(Rubro As rubro, Marca As marca) As String
        Using _Comando As New MySqlCommand
            With _Comando
                ' WHERE 1 = 1 lets each optional filter be appended with a leading AND whether or
                ' not the other filter is present.
                .CommandText = vbCrLf &
                    "SELECT IF((ISNULL(MAX(p.cod_bar))),0,MAX(p.cod_bar)) " & vbCrLf &
                    "FROM producto p " & vbCrLf &
                    "WHERE 1 = 1 "
                If Rubro.id > 0 Then
                    .Parameters.AddWithValue("?rubro_id", Rubro.id)
                    .CommandText &= " AND p.rubro_id = ?rubro_id "
                End If
                If Marca.id > 0 Then
                    .Parameters.AddWithValue("?marca_id", Marca.id)
                    .CommandText &= " AND p.marca_id = ?marca_id "
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return CType(.ExecuteScalar(), String)
            End With
        End Using
    End Function
    ''' <summary>
    ''' Same as GetMayorCod_Bar but over cod_bar_proveedor, with the same zero result for no rows
    ''' and the same optional rubro and marca filters.
    ''' </summary>
    Public Shared Function GetMayorCod_Bar_Proveedor(Rubro As rubro, Marca As marca) As String
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = vbCrLf &
                    "SELECT IF((ISNULL(MAX(p.cod_bar_proveedor))),0,MAX(p.cod_bar_proveedor)) " & vbCrLf &
                    "FROM producto p " & vbCrLf &
                    "WHERE 1 = 1 "
                If Rubro.id > 0 Then
                    .Parameters.AddWithValue("?rubro_id", Rubro.id)
                    .CommandText &= " AND p.rubro_id = ?rubro_id "
                End If
                If Marca.id > 0 Then
                    .Parameters.AddWithValue("?marca_id", Marca.id)
                    .CommandText &= " AND p.marca_id = ?marca_id "
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn
                Return CType(.ExecuteScalar(), String)
            End With
        End Using
    End Function

    ''' <summary>
    ''' Sums invoiced quantities per product and supplier, with the supplier reached through
    ''' factura.entidad_id. Within each product, suppliers are numbered by descending total using
    ''' ROW_NUMBER. Example: product 5 bought 30 from X and 10 from Y gives X rank 1 and Y rank 2,
    ''' and topRank 1 keeps only X.
    ''' </summary>
    Public Shared Function GetRankingProveedoresProducto(_Conexion As MySqlConnection, lstIdsProductos As List(Of Integer), Optional topRank As Integer = 0) As DataTable
        Using _Comando As New MySqlCommand
            With _Comando
                Dim joinQuery = "SELECT 
                                            p.id,
                                            prov.entidad_id,
                                            SUM(fl.cantidad) AS cant,
                                            prov.razon_social AS proveedor,
                                            ROW_NUMBER() OVER(PARTITION BY p.id ORDER BY SUM(fl.cantidad) DESC) AS rank_cant_comprada
                                        FROM producto p
                                        JOIN factura_linea fl ON fl.producto_id = p.id
                                        JOIN factura f ON f.id = fl.factura_id
                                        JOIN proveedor prov ON prov.entidad_id = f.entidad_id"

                ' With an empty id list no WHERE is added, so the ranking covers every product
                ' that has invoice lines. The ids are integers and are joined directly into the
                ' SQL text.
                If lstIdsProductos.Any() Then
                    Dim strIdsProductos = String.Join(",", lstIdsProductos)
                    joinQuery &= String.Format(" WHERE p.id IN ({0})", strIdsProductos)
                End If

                joinQuery &= " GROUP BY p.id, prov.entidad_id"

                .CommandText = String.Format("SELECT id, cant, proveedor, entidad_id
                                FROM ({0}) prov_ranked", joinQuery)

                ' The rank filter must sit in the outer query because a window result cannot be
                ' filtered in the same SELECT. A topRank of 0 (the default) or below keeps every
                ' rank, and ties still get distinct numbers.
                If topRank > 0 Then
                    .CommandText &= String.Format(" WHERE rank_cant_comprada <= {0}{1}", topRank, vbNewLine)
                End If

                ' Orders rows by product, with each product's biggest supplier first.
                .CommandText &= " ORDER BY id, cant DESC"


                .Connection = _Conexion
                Dim objDa As New MySqlDataAdapter(_Comando)
                Dim objDt = New DataTable
                objDa.Fill(objDt)

                Return objDt
            End With
        End Using
    End Function

    ''' <summary>
    ''' Loads every product linked to the given web id; none gives an empty list.
    ''' </summary>
    Public Shared Function FillListbyIdWeb(idWeb As Integer, _Conexion As MysqlConnection) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM producto p " & vbCrLf &
                    "WHERE p.id_web=?idWeb" + vbCrLf
                .Parameters.AddWithValue("idWeb", idWeb)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Comando)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, ListObjetos)
            End With
            Return ListObjetos
        End Using
    End Function

    ''' <summary>
    ''' Lists products with control_lote = 1, optionally restricted to a comma-separated set of
    ''' rubro ids and to active or deactivated state.
    ''' </summary>
    Public Shared Function FillListByUsaControlLote(ByRef _Conexion As MySqlConnection,
                                                    Optional lstRubroIds As String = "",
                                                    Optional Activo As Boolean? = Nothing) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM producto p " & vbCrLf &
                    "WHERE p.control_lote = 1" + vbCrLf
                ' Spaces are stripped because FIND_IN_SET does not trim entries, so "3, 7" is sent
                ' as "3,7"; a blank string skips the rubro filter.
                If lstRubroIds.Trim <> "" Then
                    .CommandText &= " AND FIND_IN_SET(p.rubro_id, ?lstRubroIds)"
                    .Parameters.AddWithValue("?lstRubroIds", lstRubroIds.Replace(" ", ""))
                End If
                ' Nothing applies no state filter; True keeps rows with baja NULL (active) and
                ' False keeps rows with a baja value.
                If Activo IsNot Nothing Then
                    If Activo Then
                        .CommandText &= " AND ISNULL(p.baja) "
                    Else
                        .CommandText &= " AND NOT ISNULL(p.baja) "
                    End If
                End If

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Comando)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, ListObjetos)
            End With
            Return ListObjetos
        End Using
    End Function

    ''' <summary>
    ''' Returns one product row per lot with an expiry date. fechaIncluir is the expiry minus the
    ''' product's dias_aviso_lote plus diasAviso days, and HAVING keeps lots whose fechaIncluir is
    ''' already past. Example: expiry on day 30, dias_aviso_lote 5 and diasAviso 2 give day 23, so
    ''' the lot is listed from then on. A product with several lots appears once per lot.
    ''' </summary>
    Public Shared Function FillListByProductosAVencer(diasAviso As Integer) As List(Of producto)
        Using _Comando As New MySqlCommand
            Dim ListObjetos As New List(Of producto)
            With _Comando
                Dim strCampos = CAMPOS
                .CommandText = "SELECT " & strCampos
                .CommandText &= ", DATE_SUB(pl.vencimiento, INTERVAL (p.dias_aviso_lote + ?diasAviso) DAY) as fechaIncluir, pl.cantidad as cantProd"
                .CommandText &= " FROM producto p " & vbCrLf &
                    " JOIN producto_lote pl ON pl.producto_id = p.id " & vbCrLf &
                    " JOIN deposito d ON d.id = pl.deposito_id " & vbCrLf &
                    " WHERE NOT isnull(pl.vencimiento) " & vbCrLf &
                    " HAVING fechaIncluir < NOW() " & vbCrLf &
                    " ORDER BY p.cod_bar ASC " & vbCrLf

                .Parameters.AddWithValue("?diasAviso", diasAviso)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(_Comando)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, ListObjetos)
            End With
            Return ListObjetos
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Reads the comma list in parameter "PRECARGAR DATOS PRODUCTO" and reports whether
    ''' ValorPropiedad is one of its entries, ignoring case and surrounding spaces. For example,
    ''' "cod_bar, Marca_id" matches "marca_id".
    ''' </summary>
    Public Shared Function ValidaDatoPrecargar(ValorPropiedad As String) As Boolean
        Dim ValoresPrecargar As String = parametro.GetValor("PRECARGAR DATOS PRODUCTO", "", "Valida los siguientes datos basicos del Producto: cod_bar,descripcion,cod_bar_proveedor,rubro_id,marca_id")
        Dim valores = ValoresPrecargar.Split(",")
        For Each valor In valores
            If valor.Trim.ToLower = ValorPropiedad.Trim.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Loads the first product with the given web id into this instance through CargarFila; if none
    ''' exists, the object's fields are left as they were.
    ''' </summary>
    Public Sub FillByproductoIdWeb(IdWeb As Integer, ByRef _Conexion As MysqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                                " WHERE p.id_web=?id_web"
                .Connection = _Conexion
                .Parameters.AddWithValue("id_web", IdWeb)
                Dim da As New MySqlDataAdapter(_Comando)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Delegates to ObtenerCalculoHistorico with the "PRECIO VTA" label and 0; the valor argument
    ''' is not passed on.
    ''' </summary>
    Public Function ObtenerPrecioVtaHistorico(listProdCalculoHistorico As List(Of producto_calculo_historico), Optional valor As Boolean = False) As Decimal
        Return ObtenerCalculoHistorico("PRECIO VTA", listProdCalculoHistorico, 0)
    End Function

    ''' <summary>
    ''' Integer options left as Nothing arrive as 0 and the date as Date.MinValue, and
    ''' ObtenerCalculo receives them unchanged.
    ''' </summary>
    Public Function ObtenerCostoBruto(listProdCalculoEmrpesa As List(Of producto_calculo), Optional valor As Boolean = False, Optional proveedor_id As Integer = Nothing, Optional cotizadoAFecha As Date = Nothing, Optional listaPrecioId As Integer = Nothing, Optional monedaId As Integer = Nothing) As Decimal
        Return ObtenerCalculo("COSTO BRUTO", listProdCalculoEmrpesa, valor, proveedor_id, cotizadoAFecha, listaPrecioId, monedaId)
    End Function
    ''' <summary>
    ''' Sale price with no quote date (Date.MinValue) and currency 0; only the price list can be
    ''' chosen.
    ''' </summary>
    Public Function ObtenerPrecioVta(listProdCalculoEmrpesa As List(Of producto_calculo), Optional valor As Boolean = False, Optional proveedor_id As Integer = Nothing, Optional idListaPrecio As Integer = Nothing) As Decimal
        Return ObtenerCalculo("PRECIO VTA", listProdCalculoEmrpesa, valor, proveedor_id, Date.MinValue, idListaPrecio, 0)
    End Function
    ''' <summary>
    ''' Wholesale price with no quote date, price list 0 and currency 0.
    ''' </summary>
    Public Function ObtenerPrecioMayorista(listProdCalculoEmrpesa As List(Of producto_calculo), Optional valor As Boolean = False, Optional proveedor_id As Integer = Nothing) As Decimal
        Return ObtenerCalculo("MAYORISTA", listProdCalculoEmrpesa, valor, proveedor_id, Date.MinValue, 0, 0)
    End Function

    ''' <summary>
    ''' Loads the calculation rows for Prod's id and price list over the session connection, then
    ''' reads the sale price from them.
    ''' </summary>
    Public Function ObtenerPrecioActual(Prod As producto, Optional idListaPrecio As Integer = Nothing) As Decimal
        Dim listProdCalculoEmrpesa As New List(Of producto_calculo)
        listProdCalculoEmrpesa = producto_calculo.FillListByProductoEmpresaSesion(Prod.id, ClsVariablesSesion.Instancia.getConn, idListaPrecio)
        Return ObtenerPrecioVta(listProdCalculoEmrpesa, idListaPrecio:=idListaPrecio)
    End Function

    ''' <summary>
    ''' Picks a base price from the client's category, then applies at most one promotion line and
    ''' optional rounding. A Nothing client falls back to the "PRECIO VTA" type with price list 0.
    ''' </summary>
    Public Function ObtenerPrecioVtaCliente(listProdCalculoEmrpesa As List(Of producto_calculo), Cliente As cliente) As Decimal
        Dim ClienteCatId As Integer
        Dim tipoPrecio As Object = Nothing
        ' Only the first category of the client is used to find a per-amount price type.
        If Cliente IsNot Nothing AndAlso Cliente.lst_ClienteClienteCat.Any Then
            ClienteCatId = Cliente.lst_ClienteClienteCat.First.Cliente_categoria.id
            tipoPrecio = ClsEnumerados.Instancia.lstTipoProductoCalculo.Where(Function(tpc) tpc.precio_por_monto AndAlso tpc.cliente_categoria_id = ClienteCatId).Select(Function(tpc) tpc).ToList.FirstOrDefault
        End If

        Dim Precio As Decimal
        ' tipoPrecio is declared Object, so its id and tipo members are resolved late, at run
        ' time.
        If tipoPrecio IsNot Nothing AndAlso tipoPrecio.id > 0 Then
            'si tiene un tipo de precio para los clientes en monto calculo y trabajo con ese
            Precio = ObtenerCalculo(tipoPrecio.tipo, listProdCalculoEmrpesa, True, 0, Date.MinValue, If(Cliente Is Nothing, 0, Cliente.lista_precio_id), 0)
        Else
            Precio = ObtenerCalculo("PRECIO VTA", listProdCalculoEmrpesa, True, 0, Date.MinValue, If(Cliente Is Nothing, 0, Cliente.lista_precio_id), 0)
        End If

        ' Only promotion lines whose promotion reports itself active are considered.
        Dim PrePromocion = Me.lst_Promocion_linea.FindAll(Function(x) x.Promocion.vPromocionActiva)
        Dim PromoAplicar As New promocion_linea
        ' Lines whose promotion has no client category are never chosen here. When several lines
        ' qualify, each later one overwrites the earlier, so the last qualifying line wins. A
        ' Nothing client accepts any line with a category.
        If PrePromocion.Any Then
            For Each plinea As promocion_linea In PrePromocion
                If plinea.Promocion.cliente_categoria_id > 0 Then
                    If Cliente IsNot Nothing Then
                        If Cliente.lst_ClienteClienteCat.Where(Function(x) x.cliente_categoria_id = plinea.Promocion.cliente_categoria_id).Count > 0 Then
                            PromoAplicar = plinea
                        End If
                    Else
                        'el cliente es Nothing
                        PromoAplicar = plinea
                    End If
                End If
            Next
        ElseIf clienteCatId > 0 Then
            'Como no encontro promos especificas para la categoria del cliente busco promos genericas
            PrePromocion = promocion_linea.FindPromoGenerica(New List(Of Integer)({clienteCatId}))
            ' Reached only when the product has no active lines; the first generic promotion for
            ' the client's category is taken, or Nothing if there is none.
            PromoAplicar = PrePromocion.FirstOrDefault
        Else
            PromoAplicar = Nothing
        End If

        Dim resultado As Decimal
        ' Requires a positive id, so the empty promocion_linea created above, if none was
        ' assigned, is treated as no promotion.
        If PromoAplicar IsNot Nothing AndAlso PromoAplicar.id > 0 Then
            If PromoAplicar.tipo = "PORCENTAJE" Then
                ' Percentage example: price 200 and descuento 15 give 200 * 0.85 = 170, kept to
                ' four decimals. Otherwise the discount is a fixed amount, 200 - 15 = 185, and the
                ' result is not floored at zero.
                resultado = Math.Round(Precio * (1 - (PromoAplicar.descuento / 100)), 4)
            Else
                resultado = Precio - PromoAplicar.descuento
            End If
        Else
            resultado = Precio
        End If

        'Redondeo el precio 
        If parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO") Then
            ' A parameter value of "1" converts to True. Math.Round uses banker's rounding, so
            ' 170.4 gives 170 and 170.5 also gives 170.
            resultado = Math.Round(resultado, 0)
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Takes the wholesale price vPrecioMayoristaPc as the base, or vPrecioVta when that is 0, then
    ''' applies promotion and rounding rules like ObtenerPrecioVtaCliente but for a bare category
    ''' id.
    ''' </summary>
    Public Function ObtenerPrecioVtaByCategoriaCliente(clienteCatId As Integer) As Decimal
        Dim Precio = Me.vPrecioMayoristaPc
        If Precio = 0 Then
            'si no esta cargado el precio mayorista para cliente monotributista
            Precio = vPrecioVta
        End If

        Dim resultado As Decimal
        ' A base price of 0 or less skips promotions and rounding and returns 0.
        If Precio > 0 Then
            Dim PrePromocion = Me.lst_Promocion_linea.FindAll(Function(x) x.Promocion.vPromocionActiva)
            Dim PromoAplicar As New promocion_linea
            If PrePromocion.Any Then
                ' Unlike ObtenerPrecioVtaCliente, only the first active line is examined. If its
                ' category differs from clienteCatId, no promotion applies even when another line
                ' would match.
                Dim pLinea = PrePromocion.First
                If pLinea.Promocion.cliente_categoria_id > 0 Then
                    If clienteCatId > 0 Then
                        If pLinea.Promocion.cliente_categoria_id = clienteCatId Then
                            PromoAplicar = pLinea
                        End If
                    Else
                        'no tiene cliente_categoria_id cargado, o el cliente es Nothing
                        PromoAplicar = pLinea
                    End If
                End If
            ElseIf clienteCatId > 0 Then
                ' Generic promotions are looked up only when the product has no active lines and a
                ' category id is given.
                PrePromocion = promocion_linea.FindPromoGenerica(New List(Of Integer)({clienteCatId}))
                PromoAplicar = PrePromocion.FirstOrDefault
            Else
                PromoAplicar = Nothing
            End If

            If PromoAplicar IsNot Nothing AndAlso PromoAplicar.id > 0 Then
                If PromoAplicar.tipo = "PORCENTAJE" Then
                    ' Percentage discount rounded to four decimals, e.g. 80 with 10 percent gives
                    ' 72.0000; a fixed discount is simply subtracted.
                    resultado = Precio * (1 - (PromoAplicar.descuento / 100))
                    resultado = Math.Round(resultado, 4)
                Else
                    resultado = Precio - PromoAplicar.descuento
                End If
            Else
                resultado = Precio
            End If

            'Redondeo el precio 
            If parametro.GetValor("PRECIO_REDONDO", "0", "Indica si los precios seran redondeados 1=SI 0=NO") Then
                ' Same PRECIO_REDONDO switch and banker's rounding as in ObtenerPrecioVtaCliente.
                resultado = Math.Round(resultado, 0)
            End If
        Else
            resultado = 0
        End If

        Return resultado
    End Function

End Class

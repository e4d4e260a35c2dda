' Shared query helpers on producto that build MySQL SELECT statements, run them through a
' MySqlDataAdapter into a DataTable, and turn the rows into producto objects with CargarLista, or
' with CargarFila into the current instance. Optional arguments add AND clauses only when they
' carry a value. List arguments become numbered parameters joined into IN lists. Some methods use
' the caller's connection and others use the session connection from
' ClsVariablesSesion.Instancia.getConn, so the caller must have one of them open. The instance
' price methods hand a fixed calculation name to ObtenerCalculo or ObtenerCalculoHistorico.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports modFunciones
Imports modRecursos
Partial Public Class producto

    ''' <summary>
    ''' Devuelve una lista con los productos que tienen stock suficiente de CADA NUMERO DE LOTE
    ''' </summary>
    ''' <param name="lstMonedaIds">Campo solo interno para obtencionde precios Vta en Dolares para COMERCIO </param>
    ''' <remarks></remarks>
    Public Shared Function FillListConStock(ByRef _Conexion As MySqlConnection, Optional ByVal lstMonedaIds As List(Of Integer) = Nothing, Optional ByVal formaCalculoPC As String = "", Optional ByVal codBar As String = "") As List(Of producto)
        Using MiCommand As New MySqlCommand
            Dim lst As New List(Of producto)
            With MiCommand
                Dim condMonedaIds As String = ""
                Dim condFormaCalculoPC As String = ""
                Dim condCodBar As String = ""
                ' A Nothing or empty currency list adds no filter. The ids are integers joined as
                ' text, so {1,3} becomes " AND pc.moneda_id IN (1,3)".
                If Not lstMonedaIds Is Nothing AndAlso lstMonedaIds.Any Then
                    condMonedaIds = " AND pc.moneda_id IN (" & String.Join(",", lstMonedaIds) & ")"
                End If
                ' An empty or whitespace-only formaCalculoPC counts as absent, so no
                ' calculation-form filter is added.
                If Not String.IsNullOrWhiteSpace(formaCalculoPC) Then
                    condFormaCalculoPC = " AND tpc.formacalculo=?formaCalculoPC "
                    .Parameters.AddWithValue("?formaCalculoPC", formaCalculoPC)
                End If
                ' In VB, Nothing compares equal to "", so a Nothing barcode also skips this
                ' filter.
                If Not codBar = "" Then
                    condCodBar = " AND p.cod_bar=?codBar "
                    .Parameters.AddWithValue("?codBar", codBar)
                End If
                'esta union se hace sobre el producto cuyo stock es la unidad basica, en el caso que existan varias
                'fracciones del producto con codigo de barra se duplica la fila, para ello se debe obtener un solo
                'movimiento por producto para obtener la cantidad real de stk
                .CommandText = String.Format("SELECT {0} FROM producto {1} 
                    JOIN producto_cantidad pcant ON pcant.producto_id=p.id
                    JOIN producto_calculo pc ON pc.producto_id=p.id 
                    JOIN tipo_producto_calculo tpc ON tpc.id=pc.tipo_producto_calculo_id
                    WHERE NOT p.es_producto_stk AND ISNULL(p.baja) AND pcant.cantidad>0 {2} {3} {4}
                    GROUP BY p.id
                    UNION
                    SELECT {5} FROM producto {6}
                    JOIN producto_stk ps ON ps.producto_id=p.id
                    JOIN movimiento m ON m.producto_stk_id=ps.id AND m.id=(select id from movimiento where producto_stk_id=ps.id ORDER BY fechahora desc LIMIT 1)
                    JOIN movimiento_estado me ON me.id=m.movimiento_estado_id
                    JOIN producto_calculo pc ON pc.producto_id=p.id 
                    JOIN tipo_producto_calculo tpc ON tpc.id=pc.tipo_producto_calculo_id
                    WHERE p.es_producto_stk AND ISNULL(p.baja) AND me.efecto='INGRESO' {7} {8} {9}
                    GROUP BY p.id ", CAMPOS, prefijo, condMonedaIds, condFormaCalculoPC, condCodBar, CAMPOS, prefijo, condMonedaIds, condFormaCalculoPC, condCodBar
                )
                ' The UNION covers both kinds of product. Products whose es_producto_stk is false
                ' need a producto_cantidad row with cantidad > 0. Stock products need their latest
                ' movimiento by fechahora to be in a state whose efecto is INGRESO. Both halves
                ' reuse the same condition strings, so each named parameter added above fills its
                ' placeholder in both halves. GROUP BY p.id keeps one row per product in each
                ' half, and UNION removes rows that are identical across the halves.
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only rows that survived both stock rules reach CargarLista, so an empty result
                ' gives an empty list, never Nothing.
                producto.CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function


    ''' <summary>
    ''' Returns products having a property whose name and value both equal the arguments exactly,
    ''' with no case folding in the SQL, ordered by description.
    ''' </summary>
    Public Shared Function FillListProductoPropiedadValor(ByVal NombrePropiedad As String, ByVal ValorPropiedad As String) As List(Of producto)

        Using MiCommand As New MySqlCommand

            Dim lst As New List(Of producto)

            With MiCommand
                .CommandText = "Select " & CAMPOS & " FROM producto p
 JOIN propiedad_producto prpr On prpr.producto_id = p.id 
 JOIN propiedad pr On pr.id=prpr.propiedad_id 
 WHERE  pr.nombre = ?NombrePropiedad And prpr.valor = ?ValorPropiedad"
                ' The parameter names lack the ? used in the SQL text; the placeholders
                ' ?NombrePropiedad and ?ValorPropiedad are what these values are bound to.
                .Parameters.AddWithValue("NombrePropiedad", NombrePropiedad)
                .Parameters.AddWithValue("ValorPropiedad", ValorPropiedad)


                ' ORDER BY must come after the WHERE clause, so it is appended last.
                .CommandText &= " ORDER BY p.descripcion "
                ' This uses the session connection rather than taking one from the caller.
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable

                da.Fill(dt)

                CargarLista(dt, lst)

            End With

            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Names and values are matched independently and without case: a product matches when any of
    ''' its properties has a name in the first list and a value in the second, not as pairs. With
    ''' names {Color, Talle} and values {Rojo, XL}, a product whose Color is XL also matches. A
    ''' product can appear once per matching property row.
    ''' </summary>
    Public Shared Function FillListProductoPropiedadesValor(ByVal lstNombrePropiedad As List(Of String), ByVal lstValorPropiedad As List(Of String)) As List(Of producto)

        Using MiCommand As New MySqlCommand
            Dim lst As New List(Of producto)
            ' If either list is empty, no query runs and an empty list is returned.
            If lstNombrePropiedad.Count > 0 AndAlso lstValorPropiedad.Count > 0 Then
                Dim strPropiedades As String = ""
                Dim strValor As String = ""

                Dim idxPropiedad As Integer = 0
                For Each nombrePropiedad As String In lstNombrePropiedad
                    ' Each name gets its own numbered parameter wrapped in UPPER. Two names build
                    ' "UPPER (?nombrePropiedad0),UPPER (?nombrePropiedad1)," before the trailing
                    ' comma is removed.
                    strPropiedades &= "UPPER (?nombrePropiedad" & idxPropiedad & "),"
                    MiCommand.Parameters.AddWithValue("?nombrePropiedad" & idxPropiedad, nombrePropiedad)
                    idxPropiedad += 1
                Next
                If strPropiedades.Length > 0 Then strPropiedades = strPropiedades.Remove(strPropiedades.Length - 1)

                Dim idxValor As Integer = 0
                For Each unvalor As String In lstValorPropiedad
                    ' Values use their own counter, so the two lists may differ in length.
                    strValor &= "UPPER (?valorPropiedad" & idxValor & "),"
                    MiCommand.Parameters.AddWithValue("?valorPropiedad" & idxValor, unvalor)
                    idxValor += 1
                Next
                If strValor.Length > 0 Then strValor = strValor.Remove(strValor.Length - 1)

                With MiCommand
                    .CommandText = "SELECT " & CAMPOS & " FROM producto p
 JOIN propiedad_producto prpr ON prpr.producto_id = p.id 
 JOIN propiedad pr ON pr.id=prpr.propiedad_id 
 WHERE UPPER(pr.nombre) IN (" & strPropiedades & ") 
 AND UPPER(prpr.valor) IN (" & strValor & ") "
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim da As New MySqlDataAdapter(MiCommand)
                    Dim dt As New DataTable

                    da.Fill(dt)

                    CargarLista(dt, lst)

                End With
            End If

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns products whose cod_bar matches any barcode in the list, ignoring case. An empty list
    ''' returns an empty result without querying.
    ''' </summary>
    Public Shared Function FillListByLstCodBar(ByVal lstCodBar As List(Of String), ByRef _Conexion As MySqlConnection) As List(Of producto)

        Using MiCommand As New MySqlCommand

            Dim lst As New List(Of producto)

            If lstCodBar.Count > 0 Then
                Dim strCodBar As String = ""
                Dim idxCodBar As Integer = 0
                For Each CodBarr As String In lstCodBar
                    ' For {"ab1", "CD2"} the IN list becomes "UPPER (?codBar0),UPPER (?codBar1)"
                    ' and matches stored values such as "AB1" or "cd2".
                    strCodBar &= "UPPER (?codBar" & idxCodBar & "),"
                    MiCommand.Parameters.AddWithValue("?codBar" & idxCodBar, CodBarr)
                    idxCodBar += 1
                Next
                If strCodBar.Length > 0 Then strCodBar = strCodBar.Remove(strCodBar.Length - 1)
                With MiCommand
                    .CommandText = "SELECT " & CAMPOS & " FROM producto p
"
                    .CommandText &= "WHERE UPPER(p.cod_bar) IN (" & strCodBar & ")  "
                    .Connection = _Conexion


                    Dim da As New MySqlDataAdapter(MiCommand)
                    Dim dt As New DataTable

                    da.Fill(dt)
                    CargarLista(dt, lst)

                End With
            End If

            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Single-barcode lookup that ignores case on both sides. It returns every matching row, or an
    ''' empty list when none match.
    ''' </summary>
    Public Shared Function FillListByCodBar(ByVal strCodBar As String, ByRef _Conexion As MySqlConnection) As List(Of producto)

        Using MiCommand As New MySqlCommand

            Dim lst As New List(Of producto)
            With MiCommand
                .CommandText = "SELECT " & CAMPOS & " FROM producto p
"
                .CommandText &= "WHERE UPPER(p.cod_bar) = UPPER(?strCodBar)"
                .Parameters.AddWithValue("?strCodBar", strCodBar)

                .Connection = _Conexion


                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable

                da.Fill(dt)

                CargarLista(dt, lst)

            End With

            Return lst
        End Using

    End Function

    ''' <summary>
    ''' Unlike the barcode variants, cod_bar_proveedor is compared without UPPER, so case
    ''' sensitivity follows the column's collation. An empty list skips the query.
    ''' </summary>
    Public Shared Function FillListByLstCodBarProveedor(ByVal lstCodBarProveedor As List(Of String), ByRef _Conexion As MySqlConnection) As List(Of producto)
        Using cmd As New MySqlCommand

            Dim lstProductos As New List(Of producto)

            If lstCodBarProveedor.Count > 0 Then
                Dim str As String = ""
                Dim idxCodBarProv As Integer = 0
                For Each codBarProv As String In lstCodBarProveedor
                    str &= "?codBarProv" & idxCodBarProv & ","
                    cmd.Parameters.AddWithValue("?codBarProv" & idxCodBarProv, codBarProv)
                    idxCodBarProv += 1
                Next
                If str.Length > 0 Then str = str.Remove(str.Length - 1)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM producto p
"
                    .CommandText &= "WHERE p.cod_bar_proveedor IN (" & str & ")  "
                    .Connection = _Conexion


                    Dim da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable

                    da.Fill(dt)
                    CargarLista(dt, lstProductos)

                End With
            End If

            Return lstProductos
        End Using
    End Function

    ''' <summary>
    ''' Loads active products (baja is NULL) whose adicionales text contains UNIDAD anywhere,
    ''' optionally limited by the comma-separated productoPertenece list.
    ''' </summary>
    Public Shared Function GetAllProductosConSusFracciones(ByVal _Conexion As MySqlConnection, ByVal productoPertenece As String) As List(Of producto)

        Using MiCommand As New MySqlCommand()

            Dim retLista As New List(Of producto)

            With MiCommand
                .CommandText = "
 SELECT " & CAMPOS & "
 FROM " & tabla & " " & prefijo & "
 WHERE ISNULL(p.baja) AND p.adicionales LIKE '%UNIDAD%' 
"
                ' Each comma-separated item is trimmed and bound as ?perteneceN. The Select
                ' overload with an index keeps the placeholder numbers in step with the parameter
                ' names. For "A, B" the clause is " AND ( FIND_IN_SET(?pertenece0, ...) OR
                ' FIND_IN_SET(?pertenece1, ...))". A product matches when any item appears in the
                ' value sfGetAdicional returns for 'pertenece', after its '|' separators become
                ' commas.
                If Not String.IsNullOrWhiteSpace(productoPertenece) Then
                    Dim lstPertenece As String() = productoPertenece.Split(","c)
                    For i As Integer = 0 To lstPertenece.Length - 1
                        .Parameters.AddWithValue("?pertenece" & i, lstPertenece(i).Trim())
                    Next
                    .CommandText &= String.Format(" AND ({0})", String.Join(
                        " OR",
                        lstPertenece.Select(Function(x, pos) " FIND_IN_SET(?pertenece" & pos & ", REPLACE(sfGetAdicional(p.adicionales, 'pertenece'),'|',','))")))
                End If

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable

                da.Fill(dt)

                CargarLista(dt, retLista)

            End With

            Return retLista

        End Using
    End Function

    ''' <summary>
    ''' Returns the highest cod_bar, optionally restricted to a rubro and a marca when their id is
    ''' positive. The IF returns 0 when no product matches.
    ''' </summary>
    Public Shared Function GetMayorCod_Bar(ByVal Rubro As rubro, ByVal Marca As marca) As String
        Using MiCommand As New MySqlCommand
            With MiCommand
                ' WHERE 1 = 1 lets each optional filter start with AND whichever combination is
                ' used.
                .CommandText = "
SELECT IF((ISNULL(MAX(p.cod_bar))),0,MAX(p.cod_bar)) 
FROM producto p 
WHERE 1 = 1 "
                If Rubro.id > 0 Then
                    .Parameters.AddWithValue("?rubro_id", Rubro.id)
                    .CommandText &= " AND p.rubro_id = ?rubro_id "
                End If
                If Marca.id > 0 Then
                    .Parameters.AddWithValue("?marca_id", Marca.id)
                    .CommandText &= " AND p.marca_id = ?marca_id "
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                ' ExecuteScalar's Object result becomes the String return value.
                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Same as GetMayorCod_Bar, but over cod_bar_proveedor.
    ''' </summary>
    Public Shared Function GetMayorCod_Bar_Proveedor(ByVal Rubro As rubro, ByVal Marca As marca) As String
        Using MiCommand As New MySqlCommand
            With MiCommand
                .CommandText = "
SELECT IF((ISNULL(MAX(p.cod_bar_proveedor))),0,MAX(p.cod_bar_proveedor)) 
FROM producto p 
WHERE 1 = 1 "
                If Rubro.id > 0 Then
                    .Parameters.AddWithValue("?rubro_id", Rubro.id)
                    .CommandText &= " AND p.rubro_id = ?rubro_id "
                End If
                If Marca.id > 0 Then
                    .Parameters.AddWithValue("?marca_id", Marca.id)
                    .CommandText &= " AND p.marca_id = ?marca_id "
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' Ranks, for each product, the suppliers it was invoiced from by the total quantity on
    ''' factura_linea. Only invoices whose entidad is a proveedor count. ROW_NUMBER restarts per
    ''' product, so rank 1 is the largest total. If product 5 has supplier A with 30 and B with 10,
    ''' A gets rank 1 and B rank 2, and topRank 1 keeps only A. Ties get distinct consecutive ranks
    ''' in no set order.
    ''' </summary>
    Public Shared Function GetRankingProveedoresProducto(_Conexion As MySqlConnection, ByVal lstIdsProductos As List(Of Integer), Optional topRank As Integer = 0) As DataTable
        Using MiCommand As New MySqlCommand
            With MiCommand
                Dim queryVentas As String =
                    "SELECT 
                                            p.id,
                                            prov.entidad_id,
                                            SUM(fl.cantidad) AS cant,
                                            prov.razon_social AS proveedor,
                                            ROW_NUMBER() OVER(PARTITION BY p.id ORDER BY SUM(fl.cantidad) DESC) AS rank_cant_comprada
                                        FROM producto p
                                        JOIN factura_linea fl ON fl.producto_id = p.id
                                        JOIN factura f ON f.id = fl.factura_id
                                        JOIN proveedor prov ON prov.entidad_id = f.entidad_id"

                ' An empty id list means no WHERE, so every invoiced product is ranked.
                If lstIdsProductos.Any Then
                    Dim strProdWhereIn = String.Join(",", lstIdsProductos)
                    queryVentas &= String.Format(" WHERE p.id IN ({0})", strProdWhereIn)
                End If

                ' Grouping by product and supplier is what makes SUM give one total per pair for
                ' the window to rank.
                queryVentas &= " GROUP BY p.id, prov.entidad_id"

                .CommandText = String.Format("SELECT id, cant, proveedor, entidad_id
                                FROM ({0}) prov_ranked", queryVentas)

                ' The rank is filtered in the outer query because a window result can't be used in
                ' the WHERE of the query that computes it. A topRank of 0 or less returns every
                ' supplier.
                If topRank > 0 Then
                    .CommandText &= String.Format(" WHERE rank_cant_comprada <= {0}{1}", topRank, vbNewLine)
                End If

                ' Rows come back grouped by product, biggest supplier first.
                .CommandText &= " ORDER BY id, cant DESC"

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns the products whose id_web equals the argument, or an empty list.
    ''' </summary>
    Public Shared Function FillListbyIdWeb(idWeb As Integer, _Conexion As MySqlConnection) As List(Of producto)
        Using mycommand As New MySqlCommand
            With mycommand
                Dim retLista As New List(Of producto)
                .CommandText = "SELECT " & CAMPOS & " FROM producto p 
WHERE p.id_web=?idWeb
"

                .Parameters.AddWithValue("idWeb", idWeb)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(mycommand)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, retLista)
                Return retLista

            End With
        End Using
    End Function

    ''' <summary>
    ''' Collects each distinct positive id_web into a HashSet for fast membership checks. Rows with
    ''' zero, negative or NULL id_web are left out.
    ''' </summary>
    Public Shared Function ObtenerIdsWeb(_Conexion As MySqlConnection) As HashSet(Of Integer)
        Using mycommand As New MySqlCommand
            With mycommand
                Dim retLista As New HashSet(Of Integer)
                .CommandText = "SELECT DISTINCT p.id_web FROM producto p WHERE p.id_web > 0"

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(mycommand)
                Dim dt As New DataTable
                da.Fill(dt)
                For Each row As DataRow In dt.Rows
                    retLista.Add(CInt(row("id_web")))
                Next
                Return retLista

            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns products with control_lote = 1, optionally narrowed by rubro and by active state.
    ''' </summary>
    Public Shared Function FillListByUsaControlLote(ByRef _Conexion As MySqlConnection, Optional ByVal lstRubroIds As String = "", Optional Activo As Boolean? = Nothing) As List(Of producto)
        Using mycommand As New MySqlCommand
            Dim lst As New List(Of producto)
            With mycommand
                .CommandText = "SELECT " & CAMPOS & " FROM producto p 
WHERE p.control_lote = 1
"
                ' lstRubroIds is one comma-separated string passed as a single parameter with
                ' spaces removed, so "3, 7" becomes "3,7" for FIND_IN_SET.
                If lstRubroIds.Trim <> "" Then
                    .CommandText &= " AND FIND_IN_SET(p.rubro_id, ?lstRubroIds)"
                    .Parameters.AddWithValue("?lstRubroIds", lstRubroIds.Replace(" ", ""))
                End If

                ' Activo Nothing applies no state filter. True keeps products with baja NULL, and
                ' False keeps those with baja set.
                If Not IsNothing(Activo) Then
                    If Activo Then
                        .CommandText &= " AND ISNULL(p.baja) "
                    Else
                        .CommandText &= " AND NOT ISNULL(p.baja) "
                    End If
                End If
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(mycommand)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)


            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns one row per dated lot whose warning date has passed. If a lot expires in 10 days,
    ''' dias_aviso_lote is 5 and diasAviso is 7, then fechaIncluir is 2 days ago, which is before
    ''' NOW(), so the lot is listed. A product with several lots appears several times.
    ''' </summary>
    Public Shared Function FillListByProductosAVencer(ByVal diasAviso As Integer) As List(Of producto)
        Using MiCommand As New MySqlCommand
            Dim lst As New List(Of producto)
            With MiCommand
                .CommandText = "SELECT " & CAMPOS
                ' If p.dias_aviso_lote is NULL, the sum and DATE_SUB are NULL, the HAVING
                ' comparison fails and the lot is excluded. cantProd carries the lot's quantity
                ' alongside the product columns.
                .CommandText &= ", DATE_SUB(pl.vencimiento, INTERVAL (p.dias_aviso_lote + ?diasAviso) DAY) as fechaIncluir, pl.cantidad as cantProd"
                .CommandText &= " FROM producto p 
 JOIN producto_lote pl ON pl.producto_id = p.id 
 JOIN deposito d ON d.id = pl.deposito_id 
 WHERE NOT isnull(pl.vencimiento) 
 HAVING fechaIncluir < NOW() 
 ORDER BY p.cod_bar ASC 
"
                .Parameters.AddWithValue("?diasAviso", diasAviso)
                ' The join to deposito keeps only lots whose deposito_id points to an existing
                ' deposito.
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Loads the first product with the given id_web into this instance. If none is found the
    ''' object is left unchanged.
    ''' </summary>
    Public Sub FillByproductoIdWeb(IdWeb As Integer, ByRef _Conexion As MySqlConnection)
        Using MiCommand As New MySqlCommand
            With MiCommand
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 WHERE p.id_web=?id_web"
                .Connection = _Conexion
                .Parameters.AddWithValue("id_web", IdWeb)
                Dim da As New MySqlDataAdapter(MiCommand)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)

            End With
        End Using
    End Sub

    ''' <summary>
    ''' OBTENER PRECIO VENTA HISTORICO
    ''' </summary>
    ''' <param name="listProdCalculoHistorico"></param>
    ''' <param name="valor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerPrecioVtaHistorico(ByVal listProdCalculoHistorico As List(Of producto_calculo_historico), Optional ByVal valor As Boolean = False) As Decimal
        ' Delegates to ObtenerCalculoHistorico with the "PRECIO VTA" calculation and 0 as its
        ' third argument.
        Return ObtenerCalculoHistorico("PRECIO VTA", listProdCalculoHistorico, 0)
    End Function

    ''' <summary>
    ''' OBTENER COSTO BRUTO
    ''' </summary>
    ''' <param name="listProdCalculoEmrpesa"></param>
    ''' <param name="valor"></param>
    ''' <param name="proveedor_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerCostoBruto(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), Optional ByVal valor As Boolean = False, Optional ByVal proveedor_id As Integer = 0, Optional cotizadoAFecha As Date = Nothing,
                                      Optional ByVal listaPrecioId As Integer = 0, Optional monedaId As Integer = 0) As Decimal
        ' Forwards every argument to ObtenerCalculo under the "COSTO BRUTO" calculation.
        Return ObtenerCalculo("COSTO BRUTO", listProdCalculoEmrpesa, valor, proveedor_id, cotizadoAFecha, listaPrecioId, monedaId)
    End Function

    ''' <summary>
    ''' 24/01/2011
    ''' </summary>
    ''' <param name="listProdCalculoEmrpesa"></param>
    ''' <param name="valor"></param>
    ''' <param name="proveedor_id"></param>
    ''' <param name="idListaPrecio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerPrecioVta(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), Optional ByVal valor As Boolean = False, Optional ByVal proveedor_id As Integer = 0, Optional ByVal idListaPrecio As Integer = 0) As Decimal
        ' Sale price through ObtenerCalculo with no quotation date and currency 0. idListaPrecio
        ' is the only price-list selector passed on.
        Return ObtenerCalculo("PRECIO VTA", listProdCalculoEmrpesa, valor, proveedor_id, Nothing, idListaPrecio, 0)
    End Function

    ''' <summary>
    ''' OBTENER PRECIO MAYORISTA
    ''' </summary>
    ''' <param name="listProdCalculoEmrpesa"></param>
    ''' <param name="valor"></param>
    ''' <param name="proveedor_id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerPrecioMayorista(ByVal listProdCalculoEmrpesa As List(Of producto_calculo), Optional ByVal valor As Boolean = False, Optional ByVal proveedor_id As Integer = 0) As Decimal
        ' Wholesale price through ObtenerCalculo with no date, price list 0 and currency 0.
        Return ObtenerCalculo("MAYORISTA", listProdCalculoEmrpesa, valor, proveedor_id, Nothing, 0, 0)
    End Function

    ''' <summary>
    ''' Reads the price from Prod, not from this instance. It loads Prod's producto_calculo rows for
    ''' the session's company and the given price list, then asks ObtenerPrecioVta for the sale
    ''' price with no supplier.
    ''' </summary>
    Public Function ObtenerPrecioActual(ByVal Prod As producto, Optional ByVal idListaPrecio As Integer = 0) As Decimal
        Dim listProdCalculoEmpresa As New List(Of producto_calculo)
        With Prod
            listProdCalculoEmpresa = producto_calculo.FillListByProductoEmpresaSesion(.id, ClsVariablesSesion.Instancia.getConn, idListaPrecio)
        End With
        Return ObtenerPrecioVta(listProdCalculoEmpresa, False, 0, idListaPrecio)
    End Function

    ''' <summary>
    ''' True when ValorPropiedad names one of the fields listed in the "PRECARGAR DATOS PRODUCTO"
    ''' parameter. Each comma-separated entry is compared after Trim and ToLower, so " Rubro_ID"
    ''' matches an entry "rubro_id".
    ''' </summary>
    Public Shared Function ValidaDatoPrecargar(ByVal ValorPropiedad As String) As Boolean
        For Each campoBasico As String In parametro.GetValor("PRECARGAR DATOS PRODUCTO", "", "Valida los siguientes datos basicos del Producto: cod_bar,descripcion,cod_bar_proveedor,rubro_id,marca_id").Split(",")
            If campoBasico.Trim.ToLower = ValorPropiedad.Trim.ToLower Then Return True
        Next
        Return False
    End Function

End Class

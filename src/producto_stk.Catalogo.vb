' Builds and runs MySQL queries that load lists of producto_stk for catalog, search, inventory and
' stock-by-category screens. Each shared function assembles its SQL text step by step in one
' MySqlCommand, adding a clause and its parameter only when the matching argument is set. It then
' fills a DataTable and hands it to CargarLista with BlnCargaInicial False. Except for
' FillSinStkListByParameters, which starts from producto, the queries join each stock row to its
' latest movement, either through producto_stk_ultimo_mov or through a subquery ordered by
' fechahora, as cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK chooses. Text lists go through
' ParametrosIn as numbered parameters, integer lists are joined into the text, and the connection
' comes from ClsVariablesSesion except in FillListInventario, whose caller supplies it.
Imports MySql.Data.MySqlClient

Partial Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Lists active products (ISNULL(p.baja)) with cantidad fixed at 0, one row per product because
    ''' of the GROUP BY p.id at the end. Every filter argument is optional and is skipped when empty
    ''' or zero. Leaving every argument at its default applies only the baja filter and externo =
    ''' False.
    ''' </summary>
    Public Shared Function FillSinStkListByParameters(Optional marcaDesc As String = "", Optional cod_bar As String = "", Optional lstRubroId As String = "", Optional cod_bar_proveedor As String = "", Optional ByVal list_idProd_not_in As List(Of Integer) = Nothing, Optional ByVal ProductoID As Integer = 0, Optional marca_id As Integer = 0, Optional externo As Boolean? = False, Optional Modelo As modelo = Nothing, Optional lstMarcaId As String = "") As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim rta As New List(Of producto_stk)
            With command
                ' producto_stk is LEFT JOINed, so a product with no stock rows yields NULL ps
                ' columns; the product id is therefore taken from p.id under the alias producto_id
                ' that CAMPOS would otherwise read from ps.
                Dim sCampos As String = CAMPOS.Replace("ps.producto_id", "p.id as producto_id")
                .CommandText = " SELECT 0 as cantidad," & sCampos &
                " FROM producto p
 JOIN marca m ON m.id=p.marca_id
 LEFT JOIN producto_stk ps ON p.id=ps.producto_id
"
                ' The inner join to producto_modelo keeps only products linked to the given model;
                ' a model with id 0 or less adds no join.
                If (Not Modelo Is Nothing AndAlso Modelo.id > 0) Then
                    .CommandText &= " JOIN producto_modelo pm ON pm.producto_id = p.id AND pm.modelo_id=?modelo_id
"
                    .Parameters.AddWithValue("?modelo_id", Modelo.id)
                End If
                .CommandText &= " WHERE ISNULL(p.baja) "
                If ProductoID > 0 Then
                    .CommandText &= " AND p.id=?ProductoID"
                    .Parameters.AddWithValue("ProductoID", ProductoID)
                End If


                ' One search text matches any of the brand description, the product description,
                ' any property value of the product, or the barcode, all joined by OR inside a
                ' single AND group, with % wildcards on both sides.
                If marcaDesc.Length > 0 Then
                    .CommandText &= " AND ((m.descripcion LIKE ?marca "
                    .CommandText &= " OR  p.descripcion LIKE ?descripcion"
                    .CommandText &= " OR p.id IN (SELECT pr.id FROM producto 
 pr JOIN propiedad_producto prpr on prpr.producto_id = pr.id 
 WHERE  prpr.valor like ?descripcion)) OR p.cod_bar  LIKE ?descripcion)"
                    .Parameters.AddWithValue("descripcion", "%" & marcaDesc & "%")
                    .Parameters.AddWithValue("marca", "%" & marcaDesc & "%")
                End If
                ' The three barcode branches depend on whether both codes are equal. With cod_bar
                ' "779" and cod_bar_proveedor "" only p.cod_bar is filtered. With both "779" a
                ' single OR across both columns is used. With both empty they are equal but zero
                ' length, so no filter is added. Exactly one branch adds ?cod_bar, so the
                ' parameter is never added twice.
                If cod_bar.Length > 0 And cod_bar_proveedor <> cod_bar Then
                    .CommandText &= " AND p.cod_bar  LIKE ?cod_bar "
                    .Parameters.AddWithValue("cod_bar", "%" & cod_bar & "%")
                End If
                If cod_bar_proveedor.Length > 0 And cod_bar_proveedor <> cod_bar Then
                    .CommandText &= " AND p.cod_bar_proveedor LIKE ?cod_bar_proveedor"
                    .Parameters.AddWithValue("cod_bar_proveedor", "%" & cod_bar_proveedor & "%")
                End If
                If cod_bar.Length > 0 And cod_bar_proveedor = cod_bar Then
                    .CommandText &= " AND (p.cod_bar LIKE ?cod_bar OR p.cod_bar_proveedor LIKE ?cod_bar)"
                    .Parameters.AddWithValue("cod_bar", "%" & cod_bar & "%")
                End If
                ' Length is an Integer used as a condition, so any non-zero length counts as True.
                ' The comma list becomes ?rubro0, ?rubro1, ... through ParametrosIn.
                If lstRubroId.Length Then
                    .CommandText &= " AND p.rubro_id  IN (" & ParametrosIn(command, "rubro", lstRubroId.Split(","c)) & ")"
                End If
                If marca_id > 0 Then
                    .CommandText &= " AND p.marca_id=?marca_id"
                    .Parameters.AddWithValue("?marca_id", marca_id)
                End If
                ' The prefix marcaIn differs from rubro, so both lists can sit on the same command
                ' without parameter name clashes.
                If lstMarcaId.Length Then
                    .CommandText &= " AND p.marca_id  IN (" & ParametrosIn(command, "marcaIn", lstMarcaId.Split(","c)) & ")"
                End If

                ''el list_idProd_not_in se usa para que no liste los productos que contienen el CodigoDeBarrasCargado desde la compra
                If Not list_idProd_not_in Is Nothing AndAlso list_idProd_not_in.Count > 0 Then
                    ' The ids are Integers, so they are written straight into the text; the
                    ' trailing comma is then cut off. For example, 4 and 9 become "4,9", giving
                    ' NOT IN (4,9).
                    Dim cadena_no_in As String = ""

                    For Each idProd As Integer In list_idProd_not_in
                        cadena_no_in &= idProd & ","
                    Next

                    If cadena_no_in.Length > 0 Then
                        cadena_no_in = cadena_no_in.Remove(cadena_no_in.Length - 1)
                    End If
                    .CommandText &= " AND p.id NOT IN (" & cadena_no_in & ")"
                End If
                ' externo defaults to False, so by default only non-external products are listed;
                ' passing Nothing removes the filter entirely.
                If externo.HasValue Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If
                .CommandText &= "
 GROUP BY p.id "
                ' Fill opens the session connection if it is closed and leaves it as it found it.
                ' The rows are then handed to CargarLista together with the list to fill.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(command)
                Dim tabla As New DataTable
                da.Fill(tabla)
                Dim BlnCargaInicial = False
                CargarLista(tabla, rta, BlnCargaInicial)
            End With

            Return rta
        End Using
    End Function

    ''' <summary>
    ''' Lists stock rows from the branches of the session company, or only idSuc when it is
    ''' non-zero, each joined to its latest movement. With GroupByProducto, cantidad counts the rows
    ''' per product whose latest movement has efecto INGRESO. For example, three rows with INGRESO,
    ''' INGRESO and EGRESO give 2. Without grouping, each stock row is its own result with cantidad
    ''' 1.
    ''' </summary>
    Public Shared Function FillListByCatalogo(GroupByProducto As Boolean, Optional ConStock As Boolean = False, Optional lstRubroId As String = "", Optional ByVal idSuc As Integer = 0) As List(Of producto_stk)

        Using command As New MySqlCommand
            Dim rta As New List(Of producto_stk)
            With command
                If GroupByProducto Then
                    .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If
                .CommandText &= CAMPOS &
                    " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                ' STRAIGHT_JOIN makes MySQL join the tables in the order written, reading the
                ' latest movement id from producto_stk_ultimo_mov. The other branch finds that
                ' movement per row with a correlated subquery taking the newest fechahora.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &=
                        " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If

                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
"
                ' WHERE 1=1 lets every optional filter below start with AND, whichever of them are
                ' added.
                .CommandText &= " WHERE 1=1"
                If lstRubroId.Length Then
                    .CommandText &= " AND p.rubro_id  IN (" & ParametrosIn(command, "rubro", lstRubroId.Split(","c)) & ")"
                End If

                If idSuc <> 0 Then
                    .CommandText &= " AND su.id = ?idSuc "
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    ' With no branch given, the query is limited to the id list the session
                    ' company provides, inserted into the text as it stands.
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                ' ConStock drops rows whose latest movement is not an INGRESO. In the example
                ' above, the product still shows cantidad 2, but a product whose rows are all
                ' EGRESO disappears instead of showing 0.
                If ConStock Then
                    .CommandText &= " AND me.efecto='INGRESO' "
                End If

                If GroupByProducto Then .CommandText &=
                    "
 GROUP BY ps.producto_id "

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(command)
                Dim tabla As New DataTable
                da.Fill(tabla)
                Dim BlnCargaInicial = False
                CargarLista(tabla, rta, BlnCargaInicial)
            End With
            Return rta
        End Using
    End Function
    ''' <summary>
    ''' Searches active products held in own (m.propio) stock, counting only rows whose latest
    ''' movement is an INGRESO. Under GroupByProducto the SUM therefore equals the number of such
    ''' rows per product. Branch, sector and deposit narrow the scope when non-zero, blacklist
    ''' excludes product ids, and buscar matches several text columns.
    ''' </summary>
    Public Shared Function FillListByParametros(
    ByVal GroupByProducto As Boolean,
    Optional ByVal buscar As String = "",
    Optional ByVal idSucursal As Int32 = 0,
    Optional ByVal idSector As Int32 = 0,
    Optional ByVal idDeposito As Int32 = 0,
    Optional ByVal blacklist As List(Of Integer) = Nothing) As List(Of producto_stk)

        Using command As New MySqlCommand
            Dim rta As New List(Of producto_stk)
            With command
                If GroupByProducto Then
                    .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If
                .CommandText &= CAMPOS &
                    " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                ' The latest movement is chosen as in FillListByCatalogo; the filters on me.efecto
                ' and m.propio below apply to that movement only.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &=
                        " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If

                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
"
                .CommandText &= " WHERE ISNULL(p.baja) "
                .CommandText &= " AND me.efecto ='INGRESO'"

                If idSucursal <> 0 Then
                    .CommandText &= " AND su.id = ?idSuc "
                    .Parameters.AddWithValue("idSuc", idSucursal)
                Else
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                .CommandText &= " AND m.propio"

                If idSector <> 0 Then
                    .CommandText &= " AND se.id = ?idSector "
                    .Parameters.AddWithValue("idSector", idSector)
                End If

                If idDeposito <> 0 Then
                    .CommandText &= " AND d.id = ?idDeposito "
                    .Parameters.AddWithValue("idDeposito", idDeposito)
                End If

                ' Blacklisted ids are Integers joined into the text with the trailing comma
                ' removed, giving for example NOT IN (3,8).
                If Not blacklist Is Nothing AndAlso blacklist.Count > 0 Then
                    Dim cadena_no_in As String = ""

                    For Each idProd As Integer In blacklist
                        cadena_no_in &= idProd & ","
                    Next

                    If cadena_no_in.Length > 0 Then
                        cadena_no_in = cadena_no_in.Remove(cadena_no_in.Length - 1)
                    End If
                    .CommandText &= " AND ps.producto_id NOT IN (" & cadena_no_in & ")"
                End If

                ' A single ?detalle parameter serves all five LIKE tests. It matches the p.marca
                ' column of producto, not the marca table, plus descriptions, both barcodes and
                ' property values.
                If buscar <> "" Then
                    .CommandText &= " AND (p.marca LIKE ?detalle OR p.descripcion LIKE ?detalle OR p.cod_bar LIKE ?detalle OR p.cod_bar_proveedor LIKE ?detalle OR p.id IN (SELECT pr.id FROM producto 
 pr JOIN propiedad_producto prpr on prpr.producto_id = pr.id 
 WHERE  prpr.valor like ?detalle) )"
                    .Parameters.AddWithValue("detalle", "%" & buscar & "%")
                End If

                If GroupByProducto Then .CommandText &=
                    "
 GROUP BY ps.producto_id "

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(command)
                Dim tabla As New DataTable
                da.Fill(tabla)
                Dim BlnCargaInicial = False
                CargarLista(tabla, rta, BlnCargaInicial)
            End With
            Return rta
        End Using
    End Function

    ''' <summary>
    ''' Counts stock rows whose latest movement is an INGRESO, grouped by product and deposit, on a
    ''' connection the caller owns. For example, a product with two rows in deposit 1 and one in
    ''' deposit 4 gives two results with cantidad 2 and 1. Every list or value argument may be
    ''' Nothing, empty or zero to skip its filter.
    ''' </summary>
    Public Shared Function FillListInventario(_Conexion As MySqlConnection, lstProdIds As List(Of Integer), lstDids As List(Of Integer), perteneceMarca As String, sucursal_id As Integer, propio As Boolean?) As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim rta As New List(Of producto_stk)
            With command
                ' The query is kept in four parts because later filters must add joins to fr after
                ' conditions were already written to wh. They are joined in the order sel, fr, wh,
                ' gr only at the end.
                Dim sel As String = ""
                Dim fr As String = ""
                Dim wh As String = ""
                Dim gr As String = ""
                sel = $" SELECT COUNT(ps.producto_id) as cantidad, {CAMPOS} FROM producto_stk ps" &
"
 JOIN producto p ON p.id=ps.producto_id
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    fr &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    fr &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    fr &=
                        " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If


                fr &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
"

                wh &= " WHERE me.efecto ='INGRESO' 
"

                ' Both id lists are Integers joined with String.Join, so no trailing comma needs
                ' trimming.
                If Not lstProdIds Is Nothing AndAlso lstProdIds.Any Then
                    Dim strProdids = String.Join(",", lstProdIds)
                    wh &= String.Format(" AND ps.producto_id IN ({0})", strProdids)
                End If

                If Not lstDids Is Nothing AndAlso lstDids.Any Then
                    Dim strDids = String.Join(",", lstDids)
                    wh &= String.Format(" AND m.deposito_id IN ({0})", strDids)
                End If

                ' The deposit and sector joins are needed only to reach sucursal_id, so they are
                ' added only when a branch is requested.
                If sucursal_id > 0 Then
                    fr &= " JOIN deposito d ON d.id=m.deposito_id"
                    fr &= " JOIN sector s ON s.id=d.sector_id"
                    wh &= " AND s.sucursal_id = ?sucursal_id"
                    .Parameters.AddWithValue("sucursal_id", sucursal_id)
                End If

                ' Each comma-separated part adds its own AND condition with parameters ?p0, ?p1,
                ' ..., so a brand must match every part. For example, "A,B" requires pertenece to
                ' contain both A and B.
                If Not String.IsNullOrWhiteSpace(perteneceMarca) Then
                    fr &= " JOIN marca ma ON ma.id=p.marca_id"
                    Dim cont As Integer = 0
                    Dim marcasPertenece As String() = perteneceMarca.Split(New Char() {","c})
                    For Each marcaPerteneceFor As String In marcasPertenece
                        wh &= String.Format(" AND ma.pertenece LIKE ?p{0}", cont)
                        .Parameters.AddWithValue(String.Format("p{0}", cont), "%" & marcaPerteneceFor & "%")
                        cont += 1
                    Next

                End If

                ' propio True keeps non-external products, False keeps external ones, and Nothing
                ' applies no filter. It tests p.externo, not m.propio.
                If propio.HasValue Then
                    If propio.Value Then
                        wh &= " AND NOT p.externo"
                    Else
                        wh &= " AND p.externo"
                    End If
                End If


                gr &= "
 GROUP BY ps.producto_id, m.deposito_id"
                .CommandText = sel & fr & wh & gr

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(command)
                Dim tabla As New DataTable
                da.Fill(tabla)
                Dim BlnCargaInicial = False
                CargarLista(tabla, rta, BlnCargaInicial)
            End With
            Return rta
        End Using
    End Function
'#######################################################################################
'#####STOCK CONTABILIZADO#########################################################
'#######################################################################################
    Public Shared Function FillStockListByLstRubro(lstRubroId As String, idSuc As Integer, Optional GroupByProducto As Boolean = True, Optional externo As Boolean? = False, Optional ByVal tipoSector As String = "VENTA", Optional ByVal ProveedorID As Integer = 0, Optional idDep As Integer = 0) As List(Of producto_stk)

        Using command As New MySqlCommand
            Dim rta As New List(Of producto_stk)
            With command
                .CommandText = " SELECT 1 as cantidad,"
                If GroupByProducto Then
                    .CommandText = " SELECT COUNT(ps.producto_id) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If
                .CommandText &= CAMPOS &
                    " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"

                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &=
                        " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If

                ' lstRubroId is not checked here as it is elsewhere, so the rubro IN clause is
                ' always present and an empty string becomes a single empty parameter.
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
 WHERE me.efecto ='INGRESO' AND p.rubro_id  IN (" & ParametrosIn(command, "rubro", lstRubroId.Split(","c)) & ") AND m.propio
"

                ' Only positive ids select one branch; zero or a negative value falls back to the
                ' full company list.
                If idSuc > 0 Then
                    .CommandText &= " AND su.id = ?idSuc"
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    .CommandText &= (" AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")")
                End If
                If idDep > 0 Then
                    .CommandText &= " AND d.id = ?idDep"
                    .Parameters.AddWithValue("idDep", idDep)
                End If
                If externo.HasValue Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If
                ' The sector type list reuses ParametrosIn with the prefix tipo, and its result
                ' replaces tipoSector, which is not used again afterwards. A blank value removes
                ' the sector type filter.
                If Not String.IsNullOrWhiteSpace(tipoSector) Then
                    tipoSector = ParametrosIn(command, "tipo", tipoSector.Split(","c))
                    .CommandText &= " AND se.tipo IN (" & tipoSector & ") "
                End If
                ' Keeps products that have at least one producto_calculo row for the given
                ' supplier.
                If ProveedorID > 0 Then
                    .CommandText &= " AND ps.producto_id IN (SELECT DISTINCT producto_id FROM producto_calculo WHERE proveedor_id=?proveedor_id)"
                    .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                End If

                If GroupByProducto Then .CommandText &=
                    "
 GROUP BY ps.producto_id "

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(command)
                Dim tabla As New DataTable
                da.Fill(tabla)
                Dim BlnCargaInicial = False
                CargarLista(tabla, rta, BlnCargaInicial)
            End With
            Return rta
        End Using
    End Function

    ''' <summary>
    ''' Lists own stock in the given categories whose latest movement is an EGRESO, excluding the
    ''' product ids in lstNoIdStk, always one row per product with cantidad 0. lstNoIdStk must not
    ''' be Nothing, because it is enumerated before any check.
    ''' </summary>
    Public Shared Function FillSinStockListByLstRubro(lstNoIdStk As List(Of Integer), lstRubroId As String, idSuc As Integer, Optional externo As Boolean? = False) As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim rta As New List(Of producto_stk)
            Dim lstNoIdStkStr As String = ""
            For Each stk_id As Integer In lstNoIdStk
                lstNoIdStkStr &= stk_id & ","
            Next
            ' An empty list becomes "0" so the NOT IN clause still has a value and remains valid
            ' SQL. For example, an empty list gives NOT IN (0), while 5 and 12 give NOT IN (5,12).
            If lstNoIdStk.Count > 0 Then
                lstNoIdStkStr = lstNoIdStkStr.Remove(lstNoIdStkStr.Length - 1)
            Else
                lstNoIdStkStr = "0"
            End If
            With command
                .CommandText = " SELECT 0 as cantidad,"
                .CommandText &= CAMPOS &
                    " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"

                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &=
                        " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If

                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
 WHERE me.efecto ='EGRESO' AND p.rubro_id  IN (" & ParametrosIn(command, "rubro", lstRubroId.Split(","c)) & ") AND m.propio AND ps.producto_id NOT IN (" & lstNoIdStkStr & ")
"

                ' Branch scope follows the same rule as FillStockListByLstRubro: a positive idSuc
                ' or else the company branch list.
                If idSuc > 0 Then
                    .CommandText &= " AND su.id = ?idSuc"
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                If externo.HasValue Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If

                ' The GROUP BY is unconditional here, so a product with several EGRESO rows still
                ' appears once.
                .CommandText &=
                    "
 GROUP BY ps.producto_id "

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(command)
                Dim tabla As New DataTable
                da.Fill(tabla)
                Dim BlnCargaInicial = False
                CargarLista(tabla, rta, BlnCargaInicial)

            End With
            Return rta
        End Using
    End Function

    ''' <summary>
    ''' Adds one parameter per value and returns their names for an IN list. For example, prefijo
    ''' "rubro" with "3","7" adds ?rubro0 = "3" and ?rubro1 = "7" and returns "?rubro0,?rubro1".
    ''' Names are numbered from the count of this call only, so each prefix is used at most once per
    ''' command in this class. Values stay strings and are not trimmed, and an empty source string
    ''' still yields one parameter.
    ''' </summary>
    Private Shared Function ParametrosIn(command As MySqlCommand, prefijo As String, valores As IEnumerable(Of String)) As String
        Dim nombres As New List(Of String)
        For Each valor As String In valores
            Dim nombre As String = "?" & prefijo & nombres.Count
            command.Parameters.AddWithValue(nombre, valor)
            nombres.Add(nombre)
        Next
        Return String.Join(",", nombres)
    End Function

End Class

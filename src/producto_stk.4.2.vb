' Builds and runs MySQL queries that list stock units (producto_stk) together with their product
' data. Each method returns a List(Of producto_stk) filled from a DataTable through CargarLista.
' Most queries follow the same path: select CAMPOS, find each unit's latest movement, join
' deposit, sector and branch, append optional filters, and optionally group by product so that
' cantidad becomes a count. Filter values are passed as command parameters. Comma-separated id
' strings go through ParametrosListaIn, while integer lists are joined straight into the SQL.
' Every method except FillListInventario runs on the session connection from ClsVariablesSesion.
Imports MySql.Data.MySqlClient

Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Lists products starting from the producto table, so products without any stock row are
    ''' included too, each with cantidad 0. Every filter argument is optional; an empty string, 0 or
    ''' Nothing leaves that filter out. Filters are ANDed together, and only products without baja
    ''' are returned.
    ''' </summary>
    Public Shared Function FillSinStkListByParameters(Optional ByVal marcaDesc As String = "", Optional ByVal cod_bar As String = "", Optional ByVal lstRubroId As String = "",
                                                      Optional ByVal cod_bar_proveedor As String = "", Optional list_idProd_not_in As List(Of Integer) = Nothing,
                                                      Optional ByVal ProductoID As Integer = 0,
                                                      Optional ByVal marca_id As Integer = 0,
                                                      Optional ByVal externo As Boolean? = False,
                                                      Optional ByVal Modelo As modelo = Nothing,
                                                      Optional lstMarcaId As String = "") As List(Of producto_stk)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of producto_stk)

            With cmd
                ' Because producto_stk is LEFT JOINed, ps.producto_id is NULL for products with no
                ' stock row; selecting p.id under the same alias keeps producto_id filled for
                ' every row.
                Dim ps_Campos As String = producto_stk.CAMPOS.Replace("ps.producto_id", "p.id as producto_id")
                .CommandText = " SELECT 0 as cantidad,"

                .CommandText &= ps_Campos & " FROM producto p
 JOIN marca m ON m.id=p.marca_id
 LEFT JOIN producto_stk ps ON p.id=ps.producto_id
"
                ' The model join is an inner JOIN, so when a model is given, only products linked
                ' to it in producto_modelo remain.
                If Not Modelo Is Nothing AndAlso Modelo.id > 0 Then
                    .CommandText &= " JOIN producto_modelo pm ON pm.producto_id = p.id AND pm.modelo_id=?modelo_id
"
                    .Parameters.AddWithValue("?modelo_id", Modelo.id)
                End If

                .CommandText &= " WHERE ISNULL(p.baja) "

                If ProductoID > 0 Then
                    .CommandText &= " AND p.id=?ProductoID"
                    .Parameters.AddWithValue("ProductoID", ProductoID)
                End If

                ' A single search text is matched against the brand name, the product description,
                ' any property value in propiedad_producto and the barcode. The parentheses reduce
                ' to four ORed conditions, so a match on any one of them keeps the product.
                If marcaDesc.Length > 0 Then
                    .CommandText &= " AND ((m.descripcion LIKE ?marca "
                    .CommandText &= " OR  p.descripcion LIKE ?descripcion"
                    .CommandText &= " OR p.id IN (SELECT pr.id FROM producto 
 pr JOIN propiedad_producto prpr on prpr.producto_id = pr.id 
 WHERE  prpr.valor like ?descripcion)) OR p.cod_bar  LIKE ?descripcion)"

                    .Parameters.AddWithValue("descripcion", "%" & marcaDesc & "%")
                    .Parameters.AddWithValue("marca", "%" & marcaDesc & "%")
                End If

                ' The two barcode arguments are compared with each other first. When they differ,
                ' each non-empty one filters its own column and both conditions must hold. When
                ' they are equal, the block below adds a single condition that matches either
                ' column.
                If cod_bar.Length > 0 And cod_bar_proveedor <> cod_bar Then
                    .CommandText &= " AND p.cod_bar  LIKE ?cod_bar "
                    .Parameters.AddWithValue("cod_bar", "%" & cod_bar & "%")
                End If

                If cod_bar_proveedor.Length > 0 And cod_bar_proveedor <> cod_bar Then
                    .CommandText &= " AND p.cod_bar_proveedor LIKE ?cod_bar_proveedor"
                    .Parameters.AddWithValue("cod_bar_proveedor", "%" & cod_bar_proveedor & "%")
                End If

                ' Example: cod_bar and cod_bar_proveedor both "779" adds only (p.cod_bar LIKE
                ' '%779%' OR p.cod_bar_proveedor LIKE '%779%'). When both are empty, no barcode
                ' filter is added.
                If cod_bar.Length > 0 And cod_bar_proveedor = cod_bar Then
                    .CommandText &= " AND (p.cod_bar LIKE ?cod_bar OR p.cod_bar_proveedor LIKE ?cod_bar)"
                    .Parameters.AddWithValue("cod_bar", "%" & cod_bar & "%")
                End If

                If lstRubroId.Length <> 0 Then
                    .CommandText &= " AND p.rubro_id  IN (" & ParametrosListaIn(cmd, "rubroId", lstRubroId) & ")"
                End If

                If marca_id > 0 Then
                    .CommandText &= " AND p.marca_id=?marca_id"
                    .Parameters.AddWithValue("?marca_id", marca_id)
                End If

                If lstMarcaId.Length <> 0 Then
                    .CommandText &= " AND p.marca_id  IN (" & ParametrosListaIn(cmd, "marcaIdLst", lstMarcaId) & ")"
                End If

                ' Ids are concatenated as integers into NOT IN, with the trailing comma removed;
                ' for example, {4, 9} becomes "4,9".
                If list_idProd_not_in IsNot Nothing AndAlso list_idProd_not_in.Count > 0 Then
                    Dim idslista As String = ""
                    For Each idp As Integer In list_idProd_not_in
                        idslista &= idp & ","
                    Next
                    If idslista.Length > 0 Then
                        idslista = idslista.Remove(idslista.Length - 1)
                    End If
                    .CommandText &= " AND p.id NOT IN (" & idslista & ")"
                End If

                ' The externo parameter is nullable and defaults to False, so by default only
                ' non-external products are listed. Passing Nothing removes the filter entirely.
                If externo IsNot Nothing Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If

                'group by producto_id
                .CommandText &= "
 GROUP BY p.id "
                ' The GROUP BY p.id appended above collapses the several producto_stk rows that
                ' the LEFT JOIN can produce for one product into a single row per product.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                ' Fill opens the connection if it is closed and closes it again afterwards; a
                ' connection that was already open is left open.
                da.Fill(dt)

                CargarLista(dt, lista, False)
            End With

            Return lista

        End Using

    End Function

    ''' <summary>
    ''' Lists stock units in the branch given by idSuc, or in all of the company's branches when
    ''' idSuc is 0, each judged by its latest movement. When GroupByProducto is set, there is one
    ''' row per product, and cantidad is the number of its units whose latest movement has the
    ''' INGRESO effect. Example: units with latest effects INGRESO, INGRESO and EGRESO give cantidad
    ''' 2. Otherwise, there is one row per unit with cantidad 1.
    ''' </summary>
    Public Shared Function FillListByCatalogo(ByVal GroupByProducto As Boolean, Optional ByVal ConStock As Boolean = False, Optional ByVal lstRubroId As String = "", Optional ByVal idSuc As Integer = 0) As List(Of producto_stk)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of producto_stk)

            With cmd
                If GroupByProducto Then
                    .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If

                .CommandText &= CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                ' There are two ways to pick each unit's latest movement. One reads the
                ' precomputed producto_stk_ultimo_mov table, with STRAIGHT_JOIN forcing MySQL to
                ' join in the written order. The other uses a correlated subquery taking the
                ' movement with the newest fechahora. Both paths must select the same movement for
                ' the results to agree.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
                End If

                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
"
                ' WHERE 1=1 lets every optional filter below start with AND, whichever of them are
                ' present.
                .CommandText &= " WHERE 1=1"

                If lstRubroId.Length <> 0 Then
                    .CommandText &= " AND p.rubro_id  IN (" & ParametrosListaIn(cmd, "rubroId", lstRubroId) & ")"
                End If

                If idSuc <> 0 Then
                    .CommandText &= " AND su.id = ?idSuc "
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    ' StringIdsSucursales is inserted directly as an IN list, so it must be a
                    ' non-empty comma-separated list of ids for the SQL to be valid.
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                ' With ConStock, units whose latest movement is not an INGRESO are dropped. The
                ' grouped SUM then equals the number of rows in each group.
                If ConStock Then
                    .CommandText &= " AND me.efecto='INGRESO' "
                End If
                If GroupByProducto Then
                    .CommandText &= "
 GROUP BY ps.producto_id "
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lista, False)
            End With

            Return lista

        End Using
    End Function

    ''' <summary>
    ''' Lists only units that are in stock: their latest movement must be an INGRESO and m.propio
    ''' must hold, and the product must not have baja. Because of this, the grouped SUM counts every
    ''' unit in each group. Sucursal, sector and deposit filters apply only when their id is
    ''' non-zero; blacklist removes products by id, and buscar is a free-text search.
    ''' </summary>
    Public Shared Function FillListByParametros(ByVal GroupByProducto As Boolean, Optional ByVal buscar As String = "", Optional ByVal idSucursal As Integer = 0, Optional ByVal idSector As Integer = 0, Optional ByVal idDeposito As Integer = 0, Optional ByVal blacklist As List(Of Integer) = Nothing) As List(Of producto_stk)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of producto_stk)

            With cmd
                If GroupByProducto Then
                    .CommandText = " SELECT SUM(IF(me.efecto ='INGRESO',1,0)) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If

                .CommandText &= CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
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

                ' m.propio is used as a boolean column, so only movements flagged as own stock
                ' pass.
                .CommandText &= " AND m.propio"

                If idSector <> 0 Then
                    .CommandText &= " AND se.id = ?idSector "
                    .Parameters.AddWithValue("idSector", idSector)
                End If

                If idDeposito <> 0 Then
                    .CommandText &= " AND d.id = ?idDeposito "
                    .Parameters.AddWithValue("idDeposito", idDeposito)
                End If


                If blacklist IsNot Nothing AndAlso blacklist.Count > 0 Then
                    Dim idslista As String = ""
                    For Each p_id As Integer In blacklist
                        idslista &= p_id & ","
                    Next
                    If idslista.Length > 0 Then
                        idslista = idslista.Remove(idslista.Length - 1)
                    End If
                    .CommandText &= " AND ps.producto_id NOT IN (" & idslista & ")"
                End If

                If buscar <> "" Then
                    ' Unlike FillSinStkListByParameters, the brand is matched on the p.marca
                    ' column instead of through the marca table. Both barcodes and the property
                    ' values are searched with the same pattern.
                    .CommandText &= " AND (p.marca LIKE ?detalle OR p.descripcion LIKE ?detalle OR p.cod_bar LIKE ?detalle OR p.cod_bar_proveedor LIKE ?detalle OR p.id IN (SELECT pr.id FROM producto 
 pr JOIN propiedad_producto prpr on prpr.producto_id = pr.id 
 WHERE  prpr.valor like ?detalle) )"
                    .Parameters.AddWithValue("detalle", "%" & buscar & "%")
                End If

                If GroupByProducto Then
                    .CommandText &= "
 GROUP BY ps.producto_id "
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lista, False)
            End With

            Return lista

        End Using
    End Function

    ''' <summary>
    ''' Counts in-stock units per product and per deposit on the connection the caller supplies. The
    ''' query is kept in three parts, joins in s, conditions in g and GROUP BY in h, so that a
    ''' filter can add its join to s and its condition to g in the same step; they are joined at the
    ''' end. Example: product 5 with two units in deposit 1 and one unit in deposit 2 gives two
    ''' rows, with cantidad 2 and 1.
    ''' </summary>
    Public Shared Function FillListInventario(_Conexion As MySqlConnection, lstProdIds As List(Of Integer), lstDids As List(Of Integer), perteneceMarca As String, sucursal_id As Integer, propio? As Boolean) As List(Of producto_stk)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of producto_stk)

            With cmd
                Dim s As String = ""
                Dim g As String = ""
                Dim h As String = ""

                s = String.Format(" SELECT COUNT(ps.producto_id) as cantidad, {0} FROM producto_stk ps", CAMPOS) & "
 JOIN producto p ON p.id=ps.producto_id
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    s &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                    s &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                Else
                    s &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
                End If

                s &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbNewLine
                g = " WHERE me.efecto ='INGRESO' " & vbNewLine

                ' Product and deposit ids are integers joined directly; Nothing or an empty list
                ' skips the filter.
                If lstProdIds IsNot Nothing AndAlso lstProdIds.Any Then
                    Dim pids As String = String.Join(",", lstProdIds)
                    g &= String.Format(" AND ps.producto_id IN ({0})", pids)
                End If

                If lstDids IsNot Nothing AndAlso lstDids.Any Then
                    Dim dids As String = String.Join(",", lstDids)
                    g &= String.Format(" AND m.deposito_id IN ({0})", dids)
                End If

                ' The deposit and sector joins are added only here, because the branch is only
                ' reachable through sector.sucursal_id.
                If sucursal_id > 0 Then
                    s &= " JOIN deposito d ON d.id=m.deposito_id"
                    s &= " JOIN sector s ON s.id=d.sector_id"
                    g &= " AND s.sucursal_id = ?sucursal_id"
                    .Parameters.AddWithValue("sucursal_id", sucursal_id)
                End If

                ' perteneceMarca is split on commas, and each piece becomes its own ANDed LIKE
                ' with parameters p0, p1 and so on. Example: "A,B" requires ma.pertenece to
                ' contain both A and B.
                If Not String.IsNullOrWhiteSpace(perteneceMarca) Then
                    s &= " JOIN marca ma ON ma.id=p.marca_id"
                    Dim i As Integer = 0
                    For Each marca As String In perteneceMarca.Split(","c)
                        g &= String.Format(" AND ma.pertenece LIKE ?p{0}", i)
                        .Parameters.AddWithValue(String.Format("p{0}", i), "%" & marca & "%")
                        i += 1
                    Next
                End If

                ' propio True keeps non-external products, False keeps external ones, and Nothing
                ' applies no filter.
                If propio IsNot Nothing Then
                    If propio Then
                        g &= " AND NOT p.externo"
                    Else
                        g &= " AND p.externo"
                    End If
                End If

                h = "
 GROUP BY ps.producto_id, m.deposito_id"
                .CommandText = s & g & h

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lista, False)
            End With

            Return lista
        End Using
    End Function


    ''' <summary>
    ''' Lists in-stock units (latest movement INGRESO and m.propio) of products whose rubro is in
    ''' the comma-separated lstRubroId. The rubro filter is always applied here. Deposit, external
    ''' flag, sector type and supplier narrow the result further. Grouping turns each product's rows
    ''' into one row with COUNT as cantidad.
    ''' </summary>
    Public Shared Function FillStockListByLstRubro(lstRubroId As String, idSuc As Integer, Optional ByVal GroupByProducto As Boolean = True, Optional ByVal externo? As Boolean = False, Optional ByVal tipoSector As String = "VENTA", Optional ProveedorID As Integer = 0, Optional ByVal idDep As Integer = 0) As List(Of producto_stk)
        Using cmd As New MySqlCommand
            Dim lista As New List(Of producto_stk)

            With cmd
                .CommandText = " SELECT 1 as cantidad,"

                ' This assignment replaces the one just above, so cantidad is
                ' COUNT(ps.producto_id) per product when grouping and 1 per unit otherwise.
                If GroupByProducto Then
                    .CommandText = " SELECT COUNT(ps.producto_id) as cantidad,"
                Else
                    .CommandText = " SELECT 1 as cantidad,"
                End If

                .CommandText &= CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
                End If

                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
 WHERE me.efecto ='INGRESO' AND p.rubro_id  IN (" & ParametrosListaIn(cmd, "rubroId", lstRubroId) & ") AND m.propio
"
                If idSuc > 0 Then
                    .CommandText &= " AND su.id = ?idSuc"
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                If idDep > 0 Then
                    .CommandText &= " AND d.id = ?idDep"
                    .Parameters.AddWithValue("idDep", idDep)
                End If


                If externo IsNot Nothing Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If

                ' tipoSector may hold several comma-separated types, each becoming a parameter.
                ' With the default "VENTA", only sectors of that type count, and a blank value
                ' removes the filter.
                If Not String.IsNullOrWhiteSpace(tipoSector) Then
                    tipoSector = ParametrosListaIn(cmd, "tipoSector", tipoSector)
                    .CommandText &= " AND se.tipo IN (" & tipoSector & ") "
                End If

                ' Keeps only products that appear in producto_calculo for the given supplier;
                ' DISTINCT avoids repeated ids in the subquery.
                If ProveedorID > 0 Then
                    .CommandText &= " AND ps.producto_id IN (SELECT DISTINCT producto_id FROM producto_calculo WHERE proveedor_id=?proveedor_id)"
                    .Parameters.AddWithValue("?proveedor_id", ProveedorID)
                End If


                If GroupByProducto Then
                    .CommandText &= "
 GROUP BY ps.producto_id "
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lista, False)

            End With

            Return lista

        End Using
    End Function

    ''' <summary>
    ''' Lists products in the given rubros whose units' latest movement is an EGRESO, with cantidad
    ''' 0 and one row per product. Products whose ids are in lstNoIdStk are excluded. For example,
    ''' passing the producto_id values returned by FillStockListByLstRubro leaves out products that
    ''' still have units in stock.
    ''' </summary>
    Public Shared Function FillSinStockListByLstRubro(lstNoIdStk As List(Of Integer), lstRubroId As String, idSuc As Integer, Optional ByVal externo? As Boolean = False) As List(Of producto_stk)

        Using cmd As New MySqlCommand
            Dim lista As New List(Of producto_stk)
            Dim lstnostk As String = ""
            ' lstNoIdStk must not be Nothing, since For Each over Nothing throws.
            For Each idps As Integer In lstNoIdStk
                lstnostk &= idps & ","
            Next
            If lstNoIdStk.Count > 0 Then
                lstnostk = lstnostk.Remove(lstnostk.Length - 1)
            Else
                ' An empty list becomes "0" so that NOT IN always gets at least one value; "NOT IN
                ' ()" is a MySQL syntax error.
                lstnostk = "0"
            End If

            With cmd
                .CommandText = " SELECT 0 as cantidad,"

                .CommandText &= CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbNewLine
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id" & vbNewLine
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbNewLine
                End If

                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
 WHERE me.efecto ='EGRESO' AND p.rubro_id  IN (" & ParametrosListaIn(cmd, "rubroId", lstRubroId) & ") AND m.propio AND ps.producto_id NOT IN (" & lstnostk & ")
"
                If idSuc > 0 Then
                    .CommandText &= " AND su.id = ?idSuc"
                    .Parameters.AddWithValue("idSuc", idSuc)
                Else
                    .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                End If

                If externo IsNot Nothing Then
                    .CommandText &= " AND p.externo=?externo"
                    .Parameters.AddWithValue("?externo", externo)
                End If

                'group by producto_id
                .CommandText &= "
 GROUP BY ps.producto_id "
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lista, False)

            End With

            Return lista

        End Using
    End Function

    ''' <summary>
    ''' Turns a comma-separated string into one parameter per item and returns the placeholder list
    ''' for an IN clause. Example: prefix "rubroId" with "3,7" adds rubroId0 = "3" and rubroId1 =
    ''' "7" and returns "?rubroId0,?rubroId1". Items are not trimmed, and their values are bound as
    ''' strings. Two calls on the same command need different prefixes, or parameter names would
    ''' repeat.
    ''' </summary>
    Private Shared Function ParametrosListaIn(cmd As MySqlCommand, prefijo As String, valores As String) As String
        Dim nombres As New List(Of String)
        Dim i As Integer = 0
        For Each valor As String In valores.Split(","c)
            nombres.Add("?" & prefijo & i)
            cmd.Parameters.AddWithValue(prefijo & i, valor)
            i += 1
        Next
        Return String.Join(",", nombres)
    End Function

End Class

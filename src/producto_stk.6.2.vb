' Extends producto_stk with shared queries that load stock units from MySQL, one shared price
' update, and an instance method that builds the unit's human code. Each query builds a SELECT
' from the shared column list CAMPOS joined with producto, fills a DataTable through a
' MySqlDataAdapter and passes it to CargarLista, which turns the rows into the returned list. Most
' queries use the session connection from ClsVariablesSesion.Instancia.getConn, while
' FillListByOrdenesCliente and UpdatePrecio take the caller's connection. Several queries find a
' unit's current movement either through producto_stk_ultimo_mov with STRAIGHT_JOIN or through a
' subquery that takes the newest movement by fechahora, depending on
' cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK. Methods whose main filter is a list of ids
' return an empty list without querying when that list is empty.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Among the methods here, only FillListByOrdenesCliente assigns this value; while it is
    ''' Nothing, Json.NET leaves it out of the serialized output.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property vUltimoIngreso As String


    ''' <summary>
    ''' Busca y llena la lista de Remitos detalle (modEntities.producto_stk) pertenecientes a un listado de ids de Remitos
    ''' </summary>
    ''' <param name="RemitoIDs">Lista de ids de Remito</param>
    ''' <param name="productoStkId">opcional. default 0 | Si > 0 filtra por remito_linea.producto_stk_id</param>
    ''' <returns></returns>
    ''' <remarks>Objetivo: Sirve para buscar los movimientos del Django, cada vez que viene algo nuevo, en ese caso, busca los movimientos asocidados a un remito</remarks>
    Public Shared Function FillListByRemitoIds(ByVal RemitoIDs As List(Of Integer), Optional productoId As Integer = 0, Optional productoStkId As Integer = 0) As List(Of producto_stk)
        ' The list is created before the count check, so an empty RemitoIDs returns an empty list
        ' without running a query.
        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            If RemitoIDs.Count > 0 Then
                ' The ids are joined as text, so {3,7} becomes "IN (3,7)". The inner join on
                ' remito_linea returns one row per matching line, so units that are on no line of
                ' these remitos are excluded.
                command.CommandText = $"SELECT {CAMPOS}
                        FROM
                            producto_stk ps
                        JOIN producto p ON p.id=ps.producto_id
                        JOIN remito_linea rl ON rl.producto_stk_id = ps.id
                        WHERE rl.remito_id IN ({String.Join(",", RemitoIDs.Select(Function(x) x.ToString))}) "
                ' Both optional filters are added with AND only when their value is above zero, so
                ' the default 0 means no filter; productoId is matched against the line's
                ' producto_id, not the unit's.
                If productoId > 0 Then
                    command.CommandText += " AND rl.producto_id = ?productoId"
                    command.Parameters.AddWithValue("?productoId", productoId)
                End If
                If productoStkId > 0 Then
                    command.CommandText += " AND rl.producto_stk_id = ?productoStkId"
                    command.Parameters.AddWithValue("?productoStkId", productoStkId)
                End If
                ' The connection is not opened here; the data adapter's Fill opens a closed
                ' connection for the read and closes it afterwards.
                command.Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(command)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End If
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Busca y llena la lista de "productos stock" a partir de una Lista de facturas '
    ''' Se usa tambien sobre clsExportar PrintFactura para uso general
    ''' </summary>
    ''' <param name="FacturaIds">Lista de ids de facturas</param>
    ''' <returns></returns>
    ''' <remarks>Fecha 20210331 Objetivo: Buscar productos stock a facturar asociadas a una remitos que se marcaron para facturar</remarks>
    Public Shared Function FillListByFacturaMarcacion(ByVal FacturaIds As List(Of Integer)) As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            Dim str As String = ""
            ' Builds the id list with a trailing comma, for example {10,11} gives "10,11,"; an
            ' empty FacturaIds leaves the string empty and the query is skipped.
            For Each facId As Integer In FacturaIds
                str &= CStr(facId) & ","
            Next
            If str.Length > 0 Then
                ' Drops the trailing comma, turning "10,11," into "10,11".
                str = str.Remove(str.Length - 1)
                With command
                    ' Units are linked to the invoice through producto_stk.factura_linea_id, so
                    ' only units already tied to a line of one of these facturas are returned.
                    .CommandText = $"Select {CAMPOS} FROM producto_stk ps
 JOIN producto p On p.id=ps.producto_id
 JOIN factura_linea fl On fl.id=ps.factura_linea_id
 WHERE fl.factura_id In({str})"
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    Dim da As New MySqlDataAdapter(command)
                    Dim tbl As New DataTable
                    da.Fill(tbl)
                    CargarLista(tbl, lst)
                End With
            End If

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Codigo humano configurado por usuario a nivel producto o propiedades
    ''' </summary>
    ''' <returns></returns>
    Public Function codigoHumano() As String
        ' The parameter defaults to "0"; only the exact value "1" switches to the user-configured
        ' code held by the product.
        If parametro.GetValor("CODIGO HUMANO CONFIGURADO", "0", "1=Si el código humano se configura por el usuario. 0=El código humano se toma automáticamente según las propiedades y rubros.", ClsEnumerados.Acceso.ALTO, "SISTEMA") = "1" Then
            Return Producto.codigoHumano()
        Else
            ' The generated code starts with the supplier code followed by the product part built
            ' by ArmarCodigoProducto.
            Dim codigo_humano As String = Proveedor.codigo & ArmarCodigoProducto(Producto)

            ' Rubros are visited in the order RubrosPadres yields them, with the unit's own Rubro
            ' appended last, so the values of ancestor rubros come first in the code.
            Dim lstRubros As List(Of rubro) = (From rub As rubro In Rubro.RubrosPadres).ToList
            lstRubros.Add(Rubro)

            For Each rubroActual As rubro In lstRubros
                'Agrego las propiedades del producto para cada rubro (rubros de producto y producto_stk, entonces no filtra por pertenencia)
                For Each prop As propiedad_producto_stk In (From ps As propiedad_producto_stk In Me.lst_PropiedadProducto_stk Where ps.Propiedad.rubro_id = rubroActual.id Order By ps.Propiedad.orden).ToList
                    ' Only properties marked codifica that belong to PRODUCTO_STK and are NUMERO
                    ' or TEXTO add their value, with no separator; supplier "PR", product part
                    ' "A1" and values "42" then "XL" give "PRA142XL".
                    If prop.Propiedad.codifica AndAlso prop.Propiedad.pertenece = "PRODUCTO_STK" AndAlso (prop.Propiedad.tipo = "NUMERO" Or prop.Propiedad.tipo = "TEXTO") Then
                        codigo_humano &= prop.valor
                    End If
                Next
            Next

            Return codigo_humano
        End If
    End Function

    ''' <summary>
    ''' Busca y llena la lista de producto_stk "Vigentes" segun un estado del movimiento
    ''' Vigentes=El ultimo movimiento dentro de la sucursal
    ''' </summary>
    ''' <param name="Estado">Estado de ingreso</param>
    ''' <param name="SucursalID">Id de la sucursal donde buscar</param>
    ''' <returns>Lista producto_stk</returns>
    ''' <remarks>Fecha: 20200518 Objetivo: Buscar el último movimiento de ingreso dentro de la sucursal, util para Despacho automático</remarks>
    Public Shared Function FillListByMovimientoEstado(ByVal Estado As movimiento_estado, ByVal SucursalID As Integer) As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            With command
                ' A unit is returned only when its latest movement has the given state and sits in
                ' a deposit whose sector belongs to the given sucursal.
                .CommandText = $"Select {CAMPOS} FROM producto_stk ps
"
                ' With the flag on, the latest movement comes from the producto_stk_ultimo_mov
                ' table, and STRAIGHT_JOIN makes MySQL join the tables in the order they are
                ' written.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText += " JOIN movimiento m ON um.movimiento_id=m.id
"

                Else
                    ' Without the flag, a correlated subquery picks, for each unit, the movement
                    ' with the newest fechahora.
                    .CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                ' The deposit, sector and sucursal joins are what limit the result to one branch.
                .CommandText += $" JOIN movimiento_estado Me On Me.id = m.movimiento_estado_id
 JOIN deposito d On m.deposito_id = d.id
 JOIN sector se On d.sector_id = se.id
 JOIN producto p On p.id=ps.producto_id
 WHERE Me.id =?estadoID And se.sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?estadoID", Estado.id)
                .Parameters.AddWithValue("?sucursal_id", SucursalID)
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(command)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With

            Return lst
        End Using
    End Function


    ''' <summary>
    ''' Despite the name, the ids are product ids; the method returns every unit of those products
    ''' whose latest movement is an INGRESO in a deposit of the session's current sucursal.
    ''' </summary>
    Public Shared Function BuscarUltimosProductoStockByIds(ProductoIds As List(Of Integer)) As List(Of producto_stk)

        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            If ProductoIds.Count > 0 Then
                Dim str As String = ""
                For Each prodId As Integer In ProductoIds
                    str &= CStr(prodId) & ","
                Next
                ' Removing the trailing comma is safe here because the count check guarantees at
                ' least one id.
                str = str.Remove(str.Length - 1)
                With command
                    .CommandText = $"Select {CAMPOS} FROM producto_stk ps
"
                    If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                        .CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                        .CommandText += " JOIN movimiento m ON um.movimiento_id=m.id
"

                    Else
                        .CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                    End If
                    .CommandText += " JOIN movimiento_estado me On me.id = m.movimiento_estado_id
"

                    .CommandText += $" JOIN deposito d On m.deposito_id = d.id
 JOIN sector se On d.sector_id = se.id
 JOIN producto p On p.id=ps.producto_id
 WHERE me.efecto ='INGRESO' AND se.sucursal_id = ?sucursal_id And p.id In({str}) "
                    ' The branch comes from the session, not from a parameter, so results depend
                    ' on the sucursal of the logged-in session.
                    .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim da As New MySqlDataAdapter(command)
                    Dim tbl As New DataTable
                    da.Fill(tbl)
                    CargarLista(tbl, lst)
                End With
            End If
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' This query always uses the correlated subquery, regardless of the STRAIGHT_JOIN setting. It
    ''' returns one unit of the product whose latest movement is an INGRESO in the given deposit,
    ''' skipping any id listed in blaklistProsStkIds.
    ''' </summary>
    Public Shared Function BuscarProductoEnStockDeposito(producto_id As Integer, deposito_id As Integer, blaklistProsStkIds As List(Of Integer)) As producto_stk
        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            Dim list_str As String = ""

            With command
                .CommandText = $"SELECT {CAMPOS} FROM producto_stk ps
 JOIN movimiento m On ps.id = m.producto_stk_id And m.id = (Select id FROM movimiento WHERE producto_stk_id = ps.id ORDER BY fechahora DESC LIMIT 1)
 JOIN deposito d On m.deposito_id = d.id
 JOIN producto p On p.id=ps.producto_id
 JOIN movimiento_estado Me On m.movimiento_estado_id = Me.id 
 WHERE p.id = ?producto_id And d.id = ?deposito_id And Me.efecto = 'INGRESO'"
                If blaklistProsStkIds.Count <> 0 Then
                    ' Passing back the ids already taken lets repeated calls pick a different unit
                    ' each time. With no ORDER BY, the query does not fix which matching unit
                    ' LIMIT 1 returns.
                    .CommandText += " AND ps.id NOT IN ( " & String.Join(",", blaklistProsStkIds.Select(Function(x) x)) + ") LIMIT 1"
                Else
                    .CommandText += " LIMIT 1"
                End If
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(command)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            ' When nothing matches, a new unfilled producto_stk is returned instead of Nothing, so
            ' callers must check the instance's fields rather than test for Nothing.
            If lst.Count > 0 Then
                Return lst.First
            Else
                Return New producto_stk
            End If
        End Using

    End Function

    ''' <summary>
    ''' Wraps the single deposit in a list and delegates to BuscarStockEnDepositos; a limit of zero
    ''' or less returns every matching unit.
    ''' </summary>
    Public Shared Function BuscarListaProductoEnStockDeposito(producto_id As Integer, deposito_id As Integer, limit As Integer) As List(Of producto_stk)
        Dim lst As New List(Of Integer)
        lst.Add(deposito_id)

        Return BuscarStockEnDepositos(producto_id, lst, limit)
    End Function
    ''' <summary>
    ''' Busca y llena la lista de modEntities.producto_stk (que resultaron último ingreso de la sucursal) de los productos de una Orden de compra
    ''' </summary>
    ''' <param name="cliente_id">Id del cliente</param>
    ''' <param name="_Conexion">Objeto conexion</param>
    ''' <returns>Lista de producto_stk</returns>
    ''' <remarks>Objetivo: Buscar los productos stock que pertenecen a una orden de compra ordenados de la último a la más vieja</remarks>
    Public Shared Function FillListByOrdenesCliente(ByVal cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
        ' GROUP BY ps.id yields each unit once, even when it appears in several client orders,
        ' with vUltimoIngreso holding the latest order date; rows are sorted newest first.
        Using commandd As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            With commandd
                'Buscamos las fechas de modificación para operaciones futuras que pudiera cambiar el ultimo ingreso
                .CommandText = $"Select 1 AS cantidad,{CAMPOS},MAX(o.fecha_hora) as vUltimoIngreso FROM producto_stk ps
 JOIN orden_producto_stk ops ON ops.producto_stk_id = ps.id AND ops.tipo='CLIENTE'
 JOIN orden o ON o.id=ops.orden_id
 JOIN producto p On p.id=ps.producto_id
 WHERE o.cliente_id=?cliente_id GROUP BY ps.id ORDER BY MAX(o.fecha_hora) DESC "
                ' The caller's connection is used here, so the caller controls its lifetime and
                ' any transaction on it.
                .Connection = _Conexion
                .Parameters.AddWithValue("?cliente_id", cliente_id)

                Dim da As New MySqlDataAdapter(commandd)
                Dim tbl As New DataTable
                Dim bandera As Boolean = False
                da.Fill(tbl)
                CargarLista(tbl, lst, bandera)


                ' A second pass copies vUltimoIngreso from each row to the list item with the same
                ' id; rows with no matching item are skipped.
                For Each dr As DataRow In tbl.Rows
                    Dim prodstk As producto_stk = lst.Find(Function(ps) ps.id = dr("id"))
                    If prodstk IsNot Nothing Then
                        ' A NULL date is stored as "0", so a unit whose orders have no fecha_hora
                        ' gets vUltimoIngreso = "0" instead of Nothing.
                        If Not dr("vUltimoIngreso") Is System.DBNull.Value Then
                            prodstk.vUltimoIngreso = CStr(dr("vUltimoIngreso"))
                        Else
                            prodstk.vUltimoIngreso = CStr(0)
                        End If
                    End If
                Next
            End With

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Returns units of the product whose latest movement is an INGRESO in any of the given
    ''' deposits; an empty deposit list returns an empty list without querying.
    ''' </summary>
    Public Shared Function BuscarStockEnDepositos(producto_id As Integer, lstDepositoIds As List(Of Integer), limit As Integer) As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            If lstDepositoIds.Any Then
                ' The ids are joined as text, so {4,9} becomes "4,9".
                Dim listDepositosStr As String = String.Join(",", lstDepositoIds)
                With command
                    .CommandText = $"SELECT 1 AS cantidad,{CAMPOS} FROM producto_stk ps
"
                    If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                        .CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                        .CommandText += " JOIN movimiento m ON um.movimiento_id=m.id
"

                    Else
                        .CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                    End If
                    .CommandText += $" JOIN deposito d On m.deposito_id = d.id
 JOIN producto p On p.id=ps.producto_id
 JOIN movimiento_estado  Me On m.movimiento_estado_id=Me.id 
 WHERE p.id = ?producto_id And d.id IN ({listDepositosStr}) And Me.efecto='INGRESO'
"
                    ' The WHERE text ends with a newline, so LIMIT can be appended directly. The
                    ' limit is added only when it is above zero, so 0 or a negative value returns
                    ' all rows.
                    If limit > 0 Then
                        .CommandText += "LIMIT ?limit "
                        .Parameters.AddWithValue("?limit", limit)
                    End If
                    .Parameters.AddWithValue("?producto_id", producto_id)
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim da As New MySqlDataAdapter(command)
                    Dim tbl As New DataTable
                    da.Fill(tbl)
                    CargarLista(tbl, lst)
                End With
            End If
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Sets the price of every unsold unit of the product. When no transaction is passed, the
    ''' method opens its own and commits or rolls it back; a caller-supplied transaction is left for
    ''' the caller to finish.
    ''' </summary>
    Public Shared Function UpdatePrecio(ByVal precio As Decimal, ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter
        Dim myTrans As MySqlTransaction
        Using updCommand As New MySqlCommand
            ' The connection is opened if needed and left open afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction
            Else
                myTrans = _tran
            End If
            'Cargo los datos y los parametros
            updCommand.Transaction = myTrans
            updCommand.Connection = _Conexion

            Try
                updCommand.CommandText = "UPDATE producto_stk Set precio=?precio WHERE producto_id=?producto_id And Not vendido"
                updCommand.Parameters.AddWithValue("?precio", precio)
                updCommand.Parameters.AddWithValue("?producto_id", producto_id)
                updCommand.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch objException As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                ' Any failure is rethrown as a plain Exception that carries only the original
                ' message, so the method either returns True or throws and never returns False.
                Throw New Exception(objException.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Returns every unit with any movement on the remito, whatever its latest movement is; a unit
    ''' with several movements on that remito comes back once per movement row.
    ''' </summary>
    Public Shared Function FillListByMovimientosDeRemito(remito_id As Integer) As List(Of producto_stk)
        Using command As New MySqlCommand
            Dim lst As New List(Of producto_stk)

            With command
                .CommandText = $"SELECT {CAMPOS} FROM producto_stk ps
JOIN movimiento m On ps.id = m.producto_stk_id 
 JOIN producto p On p.id=ps.producto_id
WHERE m.remito_id=?remito_id"
                .Parameters.AddWithValue("?remito_id", remito_id)
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim da As New MySqlDataAdapter(command)
                Dim tbl As New DataTable
                da.Fill(tbl)
                CargarLista(tbl, lst)
            End With
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Busca y llena la lista de modEntities.producto_stk de un listado de rubros
    ''' </summary>
    ''' <param name="lstRubros">Lista de rubros</param>
    ''' <returns></returns>
    ''' <remarks>Fecha 20220430 Objetivo: Búsqeuda y retorno de lista de productos</remarks>
    Public Shared Function FillListStockDisponibleByRubros(lstRubros As List(Of rubro), agruparPorProducto As Boolean, agruparPorSucursal As Boolean) As List(Of producto_stk)
        ' An empty rubro list returns a new empty list without querying.
        If lstRubros.Count > 0 Then
            Using command As New MySqlCommand
                Dim lst As New List(Of producto_stk)
                Dim str As String = String.Join(",", lstRubros.Select(Function(x) x.id))

                With command
                    .CommandText &= vbNewLine
                    ' With grouping, cantidad counts the units of each product, and of each
                    ' product per sucursal when agruparPorSucursal is set. Without grouping, each
                    ' unit is its own row with cantidad 1.
                    If agruparPorProducto Then
                        .CommandText &= " SELECT COUNT(ps.producto_id) AS cantidad, "
                    Else
                        .CommandText &= " SELECT 1 AS cantidad, "
                    End If
                    .CommandText &= $"{CAMPOS}
FROM producto_stk ps INNER JOIN producto p ON p.id=ps.producto_id 
                     INNER JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id 
                                                                                    FROM movimiento 
                                                                                     WHERE producto_stk_id = ps.id 
                                                                                     ORDER BY fechahora DESC 
                                                                                     LIMIT 1)
                     INNER JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
                     INNER JOIN deposito d ON m.deposito_id = d.id
                     INNER JOIN sector se ON d.sector_id = se.id
                     INNER JOIN sucursal su ON se.sucursal_id = su.id
WHERE me.efecto = 'INGRESO' AND m.propio AND p.rubro_id  IN ({str}) 
"
                    ' agruparPorSucursal only matters when agruparPorProducto is set. Three units
                    ' of one product in branch A and two in branch B give rows with cantidad 3 and
                    ' 2, or a single row with cantidad 5 when grouping by product alone.
                    If agruparPorProducto Then
                        .CommandText &= "GROUP BY ps.producto_id"
                        If agruparPorSucursal Then
                            .CommandText &= ", su.id 
"
                        End If
                    End If
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim da As New MySqlDataAdapter(command)
                    Dim tbl As New DataTable
                    da.Fill(tbl)
                    CargarLista(tbl, lst)
                End With

                Return lst
            End Using
        End If
        Return New List(Of producto_stk)

    End Function
    ''' <summary>
    ''' Busca y llena la lista de modEntities.producto_stk de un listado de marcas
    ''' </summary>
    ''' <param name="lstMarca">Lista de marcas</param>
    ''' <returns></returns>
    ''' <remarks>Fecha 20220420 Objetivo: Búsqeuda y retorno de lista de productos por marcas</remarks>
    Public Shared Function FillListStockDisponibleByMarcas(lstMarca As List(Of marca), agruparPorProducto As Boolean, agruparPorSucursal As Boolean) As List(Of producto_stk)
        ' Same as FillListStockDisponibleByRubros, but filtered on p.marca_id, and an empty marca
        ' list returns an empty list without querying.
        If lstMarca.Count > 0 Then
            Using command As New MySqlCommand
                Dim lst As New List(Of producto_stk)
                Dim str As String = ""
                For Each marcaID As marca In lstMarca
                    str &= CStr(marcaID.id) & ","
                Next
                ' Count here counts the characters of the string, so this removes the trailing
                ' comma, turning "2,5," into "2,5".
                str = str.Remove(str.Count - 1)

                With command
                    .CommandText &= vbNewLine
                    If agruparPorProducto Then
                        .CommandText &= " SELECT COUNT(ps.producto_id) AS cantidad, "
                    Else
                        .CommandText &= " SELECT 1 AS cantidad, "
                    End If
                    .CommandText &= $"{CAMPOS}
FROM producto_stk ps INNER JOIN producto p ON p.id=ps.producto_id 
                     INNER JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id 
                                                                                    FROM movimiento 
                                                                                     WHERE producto_stk_id = ps.id 
                                                                                     ORDER BY fechahora DESC 
                                                                                     LIMIT 1)
                     INNER JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
                     INNER JOIN deposito d ON m.deposito_id = d.id
                     INNER JOIN sector se ON d.sector_id = se.id
                     INNER JOIN sucursal su ON se.sucursal_id = su.id
WHERE me.efecto = 'INGRESO' AND m.propio AND p.marca_id  IN ({str}) 
"
                    If agruparPorProducto Then
                        ' The leading newline keeps GROUP BY apart from the text of the WHERE
                        ' clause.
                        .CommandText &= "
GROUP BY ps.producto_id"
                        If agruparPorSucursal Then
                            .CommandText &= ", su.id 
"
                        End If
                    End If
                    .Connection = ClsVariablesSesion.Instancia.getConn

                    Dim da As New MySqlDataAdapter(command)
                    Dim tbl As New DataTable
                    da.Fill(tbl)
                    CargarLista(tbl, lst)
                End With

                Return lst
            End Using
        End If
        Return New List(Of producto_stk)

    End Function
End Class

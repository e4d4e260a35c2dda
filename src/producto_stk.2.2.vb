' Loads stock items from MySQL and reports their stock state. An item is in stock when its most
' recent movement, by fechahora, has a state whose efecto is 'INGRESO'. isStockSistema,
' FillByproducto_stk_Remito and GetStockCantidadBulk all test this rule. The first two find the
' latest movement through producto_stk_ultimo_mov or through a correlated subquery, depending on
' cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK. Query rows are copied into objects by
' CargarFila, and FillListByParameters turns product-level filters into product ids before
' delegating to the overload that takes an id list.
Imports System.Text
Imports System.ComponentModel

Partial Public Class producto_stk
   Inherits producto

   ''' <summary>
   ''' True when this item's latest movement has an 'INGRESO' state; every read runs a query on the
   ''' session connection, so reading it in a loop costs one round trip per read.
   ''' </summary>
   Public ReadOnly Property isStockSistema As Boolean
       Get
           Using objCMD As New MySql.Data.MySqlClient.MySqlCommand
               With objCMD
                   .CommandText += "SELECT COUNT(*) FROM producto_stk ps" & vbCrLf
                   ' Both branches join only the item's latest movement: the flag path reads it
                   ' from producto_stk_ultimo_mov, with STRAIGHT_JOIN making MySQL join in the
                   ' written order, while the other path picks it with a subquery ordering
                   ' movements by fechahora descending.
                   If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                       .CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
                       .CommandText += " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
                   Else
                       .CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
                   End If
                   .CommandText += " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
                   .CommandText += " WHERE me.efecto ='INGRESO' AND ps.id=?id "
                   .Parameters.AddWithValue("?id", id)
                   .Connection = ClsVariablesSesion.Instancia.getConn
                   ' Any count above zero means the item is in stock; zero, including when id
                   ' matches no item, gives False.
                   If .ExecuteScalar() > 0 Then
                       Return True
                   End If
               End With
           End Using
           Return False
       End Get
   End Property

   ''' <summary>
   ''' Copies a query row into O; the row must hold every column read below, or the DataRow indexer
   ''' throws.
   ''' </summary>
   Public Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stk, Optional ByRef cargarAlarmados As Boolean = False)
       ' The fresh producto goes to Me's Producto, while the column values below go into O, which
       ' FillByproducto_stk_Remito passes as Me.
       Producto = New producto()
       ' The product columns of the row are loaded both into O and into the new Producto object.
       producto.CargarFila(Fila, O)
       producto.CargarFila(Fila, Producto)
       ' A DBNull becomes Nothing, which for a value-type property stores its default value rather
       ' than a null.
       If Fila("producto_stk_id") IsNot System.DBNull.Value Then O.id = Fila("producto_stk_id") Else O.id = Nothing
       If Fila("costo") IsNot System.DBNull.Value Then O.costo = Fila("costo") Else O.costo = Nothing
       If Fila("precio") IsNot System.DBNull.Value Then O.precio = Fila("precio") Else O.precio = Nothing
       If Fila("utilidad") IsNot System.DBNull.Value Then O.utilidad = Fila("utilidad") Else O.utilidad = Nothing
       If Fila("vendido") IsNot System.DBNull.Value Then O.vendido = Fila("vendido") Else O.vendido = Nothing
       If Fila("conciliado") IsNot System.DBNull.Value Then O.conciliado = Fila("conciliado") Else O.conciliado = Nothing
       If Fila("suntuario") IsNot System.DBNull.Value Then O.suntuario = Fila("suntuario") Else O.suntuario = Nothing
       If Fila("producto_id") IsNot System.DBNull.Value Then O.producto_id = Fila("producto_id") Else O.producto_id = Nothing
       If Fila("factura_linea_id") IsNot System.DBNull.Value Then O.factura_linea_id = Fila("factura_linea_id") Else O.factura_linea_id = Nothing
       If Fila("proveedor_id") IsNot System.DBNull.Value Then O.proveedor_id = Fila("proveedor_id") Else O.proveedor_id = Nothing
       If Fila("iva") IsNot System.DBNull.Value Then O.iva = Fila("iva") Else O.iva = Nothing

       ' cantidad is optional: it is read only when the query returned a column of that name, and
       ' a null leaves O.cantidad as it was.
       If (From c In Fila.Table.Columns Select CType(c, DataColumn)).Where(Function(c) c.ColumnName = "cantidad").ToList.Count > 0 Then
           If Fila("cantidad") IsNot System.DBNull.Value Then
               O.cantidad = Fila("cantidad")
           End If
       End If
       ' These two columns exist only in queries that compute alarm data, so True must be passed
       ' only with such rows; nulls leave the current values unchanged.
       If cargarAlarmados Then
           If Fila("vDias_alarma") IsNot System.DBNull.Value Then O.vDias_alarma = Fila("vDias_alarma")
           If Fila("vHorasExcedidasAlarma") IsNot System.DBNull.Value Then O.vHorasExcedidasAlarma = Fila("vHorasExcedidasAlarma")
       End If

   End Sub


   ''' <summary>
   ''' Returns the stock items linked to the order through orden_producto_u, each row turned into an
   ''' object by CargarLista; an order with no items gives an empty list. It uses the caller's
   ''' connection, not the session one.
   ''' </summary>
   Public Shared Function FillListByOrden(orden_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stk)
       Using objCMD As New MySql.Data.MySqlClient.MySqlCommand
           Dim lst As New List(Of producto_stk)
           With objCMD
               .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps" & vbCrLf
               .CommandText += "JOIN producto p ON p.id=ps.producto_id" & vbCrLf
               .CommandText += " JOIN orden_producto_u opu ON ps.id = opu.producto_stk_id " & vbCrLf
               .CommandText += "WHERE opu.orden_id = ?orden_id "
               .Parameters.AddWithValue("?orden_id", orden_id)
               .Connection = _Conexion
               Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(objCMD)
               Dim dt As New DataTable
               da.Fill(dt)
               CargarLista(dt, lst)
           End With
           Return lst
       End Using
   End Function

   ''' <summary>
   ''' Looks for a stock item of this object's producto_id that is in stock in the session's
   ''' sucursal with an owned movement (m.propio = 1), and loads it into Me.
   ''' </summary>
   Function FillByproducto_stk_Remito() As Boolean

       Using objCMD As New MySql.Data.MySqlClient.MySqlCommand

           With objCMD
               .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps" & vbCrLf
               .CommandText += " JOIN producto p ON p.id=ps.producto_id" & vbCrLf
               If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                   .CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
                   .CommandText += " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
               Else
                   .CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
               End If

               .CommandText += " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf
               ' The deposit, sector and sucursal joins tie the latest movement's deposit to a
               ' branch, so it can be filtered by the session's sucursal.
               .CommandText += " JOIN deposito d ON m.deposito_id = d.id" & vbCrLf
               .CommandText += " JOIN sector se ON d.sector_id = se.id" & vbCrLf
               .CommandText += " JOIN sucursal su ON se.sucursal_id = su.id" & vbCrLf
               .CommandText += " WHERE su.id = ?idSuc AND me.efecto ='INGRESO'"
               ' GROUP BY ps.id keeps one row per item; there is no ORDER BY, so which item is
               ' loaded when several qualify is not fixed.
               .CommandText += "AND producto_id = ?producto_id AND m.propio = 1 GROUP BY ps.id"

               .Connection = ClsVariablesSesion.Instancia.getConn
               .Parameters.AddWithValue("producto_id", producto_id)
               .Parameters.AddWithValue("idSuc", ClsVariablesSesion.Instancia.Sucursal.id)

               .Connection = ClsVariablesSesion.Instancia.getConn

               Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(objCMD)
               Dim dt As New DataTable
               da.Fill(dt)
               ' Only the first row is used; on False, Me's fields are left unchanged.
               If dt.Rows.Count > 0 Then
                   CargarFila(dt.Rows(0), Me)
                   Return True
               Else
                   Return False
               End If

           End With

       End Using
   End Function

   ''' <summary>
   ''' Counts in-stock items per product and deposit in one query, returning a dictionary keyed
   ''' "productoId|depositoId".
   ''' </summary>
   Public Shared Function GetStockCantidadBulk(conn As MySql.Data.MySqlClient.MySqlConnection, productoIds As List(Of Integer), depositoIds As List(Of Integer), Optional propio As Boolean = True, Optional idSucursal As Integer = 0, Optional IncluirSinStock As Boolean = False) As Dictionary(Of String, Decimal)
       Dim resultado As New Dictionary(Of String, Decimal)
       ' Empty or missing id lists return an empty dictionary without touching the database, since
       ' an empty IN () list would be invalid SQL.
       If productoIds Is Nothing OrElse productoIds.Count = 0 Then Return resultado
       If depositoIds Is Nothing OrElse depositoIds.Count = 0 Then Return resultado

       Dim sql As New StringBuilder
       sql.AppendLine("SELECT ps.producto_id, m.deposito_id,")
       ' Only each item's latest movement is taken: the item counts as one unit in that
       ' movement's deposit when its state's efecto is 'INGRESO', and as zero otherwise.
       sql.AppendLine("SUM(CASE WHEN me.efecto='INGRESO' THEN 1 ELSE 0 END) AS cantidad")
       sql.AppendLine("FROM producto_stk ps")
       sql.AppendLine("JOIN movimiento m ON m.producto_stk_id = ps.id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)")
       sql.AppendLine("JOIN movimiento_estado me ON me.id = m.movimiento_estado_id")
       sql.AppendLine("JOIN deposito d ON d.id = m.deposito_id")
       sql.AppendLine("JOIN sector se ON se.id = d.sector_id")
       sql.AppendLine("JOIN sucursal su ON su.id = se.sucursal_id")
       ' The ids are Integers, so joining them yields only digits and commas: {3, 7} gives "IN
       ' (3,7)". The deposit filter tests the latest movement's deposit, so an item whose latest
       ' movement went elsewhere is not counted for any listed deposit.
       sql.AppendLine("WHERE ps.producto_id IN (" & String.Join(",", productoIds) & ")")
       sql.AppendLine("AND m.deposito_id IN (" & String.Join(",", depositoIds) & ")")

       ' An idSucursal of 0 or less means all branches; propio False also counts movements that
       ' are not owned.
       If idSucursal > 0 Then sql.AppendLine("AND su.id = @idSucursal")
       If propio Then sql.AppendLine("AND m.propio = 1")

       sql.AppendLine("GROUP BY ps.producto_id, m.deposito_id")

       Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql.ToString(), conn)
           If idSucursal > 0 Then cmd.Parameters.AddWithValue("@idSucursal", idSucursal)

           Using reader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
               While reader.Read()
                   ' Example: product 12 with three items whose latest movements are in deposit 4,
                   ' two of them 'INGRESO', gives key "12|4" with 2. A pair whose items all have a
                   ' non-'INGRESO' latest state still appears with 0, while a pair with no items
                   ' is absent, so callers must treat a missing key as zero.
                   Dim key = reader.GetInt32("producto_id") & "|" & reader.GetInt32("deposito_id")
                   resultado(key) = reader.GetDecimal("cantidad")
               End While
           End Using
       End Using

       Return resultado
   End Function
   ''' <summary>
   ''' Takes product-level filters as text, resolves them to product ids through
   ''' producto.FillListByFilter, then hands the ids and the stock-level filters to the overload
   ''' whose second argument is a List(Of Integer).
   ''' </summary>
   Shared Function FillListByParameters(GroupByProducto As Boolean, Optional list_id_not_in As String = "", Optional marcaDesc As String = "", Optional cod_bar As String = "",
                                        Optional lstRubroId As String = "", Optional cod_bar_proveedor As String = "",
                                        Optional idSuc As Integer = 0,
                                        Optional idSector As Integer = 0,
                                        Optional idDeposito As Integer = 0,
                                        Optional propio As Boolean = True,
                                        Optional ProveedorID As Integer = 0,
                                        Optional detalle As String = "",
                                        Optional IncluirSinStock As Boolean = False,
                                        Optional soloSucursalConciliadas As Boolean = False,
                                        Optional ByVal list_idProd_NOT_IN As List(Of Integer) = Nothing,
                                        Optional tipoSector As String = "",
                                        Optional ProductoID As Integer = 0,
                                        Optional marca_id As Integer = Nothing,
                                        Optional ByVal list_idProd_IN As List(Of Integer) = Nothing,
                                        Optional externo As Nullable(Of Boolean) = False,
                                        Optional Modelo As modelo = Nothing,
                                        Optional agruparPorDeposito As Boolean = False,
                                        Optional lst_FiltroPropiedadValor As List(Of propiedad_valor) = Nothing,
                                        Optional actualizadosAntesDe As Date = Nothing,
                                        Optional actualizadosDespuesDe As Date = Nothing,
                                        Optional mostrarSoloAlarmados As Boolean = False,
                                        Optional grupoDeposito As Integer = 0,
                                        Optional ByVal codigoExacto As Boolean = False,
                                        Optional ByVal stockMin As Decimal = 0,
                                        Optional ByVal lstSectorIds As List(Of Integer) = Nothing,
                                        Optional ByVal lstDepositosIds As List(Of Integer) = Nothing) As List(Of producto_stk)
       ' marcaDesc is used only as the search text when detalle is blank.
       If detalle.Trim.Length = 0 Then detalle = marcaDesc
       Dim in_id_not_in = ""
       If Not IsNothing(list_idProd_NOT_IN) Then
           ' Example: {4, 9} becomes "4,9", passed to FillListByFilter as the products to exclude.
           in_id_not_in = String.Join(",", list_idProd_NOT_IN.Select(Function(x) x))
       End If

       ' Any product-level filter, including a Modelo with a positive id or a date other than
       ' Nothing (Date.MinValue), triggers the product lookup first.
       If detalle.Length > 0 OrElse cod_bar.Length > 0 OrElse cod_bar_proveedor.Length > 0 OrElse in_id_not_in.Length > 0 OrElse lstRubroId.Length > 0 OrElse marca_id > 0 OrElse (Not IsNothing(Modelo) AndAlso Modelo.id > 0) OrElse actualizadosAntesDe <> Nothing OrElse actualizadosDespuesDe <> Nothing Then
           Dim lstProducto = modEntities.producto.FillListByFilter(ClsVariablesSesion.Instancia.getConn, detalle, cod_bar, cod_bar_proveedor, 0, in_id_not_in, Nothing, lstRubroId, 0, marca_id, False, 0, codigoExacto, False, lst_FiltroPropiedadValor, actualizadosAntesDe, externo, Modelo, actualizadosDespuesDe)
           If lstProducto.Count > 0 Then
               ' The ids are de-duplicated; detalle, the property-value filters and the dates go
               ' as empty or Nothing here because FillListByFilter has already applied them.
               Return FillListByParameters(GroupByProducto, lstProducto.Select(Function(p) p.id).Distinct.ToList, list_id_not_in, idSuc, idSector, idDeposito, propio, ProveedorID, String.Empty, IncluirSinStock, soloSucursalConciliadas,
                                       list_idProd_NOT_IN, tipoSector, ProductoID, marca_id, list_idProd_IN, externo, Modelo, agruparPorDeposito, Nothing, Nothing, Nothing, mostrarSoloAlarmados, grupoDeposito, stockMin, lstSectorIds, lstDepositosIds)
           Else
               ' No product matched the filters, so the stock query is skipped and an empty list
               ' is returned.
               Return New List(Of producto_stk)
           End If

       Else
           ' No product filter was given, so an empty id list is passed along with the caller's
           ' stockMin.
           Return FillListByParameters(GroupByProducto, New List(Of Integer), list_id_not_in, idSuc, idSector, idDeposito, propio, ProveedorID, detalle, IncluirSinStock, soloSucursalConciliadas,
                                       list_idProd_NOT_IN, tipoSector, ProductoID, marca_id, list_idProd_IN, externo, IIf(Modelo IsNot Nothing, Modelo, Nothing), agruparPorDeposito, Nothing, Nothing, Nothing, mostrarSoloAlarmados, grupoDeposito, stockMin, lstSectorIds, lstDepositosIds)
       End If

   End Function


End Class

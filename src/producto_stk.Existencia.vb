' Answers stock questions about individual stock items of this producto_stk class, judging each
' item only by its latest movement (newest fechahora) and that movement's movimiento_estado
' efecto. An item is in stock when that efecto is INGRESO, and counts as out in a remito when it
' is EGRESO and carries that remito. When cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK is
' set, several queries read the latest movement from producto_stk_ultimo_mov instead of a
' correlated subquery. Rows become objects through CargarFila, which turns nulls into zeros. Most
' methods use the session connection from ClsVariablesSesion.Instancia; FillListByOrden and
' GetStockCantidadBulk use the connection passed to them.
Imports System.Text
Imports MySql.Data.MySqlClient

Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' True only when this item's newest movement is an EGRESO tied to remito_id. If the item left
    ''' in that remito and then moved again, the newest movement is a different one, so the result
    ''' is False.
    ''' </summary>
    Public ReadOnly Property EstaEnRemito(remito_id As Integer) As Boolean
        Get
            Using cmd As New MySqlCommand
                ' The inner SELECT keeps only one movimiento per item, the one with the greatest
                ' fechahora, so older movements of the item are never counted.
                cmd.CommandText += "SELECT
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
                cmd.Parameters.AddWithValue("?id", Me.id)
                cmd.Parameters.AddWithValue("?remito_id", remito_id)
                cmd.Connection = ClsVariablesSesion.Instancia.getConn

                ' nro is typed Object, so the comparison below is resolved at run time against the
                ' boxed COUNT(*) value.
                Dim nro = cmd.ExecuteScalar

                If nro > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Get
    End Property

    ''' <summary>
    ''' True when this item's newest movement is an INGRESO, in any deposit or branch.
    ''' </summary>
    Public ReadOnly Property isStockSistema() As Boolean
        Get
            Using cmd As New MySqlCommand
                cmd.CommandText += "SELECT COUNT(*) FROM producto_stk ps
"
                ' Both branches join exactly one movement per item. The first reads it from
                ' producto_stk_ultimo_mov and uses STRAIGHT_JOIN so MySQL joins the tables in the
                ' written order. The second finds it with a subquery ordered by fechahora.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    cmd.CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    cmd.CommandText += " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    cmd.CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                cmd.CommandText += " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 WHERE me.efecto ='INGRESO' AND ps.id=?id "

                cmd.Parameters.AddWithValue("?id", Me.id)
                cmd.Connection = ClsVariablesSesion.Instancia.getConn

                Dim nro = cmd.ExecuteScalar

                If nro > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Get
    End Property

#Region "Overrides"

    ''' <summary>
    ''' Fills O from a row that holds both producto and producto_stk columns. Me.Producto gets a
    ''' fresh producto loaded from the same row. FillByproducto_stk_Remito passes Me as O, so in
    ''' that call both targets live on the same object.
    ''' </summary>
    Public Overloads Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stk, Optional ByRef cargarAlarmados As Boolean = False)
        Me.Producto = New producto

        ' Loads the inherited producto fields into O first. The stock fields assigned after this
        ' line then keep their own values, including id from producto_stk_id.
        producto.CargarFila(Fila, O)

        producto.CargarFila(Fila, Me.Producto) 'esto va a cargar el producto que es el padre de producto_Stk

        If Fila("producto_stk_id") IsNot DBNull.Value Then
            O.id = Fila("producto_stk_id")
        Else
            O.id = 0
        End If

        If Fila("costo") IsNot DBNull.Value Then
            O.costo = Fila("costo")
        Else
            O.costo = 0
        End If

        If Fila("precio") IsNot DBNull.Value Then
            O.precio = Fila("precio")
        Else
            O.precio = 0
        End If

        If Fila("utilidad") IsNot DBNull.Value Then
            O.utilidad = Fila("utilidad")
        Else
            O.utilidad = 0
        End If

        If Fila("vendido") IsNot DBNull.Value Then
            O.vendido = Fila("vendido")
        Else
            O.vendido = 0
        End If

        If Fila("conciliado") IsNot DBNull.Value Then
            O.conciliado = Fila("conciliado")
        Else
            O.conciliado = 0
        End If

        If Fila("suntuario") IsNot DBNull.Value Then
            O.suntuario = Fila("suntuario")
        Else
            O.suntuario = 0
        End If

        If Fila("producto_id") IsNot DBNull.Value Then
            O.producto_id = Fila("producto_id")
        Else
            O.producto_id = 0
        End If

        If Fila("factura_linea_id") IsNot DBNull.Value Then
            O.factura_linea_id = Fila("factura_linea_id")
        Else
            O.factura_linea_id = 0
        End If

        If Fila("proveedor_id") IsNot DBNull.Value Then
            O.proveedor_id = Fila("proveedor_id")
        Else
            O.proveedor_id = 0
        End If
        If Fila("iva") IsNot DBNull.Value Then
            O.iva = Fila("iva")
        Else
            O.iva = 0
        End If
        ' cantidad is optional: rows without that column, or with a null in it, leave O.cantidad
        ' as it was.
        If (From c As DataColumn In Fila.Table.Columns Select c Where c.ColumnName = "cantidad").ToList.Count > 0 Then
            If Fila("cantidad") IsNot DBNull.Value Then
                O.cantidad = Fila("cantidad")
            End If
        End If

        ' When cargarAlarmados is True, the row must contain vDias_alarma and
        ' vHorasExcedidasAlarma. A DataRow throws when it is indexed by a column name it lacks.
        If cargarAlarmados Then
            If Fila("vDias_alarma") IsNot DBNull.Value Then O.vDias_alarma = Fila("vDias_alarma")
            If Fila("vHorasExcedidasAlarma") IsNot DBNull.Value Then O.vHorasExcedidasAlarma = Fila("vHorasExcedidasAlarma")
        End If
    End Sub

    ''' <summary>
    ''' Returns every stock item linked to orden_id through orden_producto_stk, whatever its latest
    ''' movement is. An order with no links returns an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden(orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of producto_stk)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
 JOIN orden_producto_stk opu ON ps.id = opu.producto_stk_id 
"
            cmd.CommandText += "WHERE opu.orden_id = ?orden_id "
            cmd.Parameters.AddWithValue("?orden_id", orden_id)

            cmd.Connection = _Conexion

            Dim dataAdp As New MySqlDataAdapter(cmd)
            Dim _table As New DataTable
            dataAdp.Fill(_table)

            CargarLista(_table, lst, False)

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Looks for an own item (m.propio = 1) of this producto_id whose newest movement is an INGRESO
    ''' into a deposit of the session's branch. The branch is reached through deposito, sector and
    ''' sucursal.
    ''' </summary>
    Public Function FillByproducto_stk_Remito() As Boolean
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
 JOIN producto p ON p.id=ps.producto_id
"
            If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                cmd.CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                cmd.CommandText += " JOIN movimiento m ON um.movimiento_id=m.id
"
            Else
                cmd.CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
            End If
            cmd.CommandText += " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
 WHERE su.id = ?idSuc AND me.efecto ='INGRESO'"
            ' GROUP BY ps.id yields one row per item, and several items can match.
            cmd.CommandText += "AND producto_id = ?producto_id AND m.propio = 1 GROUP BY ps.id"
            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            cmd.Parameters.AddWithValue("producto_id", producto_id)
            cmd.Parameters.AddWithValue("idSuc", ClsVariablesSesion.Instancia.Sucursal.id)
            cmd.Connection = ClsVariablesSesion.Instancia.getConn

            Dim dataAdp As New MySqlDataAdapter(cmd)
            Dim _table As New DataTable
            dataAdp.Fill(_table)

            ' Only the first row is loaded into Me. The query has no ORDER BY, so which match
            ' comes first is left to MySQL.
            If _table.Rows.Count > 0 Then
                CargarFila(_table.Rows(0), Me)
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    '<summary>Devuelve Un Hashset con los PRODUCTOS_STK de la lista que se pasa como párametro QUE ESTÁN EN STOCK en la sucursal.
    'Si el último movimiento del producto no es de Ingreso...SE QUITA. Ya NO está en stock
    '</summary>
    Public Shared Function IdsEnStock(ProductoStkIds As List(Of Integer), Optional sucId As Integer = 0) As HashSet(Of Integer)
        ' The returned set holds only those of the given ids whose newest movement is an INGRESO
        ' in a deposit of the chosen branch. Ids that are sold, moved out or in another branch are
        ' dropped.
        Dim hs_ret As New HashSet(Of Integer)

        ' Returning early also avoids building an empty IN () list, which MySQL rejects.
        If ProductoStkIds Is Nothing OrElse ProductoStkIds.Count = 0 Then
            Return hs_ret
        End If

        ' Duplicates are removed before the ids are joined; for example, 7, 7 and 9 become "7,9".
        ' Integers are written straight into the SQL text.
        Dim stockIds As String = String.Join(",", ProductoStkIds.Distinct)

        Using cmd As New MySqlCommand
            cmd.CommandText += "SELECT DISTINCT ps.id FROM producto_stk ps
"
            If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                cmd.CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                cmd.CommandText += " JOIN movimiento m ON um.movimiento_id=m.id
"
            Else
                cmd.CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
            End If

            cmd.CommandText += " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON d.id=m.deposito_id
 JOIN sector s ON s.id=d.sector_id
 WHERE me.efecto ='INGRESO' AND ps.id IN(" & stockIds & ") AND s.sucursal_id=?sucursal_id"
            ' A sucId of zero or less falls back to the session's current branch.
            If sucId > 0 Then
                cmd.Parameters.AddWithValue("?sucursal_id", sucId)
            Else
                cmd.Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
            End If

            cmd.Connection = ClsVariablesSesion.Instancia.getConn
            Using oDR_Leer As MySqlDataReader = cmd.ExecuteReader
                While oDR_Leer.Read
                    hs_ret.Add(oDR_Leer(0))
                End While
            End Using
        End Using

        Return hs_ret
    End Function

#End Region

    '   <summary>Retorna un diccionario con claves "productoId|depositoId" y el valor de stock (cantidad)</summary>
    Public Shared Function GetStockCantidadBulk(conn As MySqlConnection, productoIds As List(Of Integer), depositoIds As List(Of Integer), Optional propio As Boolean = True, Optional idSucursal As Integer = 0, Optional IncluirSinStock As Boolean = False) As Dictionary(Of String, Decimal)
        ' Returns a dictionary keyed "productoId|depositoId" whose value is the number of units in
        ' stock.
        Dim dic As New Dictionary(Of String, Decimal)

        ' Either list empty means no query runs and the result is empty.
        If productoIds Is Nothing OrElse productoIds.Count = 0 Then Return dic
        If depositoIds Is Nothing OrElse depositoIds.Count = 0 Then Return dic

        Dim sql As New StringBuilder()

        sql.AppendLine("SELECT ps.producto_id, m.deposito_id,")
        ' Only each item's latest movement counts: one unit in that movement's deposit when its
        ' efecto is INGRESO, none otherwise.
        sql.AppendLine("SUM(CASE WHEN me.efecto='INGRESO' THEN 1 ELSE 0 END) AS cantidad")
        sql.AppendLine("FROM producto_stk ps")
        ' This always uses the correlated subquery, whatever Param_USA_STRAIGHT_JOIN_PRODSTK
        ' holds.
        sql.AppendLine("JOIN movimiento m ON m.producto_stk_id = ps.id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)")
        sql.AppendLine("JOIN movimiento_estado me ON me.id = m.movimiento_estado_id")
        sql.AppendLine("JOIN deposito d ON d.id = m.deposito_id")
        sql.AppendLine("JOIN sector se ON se.id = d.sector_id")
        sql.AppendLine("JOIN sucursal su ON su.id = se.sucursal_id")

        ' Both id lists are integers joined into the IN clauses, so no parameters are needed for
        ' them.
        sql.AppendLine("WHERE ps.producto_id IN (" & String.Join(",", productoIds) & ")")
        sql.AppendLine("AND m.deposito_id IN (" & String.Join(",", depositoIds) & ")")
        ' An idSucursal of zero means no branch filter; the deposit list alone limits the rows.
        If idSucursal > 0 Then sql.AppendLine("AND su.id = @idSucursal")
        If propio Then sql.AppendLine("AND m.propio = 1")
        ' Example: product 5 has three items whose latest movements are INGRESO in deposit 2,
        ' INGRESO in deposit 2 and EGRESO in deposit 3. The result is "5|2" = 2 and "5|3" = 0. A
        ' requested deposit where no item's latest movement landed gets no key at all.
        sql.AppendLine("GROUP BY ps.producto_id, m.deposito_id")

        Using cmd As New MySqlCommand(sql.ToString, conn)
            If idSucursal > 0 Then cmd.Parameters.AddWithValue("@idSucursal", idSucursal)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    ' The key joins the two ids with "|" in the same order as the method summary
                    ' states.
                    Dim k = reader.GetInt32("producto_id") & "|" & reader.GetInt32("deposito_id")
                    dic(k) = reader.GetDecimal("cantidad")
                End While
            End Using
        End Using
        Return dic
    End Function

    ''' <summary>
    ''' First applies the filters that pick products, then hands the remaining work to the overload
    ''' that takes a list of product ids. That overload applies the stock filters: branch, sector,
    ''' deposit, propio, supplier and so on.
    ''' </summary>
    Public Shared Function FillListByParameters(GroupByProducto As Boolean, Optional list_id_not_in As String = "", Optional marcaDesc As String = "", Optional cod_bar As String = "", Optional lstRubroId As String = "", Optional cod_bar_proveedor As String = "", Optional idSuc As Integer = 0, Optional idSector As Integer = 0, Optional idDeposito As Integer = 0, Optional propio As Boolean = True, Optional ProveedorID As Integer = 0, Optional detalle As String = "", Optional IncluirSinStock As Boolean = False, Optional soloSucursalConciliadas As Boolean = False, Optional list_idProd_NOT_IN As List(Of Integer) = Nothing, Optional tipoSector As String = "", Optional ProductoID As Integer = 0, Optional marca_id As Integer = 0, Optional list_idProd_IN As List(Of Integer) = Nothing, Optional externo As Boolean? = False, Optional ByVal Modelo As modelo = Nothing, Optional agruparPorDeposito As Boolean = False, Optional lst_FiltroPropiedadValor As List(Of propiedad_valor) = Nothing, Optional actualizadosAntesDe As DateTime = Nothing, Optional actualizadosDespuesDe As DateTime = Nothing, Optional mostrarSoloAlarmados As Boolean = False, Optional grupoDeposito As Integer = 0, Optional codigoExacto As Boolean = False, Optional stockMin As Decimal = 0, Optional lstSectorIds As List(Of Integer) = Nothing, Optional lstDepositosIds As List(Of Integer) = Nothing) As List(Of producto_stk)
        ' An empty detalle takes marcaDesc, so a brand description search runs as a text search.
        If detalle.Trim.Length = 0 Then detalle = marcaDesc

        'HacerFiltrosProd =true si hay algun filtro que afecte a la búsqueda de productos
        Dim vList_idProd_NOT_IN As String = ""
        If list_idProd_NOT_IN IsNot Nothing Then
            ' An empty list gives an empty string, so it does not count as a filter in the test
            ' below.
            vList_idProd_NOT_IN = String.Join(",", From x As Integer In list_idProd_NOT_IN Select x)
        End If

        ' Unset dates equal Nothing, which is DateTime.MinValue, so only dates that were actually
        ' given turn on the product search.
        If detalle.Length > 0 OrElse cod_bar.Length > 0 OrElse cod_bar_proveedor.Length > 0 OrElse vList_idProd_NOT_IN.Length > 0 OrElse lstRubroId.Length > 0 OrElse marca_id > 0 OrElse (Modelo IsNot Nothing AndAlso Modelo.id > 0) OrElse actualizadosAntesDe <> Nothing OrElse actualizadosDespuesDe <> Nothing Then

            Dim lst As List(Of producto)
            Dim cs As ClsVariablesSesion = ClsVariablesSesion.Instancia
            ' The product search runs on the session connection and returns the products that
            ' match the text, barcode, rubro, brand, model, property and date filters.
            lst = producto.FillListByFilter(cs.getConn, detalle, cod_bar, cod_bar_proveedor, 0, vList_idProd_NOT_IN, Nothing, lstRubroId, 0, marca_id, False, 0, codigoExacto, False, lst_FiltroPropiedadValor, actualizadosAntesDe, externo, Modelo, actualizadosDespuesDe, "", 0, "", False, True, Nothing, 0)
            If lst.Count > 0 Then
                ' The matching product ids go on as a distinct list. detalle, the property filter
                ' and the date filters are passed empty because the product search has already
                ' applied them.
                Return producto_stk.FillListByParameters(GroupByProducto, lst.Select(Function(p) p.id).Distinct.ToList, list_id_not_in, idSuc, idSector, idDeposito, propio, ProveedorID, String.Empty, IncluirSinStock, soloSucursalConciliadas, list_idProd_NOT_IN, tipoSector, ProductoID, marca_id, list_idProd_IN, externo, Modelo, agruparPorDeposito, Nothing, Nothing, Nothing, mostrarSoloAlarmados, grupoDeposito, stockMin, lstSectorIds, lstDepositosIds)
            Else
                ' No product matched, so the stock query is skipped and an empty list comes back.
                Return New List(Of producto_stk)
            End If
        Else
            ' With no product-level filter, an empty id list is passed and detalle goes on
            ' unchanged for the overload to use.
            Return producto_stk.FillListByParameters(GroupByProducto, New List(Of Integer), list_id_not_in, idSuc, idSector, idDeposito, propio, ProveedorID, detalle, IncluirSinStock, soloSucursalConciliadas, list_idProd_NOT_IN, tipoSector, ProductoID, marca_id, list_idProd_IN, externo, IIf(Modelo IsNot Nothing, Modelo, Nothing), agruparPorDeposito, Nothing, Nothing, Nothing, mostrarSoloAlarmados, grupoDeposito, stockMin, lstSectorIds, lstDepositosIds)
        End If
    End Function

End Class

' Loads stock units (producto_stk rows joined to their producto) by different criteria: their own
' ids, remito or invoice lines, current movement state, deposit, client orders or rubros. Each
' query method builds its SQL around CAMPOS, fills a DataTable through a MySqlDataAdapter and
' passes the rows to CargarLista, which builds the objects. Where a unit's current deposit or
' state matters, the latest movement is found in one of two ways. When
' cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK is set, it comes from producto_stk_ultimo_mov.
' Otherwise a correlated subquery picks the movement with the newest fechahora. Most methods use
' the session connection from ClsVariablesSesion, while FillListByIds and FillListByOrdenesCliente
' use the one the caller passes.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports modFunciones
Imports Newtonsoft.Json


Partial Public Class producto_stk
	Inherits producto

#Region "Inicializacion"

	''' <summary>
	''' Returns the units whose own id is in the list. An empty list returns an empty list and runs
	''' no query.
	''' </summary>
	Public Shared Function FillListByIds(ProductoStkIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)
			If ProductoStkIds.Count > 0 Then
				Dim ids As String = ""
				For Each c As Integer In ProductoStkIds
					ids += c & ","
				Next
				' Drops the trailing comma. For example, [4, 9] builds "4,9," and becomes "4,9"
				' for the IN clause.
				ids = ids.Remove(ids.Length - 1)
				_Comm.CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps" & vbCrLf &
				"JOIN producto p ON p.id=ps.producto_id" & vbCrLf
				_Comm.CommandText += "WHERE ps.id IN (" & ids & ") "
				_Comm.Connection = _Conexion
				Dim _Da As New MySqlDataAdapter(_Comm)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, _Retorno, False)
			End If
			Return _Retorno
		End Using
	End Function

	''' <summary>
	''' Returns units named on remito lines of the given remitos, with one result row per matching
	''' line. A remito id list that is empty gives an empty list.
	''' </summary>
	Public Shared Function FillListByRemitoIds(RemitoIDs As List(Of Integer), Optional productoId As Integer = 0, Optional productoStkId As Integer = 0) As List(Of producto_stk)
		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)
			If RemitoIDs.Count > 0 Then
				With _Comm
					.CommandText = "SELECT " & CAMPOS & vbCrLf &
								   "                        FROM
                            producto_stk ps
                        JOIN producto p ON p.id=ps.producto_id
                        JOIN remito_linea rl ON rl.producto_stk_id = ps.id
                        WHERE rl.remito_id IN (" & String.Join(",", RemitoIDs.Select(Function(x) x.ToString)) & ") "

					' Both optional filters count only when greater than zero, so the default 0
					' means no filter on that column.
					If productoId > 0 Then
						.CommandText += " AND rl.producto_id = ?productoId"
						.Parameters.AddWithValue("?productoId", productoId)
					End If

					If productoStkId > 0 Then
						.CommandText += " AND rl.producto_stk_id = ?productoStkId"
						.Parameters.AddWithValue("?productoStkId", productoStkId)
					End If

					.Connection = ClsVariablesSesion.Instancia.getConn
				End With
				Dim _Da As New MySqlDataAdapter(_Comm)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, _Retorno, False)
			End If
			Return _Retorno
		End Using
	End Function
	''' <summary>
	''' Returns units whose factura_linea_id points to a line of one of the given invoices. An empty
	''' list leaves ids empty, which skips the query.
	''' </summary>
	Public Shared Function FillListByFacturaMarcacion(FacturaIds As List(Of Integer)) As List(Of producto_stk)
		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)
			Dim ids As String = ""
			For Each c As Integer In FacturaIds
				ids += c & ","
			Next
			If ids.Length > 0 Then
				ids = ids.Remove(ids.Length - 1)
				With _Comm
					.CommandText = "Select " & CAMPOS & " FROM producto_stk ps
 JOIN producto p On p.id=ps.producto_id
 JOIN factura_linea fl On fl.id=ps.factura_linea_id
 WHERE fl.factura_id In(" & ids & ")"
					.Connection = ClsVariablesSesion.Instancia.getConn
				End With
				Dim _Da As New MySqlDataAdapter(_Comm)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, _Retorno, False)
			End If
			Return _Retorno
		End Using
	End Function
#End Region

#Region "Propiedades"
	''' <summary>
	''' If the system parameter is "1", the code is taken from the product. Otherwise it is built as
	''' the provider code, then ArmarCodigoProducto of the product, then the values of the coding
	''' properties.
	''' </summary>
	Public Function codigoHumano() As String
		Dim sHumano As String
		If "1" = parametro.GetValor("CODIGO HUMANO CONFIGURADO", "0", "1=Si el código humano se configura por el usuario. 0=El código humano se toma automáticamente según las propiedades y rubros.", ClsEnumerados.Acceso.ALTO, "SISTEMA") Then
			Return Producto.codigoHumano()
		Else
			sHumano = Proveedor.codigo & ArmarCodigoProducto(Producto)
			' Parent rubros come first, in the order RubrosPadres returns them, and the unit's own
			' rubro comes last. Example: a parent property with orden 2 and value "A", one with
			' orden 1 and value "B", and an own-rubro value "X" append "BAX".
			Dim listaRubros As List(Of rubro) = Rubro.RubrosPadres.Select(Function(rub) rub).ToList()
			listaRubros.Add(Rubro)
			For Each rub In listaRubros
				For Each pps In lst_PropiedadProducto_stk.Where(Function(ppsFilter) ppsFilter.Propiedad.Rubro.id = rub.id).OrderBy(Function(ps) ps.Propiedad.orden).ToList
					' Only properties flagged codifica, owned by PRODUCTO_STK and typed NUMERO or
					' TEXTO add their value.
					If pps.Propiedad.codifica AndAlso pps.Propiedad.pertenece = "PRODUCTO_STK" _
						AndAlso (pps.Propiedad.tipo = "NUMERO" Or pps.Propiedad.tipo = "TEXTO") Then
						sHumano = sHumano & pps.valor
					End If
				Next
			Next

			Return sHumano
		End If
	End Function

#End Region

#Region "Funciones"
	''' <summary>
	''' Returns units whose latest movement has the given state and sits in a deposit whose sector
	''' belongs to the given sucursal.
	''' </summary>
	Public Shared Function FillListByMovimientoEstado(Estado As movimiento_estado, SucursalID As Integer) As List(Of producto_stk)
		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)

			With _Comm
				.CommandText = "Select " & CAMPOS & " FROM producto_stk ps" & vbCrLf
				' STRAIGHT_JOIN makes MySQL join the tables in the written order. If two movements
				' share the newest fechahora, the subquery branch's ORDER BY does not fix which
				' one it picks.
				If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
					.CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
					.CommandText += " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
				Else
					.CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
				End If

				.CommandText += " JOIN movimiento_estado Me On Me.id = m.movimiento_estado_id
 JOIN deposito d On m.deposito_id = d.id
 JOIN sector se On d.sector_id = se.id
 JOIN producto p On p.id=ps.producto_id
 WHERE Me.id =?estadoID And se.sucursal_id = ?sucursal_id"
				.Parameters.AddWithValue("?estadoID", Estado.id)
				.Parameters.AddWithValue("?sucursal_id", SucursalID)
				.Connection = ClsVariablesSesion.Instancia.getConn
			End With
			Dim _Da As New MySqlDataAdapter(_Comm)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _Retorno, False)
			Return _Retorno
		End Using
	End Function

	''' <summary>
	''' Returns units of the given products whose latest movement has efecto INGRESO in a deposit of
	''' the session's current sucursal. An empty product list skips the query.
	''' </summary>
	Public Shared Function BuscarUltimosProductoStockByIds(ProductoIds As List(Of Integer)) As List(Of producto_stk)
		Using comando As New MySqlCommand
			Dim retorno As New List(Of producto_stk)
			If ProductoIds.Count > 0 Then
				Dim ids As String = ""
				For Each c As Integer In ProductoIds
					ids += c & ","
				Next
				ids = ids.Remove(ids.Length - 1)
				comando.CommandText = "Select " & CAMPOS & " FROM producto_stk ps" & vbCrLf
				If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
					comando.CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
					comando.CommandText += " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
				Else
					comando.CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
				End If

				comando.CommandText += " JOIN movimiento_estado me On me.id = m.movimiento_estado_id" & vbCrLf
				comando.CommandText += " JOIN deposito d On m.deposito_id = d.id
 JOIN sector se On d.sector_id = se.id
 JOIN producto p On p.id=ps.producto_id
 WHERE me.efecto ='INGRESO' AND se.sucursal_id = ?sucursal_id And p.id In(" & ids & ") "
				comando.Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
				comando.Connection = ClsVariablesSesion.Instancia.getConn
				Dim _Da As New MySqlDataAdapter(comando)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, retorno, False)
			End If
			Return retorno
		End Using
	End Function

	''' <summary>
	''' Returns one unit of the product whose latest movement is an INGRESO into this exact deposit,
	''' skipping ids in the exclusion list. This method always uses the subquery form, whatever the
	''' configuration flag says.
	''' </summary>
	Public Shared Function BuscarProductoEnStockDeposito(producto_id As Integer, deposito_id As Integer, blaklistProsStkIds As List(Of Integer)) As producto_stk

		Using comando As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)

			With comando
				.CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
 JOIN movimiento m On ps.id = m.producto_stk_id And m.id = (Select id FROM movimiento WHERE producto_stk_id = ps.id ORDER BY fechahora DESC LIMIT 1)
 JOIN deposito d On m.deposito_id = d.id
 JOIN producto p On p.id=ps.producto_id
 JOIN movimiento_estado Me On m.movimiento_estado_id = Me.id 
 WHERE p.id = ?producto_id And d.id = ?deposito_id And Me.efecto = 'INGRESO'"
				' A nonzero Count converts to True, so the NOT IN clause is added only when there
				' are ids to exclude.
				If blaklistProsStkIds.Count Then
					.CommandText += " AND ps.id NOT IN ( " & String.Join(Of Integer)(",", blaklistProsStkIds.Select((Function(x) x))) & ")"
				End If
				' LIMIT is appended after the optional exclusion so it stays the last clause.
				.CommandText += " LIMIT 1"
				.Parameters.AddWithValue("?producto_id", producto_id)
				.Parameters.AddWithValue("?deposito_id", deposito_id)
				.Connection = ClsVariablesSesion.Instancia.getConn

			End With

			Dim _Da As New MySqlDataAdapter(comando)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _Retorno, False)

			' When nothing matches, a new empty producto_stk is returned instead of Nothing, so
			' callers have to check its fields rather than test for Nothing.
			If _Retorno.Count > 0 Then
				Return _Retorno.First
			Else
				Return New producto_stk
			End If
		End Using
	End Function

	''' <summary>
	''' Wraps the single deposit in a list and defers to BuscarStockEnDepositos, so a limit of 0 or
	''' less returns every match.
	''' </summary>
	Public Shared Function BuscarListaProductoEnStockDeposito(producto_id As Integer, deposito_id As Integer, limit As Integer) As List(Of producto_stk)
		Dim depositoIds As List(Of Integer) = New List(Of Integer)
		depositoIds.Add(deposito_id)
		Return BuscarStockEnDepositos(producto_id, depositoIds, limit)
	End Function
	''' <summary>
	''' Returns units that were ever in a CLIENTE order of this client, one row per unit, with the
	''' unit whose latest order is most recent first. MAX(o.fecha_hora) is also returned as
	''' vUltimoIngreso.
	''' </summary>
	Public Shared Function FillListByOrdenesCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)
			With _Comm
				.CommandText = "Select 1 AS cantidad," & CAMPOS & ",MAX(o.fecha_hora) as vUltimoIngreso FROM producto_stk ps
 JOIN orden_producto_stk ops ON ops.producto_stk_id = ps.id AND ops.tipo='CLIENTE'
 JOIN orden o ON o.id=ops.orden_id
 JOIN producto p On p.id=ps.producto_id
 WHERE o.cliente_id=?cliente_id GROUP BY ps.id ORDER BY MAX(o.fecha_hora) DESC "
				.Connection = _Conexion
				.Parameters.AddWithValue("?cliente_id", cliente_id)
			End With
			Dim _Da As New MySqlDataAdapter(_Comm)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _Retorno, False)
			' vUltimoIngreso is copied onto the loaded objects by matching each row's id. A row
			' with no matching object is skipped, and a null date is stored as 0, which the string
			' property holds as "0".
			For Each _Dr As DataRow In _Dt.Rows
				Dim _FoundProducStock As producto_stk = _Retorno.Find(Function(producStock As producto_stk) producStock.id = _Dr("id"))
				If Not _FoundProducStock Is Nothing Then
					If _Dr("vUltimoIngreso") IsNot DBNull.Value Then
						_FoundProducStock.vUltimoIngreso = _Dr("vUltimoIngreso")
					Else
						_FoundProducStock.vUltimoIngreso = 0
					End If
				End If

			Next

			Return _Retorno
		End Using
	End Function

	''' <summary>
	''' Holds the latest client order date as text. It is filled only by FillListByOrdenesCliente.
	''' </summary>
	Public Property vUltimoIngreso As String
		Get
			Return _vUltimoIngreso
		End Get
		Set(value As String)
			_vUltimoIngreso = value
		End Set
	End Property

	''' <summary>
	''' Returns units of the product whose latest movement is an INGRESO into any of the listed
	''' deposits. An empty deposit list gives an empty list without a query.
	''' </summary>
	Public Shared Function BuscarStockEnDepositos(producto_id As Integer, lstDepositoIds As List(Of Integer), limit As Integer) As List(Of producto_stk)
		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)
			If lstDepositoIds.Any Then
				Dim DepoIds As String = String.Join(",", lstDepositoIds)
				With _Comm
					.CommandText = "SELECT 1 AS cantidad," & CAMPOS & " FROM producto_stk ps" & vbCrLf
					If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
						.CommandText += " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id" & vbCrLf
						.CommandText += " JOIN movimiento m ON um.movimiento_id=m.id" & vbCrLf
					Else
						.CommandText += " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)" & vbCrLf
					End If
					.CommandText += " JOIN deposito d On m.deposito_id = d.id
 JOIN producto p On p.id=ps.producto_id
 JOIN movimiento_estado  Me On m.movimiento_estado_id=Me.id 
 WHERE p.id = ?producto_id And d.id IN (" & DepoIds & ") And Me.efecto='INGRESO'
"
					' A limit of 0 or less adds no LIMIT. The newline that ends the WHERE text
					' keeps "LIMIT" separated from the last condition.
					If limit > 0 Then
						.CommandText += "LIMIT ?limit "
						.Parameters.AddWithValue("?limit", limit)
					End If
					.Parameters.AddWithValue("?producto_id", producto_id)
					.Connection = ClsVariablesSesion.Instancia.getConn
				End With
				Dim _Da As New MySqlDataAdapter(_Comm)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, _Retorno, False)
			End If
			Return _Retorno
		End Using
	End Function

	''' <summary>
	''' Sets the price of every unsold unit of the product and opens the connection first if it is
	''' closed. A transaction passed in is used but never committed or rolled back here, so the
	''' caller decides its outcome. Without one, the method commits or rolls back its own
	''' transaction.
	''' </summary>
	Public Shared Function UpdatePrecio(ByVal precio As Decimal, ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _Comm As New MySqlCommand
		Dim _parameter As New MySqlParameter
		Dim _tran_propia As MySqlTransaction
		Using _Comm
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

			If _tran Is Nothing Then
				_tran_propia = _Conexion.BeginTransaction
			Else
				_tran_propia = _tran
			End If

			_Comm.Transaction = _tran_propia
			_Comm.Connection = _Conexion
			Try
				_Comm.CommandText = "UPDATE producto_stk Set precio=?precio WHERE producto_id=?producto_id And Not vendido"
				_Comm.Parameters.AddWithValue("?precio", precio)
				_Comm.Parameters.AddWithValue("?producto_id", producto_id)
				_Comm.ExecuteNonQuery()
				If _tran Is Nothing Then _tran_propia.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _tran_propia.Rollback()
				' Only the message is kept in the new exception, so the original exception type
				' and stack trace do not reach the caller. The method returns True whenever no
				' exception is thrown.
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

	''' <summary>
	''' Returns units with any movement on the remito. A unit moved several times on that remito
	''' yields one row per movement.
	''' </summary>
	Public Shared Function FillListByMovimientosDeRemito(remito_id As Integer) As List(Of producto_stk)

		Using _Comm As New MySqlCommand
			Dim _Retorno As New List(Of producto_stk)

			With _Comm
				.CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN movimiento m On ps.id = m.producto_stk_id 
 JOIN producto p On p.id=ps.producto_id
WHERE m.remito_id=?remito_id"
				.Parameters.AddWithValue("?remito_id", remito_id)
				.Connection = ClsVariablesSesion.Instancia.getConn
			End With
			Dim _Da As New MySqlDataAdapter(_Comm)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _Retorno, False)
			Return _Retorno
		End Using
	End Function

	''' <summary>
	''' Returns units available in the given rubros, meaning their latest movement is an INGRESO
	''' with m.propio set. The rubros are matched only on p.rubro_id. An empty rubro list returns an
	''' empty list.
	''' </summary>
	Public Shared Function FillListStockDisponibleByRubros(lstRubros As List(Of rubro), agruparPorProducto As Boolean, agruparPorSucursal As Boolean) As List(Of producto_stk)
		If lstRubros.Count > 0 Then
			Using _Comm As New MySqlCommand
				Dim _Retorno As New List(Of producto_stk)
				Dim rubrosIds As String = String.Join(",", lstRubros.Select(Function(x) x.id))
				With _Comm
					.CommandText += vbCrLf
					' With product grouping, cantidad counts the units per product. Example: 3
					' units of one product in sucursal 1 and 2 in sucursal 2 give one row with
					' cantidad 5, or two rows with 3 and 2 when grouping by sucursal as well.
					If agruparPorProducto Then
						.CommandText += " SELECT COUNT(ps.producto_id) AS cantidad, "
					Else
						.CommandText += " SELECT 1 AS cantidad, "
					End If
					.CommandText += CAMPOS + vbCrLf +
							"FROM producto_stk ps INNER JOIN producto p ON p.id=ps.producto_id " & vbCrLf &
							"                     INNER JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id " & vbCrLf &
							"                                                                                    FROM movimiento " & vbCrLf &
							"                                                                                     WHERE producto_stk_id = ps.id " & vbCrLf &
							"                                                                                     ORDER BY fechahora DESC " & vbCrLf &
							"                                                                                     LIMIT 1)" & vbCrLf &
							"                     INNER JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" & vbCrLf &
							"                     INNER JOIN deposito d ON m.deposito_id = d.id" & vbCrLf &
							"                     INNER JOIN sector se ON d.sector_id = se.id" & vbCrLf &
							"                     INNER JOIN sucursal su ON se.sucursal_id = su.id" & vbCrLf &
							"WHERE me.efecto = 'INGRESO' AND m.propio" &
							" AND p.rubro_id  IN (" & rubrosIds & ") " & vbCrLf
					If agruparPorProducto Then
						.CommandText += "GROUP BY ps.producto_id"
						' agruparPorSucursal has effect only together with agruparPorProducto.
						' Without product grouping, each unit is its own row with cantidad 1.
						If agruparPorSucursal Then
							.CommandText += ", su.id " & vbCrLf
						End If
					End If
					.Connection = ClsVariablesSesion.Instancia.getConn
				End With
				Dim _Da As New MySqlDataAdapter(_Comm)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, _Retorno, False)
				Return _Retorno
			End Using
		Else
			Return New List(Of producto_stk)
		End If
	End Function

#End Region

End Class

' Reads and updates per-unit stock records (producto_stk) joined to their product. Most readers
' keep only units whose most recent movement has an 'INGRESO' effect, reached through a deposit
' and sector to a branch. Each reader builds its SQL text, adds optional filters with their
' parameters, fills a DataTable and turns the rows into objects through CargarLista. The config
' flag Param_USA_STRAIGHT_JOIN_PRODSTK chooses how the latest movement is found. The two update
' methods either run in the caller's transaction or open and finish their own. Some methods use
' the session connection from getConn; others use the connection passed in.
Imports modEntities.ClsVariablesSesion
Imports modFunciones

Partial Public Class producto_stk
    Inherits producto

    ''' <summary>
    ''' Lists the product's unsold units with latest movement 'INGRESO' and propio = 1, optionally
    ''' limited to one branch. The optional arguments exclude IDs, order by reconciliation state and
    ''' cap the row count. A SucursalID of 0 or less means every branch.
    ''' </summary>
    Public Function FillListByProducto(ByVal producto_id As Integer, ByVal SucursalID As Integer, Optional conciliado As String = "", Optional cantidad As Integer = 0, Optional list_id_not_in As String = "") As List(Of producto_stk)
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                ' When the flag is set, the latest movement comes from producto_stk_ultimo_mov,
                ' which is expected to hold one row per stock unit. MySQL's STRAIGHT_JOIN makes
                ' the server read ps before that table. The other branch finds the same movement
                ' with a correlated subquery on fechahora. Both branches must give one movement
                ' per unit, or a unit would appear more than once.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    ' The subquery orders that unit's movements by fechahora descending and keeps
                    ' the first. If two movements share the same fechahora, which one is picked is
                    ' not defined.
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                ' Only the latest movement is tested, so a unit counts as in stock only while its
                ' newest movement has an 'INGRESO' effect. An older entry followed by any other
                ' movement drops the unit.
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 WHERE me.efecto ='INGRESO' AND producto_id = ?producto_id AND ps.vendido = false AND m.propio = 1 "
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("producto_id", producto_id)

                If SucursalID > 0 Then
                    .CommandText &= " AND se.sucursal_id=?sucursal_id "
                    .Parameters.AddWithValue("sucursal_id", SucursalID)
                End If

                ' Each excluded ID gets its own numbered parameter instead of being put into the
                ' SQL text. For example, "4, x,9" produces ?not_in_0=4 and ?not_in_1=9, and the
                ' clause NOT IN (?not_in_0,?not_in_1). The "x" is skipped quietly.
                If list_id_not_in.Length > 0 Then
                    Dim nombresParam As New List(Of String)
                    For Each parte As String In list_id_not_in.Split(","c)
                        Dim idExcluido As Integer
                        If Integer.TryParse(parte.Trim(), idExcluido) Then
                            Dim nombreParam As String = "?not_in_" & nombresParam.Count
                            nombresParam.Add(nombreParam)
                            .Parameters.AddWithValue(nombreParam, idExcluido)
                        End If
                    Next
                    ' If no part parses as an integer, no NOT IN clause is added at all, so an
                    ' empty IN list is never built.
                    If nombresParam.Count > 0 Then
                        .CommandText &= " AND ps.id NOT IN (" & String.Join(",", nombresParam) & ")"
                    End If
                End If
                ' Matching is case-insensitive, so "true" and "TRUE" both sort reconciled units
                ' first. Any other value, including the default "", adds no ORDER BY and leaves
                ' row order to the server.
                If conciliado.ToUpper = "TRUE" Then
                    .CommandText &= vbNewLine & " ORDER BY ps.conciliado DESC "
                ElseIf conciliado.ToUpper = "FALSE" Then
                    .CommandText &= vbNewLine & " ORDER BY ps.conciliado ASC "
                End If
                ' The default of 0 means no LIMIT. Any other value is sent as the parameter of
                ' LIMIT.
                If cantidad <> 0 Then
                    .CommandText &= vbNewLine & "LIMIT ?cantidad"
                    .Parameters.AddWithValue("cantidad", cantidad)
                End If
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                CargarLista(dt, lst, False)
            End With
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Rebuilds stock as it was before a date. For each unit it takes the latest movement whose day
    ''' is strictly earlier than Fecha, so movements on Fecha's own day are left out. This method
    ''' has no vendido filter and no fixed propio condition. Ownership is filtered only when propio
    ''' is given, and a deposit only when DepositoID is greater than 0.
    ''' </summary>
    Public Shared Function FillListByProductoAntFecha(ByVal producto_id As Integer, ByVal SucursalID As Integer, Fecha As Date, Optional DepositoID As Integer = 0, Optional propio As Boolean? = Nothing) As List(Of producto_stk)
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
 JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id AND DATE(fechahora) < DATE(?fecha) ORDER BY fechahora DESC LIMIT 1)
 JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 WHERE me.efecto ='INGRESO' AND producto_id = ?producto_id "
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("producto_id", producto_id)
                .Parameters.AddWithValue("fecha", Fecha)
                If SucursalID > 0 Then
                    .CommandText &= " AND se.sucursal_id=?sucursal_id "
                    .Parameters.AddWithValue("sucursal_id", SucursalID)
                End If
                If DepositoID > 0 Then
                    .CommandText &= " AND m.deposito_id=?deposito_id "
                    .Parameters.AddWithValue("deposito_id", DepositoID)
                End If
                ' A null propio leaves movements of either ownership. True or False adds an
                ' equality test on m.propio.
                If propio IsNot Nothing Then
                    .CommandText &= " AND m.propio=?propio"
                    .Parameters.AddWithValue("?propio", propio)
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                CargarLista(dt, lst, False)
            End With
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Same stock rule as FillListByProducto, but filtered by company through sucursal.empresa_id
    ''' instead of by one branch. An EmpresaID of 0 or less returns the product's stock across all
    ''' companies.
    ''' </summary>
    Public Shared Function FillListByProductoEmpresa(ByVal producto_id As Integer, EmpresaID As Integer) As List(Of producto_stk)
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal s ON s.id = se.sucursal_id
 WHERE me.efecto ='INGRESO' AND producto_id = ?producto_id AND ps.vendido = false AND m.propio = 1 "
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("producto_id", producto_id)

                If EmpresaID > 0 Then
                    .CommandText &= " AND s.empresa_id=?empresa_id "
                    .Parameters.AddWithValue("empresa_id", EmpresaID)
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                CargarLista(dt, lst, False)
            End With
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Returns the units tied to an invoice through factura_linea, limited to the current session
    ''' branch. Unlike the other lists it does not filter on vendido or propio.
    ''' </summary>
    Public Shared Function FillListByFactura(ByVal factura_id As Integer) As List(Of producto_stk)
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id 
JOIN factura_linea fl ON ps.factura_linea_id=fl.id 
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
WHERE fl.factura_id=?factura_id AND se.sucursal_id=?sucursal_id AND me.efecto ='INGRESO'"

                .Parameters.AddWithValue("?factura_id", factura_id)
                ' The branch comes from the session's Sucursal, not from an argument, so the
                ' result depends on which branch is logged in.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)

                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                CargarLista(dt, lst, False)
            End With
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Lists a product's own stock (m.propio) in one branch using the caller's connection. It can
    ''' be narrowed by sector type and by deposit. There is no vendido filter here.
    ''' </summary>
    Public Shared Function FillListByProdSucProp(ByVal producto_id As Integer, ByVal sucursalID As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByVal tipoSector As String = "", Optional ByVal deposito_id As Integer = 0) As List(Of producto_stk)
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN producto p ON p.id=ps.producto_id
 WHERE me.efecto ='INGRESO' AND se.sucursal_id = ?sucursal_id  AND m.propio AND producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Parameters.AddWithValue("?sucursal_id", sucursalID)
                ' An empty tipoSector and a deposito_id of 0 both mean "do not filter".
                If tipoSector <> "" Then
                    .CommandText &= " AND se.tipo=?tipoSector"
                    .Parameters.AddWithValue("?tipoSector", tipoSector)
                End If
                If deposito_id <> 0 Then
                    .CommandText &= " AND d.id=?deposito_id"
                    .Parameters.AddWithValue("?deposito_id", deposito_id)
                End If
                .Connection = _Conexion

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                CargarLista(dt, lst, False)
            End With
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Checks whether a unit's latest movement is an own 'INGRESO' in the given branch. It returns
    ''' True only when exactly one row comes back. Zero rows, or more than one, give False.
    ''' </summary>
    Public Shared Function ExisteProductoStkEnSucursalPropia(ByVal producto_stk_id As Integer, ByVal sucursal_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN producto p ON p.id=ps.producto_id
 WHERE me.efecto ='INGRESO' AND se.sucursal_id = ?sucursal_id  AND m.propio AND ps.id = ?producto_stk_id"
                .Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                If dt.Rows.Count = 1 Then
                    Return True
                Else
                    Return False
                End If
            End With
        End Using
    End Function

    ''' <summary>
    ''' Selects the units whose prices a bulk update will change. Products are filtered by rubro and
    ''' brand, and units are limited to the branches of the session company. GetCantidadStock counts
    ''' with the same joins and filters, so a change here must be copied there or the two will
    ''' disagree.
    ''' </summary>
    Public Shared Function FillListToActualizarPrecio(ByVal RubroId As Integer, ByVal marca As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional producto_id As Integer = 0) As List(Of producto_stk)
        Dim lst As New List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText &= "SELECT " & CAMPOS & " FROM producto_stk ps
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
JOIN producto p ON p.id=ps.producto_id
 WHERE me.efecto ='INGRESO'"

                If RubroId > 0 Then
                    .CommandText &= " AND p.rubro_id = ?RubroId"
                    .Parameters.AddWithValue("?RubroId", RubroId)
                End If

                ' marca must not be Nothing, because .Length is read directly. An empty string
                ' means any brand.
                If marca.Length > 0 Then
                    .CommandText &= " AND p.marca= ?marca"
                    .Parameters.AddWithValue("?marca", marca)
                End If

                ' The session company's branch IDs go straight into the IN list as text. Units in
                ' branches of other companies are never returned.
                .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"

                If producto_id > 0 Then
                    .CommandText &= " AND ps.producto_id = ?producto_id"
                    .Parameters.AddWithValue("?producto_id", producto_id)
                End If

                .Connection = _Conexion

                Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim dt = New DataTable
                adapter.Fill(dt)
                CargarLista(dt, lst, False)


            End With
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Counts rows with the same joins and filters as FillListToActualizarPrecio, without loading
    ''' them. ExecuteScalar returns COUNT(*). Anything that is not numeric falls through to the
    ''' final Return 0.
    ''' </summary>
    Public Shared Function GetCantidadStock(ByVal RubroId As Integer, ByVal marca As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional producto_id As Integer = 0) As Integer
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText &= "SELECT COUNT(*) FROM producto_stk ps
"
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 JOIN sucursal su ON se.sucursal_id = su.id
JOIN producto p ON p.id=ps.producto_id
 WHERE me.efecto ='INGRESO'"

                If RubroId > 0 Then
                    .CommandText &= " AND p.rubro_id = ?RubroId"
                    .Parameters.AddWithValue("?RubroId", RubroId)
                End If

                If marca.Length > 0 Then
                    .CommandText &= " AND p.marca= ?marca"
                    .Parameters.AddWithValue("?marca", marca)
                End If

                .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"

                If producto_id > 0 Then
                    .CommandText &= " AND ps.producto_id = ?producto_id"
                    .Parameters.AddWithValue("?producto_id", producto_id)
                End If

                .Connection = _Conexion

                Dim result = .ExecuteScalar()
                If IsNumeric(result) Then Return CInt(result)
            End With
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Writes one price, and optionally one utilidad, to every unit in the list with a single
    ''' UPDATE. A utilidad of 0 means "leave utilidad as is", so this method cannot set utilidad to
    ''' zero.
    ''' </summary>
    Public Shared Function UpdatePrecioUtilidad(ByVal lstProdStk As List(Of producto_stk), ByVal precio As Decimal, ByVal utilidad As Decimal, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Instanciamos un objeto Transaccion
        Dim Transaccion As MySql.Data.MySqlClient.MySqlTransaction

        Dim parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim ids As String = ""

        ' The IDs are joined with commas and the trailing comma is removed. For example, units 3
        ' and 7 give "3,7," and then "3,7".
        For Each ps As producto_stk In lstProdStk
            ids &= ps.id & ","
        Next

        If ids.Length > 0 Then
            ids = ids.Remove(ids.Length - 1, 1)
        End If

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' The connection is opened if it is closed but is not closed here, so it stays open
            ' for the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' If a transaction is passed in, it belongs to the caller, who must commit or roll it
            ' back. If none is passed, this method starts its own and finishes it below.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If
            cmd.Transaction = Transaccion
            cmd.Connection = _Conexion
            Try
                ' Example: precio 120 and utilidad 0 updates only precio. Precio 120 and utilidad
                ' 25 updates both columns.
                If utilidad = 0 Then
                    cmd.CommandText = "UPDATE producto_stk SET precio=?precio WHERE id IN (" & ids & ")"
                    cmd.Parameters.AddWithValue("?precio", precio)
                Else
                    cmd.CommandText = "UPDATE producto_stk SET precio=?precio,utilidad=?utilidad WHERE id IN (" & ids & ")"
                    cmd.Parameters.AddWithValue("?precio", precio)
                    cmd.Parameters.AddWithValue("?utilidad", utilidad)
                End If

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch _Ex As Exception

                ' The method rolls back only a transaction it started itself. A transaction from
                ' the caller is left for the caller to roll back.
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If

                ' The original error is re-raised as a plain Exception that carries only its
                ' message.
                Throw New Exception(_Ex.Message)

            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Sets one supplier on every listed unit in a single UPDATE. It follows the same transaction
    ''' ownership as UpdatePrecioUtilidad: it commits or rolls back only when no _tran was passed.
    ''' </summary>
    Public Shared Function UpdateProveedor(ByVal lstProdStk As List(Of producto_stk), ByVal provId As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        ' Instanciamos un objeto Transaccion
        Dim Transaccion As MySql.Data.MySqlClient.MySqlTransaction

        Dim parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim ids As String = ""

        For Each ps As producto_stk In lstProdStk
            ids &= ps.id & ","
        Next

        If ids.Length > 0 Then
            ids = ids.Remove(ids.Length - 1, 1)
        End If

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If
            cmd.Transaction = Transaccion
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE producto_stk SET proveedor_id=?proveedor_id WHERE id IN (" & ids & ")"
                cmd.Parameters.AddWithValue("?proveedor_id", provId)
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If

            Catch _Ex As Exception

                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If

                Throw New Exception(_Ex.Message)

            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Loads units by ID joined only to their product, with no movement join. It therefore returns
    ''' them whatever their stock state or branch. An empty ID list returns an empty list without
    ''' running a query.
    ''' </summary>
    Public Shared Function FillListByIds(ByVal ProductoStkIds As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of producto_stk)
            If ProductoStkIds.Count > 0 Then
                Dim ids As String = ""
                For Each i In ProductoStkIds
                    ids &= i & ","
                Next
                ' The Count > 0 guard means there is always a trailing comma to remove here.
                ids = ids.Remove(ids.Length - 1)
                With cmd
                    .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                    .CommandText &= "WHERE ps.id IN (" & ids & ") "
                    .Connection = _Conexion

                    Dim adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                    Dim dt = New DataTable
                    adapter.Fill(dt)
                    CargarLista(dt, lst, False)
                End With
            End If
            Return lst
        End Using
    End Function
End Class

' Reads and bulk-updates stock units (producto_stk rows) in MySQL. Every lookup starts from the
' shared column list CAMPOS and ties each unit to its latest movement. It then keeps only units
' whose latest movement state has efecto 'INGRESO', so a unit counts as in stock while its last
' movement was an entry. Optional filters are appended to the SQL text with bound parameters, and
' CargarLista turns the filled DataTable into objects. Connections come either from the
' ClsVariablesSesion singleton or from a caller-supplied connection. The two update methods run
' inside the caller's transaction, or inside one they open and finish themselves.
Imports MySql.Data.MySqlClient
Partial Public Class producto_stk
    Inherits producto

#Region "Create, Retrieve and Update Methods"

    ''' <summary>
    ''' Returns the unsold (vendido = false), own (propio = 1) units of a product that are currently
    ''' in stock. conciliado is compared case-insensitively: "TRUE" puts reconciled units first,
    ''' "FALSE" puts them last, and any other value leaves the order to the server. cantidad 0 means
    ''' no LIMIT. list_id_not_in is a comma-separated list of producto_stk ids to exclude.
    ''' </summary>
    Public Function FillListByProducto(producto_id As Integer, SucursalID As Integer, Optional conciliado As String = "", Optional ByVal cantidad As Integer = 0, Optional ByVal list_id_not_in As String = "") As List(Of producto_stk)
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
"
                ' Both branches bind m to the unit's latest movement. With the flag on, that
                ' movement is read from producto_stk_ultimo_mov, and STRAIGHT_JOIN makes MySQL
                ' join the tables in the written order. With the flag off, a correlated subquery
                ' picks the movement with the greatest fechahora.
                If cfg_Configuracion.Param_USA_STRAIGHT_JOIN_PRODSTK Then
                    .CommandText &= " STRAIGHT_JOIN producto_stk_ultimo_mov um on um.producto_stk_id=ps.id
"
                    .CommandText &= " JOIN movimiento m ON um.movimiento_id=m.id
"
                Else
                    .CommandText &= " JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id FROM movimiento WHERE producto_stk_id=ps.id ORDER BY fechahora DESC LIMIT 1)
"
                End If
                ' The WHERE clause is opened here, so every filter appended afterwards must start
                ' with AND.
                .CommandText &= " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
 JOIN deposito d ON m.deposito_id = d.id
 JOIN sector se ON d.sector_id = se.id
 WHERE me.efecto ='INGRESO' AND producto_id = ?producto_id AND ps.vendido = false AND m.propio = 1 "
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("producto_id", producto_id)
                ' A SucursalID of zero or less leaves the branch unrestricted.
                If SucursalID > 0 Then
                    .CommandText &= " AND se.sucursal_id=?sucursal_id "
                    .Parameters.AddWithValue("sucursal_id", SucursalID)
                End If
                ' Each id gets its own placeholder instead of being pasted into the SQL. For
                ' example, "5, 9" becomes "NOT IN (?not_in_0,?not_in_1)" with the trimmed values
                ' "5" and "9" bound to them.
                If list_id_not_in.Length > 0 Then
                    Dim lstNotIn As New List(Of String)
                    Dim idx As Integer = 0
                    For Each sId As String In list_id_not_in.Split(","c)
                        lstNotIn.Add("?not_in_" & idx)
                        .Parameters.AddWithValue("?not_in_" & idx, sId.Trim)
                        idx += 1
                    Next
                    .CommandText &= " AND ps.id NOT IN (" & String.Join(",", lstNotIn) & ")"
                End If
                ' ORDER BY is appended after all WHERE filters and before LIMIT, because SQL
                ' requires that clause order.
                If conciliado.ToUpper = "TRUE" Then
                    .CommandText &= vbCrLf & " ORDER BY ps.conciliado DESC "
                ElseIf conciliado.ToUpper = "FALSE" Then
                    .CommandText &= vbCrLf & " ORDER BY ps.conciliado ASC "
                End If
                If cantidad <> 0 Then
                    .CommandText &= vbCrLf & "LIMIT ?cantidad"
                    .Parameters.AddWithValue("cantidad", cantidad)
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable
                ' The data adapter opens the session connection if it is closed and restores its
                ' state after Fill.
                adaptador.Fill(oTabla)

                CargarLista(oTabla, Lista, False)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the units that were in stock just before Fecha. For each unit it uses the latest
    ''' movement whose calendar day is strictly earlier than Fecha's, so movements made on Fecha
    ''' itself are ignored. For example, a unit that entered two days earlier and left on Fecha is
    ''' still returned. Unlike FillListByProducto, it applies no vendido filter.
    ''' </summary>
    Public Shared Function FillListByProductoAntFecha(producto_id As Integer, SucursalID As Integer, Fecha As Date, Optional ByVal DepositoID As Integer = Nothing, Optional ByVal propio As Boolean? = Nothing) As List(Of producto_stk)
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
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
                ' DepositoID defaults to Nothing, which for an Integer is 0, so the deposit filter
                ' is skipped by default.
                If DepositoID > 0 Then
                    .CommandText &= " AND m.deposito_id=?deposito_id "
                    .Parameters.AddWithValue("deposito_id", DepositoID)
                End If
                ' When propio is Nothing, both own and non-own movements are included; otherwise
                ' only rows matching the given value are kept.
                If propio.HasValue Then
                    .CommandText &= " AND m.propio=?propio"
                    .Parameters.AddWithValue("?propio", propio)
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable
                adaptador.Fill(oTabla)

                CargarLista(oTabla, Lista, False)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Uses the same in-stock, unsold, own-unit rules as FillListByProducto, but scopes the result
    ''' by company instead of branch. The extra join to sucursal exposes empresa_id; an EmpresaID of
    ''' zero or less returns units from every company.
    ''' </summary>
    Public Shared Function FillListByProductoEmpresa(producto_id As Integer, EmpresaID As Integer) As List(Of producto_stk)
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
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
                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable
                adaptador.Fill(oTabla)

                CargarLista(oTabla, Lista, False)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the in-stock units linked through factura_linea to the lines of one invoice. The
    ''' result is always limited to the session's current branch. No vendido or propio filter is
    ''' applied here.
    ''' </summary>
    Public Shared Function FillListByFactura(factura_id As Integer) As List(Of producto_stk)
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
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
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable
                adaptador.Fill(oTabla)

                CargarLista(oTabla, Lista, False)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns in-stock own units of a product in one branch, on a connection supplied by the
    ''' caller. The branch is always filtered, with no zero check. An empty tipoSector skips the
    ''' sector-type filter, and a deposito_id of 0 skips the deposit filter. The producto join comes
    ''' after sector and is only there to satisfy the columns in CAMPOS.
    ''' </summary>
    Public Shared Function FillListByProdSucProp(producto_id As Integer, sucursalID As Integer, ByRef _Conexion As MySqlConnection, Optional tipoSector As String = "", Optional deposito_id As Integer = 0) As List(Of producto_stk)
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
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
                If tipoSector <> "" Then
                    .CommandText &= " AND se.tipo=?tipoSector"
                    .Parameters.AddWithValue("?tipoSector", tipoSector)
                End If
                If deposito_id <> 0 Then
                    .CommandText &= " AND d.id=?deposito_id"
                    .Parameters.AddWithValue("?deposito_id", deposito_id)
                End If
                .Connection = _Conexion
                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable
                adaptador.Fill(oTabla)

                CargarLista(oTabla, Lista, False)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Checks whether one specific unit's latest movement is an INGRESO into an own deposit of the
    ''' given branch. It returns True only when exactly one row comes back.
    ''' </summary>
    Public Shared Function ExisteProductoStkEnSucursalPropia(producto_stk_id As Integer, sucursal_id As Integer, ByRef _Conexion As MySqlConnection) As Boolean
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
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
                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable
                adaptador.Fill(oTabla)
                If oTabla.Rows.Count = 1 Then
                    Return True
                Else
                    Return False
                End If

            End With

        End Using
    End Function


    ''' <summary>
    ''' Returns the in-stock units across every branch of the session's company. These can be
    ''' narrowed by rubro (when RubroId &gt; 0), brand (when marca is non-empty) and product (when
    ''' producto_id &gt; 0). No vendido or propio filter is applied. The filters must stay in step
    ''' with GetCantidadStock, which counts the same rows.
    ''' </summary>
    Public Shared Function FillListToActualizarPrecio(RubroId As Integer, marca As String, ByRef _Conexion As MySqlConnection, Optional producto_id As Integer = 0) As List(Of producto_stk)
        Using oCmd As New MySqlCommand()
            Dim Lista As New List(Of producto_stk)
            With oCmd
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

                ' marca must not be Nothing, because its Length is read; an empty string skips the
                ' brand filter.
                If marca.Length > 0 Then
                    .CommandText &= " AND p.marca= ?marca"
                    .Parameters.AddWithValue("?marca", marca)
                End If
                ' The text of StringIdsSucursales is inserted into the SQL as is. It must
                ' therefore be a non-empty, comma-separated list of numeric ids, or the statement
                ' will not parse.
                .CommandText &= " AND su.id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")"
                If producto_id > 0 Then
                    .CommandText &= " AND ps.producto_id = ?producto_id"
                    .Parameters.AddWithValue("?producto_id", producto_id)
                End If
                .Connection = _Conexion

                Dim adaptador As New MySqlDataAdapter(oCmd)
                Dim oTabla As New DataTable


                adaptador.Fill(oTabla)
                CargarLista(oTabla, Lista, False)
            End With


            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Counts the rows that FillListToActualizarPrecio would return for the same arguments, without
    ''' loading them. The query body is duplicated, so any change to one method's joins or filters
    ''' must be copied to the other.
    ''' </summary>
    Public Shared Function GetCantidadStock(RubroId As Integer, marca As String, ByRef _Conexion As MySqlConnection, Optional producto_id As Integer = 0) As Integer
        Using oCmd As New MySqlCommand()
            With oCmd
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
                ' Unlike adapter Fill, ExecuteScalar does not open the connection, so the caller
                ' must pass an open connection.
                .Connection = _Conexion

                Dim oVALOR As Object = .ExecuteScalar
                ' A non-numeric scalar is reported as 0 instead of raising an error.
                If IsNumeric(oVALOR) Then
                    Return CInt(oVALOR)
                End If
                Return 0
            End With
        End Using
    End Function


    ''' <summary>
    ''' Sets the same precio on every unit in lstProdStk with a single UPDATE. A utilidad of 0
    ''' leaves the utilidad column untouched rather than zeroing it. If _tran is Nothing, the method
    ''' owns a new transaction and commits or rolls it back; otherwise only the caller may commit.
    ''' The connection is opened if needed and left open.
    ''' </summary>
    Public Shared Function UpdatePrecioUtilidad(lstProdStk As List(Of producto_stk), precio As Decimal, utilidad As Decimal,
                                                ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim Resultado As Boolean
        Dim oTrans As MySqlTransaction
        Dim lstIDs As String = ""
        ' Builds the id list for the IN clause, then strips the trailing comma. For example, ids
        ' 12 and 15 give "12,15," and then "12,15".
        For Each prodStk As producto_stk In lstProdStk
            lstIDs &= prodStk.id & ","
        Next
        If lstIDs.Length > 0 Then
            lstIDs = lstIDs.Remove(lstIDs.Length - 1, 1)
        End If

        Using oCMD As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                oTrans = _Conexion.BeginTransaction
            Else
                oTrans = _tran
            End If
            oCMD.Transaction = oTrans
            oCMD.Connection = _Conexion

            With oCMD
                Try
                    If utilidad = 0 Then
                        .CommandText = "UPDATE producto_stk SET precio=?precio WHERE id IN (" & lstIDs & ")"
                        .Parameters.AddWithValue("?precio", precio)
                    Else
                        .CommandText = "UPDATE producto_stk SET precio=?precio,utilidad=?utilidad WHERE id IN (" & lstIDs & ")"
                        .Parameters.AddWithValue("?precio", precio)
                        .Parameters.AddWithValue("?utilidad", utilidad)
                    End If

                    ' The command text is chosen before this point, so only the parameters named
                    ' in that text are bound.
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then oTrans.Commit()
                Catch ex As Exception
                    ' The rollback happens only for a transaction this method started; a caller's
                    ' transaction is left for the caller to roll back.
                    If _tran Is Nothing Then oTrans.Rollback()
                    ' Callers receive a plain Exception carrying only the original message, not
                    ' the original exception type.
                    Throw New Exception(ex.Message)
                End Try
            End With
            ' True is returned whenever no exception was raised; failures surface only as
            ' exceptions.
            Resultado = True
            Return Resultado
        End Using
    End Function
    ''' <summary>
    ''' Assigns provId as the supplier of every unit in lstProdStk with a single UPDATE. It joins
    ''' the ids into an IN list the same way UpdatePrecioUtilidad does. It also has the same
    ''' ownership rule: it commits or rolls back only the transaction it opened when _tran is
    ''' Nothing.
    ''' </summary>
    Public Shared Function UpdateProveedor(lstProdStk As List(Of producto_stk), provId As Integer,
                            ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim Resultado As Boolean
        Dim oTrans As MySqlTransaction
        Dim lstIDs As String = ""
        For Each prodStk As producto_stk In lstProdStk
            ' The ids are concatenated as integers, so no quoting is needed; the trailing comma is
            ' removed below.
            lstIDs &= prodStk.id & ","
        Next
        If lstIDs.Length > 0 Then
            lstIDs = lstIDs.Remove(lstIDs.Length - 1, 1)
        End If

        Using oCMD As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                oTrans = _Conexion.BeginTransaction
            Else
                oTrans = _tran
            End If
            oCMD.Transaction = oTrans
            oCMD.Connection = _Conexion

            With oCMD
                Try
                    .CommandText = "UPDATE producto_stk SET proveedor_id=?proveedor_id WHERE id IN (" & lstIDs & ")"
                    .Parameters.AddWithValue("?proveedor_id", provId)

                    .ExecuteNonQuery()
                    ' When the caller passed _tran, this update is not committed here and becomes
                    ' durable only when the caller commits.
                    If _tran Is Nothing Then oTrans.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then oTrans.Rollback()
                    ' The original exception type is replaced by a plain Exception with the same
                    ' message, so callers must match on the message text.
                    Throw New Exception(ex.Message)
                End Try
            End With
            Resultado = True
            Return Resultado
        End Using
    End Function

#End Region

End Class

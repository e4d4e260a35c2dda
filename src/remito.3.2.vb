' Shared query helpers for remitos, plus two instance loaders. Each one builds a MySQL SELECT over
' the CAMPOS column list of the remito table (alias r). It appends an AND condition and its
' parameter for each filter that is in use, fills a DataTable through a MySqlDataAdapter, and
' turns the rows into objects. Shared functions run on the session connection from
' ClsVariablesSesion.Instancia.getConn and return a new list built by CargarLista. Instance subs
' run on the caller's connection and load only the first row into the current object through
' CargarFila. "WHERE 1=1" lets every optional condition start with AND, in any combination.
Option Strict Off
Imports MySql.Data.MySqlClient

Partial Public Class remito

#Region "Filtros"

    ''' <summary>
    ''' A Date equal to #12:00:00 AM# is the default Date value, the same as Nothing, so desde and
    ''' hasta act as "no bound" unless given. With ambos true, sucursal_origen_id and
    ''' sucursal_destino_id are compared as given, zero included, and either one may match. With
    ''' ambos false, each branch filter applies only when its value is above zero. pendiente must
    ''' not be Nothing, because ToLower is called on it.
    ''' </summary>
    Public Shared Function FillListByParameters(Optional ambos As Boolean = False, Optional sucursal_origen_id As Integer = 0, Optional sucursal_destino_id As Integer = 0, Optional transporte_id As Integer = 0, Optional pendiente As String = "ambos", Optional desde As Date = #12:00:00 AM#, Optional hasta As Date = #12:00:00 AM#, Optional anulado As Boolean? = Nothing, Optional ordenarFecha As Boolean = False, Optional AEntidadDestino As Boolean = False, Optional EntidadDestinoId As Integer = 0, Optional entidad_origen_id As Integer = 0, Optional internos As Boolean? = Nothing, Optional relacionadoAAMesaEntrada As Boolean? = Nothing, Optional filtrarPorHora As Boolean = False) As List(Of remito)
        Using _Comando = New MySqlCommand
            Dim _List As List(Of remito) = New List(Of remito)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbNewLine

                Dim _GroupBy As Boolean = False
                ' The LEFT JOIN gives one row per linked seguimiento row. A remito with three of
                ' them would come back three times, so _GroupBy makes the query add GROUP BY r.id
                ' later to collapse those back to one.
                If relacionadoAAMesaEntrada IsNot Nothing Then
                    .CommandText &= " LEFT JOIN mesa_entrada_seguimiento mes ON mes.remito_id=r.id" & vbNewLine
                    _GroupBy = True
                End If

                .CommandText &= " WHERE 1=1 "

                If ambos Then
                    .CommandText &= " AND (r.sucursal_origen_id=?sucursal_origen_id OR r.sucursal_destino_id=?sucursal_destino_id )"
                    .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
                    .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)

                    ' When the branch is the origin, the date bound is checked against fechahora
                    ' (issue time). When it is the destination, it is checked against entregado
                    ' (delivery time). An undelivered remito has entregado NULL, so that
                    ' comparison is never true, and it can match only through the origin side.
                    If desde <> Nothing Then
                        Dim horaDesdeFechaHora As String = "DATE(r.fechahora) >= ?desde"
                        Dim horaDesdeFechaEntregado As String = "DATE(r.entregado) >= ?desde"
                        'se usa cuando interactua con el filtro hora
                        If filtrarPorHora Then
                            horaDesdeFechaHora = "r.fechahora >= ?desde"
                            horaDesdeFechaEntregado = "r.entregado >= ?desde"
                            .Parameters.AddWithValue("desde", desde)
                        Else
                            .Parameters.AddWithValue("desde", desde.Date)
                        End If
                        .CommandText &= String.Format(" AND ((r.sucursal_origen_id=?sucursal_origen_id AND {0}) OR (r.sucursal_destino_id=?sucursal_destino_id AND {1}))", horaDesdeFechaHora, horaDesdeFechaEntregado)
                    End If

                    ' Mirrors the desde block with <= and the same origin/fechahora,
                    ' destination/entregado pairing. It is appended as a separate AND group.
                    If hasta <> Nothing Then
                        Dim hastaFechaHora As String = "DATE(r.fechahora) <=?hasta"
                        Dim hastaFechaEntregado As String = "DATE(r.entregado) <= ?hasta"
                        'se usa cuando interactua con el filtro hora
                        If filtrarPorHora Then
                            hastaFechaHora = "r.fechahora <=?hasta"
                            hastaFechaEntregado = "r.entregado <= ?hasta"
                            .Parameters.AddWithValue("hasta", hasta)
                        Else
                            .Parameters.AddWithValue("hasta", hasta.Date)
                        End If
                        .CommandText &= String.Format(" AND ((r.sucursal_origen_id=?sucursal_origen_id AND {0}) OR (r.sucursal_destino_id=?sucursal_destino_id AND {1}))", hastaFechaHora, hastaFechaEntregado)
                    End If
                Else
                    If sucursal_origen_id > 0 Then
                        .CommandText &= " AND r.sucursal_origen_id=?sucursal_origen_id "
                        .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
                    End If

                    If sucursal_destino_id > 0 Then
                        .CommandText &= " AND r.sucursal_destino_id=?sucursal_destino_id "
                        .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)
                    End If

                    ' Outside ambos mode only fechahora is used, for both directions. desde and
                    ' hasta are always added as parameters, but the SQL refers to each one only
                    ' when that bound is set.
                    If filtrarPorHora Then
                        If desde <> Nothing Then .CommandText &= " AND r.fechahora >= ?desde"
                        If hasta <> Nothing Then .CommandText &= " AND r.fechahora <=?hasta"
                        .Parameters.AddWithValue("desde", desde)
                        .Parameters.AddWithValue("hasta", hasta)
                    Else
                        If desde <> Nothing Then .CommandText &= " AND DATE(r.fechahora) >= ?desde"
                        If hasta <> Nothing Then .CommandText &= " AND DATE(r.fechahora) <=?hasta"
                        .Parameters.AddWithValue("desde", desde.Date)
                        .Parameters.AddWithValue("hasta", hasta.Date)
                    End If

                End If

                If transporte_id > 0 Then
                    .CommandText &= " AND r.transporte_id=?transporte_id "
                    .Parameters.AddWithValue("?transporte_id", transporte_id)
                End If

                ' "si" keeps undelivered remitos (entregado NULL) and "no" keeps delivered ones,
                ' in any letter case. Any other value, including the default "ambos", adds no
                ' delivery filter.
                If pendiente.ToLower = "si" Then
                    .CommandText &= " AND ISNULL(r.entregado) "
                ElseIf pendiente.ToLower = "no" Then
                    .CommandText &= " AND NOT ISNULL(r.entregado) "
                End If
                ' anulado Nothing returns both cancelled and active remitos. A value restricts the
                ' result to that state.
                If anulado Is Nothing = False Then
                    .CommandText &= " AND r.anulado = ?anulados"
                    .Parameters.AddWithValue("?anulados", anulado)
                End If

                ' With no specific entity id, "> 0" keeps every remito that has a destination
                ' entity. Rows with entidad_destino_id NULL fail the comparison and are dropped.
                If AEntidadDestino Then
                    If EntidadDestinoId > 0 Then
                        .CommandText &= " AND r.entidad_destino_id = ?entidad_id"
                        .Parameters.AddWithValue("?entidad_id", EntidadDestinoId)
                    Else
                        .CommandText &= " AND r.entidad_destino_id > 0"
                    End If
                End If
                If entidad_origen_id > 0 Then
                    .CommandText &= " AND r.entidad_origen_id = ?entidad_origen_id"
                    .Parameters.AddWithValue("?entidad_origen_id", entidad_origen_id)
                End If
                ' Rows whose pertenece is NULL match neither '=' nor '<>', so they are left out
                ' whenever internos has a value.
                If internos Is Nothing = False Then
                    If internos Then
                        .CommandText &= " AND r.pertenece ='INTERNO'"
                    Else
                        .CommandText &= " AND r.pertenece <> 'INTERNO'"
                    End If
                End If
                ' After the LEFT JOIN, mes.id is NULL exactly when no seguimiento row points at
                ' the remito. That is how "linked" and "not linked" are told apart.
                If relacionadoAAMesaEntrada IsNot Nothing Then
                    If relacionadoAAMesaEntrada Then
                        .CommandText &= " AND NOT ISNULL(mes.id)"
                    Else
                        .CommandText &= " AND ISNULL(mes.id)"
                    End If
                End If

                If _GroupBy Then
                    .CommandText &= vbNewLine & " GROUP BY r.id"
                End If
                ' In MySQL, NULLs sort first in ascending order, so pending (undelivered) remitos
                ' come first, then delivered ones by entregado. Within each group the newest
                ' fechahora comes first.
                If ordenarFecha Then
                    .CommandText &= vbNewLine & " ORDER BY r.entregado, r.fechahora DESC"
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                CargarLista(_Table, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Finds non-cancelled remitos with at least one line that moves stock out of or into the given
    ''' deposit. Deposito must not be Nothing, because its id is read for the parameter.
    ''' </summary>
    Public Shared Function FillListByRemitosPorDeposito(Deposito As deposito, desde As Date, hasta As Date, movimiento As Boolean, Optional agrupar As Boolean = True) As List(Of remito)
        Using _Comando = New MySqlCommand
            Dim _List As List(Of remito) = New List(Of remito)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbNewLine
                ' The join yields one row per remito line. The GROUP BY r.id at the end is what
                ' keeps a remito with several matching lines from appearing more than once.
                .CommandText &= " INNER JOIN remito_linea as rl on r.id = rl.remito_id" & vbNewLine
                .CommandText &= " WHERE 1=1 "

                ' With agrupar true the movimiento flag is ignored, and the deposit may be the
                ' origin or destination of any line. With agrupar false, movimiento true selects
                ' lines leaving the deposit and false selects lines entering it.
                If agrupar Then
                    .CommandText &= " AND (rl.deposito_origen_id = ?deposito OR rl.deposito_destino_id = ?deposito)"
                    .Parameters.AddWithValue("?deposito", Deposito.id)
                Else
                    If movimiento Then
                        .CommandText &= " AND (rl.deposito_origen_id = ?deposito)"
                        .Parameters.AddWithValue("?deposito", Deposito.id)
                    Else
                        .CommandText &= " AND (rl.deposito_destino_id = ?deposito)"
                        .Parameters.AddWithValue("?deposito", Deposito.id)
                    End If
                End If
                ' The Nothing default date turns off the matching bound here as well. Both bounds
                ' compare only the calendar date of fechahora.
                If desde <> Nothing Then
                    .CommandText &= " AND DATE(r.fechahora) >= ?desde"
                    .Parameters.AddWithValue("desde", desde.Date)
                End If
                If hasta <> Nothing Then
                    .CommandText &= " AND DATE(r.fechahora) <= ?hasta"
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If
                .CommandText &= " AND r.anulado = FALSE"

                .CommandText &= vbNewLine & " GROUP BY r.id"
                ' Same ordering rule as in FillListByParameters: undelivered remitos (entregado
                ' NULL) first, newest issue time first within each group.
                .CommandText &= vbNewLine & " ORDER BY r.entregado, r.fechahora DESC"

                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                CargarLista(_Table, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Loads into this instance the remito tied to the given comunicacion_linea. If nothing
    ''' matches, the object is left as it was. The query has no ORDER BY, so if several rows match,
    ''' which one is loaded is not fixed. The command runs on _Conexion, which is never reassigned.
    ''' </summary>
    Public Sub FillBycomunicacion_linea(ComunicacionLineaId As Integer,
                                    ByRef _Conexion As MySqlConnection)
        Using _Comando = New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM remito r"
                .CommandText &= " WHERE comunicacion_linea_id = ?comunicacion_linea_id"

                .Parameters.AddWithValue("?comunicacion_linea_id", ComunicacionLineaId)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                If _Table.Rows.Count > 0 Then CargarFila(_Table.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Follows invoice, then invoice lines, then remito lines, then remito, to find a remito billed
    ''' by the given factura. Lines of one invoice can point to several remitos, and the join
    ''' repeats a remito once per line. Only the first returned row is loaded into Me; with no rows
    ''' the object is unchanged.
    ''' </summary>
    Public Sub FillByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando = New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbNewLine
                .CommandText &= "JOIN remito_linea rl ON rl.remito_id=r.id " & vbNewLine
                .CommandText &= "JOIN factura_linea fl ON fl.id=rl.factura_linea_id" & vbNewLine
                .CommandText &= "WHERE fl.factura_id=?factura_id"

                .Parameters.AddWithValue("?factura_id", factura_id)
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                If _Table.Rows.Count > 0 Then CargarFila(_Table.Rows(0), Me)

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Lista los remitos de una sucursal entre 2 fechas (solo traer ENTREGA A DOMICILIO).
    ''' </summary>
    ''' <param name="sucursal_id"></param>
    ''' <param name="desde"></param>
    ''' <param name="hasta"></param>
    ''' <returns></returns>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, desde As Date, hasta As Date, Optional tipoDeEntrega As String = "ENTREGA A DOMICILIO") As List(Of remito)
        Using _Comando = New MySqlCommand
            Dim _List As List(Of remito) = New List(Of remito)
            With _Comando
                ' Parameters can be added before CommandText is set, because they are bound by
                ' name only when the adapter runs the command.
                .Parameters.AddWithValue("sucursal_id", sucursal_id)
                .Parameters.AddWithValue("desde", desde.Date)
                .Parameters.AddWithValue("hasta", hasta.Date)
                .Parameters.AddWithValue("tipoDeEntrega", tipoDeEntrega)

                ' DISTINCT is needed because one remito can be reached through several
                ' delivery-order lines and pickup lines along the join chain. Without it the
                ' remito would repeat once per path.
                .CommandText = "SELECT DISTINCT " & CAMPOS & vbNewLine
                .CommandText &= "FROM orden_entrega oe INNER JOIN orden_entrega_linea oel ON oe.id = oel.orden_entrega_id " & vbNewLine
                .CommandText &= "       INNER JOIN orden_entrega_retiro_linea oerl ON oerl.orden_entrega_linea_id = oel.id " & vbNewLine
                .CommandText &= "       INNER JOIN remito_linea rl ON rl.id = oerl.remito_linea_id " & vbNewLine
                .CommandText &= "       INNER JOIN remito r ON r.id = rl.remito_id " & vbNewLine
                ' Only remitos issued by the branch to an external entity that are neither
                ' cancelled nor delivered qualify. The date check compares calendar days, so the
                ' time parts of desde and hasta do not matter.
                .CommandText &= "WHERE r.sucursal_origen_id = ?sucursal_id AND r.entidad_destino_id > 0 AND r.anulado = 0 AND (ISNULL(r.entregado)) " & vbNewLine
                .CommandText &= "         AND (DATE(r.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)) " & vbNewLine
                ' An empty tipoDeEntrega drops the delivery-type filter entirely, although its
                ' parameter is still added. Because the match uses LIKE, the value may contain %
                ' or _ wildcards. tipoDeEntrega must not be Nothing, because .Length is read.
                If tipoDeEntrega.Length > 0 Then
                    .CommandText &= "         AND oel.tipo_entrega LIKE ?tipoDeEntrega" & vbNewLine
                    ' Only for an exact home-delivery type, remitos already listed in a
                    ' hoja_ruta_comprobante whose hoja_ruta exists are excluded. That leaves those
                    ' not yet assigned to a route.
                    If tipoDeEntrega = "ENTREGA A DOMICILIO" Then
                        .CommandText &= "         AND r.id NOT IN (SELECT hrc.remito_id FROM hoja_ruta_comprobante hrc INNER JOIN hoja_ruta hr ON hr.id = hrc.hoja_ruta_id) "
                    End If
                End If


                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                CargarLista(_Table, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' Unlike the other filters, desde and hasta are always applied, with no check for an unset
    ''' date. DATE() on both sides reduces the comparison to calendar days, even though the full
    ''' values are passed.
    ''' </summary>
    Public Shared Function FillListByEntidad(desde As Date, hasta As Date, Optional ambos As Boolean = True,
    Optional entidadOrigenId As Integer = 0, Optional entidadDestinoId As Integer = 0) As List(Of remito)
        Using _Comando = New MySqlCommand
            Dim _List As List(Of remito) = New List(Of remito)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbNewLine
                .CommandText &= " WHERE DATE(fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
                .Parameters.AddWithValue("desde", desde)
                .Parameters.AddWithValue("hasta", hasta)
                ' With ambos true, both entity ids are compared as given, zero included, and a
                ' match on either side is enough. Otherwise each side filters only when its id is
                ' above zero. Cancelled remitos are not excluded.
                If ambos Then
                    .CommandText &= " AND (entidad_destino_id = ?entidad_destino_id OR entidad_origen_id = ?entidad_origen_id )"
                    .Parameters.AddWithValue("?entidad_origen_id", entidadOrigenId)
                    .Parameters.AddWithValue("?entidad_destino_id", entidadDestinoId)
                Else
                    If entidadOrigenId > 0 Then
                        .CommandText &= " AND entidad_origen_id=?entidad_origen_id "
                        .Parameters.AddWithValue("?entidad_origen_id", entidadOrigenId)
                    End If

                    If entidadDestinoId > 0 Then
                        .CommandText &= " AND entidad_destino_id=?entidad_destino_id "
                        .Parameters.AddWithValue("?entidad_destino_id", entidadDestinoId)
                    End If

                End If
                .CommandText &= " ORDER BY fechahora DESC"
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                CargarLista(_Table, _List)
            End With
            Return _List
        End Using
    End Function

    ''' <summary>
    ''' tipo sets the scope against the session's branch. An unmatched tipo adds no scope filter,
    ''' and only the other filters apply.
    ''' </summary>
    Public Shared Function FillListByTipoSucSesion(tipo As String, pendiente As String, Optional desde As Date = #12:00:00 AM#, Optional hasta As Date = #12:00:00 AM#, Optional entidadID As Integer = 0, Optional anulado As Boolean = False) As List(Of remito)
        ' The scope cases all read ClsVariablesSesion.Instancia.Sucursal.id, so a session branch
        ' must be set whenever tipo matches one of them.
        Using _Comando = New MySqlCommand
            Dim _List As List(Of remito) = New List(Of remito)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbNewLine
                .CommandText &= " WHERE 1=1 "
                Select Case tipo
                    ' Int* cases treat a remito as internal when the relevant entity column is
                    ' NULL. IntRecibidos requires no origin entity, IntEmitidos no destination
                    ' entity, and IntAmbos requires both to be NULL.
                    Case "IntRecibidos"
                        .CommandText &= " AND sucursal_destino_id=?sucursal_destino_id AND ISNULL(entidad_origen_id)"
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "IntEmitidos"
                        .CommandText &= " AND sucursal_origen_id=?sucursal_origen_id AND ISNULL(entidad_destino_id)"
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "IntAmbos"
                        .CommandText &= " AND (sucursal_origen_id=?sucursal_origen_id OR sucursal_destino_id=?sucursal_destino_id ) AND ISNULL(entidad_destino_id) AND ISNULL(entidad_origen_id)"
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    ' Ext* cases match entidadID against the entity column on the opposite side
                    ' from the session branch. In ExtAmbos, the branch and the entity may each be
                    ' on either side, and the single ?entidadID parameter is used twice.
                    Case "ExtRecibidos"
                        .CommandText &= " AND entidad_origen_id=?entidad_origen_id AND sucursal_destino_id=?sucursal_destino_id "
                        .Parameters.AddWithValue("?entidad_origen_id", entidadID)
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "ExtEmitidos"
                        .CommandText &= " AND entidad_destino_id=?entidad_destino_id AND sucursal_origen_id=?sucursal_origen_id "
                        .Parameters.AddWithValue("?entidad_destino_id", entidadID)
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "ExtAmbos"
                        .CommandText &= " AND (sucursal_origen_id=?sucursal_origen_id OR sucursal_destino_id=?sucursal_destino_id ) AND (entidad_destino_id=?entidadID OR entidad_origen_id=?entidadID)"
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        .Parameters.AddWithValue("?entidadID", entidadID)
                End Select
                ' Same pendiente rule as in FillListByParameters, using LCase: "si" keeps
                ' undelivered remitos, "no" keeps delivered ones, and any other value adds
                ' nothing.
                If LCase(pendiente) = "si" Then
                    .CommandText &= " AND ISNULL(r.entregado) "
                ElseIf LCase(pendiente) = "no" Then
                    .CommandText &= " AND NOT ISNULL(r.entregado) "
                End If
                If desde <> Nothing Then
                    .CommandText &= " AND DATE(r.fechahora) >= ?desde"
                    .Parameters.AddWithValue("desde", desde.Date)
                End If
                If hasta <> Nothing Then
                    .CommandText &= " AND DATE(r.fechahora) <= ?hasta"
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If
                ' anulado is not nullable here, so this filter always applies. The default False
                ' returns only active remitos, and True returns only cancelled ones.
                .CommandText &= " AND r.anulado = ?anulado"
                .Parameters.AddWithValue("?anulado", anulado)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim _Adapter As New MySqlDataAdapter(_Comando)
                Dim _Table As New DataTable
                _Adapter.Fill(_Table)
                CargarLista(_Table, _List)
            End With
            Return _List
        End Using
    End Function

#End Region

End Class

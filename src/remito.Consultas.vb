' Builds and runs the MySQL queries that load remito records, either as lists filtered by branch,
' entity, depot, date range, delivery state or annulment, or into the current instance by a
' related communication line or invoice. Each method composes its SQL text step by step with the
' shared CAMPOS column list and binds values as named parameters. It then fills a DataTable
' through a MySqlDataAdapter and turns the rows into objects with CargarLista, or with CargarFila
' for a single instance. The shared list methods take their connection from the session singleton,
' while the instance fillers use the connection the caller passes in.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Runtime.InteropServices

Partial Public Class remito

    ''' <summary>
    ''' Returns the remitos issued by the branch configured as VNL whose pertenece is 'VNL', within
    ''' the given day range, newest first.
    ''' </summary>
    Public Shared Function FillListByRemitosVNL(desde As Date, hasta As Date) As List(Of remito)

        Using cmd As MySqlCommand = New MySqlCommand

            Dim ListaDeRetorno As New List(Of remito)()

            'Campos a traer
            cmd.CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbCrLf &
                              " WHERE DATE(fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"

            With cmd
                ' Both bounds are compared through DATE() on the server, so the time part of desde
                ' and hasta is ignored: a desde at 18:00 still includes a remito stamped 08:00 of
                ' that same day.
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)


                .CommandText &= " AND sucursal_origen_id = ?sucursal_origen_id "
                ' The origin branch is not a parameter of the method; it always comes from the
                ' configuration value, so callers cannot query another branch through this method.
                .Parameters.AddWithValue("?sucursal_origen_id", cfg_Configuracion.Param_ID_SUCURSAL_VNL)
                .CommandText &= " AND pertenece = 'VNL'"
                .CommandText &= " ORDER BY fechahora DESC"

                ' The connection belongs to the session object; End Using disposes only the
                ' command, and the adapter's Fill opens the connection if it is closed and
                ' restores that state afterwards.
                .Connection = ClsVariablesSesion.Instancia.getConn
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' CargarLista turns each DataTable row into a remito and appends it to the list, so an
            ' empty result returns an empty list, never Nothing.
            CargarLista(dt, ListaDeRetorno)

            Return ListaDeRetorno
        End Using
    End Function

    ''' <summary>
    ''' General-purpose search in which every argument left at its default adds no condition, so a
    ''' call with no arguments returns every remito. Each active filter appends one AND clause and
    ''' its parameter to the same command.
    ''' </summary>
    Public Shared Function FillListByParameters(Optional ambos As Boolean = False,
                                                Optional sucursal_origen_id As Integer = 0, Optional sucursal_destino_id As Integer = 0,
                                                Optional transporte_id As Integer = 0, Optional pendiente As String = "ambos",
                                                Optional desde As Date = Nothing, Optional hasta As Date = Nothing,
                                                Optional anulado As Boolean? = Nothing, Optional ordenarFecha As Boolean = False,
                                                Optional AEntidadDestino As Boolean = False, Optional EntidadDestinoId As Integer = 0,
                                                Optional entidad_origen_id As Integer = 0,
                                                Optional internos As Boolean? = Nothing,
                                                Optional relacionadoAAMesaEntrada As Boolean? = Nothing, Optional filtrarPorHora As Boolean = False) As List(Of remito)

        Using cmd As MySqlCommand = New MySqlCommand

            Dim ListaDeRetorno As New List(Of remito)()

            'Campos a traer
            cmd.CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbCrLf

            ' Set when a join can produce several rows per remito, so that a GROUP BY r.id is
            ' added near the end to return each remito once.
            Dim tieneJoins = False

            If relacionadoAAMesaEntrada.HasValue Then
                ' LEFT JOIN keeps remitos with no tracking row (mes.id is then NULL), which is
                ' what lets the later ISNULL(mes.id) test tell linked from unlinked remitos.
                cmd.CommandText &= " LEFT JOIN mesa_entrada_seguimiento mes ON mes.remito_id=r.id" & vbCrLf
                tieneJoins = True
            End If

            ' The constant true condition lets every later filter start with AND, whichever of
            ' them end up active.
            cmd.CommandText &= " WHERE 1=1 "

            'agregar resto de codiciones
            With cmd

                ' With ambos, a remito matches if the branch is its origin or its destination, and
                ' the date bounds are then checked per side: the issue time fechahora for the
                ' origin branch and the delivery time entregado for the destination branch.
                If ambos Then
                    .CommandText &= " AND (r.sucursal_origen_id=?sucursal_origen_id OR r.sucursal_destino_id=?sucursal_destino_id )"
                    'agregar los parametros
                    .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
                    .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)

                    ' An omitted Date argument equals Date.MinValue, so comparing with Nothing
                    ' detects that no bound was given.
                    If desde <> Nothing Then

                        Dim filtroDesdeOrigen = "DATE(r.fechahora) >= ?desde"
                        Dim filtroDesdeDestino = "DATE(r.entregado) >= ?desde"

                        ' Without filtrarPorHora only the day counts: with desde at 10:30, a
                        ' remito from 09:00 that day passes because DATE(fechahora) equals
                        ' desde.Date; with filtrarPorHora the full timestamps are compared and
                        ' that remito is excluded.
                        If filtrarPorHora Then
                            filtroDesdeOrigen = "r.fechahora >= ?desde"
                            filtroDesdeDestino = "r.entregado >= ?desde"

                            .Parameters.AddWithValue("desde", desde)
                        Else
                            .Parameters.AddWithValue("desde", desde.Date)
                        End If

                        ' The same branch parameters are referenced again inside this clause, so
                        ' the desde bound applies to whichever side made the remito match the
                        ' first OR clause.
                        .CommandText += String.Format(" AND ((r.sucursal_origen_id=?sucursal_origen_id AND {0}) OR (r.sucursal_destino_id=?sucursal_destino_id AND {1}))", filtroDesdeOrigen, filtroDesdeDestino)
                    End If

                    If hasta <> Nothing Then
                        Dim filtroHastaOrigen = "DATE(r.fechahora) <=?hasta"
                        Dim filtroHastaDestino = "DATE(r.entregado) <= ?hasta"

                        If filtrarPorHora Then
                            filtroHastaOrigen = "r.fechahora <=?hasta"
                            filtroHastaDestino = "r.entregado <= ?hasta"

                            .Parameters.AddWithValue("hasta", hasta)
                        Else
                            .Parameters.AddWithValue("hasta", hasta.Date)
                        End If

                        .CommandText += String.Format(" AND ((r.sucursal_origen_id=?sucursal_origen_id AND {0}) OR (r.sucursal_destino_id=?sucursal_destino_id AND {1}))", filtroHastaOrigen, filtroHastaDestino)
                    End If
                Else
                    ' Outside the ambos mode, a branch id of 0 or less means no filter on that
                    ' side, and both sides given means origin and destination must both match.
                    If sucursal_origen_id > 0 Then
                        .CommandText &= " AND r.sucursal_origen_id=?sucursal_origen_id "
                        'agregar los parametros
                        .Parameters.AddWithValue("?sucursal_origen_id", sucursal_origen_id)
                    End If
                    If sucursal_destino_id > 0 Then
                        .CommandText &= " AND r.sucursal_destino_id=?sucursal_destino_id "
                        'agregar los parametros
                        .Parameters.AddWithValue("?sucursal_destino_id", sucursal_destino_id)
                    End If

                    If filtrarPorHora Then
                        If desde <> Nothing Then
                            .CommandText &= " AND r.fechahora >= ?desde"
                        End If

                        If hasta <> Nothing Then
                            .CommandText &= " AND r.fechahora <=?hasta"
                        End If

                        ' Both date parameters are bound whether or not their clause was added; an
                        ' unused parameter does not alter the result.
                        .Parameters.AddWithValue("desde", desde)
                        .Parameters.AddWithValue("hasta", hasta)
                    Else
                        If desde <> Nothing Then
                            .CommandText &= " AND DATE(r.fechahora) >= ?desde"
                        End If

                        If hasta <> Nothing Then
                            .CommandText &= " AND DATE(r.fechahora) <=?hasta"
                        End If

                        .Parameters.AddWithValue("desde", desde.Date)
                        .Parameters.AddWithValue("hasta", hasta.Date)
                    End If

                End If

                If transporte_id > 0 Then
                    .CommandText &= " AND r.transporte_id=?transporte_id "
                    'agregar los parametros
                    .Parameters.AddWithValue("?transporte_id", transporte_id)
                End If

                ' Compared in lower case, so "Si" or "SI" also match; any other value, such as the
                ' default "ambos", leaves delivery state unfiltered.
                If pendiente.ToLower = "si" Then 'Si está pendiente de entrega
                    .CommandText += " AND ISNULL(r.entregado) "
                ElseIf pendiente.ToLower = "no" Then 'No está pendiente de entrega 
                    .CommandText += " AND NOT ISNULL(r.entregado) "
                End If

                ' Only a value given explicitly filters by annulment; Nothing returns annulled and
                ' valid remitos alike.
                If anulado.HasValue Then
                    .CommandText &= " AND r.anulado = ?anulados"
                    .Parameters.AddWithValue("?anulados", anulado)
                End If

                ' AEntidadDestino with EntidadDestinoId 0 does not return nothing; it keeps every
                ' remito that has some destination entity, that is any id above zero.
                If AEntidadDestino Then
                    If EntidadDestinoId > 0 Then
                        .CommandText &= " AND r.entidad_destino_id = ?entidad_id"
                        .Parameters.AddWithValue("?entidad_id", EntidadDestinoId)
                    Else 'Sin id
                        .CommandText &= " AND r.entidad_destino_id > 0"
                    End If
                End If

                If entidad_origen_id > 0 Then
                    .CommandText &= " AND r.entidad_origen_id = ?entidad_origen_id"
                    .Parameters.AddWithValue("?entidad_origen_id", entidad_origen_id)
                End If

                ' With SQL comparison rules, a row whose pertenece is NULL matches neither the =
                ' nor the <> condition, so it is left out whenever internos has a value.
                If internos.HasValue Then
                    If internos Then
                        .CommandText += " AND r.pertenece ='INTERNO'"
                    Else
                        .CommandText += " AND r.pertenece <> 'INTERNO'"
                    End If
                End If

                ' True keeps remitos with at least one tracking row; False keeps those for which
                ' the LEFT JOIN found none.
                If relacionadoAAMesaEntrada.HasValue Then
                    If relacionadoAAMesaEntrada Then
                        .CommandText &= " AND NOT ISNULL(mes.id)"
                    Else
                        .CommandText &= " AND ISNULL(mes.id)"
                    End If
                End If

                ' A remito with several tracking rows would appear once per row; grouping by r.id
                ' collapses them, and only happens when the join was added.
                If tieneJoins Then
                    .CommandText &= vbCrLf & " GROUP BY r.id"
                End If


                ' In MySQL ascending order NULLs come first, so undelivered remitos are listed
                ' before delivered ones, and within equal entregado values the newest issue time
                ' comes first.
                If ordenarFecha Then
                    .CommandText &= vbCrLf & " ORDER BY r.entregado, r.fechahora DESC"
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, ListaDeRetorno)

            Return ListaDeRetorno
        End Using
    End Function

    ''' <summary>
    ''' Lists non-annulled remitos that have at least one line moving stock out of or into the given
    ''' depot, within the day range. Deposito must be set, since its id is read in every branch.
    ''' </summary>
    Public Shared Function FillListByRemitosPorDeposito(Deposito As modEntities.deposito, desde As Date, hasta As Date, movimiento As Boolean, Optional agrupar As Boolean = True) As List(Of remito)
        Using cmd As MySqlCommand = New MySqlCommand
            Dim ListaDeRetorno As New List(Of remito)()

            cmd.CommandText = "SELECT " & CAMPOS & " FROM remito r" & vbCrLf

            ' The inner join keeps only remitos with lines and yields one row per matching line,
            ' which is why the query ends with GROUP BY r.id.
            cmd.CommandText &= " INNER JOIN remito_linea as rl on r.id = rl.remito_id" & vbCrLf

            'agregar resto de codiciones
            With cmd

                .CommandText &= " WHERE 1=1 "

                'Depósito
                If agrupar Then
                    ' With agrupar, a line leaving or entering the depot qualifies, and the same
                    ' parameter is used on both sides of the OR.
                    .CommandText &= " AND (rl.deposito_origen_id = ?deposito OR rl.deposito_destino_id = ?deposito)"
                    .Parameters.AddWithValue("?deposito", Deposito.id)
                Else
                    ' Without agrupar, movimiento True restricts to lines leaving the depot and
                    ' False to lines arriving at it.
                    If movimiento Then
                        .CommandText &= " AND (rl.deposito_origen_id = ?deposito)"
                        .Parameters.AddWithValue("?deposito", Deposito.id)
                    Else
                        .CommandText &= " AND (rl.deposito_destino_id = ?deposito)"
                        .Parameters.AddWithValue("?deposito", Deposito.id)
                    End If
                End If

                ' Only the day part of each bound is sent and compared, matching the DATE()
                ' applied to fechahora.
                If desde <> Nothing Then
                    'agregar los parámetros
                    .CommandText &= " AND DATE(r.fechahora) >= ?desde"
                    .Parameters.AddWithValue("desde", desde.Date)
                End If

                If hasta <> Nothing Then
                    'agregar los parámetros
                    .CommandText &= " AND DATE(r.fechahora) <= ?hasta"
                    .Parameters.AddWithValue("hasta", hasta.Date)
                End If

                ' Annulled remitos are always excluded here; unlike the general search there is no
                ' argument to include them.
                .CommandText &= " AND r.anulado = FALSE"

                .CommandText &= vbCrLf & " GROUP BY r.id"

                .CommandText &= vbCrLf & " ORDER BY r.entregado, r.fechahora DESC"

                .Connection = ClsVariablesSesion.Instancia.getConn
            End With


            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, ListaDeRetorno)

            Return ListaDeRetorno
        End Using
    End Function

    ''' <summary>
    ''' Loads into this instance the remito linked to the given communication line, using the
    ''' caller's connection so it can run within the caller's connection or transaction context.
    ''' </summary>
    Public Sub FillBycomunicacion_linea(ByVal ComunicacionLineaId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM remito r" & " WHERE comunicacion_linea_id = ?comunicacion_linea_id"
            cmd.Parameters.AddWithValue("?comunicacion_linea_id", ComunicacionLineaId)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' If nothing matches, the instance keeps its previous values and no error is raised;
            ' if several match, only the first returned row is loaded.
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Finds a remito through its lines: remito_linea points at factura_linea, whose factura_id
    ''' must equal the given invoice.
    ''' </summary>
    Public Sub FillByFactura(factura_id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand
            cmd.CommandText = "SELECT " + CAMPOS + " FROM remito r
JOIN remito_linea rl ON rl.remito_id=r.id 
JOIN factura_linea fl ON fl.id=rl.factura_linea_id
WHERE fl.factura_id=?factura_id"
            cmd.Parameters.AddWithValue("?factura_id", factura_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' A remito with several lines on the invoice appears several times and an invoice may
            ' involve several remitos; the query has no ORDER BY, so which one is loaded into this
            ' instance is not fixed by the query.
            If dt.Rows.Count > 0 Then
                CargarFila(dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Lists undelivered, non-annulled remitos from the given branch addressed to some entity and
    ''' tied to delivery-order pickup lines, within the day range; by default only those for home
    ''' delivery that are not yet on any route sheet.
    ''' </summary>
    Public Shared Function FillListBySucursal(sucursal_id As Integer, desde As Date, hasta As Date, Optional tipoDeEntrega As String = "ENTREGA A DOMICILIO") As List(Of remito)

        Using cmd As MySqlCommand = New MySqlCommand

            Dim ListaDeRetorno As New List(Of remito)()

            With cmd
                ' Parameters are bound before the SQL text exists; this works because they are
                ' only matched to the placeholders when the adapter executes the command.
                .Parameters.AddWithValue("sucursal_id", sucursal_id)
                .Parameters.AddWithValue("desde", desde.Date)
                .Parameters.AddWithValue("hasta", hasta.Date)
                .Parameters.AddWithValue("tipoDeEntrega", tipoDeEntrega)

                ' DISTINCT is needed because the chain of joins from delivery order to remito
                ' yields one row per pickup line, which can repeat the same remito.
                .CommandText = "SELECT DISTINCT " & CAMPOS & vbCrLf
                .CommandText += "FROM orden_entrega oe INNER JOIN orden_entrega_linea oel ON oe.id = oel.orden_entrega_id " + vbCrLf
                .CommandText += "       INNER JOIN orden_entrega_retiro_linea oerl ON oerl.orden_entrega_linea_id = oel.id " + vbCrLf
                .CommandText += "       INNER JOIN remito_linea rl ON rl.id = oerl.remito_linea_id " + vbCrLf
                .CommandText += "       INNER JOIN remito r ON r.id = rl.remito_id " + vbCrLf
                ' ISNULL(r.entregado) keeps only remitos not yet delivered, and entidad_destino_id
                ' > 0 keeps only those addressed to an external entity.
                .CommandText += "WHERE r.sucursal_origen_id = ?sucursal_id AND r.entidad_destino_id > 0 AND r.anulado = 0 AND (ISNULL(r.entregado)) " + vbCrLf
                .CommandText += "         AND (DATE(r.fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)) " + vbCrLf

                If tipoDeEntrega.Length > 0 Then
                    ' LIKE allows wildcards in tipoDeEntrega; an empty string skips this filter
                    ' and also the route-sheet exclusion below.
                    .CommandText += "         AND oel.tipo_entrega LIKE ?tipoDeEntrega" + vbCrLf

                    If tipoDeEntrega = "ENTREGA A DOMICILIO" Then
                        ' Only for home delivery, remitos already on a route sheet that still
                        ' exists are dropped, so the list shows what is still to be routed.
                        .CommandText += "         AND r.id NOT IN (SELECT hrc.remito_id FROM hoja_ruta_comprobante hrc INNER JOIN hoja_ruta hr ON hr.id = hrc.hoja_ruta_id) "
                    End If
                End If

                .Connection = ClsVariablesSesion.Instancia.getConn
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, ListaDeRetorno)

            Return ListaDeRetorno
        End Using

    End Function

    ''' <summary>
    ''' Lists remitos in a day range linked to external entities, newest first; the date parameters
    ''' keep their time part but DATE() on both sides reduces the comparison to whole days.
    ''' </summary>
    Public Shared Function FillListByEntidad(desde As Date, hasta As Date, Optional ambos As Boolean = True, Optional entidadOrigenId As Integer = 0, Optional entidadDestinoId As Integer = 0) As List(Of remito)

        Using cmd As MySqlCommand = New MySqlCommand

            Dim ListaDeRetorno As New List(Of remito)()

            'Campos a traer
            cmd.CommandText = "SELECT " + CAMPOS + " FROM remito r" + vbCrLf

            cmd.CommandText += " WHERE DATE(fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)"
            cmd.Parameters.AddWithValue("desde", desde)
            cmd.Parameters.AddWithValue("hasta", hasta)

            ' With ambos, a remito matches if its destination equals entidadDestinoId or its
            ' origin equals entidadOrigenId; both ids are compared even when one is 0.
            If ambos Then
                cmd.CommandText += " AND (entidad_destino_id = ?entidad_destino_id OR entidad_origen_id = ?entidad_origen_id )"
                'agregar los parametros
                cmd.Parameters.AddWithValue("?entidad_origen_id", entidadOrigenId)
                cmd.Parameters.AddWithValue("?entidad_destino_id", entidadDestinoId)
            Else
                ' Without ambos, each id above zero adds its own AND condition, and if both are 0
                ' only the date range applies.
                If entidadOrigenId > 0 Then
                    cmd.CommandText += " AND entidad_origen_id=?entidad_origen_id "
                    'agregar los parametros
                    cmd.Parameters.AddWithValue("?entidad_origen_id", entidadOrigenId)
                End If
                If entidadDestinoId > 0 Then
                    cmd.CommandText += " AND entidad_destino_id=?entidad_destino_id "
                    'agregar los parametros
                    cmd.Parameters.AddWithValue("?entidad_destino_id", entidadDestinoId)
                End If
            End If

            cmd.CommandText &= " ORDER BY fechahora DESC"

            cmd.Connection = ClsVariablesSesion.Instancia.getConn

            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, ListaDeRetorno)

            Return ListaDeRetorno
        End Using
    End Function

    ''' <summary>
    ''' Lists remitos relative to the session's branch, chosen by a tipo keyword that separates
    ''' internal from external movements and received from issued ones.
    ''' </summary>
    Public Shared Function FillListByTipoSucSesion([tipo] As String, pendiente As String, Optional desde As Date = Nothing, Optional hasta As Date = Nothing, Optional entidadID As Integer = 0, Optional anulado As Boolean = False) As List(Of remito)

        Using cmd As MySqlCommand = New MySqlCommand

            Dim ListaDeRetorno As New List(Of remito)()

            'Campos a traer
            cmd.CommandText = "SELECT " + CAMPOS + " FROM remito r" + vbCrLf
            cmd.CommandText += " WHERE 1=1 "

            'agregar resto de codiciones
            With cmd

                ' Filters use the session branch. For the Int cases the other side must have no
                ' party. A tipo not listed adds no condition of its own; the other filters apply.
                Select Case [tipo]
                    Case "IntRecibidos"
                        .CommandText += " AND sucursal_destino_id=?sucursal_destino_id AND ISNULL(entidad_origen_id)"
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "IntEmitidos"
                        .CommandText += " AND sucursal_origen_id=?sucursal_origen_id AND ISNULL(entidad_destino_id)"
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "IntAmbos"
                        .CommandText += " AND (sucursal_origen_id=?sucursal_origen_id OR sucursal_destino_id=?sucursal_destino_id ) AND ISNULL(entidad_destino_id) AND ISNULL(entidad_origen_id)"
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "ExtRecibidos"
                        .CommandText += " AND entidad_origen_id=?entidad_origen_id AND sucursal_destino_id=?sucursal_destino_id "
                        .Parameters.AddWithValue("?entidad_origen_id", entidadID)
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "ExtEmitidos"
                        .CommandText += " AND entidad_destino_id=?entidad_destino_id AND sucursal_origen_id=?sucursal_origen_id "
                        .Parameters.AddWithValue("?entidad_destino_id", entidadID)
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                    Case "ExtAmbos"
                        .CommandText += " AND (sucursal_origen_id=?sucursal_origen_id OR sucursal_destino_id=?sucursal_destino_id ) AND (entidad_destino_id=?entidadID OR entidad_origen_id=?entidadID)"
                        .Parameters.AddWithValue("?sucursal_origen_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        .Parameters.AddWithValue("?sucursal_destino_id", ClsVariablesSesion.Instancia.Sucursal.id)
                        .Parameters.AddWithValue("?entidadID", entidadID)
                    Case Else
                End Select

                ' Omitted bounds leave that end of the range open; given bounds are compared by
                ' day only.
                If desde <> Nothing Then
                    .CommandText += " AND DATE(fechahora) >= ?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If

                If hasta <> Nothing Then
                    .CommandText += " AND DATE(fechahora) <= ?hasta"
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If

                ' LCase makes the delivery-state keyword case-insensitive; other values leave it
                ' unfiltered.
                If LCase(pendiente) = "si" Then
                    .CommandText += " AND ISNULL(entregado) "
                ElseIf LCase(pendiente) = "no" Then
                    .CommandText += " AND NOT ISNULL(entregado) "
                End If

                ' Annulment is always filtered: with the default False only valid remitos are
                ' returned, and True returns only annulled ones.
                .CommandText += " AND anulado = ?anulado"
                .Parameters.AddWithValue("?anulado", anulado)

                .Connection = ClsVariablesSesion.Instancia.getConn
            End With

            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            CargarLista(dt, ListaDeRetorno)

            Return ListaDeRetorno
        End Using
    End Function

End Class

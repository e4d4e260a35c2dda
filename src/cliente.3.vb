' Selects active clients whose birthday, wedding anniversary or profession celebration day falls
' inside a date window, and loads them into cliente lists. Each method builds a MySQL SELECT from
' a base query plus optional filters (branch ids, user id, address and update date), binds
' parameters, fills a DataTable through a MySqlDataAdapter and hands it to CargarLista. The date
' match ignores the stored year: the month and day are rebuilt in the year of each end of the
' window and then compared. All methods except FillListParaCampanias take their connection from
' ClsVariablesSesion.Instancia.getConn and leave the _Conexion argument unused, while
' FillListParaCampanias gets its command from getConsultaParaCampanias and runs it on _Conexion.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports modEntities.clsFunciones
Imports Newtonsoft.Json

Partial Public Class cliente
    Inherits entidad

    ''' <summary>
    ''' Returns active clients (e.baja=0 and no baja_cliente) whose birthday falls between fecha1
    ''' and fecha2, limited to the branches in lstSucursal. The update-date range applies only when
    ''' ConDomicilio is True.
    ''' </summary>
    Public Shared Shadows Function FillListByCompleanosTelemarketing(fecha1 As Date, fecha2 As Date, fechaActualizacionDesde As Date, fechaActualizacionHasta As Date, UsuarioID As Integer, lstSucursal As List(Of sucursal), ByRef _Conexion As MySqlConnection, Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of cliente)

            With cmd
                ' The session connection is used here, not the _Conexion argument.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim stringIds As String = ""
                For Each obj In lstSucursal
                    stringIds &= obj.id & ","
                Next

                ' Each id is followed by a comma, so ids 3 and 7 give "3,7," and Remove drops the
                ' last comma to leave "3,7". An empty lstSucursal leaves stringIds as "", and
                ' Remove(-1) then throws ArgumentOutOfRangeException.
                stringIds = stringIds.Remove(stringIds.Length - 1)
                ' The usuario_id column is read from the link table instead of the client row;
                ' with the LEFT JOIN it is NULL for clients that have no link row.
                Dim cmpUsuario As String = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")
                ' Each birth date is moved into fecha1's year, and also into fecha2's year, and then compared as a date.
                ' Example: fecha1 2024-03-01, fecha2 2024-03-31 and birth date 1990-03-15 give
                ' '2024-03-15', which is in range. The birth year itself never takes part.
                .CommandText = "SELECT " & cmpUsuario & " FROM entidad e
 JOIN cliente c ON c.entidad_id=e.id
 LEFT JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id 
 WHERE (CONCAT(?anoFecha1,DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(?anoFecha2,DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) AND e.baja=0 AND ISNULL(c.baja_cliente)
"
                ' A client passes through either its link-table branch or its own c.sucursal_id.
                ' With no link row, cu.sucursal_id is NULL, so only c.sucursal_id can match. The
                ' ids are inserted into the SQL text, not bound as parameters.
                .CommandText &= " AND (cu.sucursal_id IN (" & stringIds & ") OR c.sucursal_id IN (" & stringIds & "))"
                ' A UsuarioID of zero or less means no user filter. A positive one also drops
                ' clients with no link row, because cu.usuario_id is then NULL.
                If UsuarioID > 0 Then
                    .CommandText &= " AND cu.usuario_id=?usuario_id
"
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If
                If ConDomicilio Then
                    ' Keeps rows with a non-blank address that does not contain 'SE MUDO' and an
                    ' update date between the two bounds, both inclusive.
                    .CommandText &= " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion BETWEEN ?fecha_actualizacionDesde AND ?fecha_actualizacionHasta
"
                End If
                ' Collapses the several rows a client gets when it has more than one link row into
                ' one row per entity.
                .CommandText &= " GROUP BY e.id
"
                ' Sorting by month and day gives calendar order regardless of birth year. A window
                ' from Dec 20 to Jan 10 therefore lists the January birthdays before the December
                ' ones.
                .CommandText &= " ORDER BY MONTH(e.fecha_nacimiento),DAY(e.fecha_nacimiento)
"
                ' Two years are tried because the window can span a year end. For 2023-12-20 to
                ' 2024-01-10, a birthday on 01-05 becomes '2023-01-05' (outside) and '2024-01-05'
                ' (inside), so it matches through the second year.
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                ' Both update bounds are always bound, but the SQL refers to them only when
                ' ConDomicilio is True.
                .Parameters.AddWithValue("?fecha_actualizacionDesde", fechaActualizacionDesde)
                .Parameters.AddWithValue("?fecha_actualizacionHasta", fechaActualizacionHasta)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                ' Fill opens the connection if it is closed and closes it again afterwards.
                da.Fill(dt)

                ' CargarLista turns the rows of dt into the entries of lst.
                CargarLista(dt, lst)

            End With

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Passes UsuarioID 0, so there is no user filter, and ConDomicilio keeps its default of False.
    ''' </summary>
    Public Shared Shadows Function FillListByAniversario(fecha1 As DateTime, fecha2 As DateTime, fechaActualizacion As DateTime, ByRef _Conexion As MySqlConnection) As List(Of cliente)
        FillListByAniversario = FillListByAniversario(fecha1, fecha2, fechaActualizacion, 0, _Conexion)
    End Function

    ''' <summary>
    ''' Matches on the wedding date (c.fecha_casamiento). The inner JOIN on the link table,
    ''' restricted to the company's branch ids, drops every client that has no link row in those
    ''' branches; the telemarketing variants differ because they use a LEFT JOIN.
    ''' </summary>
    Public Shared Shadows Function FillListByAniversario(fecha1 As DateTime, fecha2 As DateTime, fechaActualizacion As DateTime, UsuarioID As Integer, ByRef _Conexion As MySqlConnection, Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of cliente)

            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim cmpUsuario As String = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")
                ' The branch list is the company's id string from the session, inserted directly
                ' into the JOIN condition.
                .CommandText = "SELECT " & cmpUsuario & " FROM entidad e
 JOIN cliente c ON c.entidad_id=e.id
 JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id AND cu.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")
 WHERE (CONCAT(?anoFecha1,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(?anoFecha2,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) AND e.baja=0 AND ISNULL(c.baja_cliente)
"

                If UsuarioID > 0 Then
                    .CommandText &= " AND cu.usuario_id=?usuario_id
"
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If
                If ConDomicilio Then
                    ' Here fecha_actualizacion has only a lower bound; the telemarketing variants
                    ' use a range.
                    .CommandText &= " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion >= ?fecha_actualizacion
"
                End If

                .CommandText &= " GROUP BY e.id
"
                .CommandText &= " ORDER BY MONTH(c.fecha_casamiento),DAY(c.fecha_casamiento)
"
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                ' Always bound, but used only when ConDomicilio is True.
                .Parameters.AddWithValue("?fecha_actualizacion", fechaActualizacion)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lst)

            End With

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Same filtering as the birthday telemarketing query, but on c.fecha_casamiento.
    ''' </summary>
    Public Shared Shadows Function FillListByAniversarioTelemarketing(fecha1 As Date, fecha2 As Date, fechaActualizacionDesde As Date, fechaActualizacionHasta As Date, UsuarioID As Integer, lstSucursal As List(Of sucursal), ByRef _Conexion As MySqlConnection, Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of cliente)

            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim stringIds As String = ""
                For Each obj In lstSucursal
                    stringIds &= obj.id & ","
                Next

                stringIds = stringIds.Remove(stringIds.Length - 1)
                Dim cmpUsuario As String = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")
                ' ?fecha1 and ?fecha2 are not wrapped in DATE() here, so any time of day they
                ' carry takes part in the BETWEEN comparison.
                .CommandText = "SELECT " & cmpUsuario & " FROM entidad e
 JOIN cliente c ON c.entidad_id=e.id
 LEFT JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id 
 WHERE (CONCAT(?anoFecha1,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN ?fecha1 AND ?fecha2 OR CONCAT(?anoFecha2,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN ?fecha1 AND ?fecha2) AND e.baja=0 AND ISNULL(c.baja_cliente)
"
                ' Same branch rule as the birthday variant: a match on either the link-table
                ' branch or the client's own branch.
                .CommandText &= " AND (cu.sucursal_id IN (" & stringIds & ") OR c.sucursal_id IN (" & stringIds & "))"
                If UsuarioID > 0 Then
                    .CommandText &= " AND cu.usuario_id=?usuario_id
"
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If
                If ConDomicilio Then
                    .CommandText &= " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion BETWEEN ?fecha_actualizacionDesde AND ?fecha_actualizacionHasta
"
                End If
                .CommandText &= " GROUP BY e.id
"
                .CommandText &= " ORDER BY MONTH(c.fecha_casamiento),DAY(c.fecha_casamiento)
"
                ' The two years let a window that spans a year end match anniversaries on both
                ' sides of it.
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                .Parameters.AddWithValue("?fecha_actualizacionDesde", fechaActualizacionDesde)
                .Parameters.AddWithValue("?fecha_actualizacionHasta", fechaActualizacionHasta)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                CargarLista(dt, lst)

            End With

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Chooses among three date sources: birth date, wedding date or the profession's
    ''' fecha_celebracion. It returns clients whose date falls in the window and who have no task of
    ''' tarea_categoria_id whose DATEDIFF from fecha1 is at most 90 days. Clients must also have a
    ''' non-null address that does not contain 'mudo'.
    ''' </summary>
    Public Shared Shadows Function FillListBySalutacionTareas(ByRef _Conexion As MySqlConnection, fecha1 As DateTime, fecha2 As DateTime, tarea_categoria_id As Integer, str As String) As List(Of cliente)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of cliente)
            With cmd

                ' The match is exact, so str must be one of the three uppercase values shown; any
                ' other value leaves CommandText unset.
                Select Case str
                    Case "CUMPLEAÑOS"
                        ' The NOT IN subquery lists clients in the same date window who already
                        ' have a task of the given category. A task dated after fecha1 gives a
                        ' negative DATEDIFF, which is also at most 90, so it excludes the client
                        ' too.
                        .CommandText = "SELECT e.id,c.legajo,c.fecha_alta,c.cupo,c.exdomicilio,c.domicilio_laboral,c.fecha_actualizacion,
c.fecha_casamiento,c.valora,c.entidad_id,c.sucursal_id,
c.profesion_id,c.ocupacion_id,c.estado_id,c.usuario_id,c.personalidad,c.baja_cliente,e.cuil,e.apellido,e.nombre,e.estado_civil,
e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.mail,e.observacion,e.iva,e.foto,e.localidad_id,e.baja
 FROM entidad e JOIN cliente c ON c.entidad_id=e.id  where e.id not in
(SELECT e.id FROM entidad e JOIN cliente c ON c.entidad_id=e.id join tarea t on e.id = t.entidad_id left join tarea_categoria tc on tc.id = t.tarea_categoria_id
where (CONCAT(YEAR(?fecha1),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) 
and tc.id = ?tarea_categoria_id and DATEDIFF(?fecha1,t.fecha_hora_tarea) <= 90)
and (CONCAT(YEAR(?fecha1),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2))
 AND e.baja = 0 AND ISNULL(c.baja_cliente) and not ISNULL(e.domicilio) AND not e.domicilio like '%mudo%'
ORDER BY DATE_FORMAT(fecha_nacimiento, '%m %d'),e.apellido,e.nombre 
   "

                    ' Same structure as the birthday case, but on c.fecha_casamiento.
                    Case "ANIVERSARIOS"
                        .CommandText = "SELECT e.id,c.legajo,c.fecha_alta,c.cupo,c.exdomicilio,c.domicilio_laboral,c.fecha_actualizacion,
c.fecha_casamiento,c.valora,c.entidad_id,c.sucursal_id,
c.profesion_id,c.ocupacion_id,c.estado_id,c.usuario_id,c.personalidad,c.baja_cliente,e.cuil,e.apellido,e.nombre,e.estado_civil,
e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.mail,e.observacion,e.iva,e.foto,e.localidad_id,e.baja
 FROM entidad e JOIN cliente c ON c.entidad_id=e.id  where e.id not in
(SELECT e.id FROM entidad e JOIN cliente c ON c.entidad_id=e.id join tarea t on e.id = t.entidad_id left join tarea_categoria tc on tc.id = t.tarea_categoria_id
where (CONCAT(YEAR(?fecha1),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) 
and tc.id = ?tarea_categoria_id and DATEDIFF(?fecha1,t.fecha_hora_tarea) <= 90)
and (CONCAT(YEAR(?fecha1),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2))
 AND e.baja = 0 AND ISNULL(c.baja_cliente) and not ISNULL(e.domicilio) AND not e.domicilio like '%mudo%'
ORDER BY DATE_FORMAT(fecha_casamiento, '%m %d'),e.apellido,e.nombre 
   "
                    Case "PROFESIONES"
                        ' The inner JOIN on profesion drops clients with no profession. The date
                        ' compared belongs to the profession, so every client in a matching
                        ' profession shares the same day.
                        .CommandText = "SELECT e.id,c.legajo,c.fecha_alta,c.cupo,c.exdomicilio,c.domicilio_laboral,c.fecha_actualizacion,
 c.fecha_casamiento,c.valora,c.entidad_id,c.sucursal_id,
 c.profesion_id,c.ocupacion_id,c.estado_id,c.usuario_id,c.personalidad,c.baja_cliente,e.cuil,e.apellido,e.nombre,e.estado_civil,
 e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.mail,e.observacion,e.iva,e.foto,e.localidad_id,e.baja
 FROM entidad e JOIN cliente c ON c.entidad_id=e.id  JOIN profesion p ON c.profesion_id = p.id
 WHERE e.id not in
 (SELECT e.id FROM entidad e JOIN cliente c ON c.entidad_id=e.id JOIN profesion p ON c.profesion_id = p.id  JOIN tarea t ON e.id = t.entidad_id LEFT JOIN tarea_categoria tc ON tc.id = t.tarea_categoria_id
 WHERE (CONCAT(YEAR(?fecha1),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) 
 and tc.id = ?tarea_categoria_id AND DATEDIFF(?fecha1,t.fecha_hora_tarea) <= 90)
 and (CONCAT(YEAR(?fecha1),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) 
 AND e.baja = 0 AND ISNULL(c.baja_cliente) and not ISNULL(e.domicilio) AND not e.domicilio like '%mudo%'
 ORDER BY DATE_FORMAT(p.fecha_celebracion, '%m %d'),e.apellido,e.nombre 
   "
                End Select

                .Connection = ClsVariablesSesion.Instancia.getConn
                ' The years used in CONCAT are taken with YEAR() in SQL from these same
                ' parameters, unlike the other methods, which bind the years separately.
                .Parameters.AddWithValue("?tarea_categoria_id", tarea_categoria_id)
                ' Only the date part of fecha1 and fecha2 is used, so the time part is
                ' dropped.
                .Parameters.AddWithValue("?fecha1", fecha1.Date)
                .Parameters.AddWithValue("?fecha2", fecha2.Date)

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' The rows come back sorted by month and day of the chosen date, then by surname
                ' and name.
                CargarLista(dt, lst)
            End With

            Return lst
        End Using
    End Function

    ''' <summary>
    ''' getConsultaParaCampanias builds the whole filtered, paged query (its first argument is
    ''' False). The result is loaded the same way as in the other methods. Date arguments that are
    ''' left out arrive as Nothing, which for Date is its default value, not a null.
    ''' </summary>
    Public Shared Function FillListParaCampanias(ByRef _Conexion As MySqlConnection, Optional cantLimite As Integer = 0, Optional nroPag As Integer = 0, Optional cumpleanios_desde As Date = Nothing, Optional cumpleanios_hasta As Date = Nothing, Optional aniversario_desde As Date = Nothing, Optional aniversario_hasta As Date = Nothing, Optional sucursal_id As Integer = 0, Optional cliente_categoria_id As Integer = 0, Optional profesion_id As Integer = 0, Optional ocupacion_id As Integer = 0, Optional actualizado_desde As Date = Nothing, Optional actualizado_hasta As Date = Nothing, Optional sexo As String = "", Optional estadoCivil As String = "", Optional provinciaId As Integer = 0, Optional localidadId As Integer = 0) As List(Of cliente)
        Dim lst As New List(Of cliente)

        Dim cmd As MySqlCommand = getConsultaParaCampanias(False, cantLimite, nroPag, cumpleanios_desde, cumpleanios_hasta, aniversario_desde, aniversario_hasta, sucursal_id, cliente_categoria_id, profesion_id, ocupacion_id, actualizado_desde, actualizado_hasta, sexo, estadoCivil, provinciaId, localidadId)
        With cmd
            ' Unlike the other methods, this one runs on the connection passed in by the caller.
            .Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)
            CargarLista(dt, lst)

        End With

        Return lst
    End Function


End Class

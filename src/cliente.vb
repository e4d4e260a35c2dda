' Builds and runs MySQL queries that return lists of clients, each joining the cliente table to
' its entidad row and loading the filled DataTable into cliente objects through CargarLista. Most
' methods follow one pattern: they start a base SELECT over the shared CAMPOS column list, append
' optional AND clauses with their parameters, fill a DataTable through a MySqlDataAdapter, then
' load the list. The birthday, wedding-anniversary and profession searches test a month-day
' against a date range by placing it in both range years, and they keep only active clients
' (e.baja = 0 and no baja_cliente). The campaign list and the campaign count hand the same filter
' arguments to getConsultaParaCampanias, so both run on one query builder. Several methods take
' their connection from the ClsVariablesSesion session object.
Imports System.Collections.Generic
Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class cliente
    Inherits entidad

#Region "Subs y Functions"

#Region "Listas"

    ''' <summary>
    ''' Este metodo busca un listado de clientes SIN resultado en un proceso y periodo dado. (opcionalmente incluye un cliente)
    ''' </summary>
    Public Overloads Shared Function FillListByProcesoADevengar(ByRef _Conexion As MySqlConnection, proceso_cat_id As Integer, periodo As Date, Optional cliente_id As Integer = 0, Optional dadosDeBaja As Boolean? = False, Optional estadoActivos As Boolean? = Nothing, Optional LimiteResultados As Integer = 1000) As List(Of cliente)
        ' Returns clients that have no libro_diario entry, for any process of category
        ' proceso_cat_id, whose vencimiento falls in periodo's month and year. Only periodo.Year
        ' and periodo.Month are read, so any day of that month gives the same result. The inner
        ' join to estado means a client without a matching estado row is never returned.
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM cliente c" & vbCrLf &
                               " JOIN entidad e ON c.entidad_id=e.id" & vbCrLf &
                               " JOIN estado est ON est.id=c.estado_id" & vbCrLf &
                               " WHERE c.entidad_id NOT IN (SELECT entidad_id FROM libro_diario l JOIN proceso p ON p.id=l.proceso_id WHERE p.proceso_cat_id=?proceso_cat_id AND YEAR(l.vencimiento)=?anio AND MONTH(l.vencimiento)=?mes)"
                .Parameters.AddWithValue("?proceso_cat_id", proceso_cat_id)
                .Parameters.AddWithValue("?anio", periodo.Year)
                .Parameters.AddWithValue("?mes", periodo.Month)

                ' A cliente_id of zero or less skips this filter and searches every client.
                If cliente_id > 0 Then
                    .CommandText &= " AND entidad_id = ?cliente_id"
                    .Parameters.AddWithValue("cliente_id", cliente_id)
                End If

                ' This is a three-state filter. Nothing leaves deregistration unchecked. True
                ' keeps a client when either the entity is flagged (e.baja <> 0) or the client has
                ' a baja_cliente value. False, the default, needs both of these to be clear.
                If dadosDeBaja IsNot Nothing Then
                    If dadosDeBaja Then
                        .CommandText &= " AND (e.baja <> 0 OR NOT ISNULL(c.baja_cliente))"
                    Else
                        .CommandText &= " AND e.baja = 0 AND ISNULL(c.baja_cliente)"
                    End If
                End If

                ' Nothing, the default, ignores the state. True keeps clients whose estado is not
                ' marked negativo, and False keeps only those that are.
                If estadoActivos IsNot Nothing Then
                    If estadoActivos Then
                        .CommandText &= " AND NOT est.negativo"
                    Else
                        .CommandText &= " AND est.negativo"
                    End If
                End If

                ' A limit of zero or less appends no LIMIT, so every match is returned. The
                ' integer is written straight into the SQL text.
                If LimiteResultados > 0 Then
                    .CommandText &= vbCrLf & " LIMIT " & LimiteResultados
                End If

                .Connection = _Conexion

                ' DbDataAdapter.Fill opens a closed connection itself and restores it to its
                ' earlier state afterwards, so these list methods accept a closed connection.
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using
    End Function
    ''' <summary>
    ''' Instance method that returns at most 1000 clients matching partial-text filters on surname,
    ''' name and document number, plus an optional place filter. The baja flag drives two conditions
    ''' at once: e.baja must equal the flag, and baja_cliente must be set when the flag is True or
    ''' empty when it is False. A client flagged in only one of the two places therefore matches
    ''' neither call.
    ''' </summary>
    Public Function FillListByFilterExtendido(ByRef _Conexion As MySqlConnection, Optional apellido As String = "", Optional nombre As String = "", Optional nro_documento As String = "", Optional baja As Boolean = False,
                                              Optional provinciaId As Integer = 0, Optional localidadId As Integer = 0) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)

            With cmd
                .CommandText = "Select " & CAMPOS & vbCrLf &
                               " FROM entidad e" & vbCrLf &
                               " JOIN cliente c On c.entidad_id=e.id" & vbCrLf &
                               "  WHERE e.baja = ?baja"
                If baja Then
                    .CommandText &= " And Not ISNULL(c.baja_cliente)"
                Else
                    .CommandText &= " And ISNULL(c.baja_cliente)"
                End If

                .Parameters.AddWithValue("baja", baja)

                ' The text arguments are read through .Length, so they must not be Nothing; pass
                ' an empty string to skip a filter. Each value is wrapped in %, so "ez" matches
                ' any surname that contains ez anywhere.
                If apellido.Length > 0 Then
                    .CommandText &= " And apellido Like ?apellido"
                    .Parameters.AddWithValue("apellido", "%" & apellido & "%")
                End If

                If nombre.Length > 0 Then
                    .CommandText &= " And nombre Like ?nombre"
                    .Parameters.AddWithValue("nombre", "%" & nombre & "%")
                End If

                If nro_documento.Length > 0 Then
                    .CommandText &= " And nro_documento Like ?nro_documento"
                    .Parameters.AddWithValue("nro_documento", "%" & nro_documento & "%")
                End If

                ' A positive localidadId takes precedence over provinciaId. The province is used
                ' only when no locality is given, and it then matches every locality whose
                ' provincia_id equals it.
                If localidadId > 0 Then
                    .CommandText &= " And e.localidad_id In (Select id FROM localidad where id=?localidadId) "
                    .Parameters.AddWithValue("localidadId", localidadId)
                ElseIf provinciaId > 0 Then
                    .CommandText &= " And e.localidad_id In (Select l.id FROM provincia p join localidad l On p.id=l.provincia_id WHERE p.id=?provinciaId) "
                    .Parameters.AddWithValue("provinciaId", provinciaId)
                End If

                ' The cap here is fixed, unlike FillListByProcesoADevengar, where the caller
                ' chooses it.
                .CommandText &= " LIMIT 1000"
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using
    End Function

    ''' <summary>
    ''' Shorthand for the full overload. UsuarioID 0 applies no user filter, and ConDomicilio False
    ''' leaves the address and update date unchecked.
    ''' </summary>
    Public Overloads Shared Function FillListByCompleanos(fecha1 As Date, fecha2 As Date, fechaActualizacion As Date, ByRef _Conexion As MySqlConnection) As List(Of cliente)

        Return FillListByCompleanos(fecha1, fecha2, fechaActualizacion, 0, _Conexion)

    End Function

    ''' <summary>
    ''' Returns active clients whose birthday month-day falls between fecha1 and fecha2, limited to
    ''' clients assigned in cliente_usuario_sucursal to one of the company's branches. Results are
    ''' sorted by month and then by day of birth. When a range crosses the new year, January
    ''' birthdays are therefore listed before December ones.
    ''' </summary>
    Public Overloads Shared Function FillListByCompleanos(fecha1 As Date, fecha2 As Date, fechaActualizacion As Date,
                                                          UsuarioID As Integer, ByRef _Conexion As MySqlConnection,
                                                          Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)

            With cmd
                ' The command runs on the session connection returned by
                ' ClsVariablesSesion.Instancia.getConn.
                .Connection = ClsVariablesSesion.Instancia.getConn

                ' usuario_id is read from the assignment row rather than the cliente row. The
                ' alias keeps the result column named usuario_id, as in the plain CAMPOS list.
                Dim campos_aux = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")

                ' Each birthday is moved into fecha1's year and into fecha2's year before the range
                ' test. For example, with fecha1 in year Y, a birth on 03-10 becomes "Y-03-10".
                .CommandText = "SELECT " & campos_aux & " FROM entidad e" & vbCrLf &
                                        " JOIN cliente c ON c.entidad_id=e.id" & vbCrLf &
                                        " JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id AND cu.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")" & vbCrLf &
                                        " WHERE (CONCAT(?anoFecha1,DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(?anoFecha2,DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) AND e.baja=0 AND ISNULL(c.baja_cliente)" & vbCrLf

                ' A UsuarioID of zero or less returns clients of every user. A positive value
                ' keeps only assignment rows that belong to that user.
                If UsuarioID > 0 Then
                    .CommandText = .CommandText & " AND cu.usuario_id=?usuario_id" & vbCrLf
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If

                ' With ConDomicilio, a client also needs a non-blank domicilio that does not
                ' contain SE MUDO, and a fecha_actualizacion on or after fechaActualizacion. The
                ' ?fecha_actualizacion parameter is bound in either case.
                If ConDomicilio Then
                    .CommandText = .CommandText & " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion >= ?fecha_actualizacion" & vbCrLf
                End If
                ' A client assigned to several users or branches produces one joined row per
                ' assignment, so grouping by e.id reduces this to one row per client.
                .CommandText &= " GROUP BY e.id" & vbCrLf
                .CommandText &= " ORDER BY MONTH(e.fecha_nacimiento),DAY(e.fecha_nacimiento)" & vbCrLf
                ' Example: with fecha1 = Y-12-20 and fecha2 = (Y+1)-01-10, a birth on 01-05 gives
                ' "Y-01-05", which is outside the range, and "(Y+1)-01-05", which is inside it, so
                ' the client is kept. A birth on 06-01 fails both tests. When both dates share a
                ' year, the two tests are identical.
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                .Parameters.AddWithValue("?fecha_actualizacion", fechaActualizacion)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using

    End Function

    ''' <summary>
    ''' Telemarketing variant of the birthday search, with three differences. The branch list comes
    ''' from lstSucursal instead of the company. The assignment join is a LEFT JOIN, so a client can
    ''' also qualify through its own c.sucursal_id. The update-date filter is a closed range from
    ''' fechaActualizacionDesde to fechaActualizacionHasta.
    ''' </summary>
    Public Overloads Shared Function FillListByCompleanosTelemarketing(fecha1 As Date, fecha2 As Date, fechaActualizacionDesde As Date, fechaActualizacionHasta As Date, UsuarioID As Integer, lstSucursal As List(Of sucursal), ByRef _Conexion As MySqlConnection, Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)
            Dim strSucIds As String = ""
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' Builds a comma list such as "3,7," from the branch ids, then drops the trailing
                ' comma. lstSucursal must hold at least one branch: for an empty list, Remove is
                ' called with -1 and throws ArgumentOutOfRangeException.
                For Each r In lstSucursal
                    strSucIds = strSucIds & CStr(r.id) & ","
                Next
                strSucIds = strSucIds.Remove(strSucIds.Length - 1)

                Dim campos_aux = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")

                .CommandText = "SELECT " & campos_aux & " FROM entidad e" & vbCrLf &
                                        " JOIN cliente c ON c.entidad_id=e.id" & vbCrLf &
                                        " LEFT JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id " & vbCrLf &
                                        " WHERE (CONCAT(?anoFecha1,DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(?anoFecha2,DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) AND e.baja=0 AND ISNULL(c.baja_cliente)" & vbCrLf
                ' A client matches when either an assignment row or its own cliente record names
                ' one of the branches. After the LEFT JOIN, a client with no assignment row has
                ' NULL cu columns and can qualify only through c.sucursal_id.
                .CommandText &= " AND (cu.sucursal_id IN (" & strSucIds & ") OR c.sucursal_id IN (" & strSucIds & "))"
                ' cu.usuario_id is NULL for clients that have no assignment row, so a positive
                ' UsuarioID drops those clients even when their c.sucursal_id matched.
                If UsuarioID > 0 Then
                    .CommandText = .CommandText & " AND cu.usuario_id=?usuario_id" & vbCrLf
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If

                If ConDomicilio Then
                    ' BETWEEN includes both ends, so clients updated exactly on
                    ' fechaActualizacionDesde or fechaActualizacionHasta are kept.
                    .CommandText = .CommandText & " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion BETWEEN ?fecha_actualizacionDesde AND ?fecha_actualizacionHasta" & vbCrLf
                End If
                ' Several matching assignment rows for one client collapse to a single row here.
                .CommandText &= " GROUP BY e.id" & vbCrLf
                .CommandText &= " ORDER BY MONTH(e.fecha_nacimiento),DAY(e.fecha_nacimiento)" & vbCrLf
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                .Parameters.AddWithValue("?fecha_actualizacionDesde", fechaActualizacionDesde)
                .Parameters.AddWithValue("?fecha_actualizacionHasta", fechaActualizacionHasta)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using
    End Function

    ''' <summary>
    ''' Shorthand for the full anniversary overload, with no user filter and no address or
    ''' update-date check.
    ''' </summary>
    Public Overloads Shared Function FillListByAniversario(fecha1 As Date, fecha2 As Date, fechaActualizacion As Date,
                                                           ByRef _Conexion As MySqlConnection) As List(Of cliente)

        Return FillListByAniversario(fecha1, fecha2, fechaActualizacion, 0, _Conexion)

    End Function

    ''' <summary>
    ''' Same as the full birthday search, but it tests and orders by the wedding date
    ''' c.fecha_casamiento. For a client with no wedding date, DATE_FORMAT and CONCAT yield NULL, so
    ''' neither range test holds and the client is left out.
    ''' </summary>
    Public Overloads Shared Function FillListByAniversario(fecha1 As Date, fecha2 As Date, fechaActualizacion As Date,
                                                           UsuarioID As Integer, ByRef _Conexion As MySqlConnection, Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)

            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn

                Dim campos_aux = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")

                ' The assignment must be in one of the company's branches. The id list from
                ' ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales is placed directly
                ' inside the IN clause.
                .CommandText = "SELECT " & campos_aux & " FROM entidad e" & vbCrLf &
                                        " JOIN cliente c ON c.entidad_id=e.id" & vbCrLf &
                                        " JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id AND cu.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ")" & vbCrLf &
                                        " WHERE (CONCAT(?anoFecha1,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(?anoFecha2,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) AND e.baja=0 AND ISNULL(c.baja_cliente)" & vbCrLf
                ' Zero or less means every user. A positive id keeps only that user's assignments.
                If UsuarioID > 0 Then
                    .CommandText = .CommandText & " AND cu.usuario_id=?usuario_id" & vbCrLf
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If
                ' Same address and update-date rule as the birthday search, applied only when
                ' ConDomicilio is True.
                If ConDomicilio Then
                    .CommandText = .CommandText & " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion >= ?fecha_actualizacion" & vbCrLf
                End If
                ' One row per client, even when the client has several assignment rows in the
                ' company's branches.
                .CommandText &= " GROUP BY e.id" & vbCrLf
                .CommandText &= " ORDER BY MONTH(c.fecha_casamiento),DAY(c.fecha_casamiento)" & vbCrLf
                ' Parameters are bound after the text is complete. Each named placeholder appears
                ' several times in the SQL but is bound only once.
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                .Parameters.AddWithValue("?fecha_actualizacion", fechaActualizacion)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using

    End Function

    ''' <summary>
    ''' Anniversary counterpart of FillListByCompleanosTelemarketing. It uses the same branch-list
    ''' building, LEFT JOIN, branch OR test and update-date range, with c.fecha_casamiento as the
    ''' date tested and sorted.
    ''' </summary>
    Public Overloads Shared Function FillListByAniversarioTelemarketing(fecha1 As Date, fecha2 As Date, fechaActualizacionDesde As Date, fechaActualizacionHasta As Date, UsuarioID As Integer, lstSucursal As List(Of sucursal), ByRef _Conexion As MySqlConnection, Optional ConDomicilio As Boolean = False) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)
            Dim strSucIds As String = ""
            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn
                ' As in the birthday variant, lstSucursal must not be empty, or the Remove call
                ' below throws.
                For Each r In lstSucursal
                    strSucIds = strSucIds & CStr(r.id) & ","
                Next
                strSucIds = strSucIds.Remove(strSucIds.Length - 1)

                Dim campos_aux = CAMPOS.Replace("c.usuario_id", "cu.usuario_id as usuario_id")

                .CommandText = "SELECT " & campos_aux & " FROM entidad e" & vbCrLf &
                                        " JOIN cliente c ON c.entidad_id=e.id" & vbCrLf &
                                        " LEFT JOIN cliente_usuario_sucursal cu ON cu.cliente_id=e.id " & vbCrLf &
                                        " WHERE (CONCAT(?anoFecha1,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(?anoFecha2,DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) AND e.baja=0 AND ISNULL(c.baja_cliente)" & vbCrLf
                ' A client qualifies through either an assignment row or its own c.sucursal_id in
                ' the list.
                .CommandText &= " AND (cu.sucursal_id IN (" & strSucIds & ") OR c.sucursal_id IN (" & strSucIds & "))"
                ' A positive UsuarioID also drops clients that have no assignment row, because
                ' their cu.usuario_id is NULL.
                If UsuarioID > 0 Then
                    .CommandText = .CommandText & " AND cu.usuario_id=?usuario_id" & vbCrLf
                    .Parameters.AddWithValue("?usuario_id", UsuarioID)
                End If
                If ConDomicilio Then
                    .CommandText = .CommandText & " AND TRIM(domicilio)<>'' AND NOT e.domicilio LIKE '%SE MUDO%' AND fecha_actualizacion BETWEEN ?fecha_actualizacionDesde AND ?fecha_actualizacionHasta" & vbCrLf
                End If
                ' Collapses a client's several matching assignment rows into one.
                .CommandText &= " GROUP BY e.id" & vbCrLf
                .CommandText &= " ORDER BY MONTH(c.fecha_casamiento),DAY(c.fecha_casamiento)" & vbCrLf
                .Parameters.AddWithValue("?anoFecha1", fecha1.Year)
                .Parameters.AddWithValue("?anoFecha2", fecha2.Year)
                .Parameters.AddWithValue("?fecha1", fecha1)
                .Parameters.AddWithValue("?fecha2", fecha2)
                .Parameters.AddWithValue("?fecha_actualizacionDesde", fechaActualizacionDesde)
                .Parameters.AddWithValue("?fecha_actualizacionHasta", fechaActualizacionHasta)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using

    End Function
#End Region


#Region "Campanias"
    ''' <summary>
    ''' Chooses one of three fixed queries by the label in str. It returns active clients whose
    ''' birth date, wedding date or profession celebration date falls in the range, excluding
    ''' clients that already have a task of category tarea_categoria_id near fecha1. Every query
    ''' also needs a non-null domicilio that does not contain mudo. The columns are listed
    ''' explicitly instead of taken from CAMPOS.
    ''' </summary>
    Public Overloads Shared Function FillListBySalutacionTareas(ByRef _Conexion As MySqlConnection, fecha1 As Date, fecha2 As Date, tarea_categoria_id As Integer, str As String) As List(Of cliente)
        Using cmd As New MySqlCommand()
            Dim listRet As New List(Of cliente)

            With cmd
                Dim dt As DataTable
                ' The label is compared with the exact strings below, including the Ñ in
                ' CUMPLEAÑOS.
                Select Case str
                    ' The subquery collects clients with a task of the given category for which
                    ' DATEDIFF(fecha1, task date) is at most 90. With fecha1 = Y-06-01, a task on
                    ' Y-03-15 gives 78 and excludes the client. A task dated after fecha1 gives a
                    ' negative difference and also excludes the client.
                    Case "CUMPLEAÑOS"
                        ' Each date is moved into fecha1's year and into fecha2's year before the
                        ' range test, so a range from 12-20 to 01-10 keeps both of its ends.
                        .CommandText = "SELECT e.id,c.legajo,c.fecha_alta,c.cupo,c.exdomicilio,c.domicilio_laboral,c.fecha_actualizacion," & vbCrLf &
                                        "c.fecha_casamiento,c.valora,c.entidad_id,c.sucursal_id," & vbCrLf &
                                        "c.profesion_id,c.ocupacion_id,c.estado_id,c.usuario_id,c.personalidad,c.baja_cliente,e.cuil,e.apellido,e.nombre,e.estado_civil," & vbCrLf &
                                        "e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.mail,e.observacion,e.iva,e.foto,e.localidad_id,e.baja" & vbCrLf &
                                        " FROM entidad e JOIN cliente c ON c.entidad_id=e.id  where e.id not in" & vbCrLf &
                                        "(SELECT e.id FROM entidad e JOIN cliente c ON c.entidad_id=e.id join tarea t on e.id = t.entidad_id left join tarea_categoria tc on tc.id = t.tarea_categoria_id" & vbCrLf &
                                        "where (CONCAT(YEAR(?fecha1),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) " & vbCrLf &
                                        "and tc.id = ?tarea_categoria_id and DATEDIFF(?fecha1,t.fecha_hora_tarea) <= 90)" & vbCrLf &
                                        "and (CONCAT(YEAR(?fecha1),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2))" & vbCrLf &
                                        " AND e.baja = 0 AND ISNULL(c.baja_cliente) and not ISNULL(e.domicilio) AND not e.domicilio like '%mudo%'" & vbCrLf &
                                        "ORDER BY DATE_FORMAT(fecha_nacimiento, '%m %d'),e.apellido,e.nombre " & vbCrLf & "   "

                    ' Same structure as the birthday query, using c.fecha_casamiento for the range
                    ' test, the task exclusion and the sort. Clients with no wedding date never
                    ' pass the range test.
                    Case "ANIVERSARIOS"
                        .CommandText = "SELECT e.id,c.legajo,c.fecha_alta,c.cupo,c.exdomicilio,c.domicilio_laboral,c.fecha_actualizacion," & vbCrLf &
                                        "c.fecha_casamiento,c.valora,c.entidad_id,c.sucursal_id," & vbCrLf &
                                        "c.profesion_id,c.ocupacion_id,c.estado_id,c.usuario_id,c.personalidad,c.baja_cliente,e.cuil,e.apellido,e.nombre,e.estado_civil," & vbCrLf &
                                        "e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.mail,e.observacion,e.iva,e.foto,e.localidad_id,e.baja" & vbCrLf &
                                        " FROM entidad e JOIN cliente c ON c.entidad_id=e.id  where e.id not in" & vbCrLf &
                                        "(SELECT e.id FROM entidad e JOIN cliente c ON c.entidad_id=e.id join tarea t on e.id = t.entidad_id left join tarea_categoria tc on tc.id = t.tarea_categoria_id" & vbCrLf &
                                        "where (CONCAT(YEAR(?fecha1),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) " & vbCrLf &
                                        "and tc.id = ?tarea_categoria_id and DATEDIFF(?fecha1,t.fecha_hora_tarea) <= 90)" & vbCrLf &
                                        "and (CONCAT(YEAR(?fecha1),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2))" & vbCrLf &
                                        " AND e.baja = 0 AND ISNULL(c.baja_cliente) and not ISNULL(e.domicilio) AND not e.domicilio like '%mudo%'" & vbCrLf &
                                        "ORDER BY DATE_FORMAT(fecha_casamiento, '%m %d'),e.apellido,e.nombre " & vbCrLf & "   "

                    ' The inner join to profesion drops clients without a profession. The date
                    ' tested is the profession's fecha_celebracion, so every client of one
                    ' profession shares that date, and within it they are sorted by surname and
                    ' name.
                    Case "PROFESIONES"
                        .CommandText = "SELECT e.id,c.legajo,c.fecha_alta,c.cupo,c.exdomicilio,c.domicilio_laboral,c.fecha_actualizacion," & vbCrLf &
                                        " c.fecha_casamiento,c.valora,c.entidad_id,c.sucursal_id," & vbCrLf &
                                        " c.profesion_id,c.ocupacion_id,c.estado_id,c.usuario_id,c.personalidad,c.baja_cliente,e.cuil,e.apellido,e.nombre,e.estado_civil," & vbCrLf &
                                        " e.sexo,e.domicilio,e.fecha_nacimiento,e.tipo_documento,e.nro_documento,e.mail,e.observacion,e.iva,e.foto,e.localidad_id,e.baja" & vbCrLf &
                                        " FROM entidad e JOIN cliente c ON c.entidad_id=e.id  JOIN profesion p ON c.profesion_id = p.id" & vbCrLf &
                                        " WHERE e.id not in" & vbCrLf &
                                        " (SELECT e.id FROM entidad e JOIN cliente c ON c.entidad_id=e.id JOIN profesion p ON c.profesion_id = p.id  JOIN tarea t ON e.id = t.entidad_id LEFT JOIN tarea_categoria tc ON tc.id = t.tarea_categoria_id" & vbCrLf &
                                        " WHERE (CONCAT(YEAR(?fecha1),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) " & vbCrLf &
                                        " and tc.id = ?tarea_categoria_id AND DATEDIFF(?fecha1,t.fecha_hora_tarea) <= 90)" & vbCrLf &
                                        " and (CONCAT(YEAR(?fecha1),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2) OR CONCAT(YEAR(?fecha2),DATE_FORMAT(p.fecha_celebracion,'-%m-%d')) BETWEEN DATE(?fecha1) AND DATE(?fecha2)) " & vbCrLf &
                                        " AND e.baja = 0 AND ISNULL(c.baja_cliente) and not ISNULL(e.domicilio) AND not e.domicilio like '%mudo%'" & vbCrLf &
                                        " ORDER BY DATE_FORMAT(p.fecha_celebracion, '%m %d'),e.apellido,e.nombre " & vbCrLf & "   "

                End Select

                ' The connection and parameters are set after the Select, so they serve whichever
                ' query was chosen. The command runs on the session connection.
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("?tarea_categoria_id", tarea_categoria_id)
                ' .Date removes the time of day, so YEAR(), DATE() and DATEDIFF work from calendar
                ' days starting at midnight.
                .Parameters.AddWithValue("?fecha1", fecha1.Date)
                .Parameters.AddWithValue("?fecha2", fecha2.Date)

                Dim da As New MySqlDataAdapter(cmd)
                dt = New DataTable
                da.Fill(dt)
                CargarLista(dt, listRet)
            End With
            Return listRet
        End Using
    End Function

    ''' <summary>
    ''' Delegates the SQL to getConsultaParaCampanias, passing False as the first argument together
    ''' with the paging values and every filter. It then runs the command on _Conexion and loads the
    ''' rows. The optional Date arguments default to Nothing, which in VB is Date.MinValue, and are
    ''' forwarded unchanged.
    ''' </summary>
    Public Overloads Shared Function FillListParaCampanias(ByRef _Conexion As MySqlConnection,
                         Optional ByVal cantLimite As Integer = 0, Optional nroPag As Integer = 0,
                         Optional cumpleanios_desde As Date = Nothing, Optional cumpleanios_hasta As Date = Nothing,
                         Optional aniversario_desde As Date = Nothing, Optional aniversario_hasta As Date = Nothing,
                         Optional sucursal_id As Integer = 0, Optional cliente_categoria_id As Integer = 0,
                         Optional profesion_id As Integer = 0, Optional ocupacion_id As Integer = 0,
                         Optional actualizado_desde As Date = Nothing, Optional actualizado_hasta As Date = Nothing,
                         Optional sexo As String = "",
                         Optional estadoCivil As String = "", Optional provinciaId As Integer = 0,
                         Optional localidadId As Integer = 0) As List(Of cliente)


        Dim listRet As New List(Of cliente)

        Dim myComm As MySqlCommand = getConsultaParaCampanias(False, cantLimite, nroPag, cumpleanios_desde, cumpleanios_hasta, aniversario_desde, aniversario_hasta,
                                                  sucursal_id, cliente_categoria_id, profesion_id, ocupacion_id,
                                                  actualizado_desde, actualizado_hasta, sexo, estadoCivil, provinciaId, localidadId)
        ' The caller's connection is attached only after the builder returns the command.
        myComm.Connection = _Conexion

        Dim da As New MySqlDataAdapter(myComm)
        Dim dt As New DataTable
        ' As in the other list methods, Fill opens a closed connection on its own.
        da.Fill(dt)
        CargarLista(dt, listRet)

        Return listRet

    End Function


    ''' <summary>
    ''' Count counterpart of FillListParaCampanias. It passes True, a limit of 0 and page 0 to the
    ''' same builder with the same filters, then reads the first column of the first row through
    ''' ExecuteScalar.
    ''' </summary>
    Public Shared Function getCantParaCampanias(ByRef _Conexion As MySqlConnection, Optional cumpleanios_desde As Date = Nothing, Optional cumpleanios_hasta As Date = Nothing, Optional aniversario_desde As Date = Nothing, Optional aniversario_hasta As Date = Nothing, Optional sucursal_id As Integer = 0, Optional cliente_categoria_id As Integer = 0, Optional profesion_id As Integer = 0, Optional ocupacion_id As Integer = 0, Optional actualizado_desde As Date = Nothing, Optional actualizado_hasta As Date = Nothing, Optional sexo As String = "", Optional estadoCivil As String = "", Optional provinciaId As Integer = 0, Optional localidadId As Integer = 0) As Integer
        Dim cmd As MySqlCommand = getConsultaParaCampanias(True, 0, 0, cumpleanios_desde, cumpleanios_hasta, aniversario_desde, aniversario_hasta, sucursal_id, cliente_categoria_id, profesion_id, ocupacion_id, actualizado_desde, actualizado_hasta, sexo, estadoCivil, provinciaId, localidadId)

        With cmd
            ' Unlike DataAdapter.Fill, ExecuteScalar does not open the connection, so _Conexion
            ' must already be open when this is called.
            .Connection = _Conexion

            ' CInt narrows the scalar to Integer. It throws if the value is DBNull or does not fit
            ' in an Integer.
            Return CInt(.ExecuteScalar())

        End With

    End Function
#End Region
#End Region

End Class

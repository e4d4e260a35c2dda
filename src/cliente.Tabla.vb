' Loads, lists and saves customers, each stored as a cliente row that matches one entidad row
' through entidad_id. Readers build a SELECT from CAMPOS joined to entidad, fill a DataTable and
' turn each row into an object through cargarLista and cargarFila, which also sets id to
' entidad_id. Writers first insert or update the entidad part through IEntidad to get or keep the
' id, then write the cliente columns through dbTABLAS under the same connection and optional
' transaction. Estado, Ocupacion and Profesion are resolved on first read from the ClsEnumerados
' lists. Categories are read from the database through the session connection unless
' FillListByCategoriaCuota has already filled them.
Option Explicit On

Imports MySql.Data.MySqlClient
Imports System.Reflection

Partial Public Class cliente
    Inherits entidad


#Region "propiedades"

    Public Property entidad_id As Integer

    Public Property legajo As String

    Public Property fecha_alta As Date

    Public Property cupo As Decimal

    Public Property domicilio_laboral As String

    Public Property fecha_actualizacion As Date

    Public Property fecha_casamiento As Date

    Public Property fecha_bloqueo As Date
    Public Property valora As String

    Public Property exdomicilio As String

    Public Property personalidad As String

    Public Property baja_cliente As Date

    Public Property adicionales As String

    Public Property sucursal_id As Integer

    Public Property profesion_id As Integer

    Public Property ocupacion_id As Integer

    Public Property estado_id As Integer

    Public Property usuario_id As Integer
    Public Property lista_precio_id As Integer

    Public Property EstadoFila_cliente As Char

    ''' <summary>
    ''' Cache behind Estado; Nothing means "not resolved yet", so setting Nothing forces a fresh
    ''' lookup on the next read.
    ''' </summary>
    Dim _Estado As estado
    Public Property Estado As estado
        Get
            ' With estado_id 0 the result is an empty estado that stays cached; a non-zero
            ' estado_id must exist in ClsEnumerados Estados, because ToList(0) on an empty match
            ' raises an exception.
            If _Estado Is Nothing Then
                _Estado = New estado
                If Me.estado_id <> 0 Then
                    _Estado = ClsEnumerados.Instancia.Estados.Where(Function(e) e.id = Me.estado_id).ToList(0)
                End If
            End If
            Return _Estado
        End Get
        Set(value As estado)
            _Estado = value
        End Set
    End Property
    Dim _Ocupacion As ocupacion
    Public Property Ocupacion As ocupacion
        Get
            ' Same rule as Estado: an ocupacion_id of 0 caches an empty ocupacion, and any other
            ' id must be present in the Ocupaciones list or indexing item 0 fails.
            If _Ocupacion Is Nothing Then
                _Ocupacion = New ocupacion
                If Me.ocupacion_id <> 0 Then
                    _Ocupacion = ClsEnumerados.Instancia.Ocupaciones.Where(Function(o) o.id = Me.ocupacion_id).ToList(0)
                End If
            End If
            Return _Ocupacion
        End Get
        Set(value As ocupacion)
            _Ocupacion = value
        End Set
    End Property
    Dim _Profesion As profesion
    Public Property Profesion As profesion
        Get
            ' Cached like Ocupacion: profesion_id 0 gives an empty object.
            If _Profesion Is Nothing Then
                _Profesion = New profesion
                If Me.profesion_id <> 0 Then
                    _Profesion = ClsEnumerados.Instancia.Profesiones.Where(Function(p) p.id = Me.profesion_id).ToList(0)
                End If
            End If
            Return _Profesion
        End Get
        Set(value As profesion)
            _Profesion = value
        End Set
    End Property
    Dim _lst_ClienteClienteCat As List(Of cliente_cliente_cat)
    ''' <summary>
    ''' The customer's categories. FillListByCategoriaCuota fills it for every customer it returns;
    ''' otherwise it is read once, on first use, through the session connection.
    ''' </summary>
    Public Property lst_ClienteClienteCat As List(Of cliente_cliente_cat)
        Get
            If _lst_ClienteClienteCat Is Nothing Then
                _lst_ClienteClienteCat = New List(Of cliente_cliente_cat)
                ' A customer not yet saved (id 0) caches an empty list, and it is not reloaded
                ' after saving unless the property is set again.
                If Me.id > 0 Then
                    _lst_ClienteClienteCat = cliente_cliente_cat.FillListByClientes(New List(Of Integer) From {Me.id}, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_ClienteClienteCat
        End Get
        Set(value As List(Of cliente_cliente_cat))
            _lst_ClienteClienteCat = value
        End Set
    End Property

    ''' <summary>
    ''' Name, inside adicionales, of the instalment amount that FillListByCategoriaCuota filters on.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicCuota As String
        Get
            Return "importe_cuota"
        End Get
    End Property
    ''' <summary>
    ''' Name, inside adicionales, of the date the customer started at the current job.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicFechaIngresoLaboral As String
        Get
            Return "fecha_ingreso_laboral"
        End Get
    End Property
    ''' <summary>
    ''' Name, inside each mail's adicionales, of the greeting categories that mail may receive.
    ''' </summary>
    Public Shared ReadOnly Property vNombreAdicPermisoSalutacion As String
        Get
            Return "PERMISO_SALUTACION"
        End Get
    End Property

    ''' <summary>
    ''' A blocking date is set when it is later than the 1900-01-01 that stands for "no date".
    ''' </summary>
    Public ReadOnly Property vTieneFechaBloqueo As Boolean
        Get
            ' Any time of day within a year after 1900 counts, so only the 1900 placeholder and
            ' earlier years read as "not set".
            Return fecha_bloqueo.Year > 1900
        End Get
    End Property

    ''' <summary>
    ''' Months from the job start date kept in adicionales to today; 0 when none is kept.
    ''' </summary>
    Public ReadOnly Property vAntiguedadLaboral As Integer
        Get
            Dim valor As String = getAdicional(vNombreAdicFechaIngresoLaboral)
            If Not IsDate(valor) Then Return 0
            ' DateDiff in months counts calendar month boundaries and ignores the day, so a start
            ' on the 31st of one month and today on the 1st of the next gives 1.
            Return CInt(DateDiff(DateInterval.Month, CDate(valor), ClsMain.FechaHoy))
        End Get
    End Property

    ''' <summary>
    ''' The name of the entity that this customer has a PAREJA relation with, or "".
    ''' </summary>
    Public ReadOnly Property v_Pareja As String
        Get
            ' Queries the relations on every read through the session connection; when several
            ' PAREJA relations exist, the first one returned is used.
            Dim r As relacion = relacion.FillListByEntidad_origen(Me.id, ClsVariablesSesion.Instancia.getConn).Find(Function(x) x.relacion = "PAREJA")
            If r Is Nothing Then Return ""
            Return r.Entidad_destino.vAyN
        End Get
    End Property

    ''' <summary>
    ''' Kept as an alias of vEmails so callers can use either name.
    ''' </summary>
    Public ReadOnly Property vMails As String
        Get
            Return vEmails
        End Get
    End Property

    ''' <summary>
    ''' The customer's mails that carry the greeting category in their PERMISO_SALUTACION list.
    ''' </summary>
    Public Function vMailsConPermisoSalutacion(salutacion_categoria_id As Integer) As List(Of mail)
        Return lstMail.FindAll(Function(m) m.hasAdicional(vNombreAdicPermisoSalutacion, CStr(salutacion_categoria_id)))
    End Function
    ''' <summary>
    ''' Joins the matching addresses with "; "; when no mail carries the category, the result is an
    ''' empty string.
    ''' </summary>
    Public Function vStrMailsConPermiso(salutacion_categoria_id As Integer) As String
        Return String.Join("; ", vMailsConPermisoSalutacion(salutacion_categoria_id).Select(Function(m) m.v_email))
    End Function
    ''' <summary>
    ''' Returns the complement of vStrMailsConPermiso over lstMail, in lstMail order, joined the
    ''' same way.
    ''' </summary>
    Public Function vStrMailsSinPermiso(salutacion_categoria_id As Integer) As String
        Dim conPermiso As List(Of mail) = vMailsConPermisoSalutacion(salutacion_categoria_id)
        Return String.Join("; ", lstMail.Where(Function(m) Not conPermiso.Contains(m)).Select(Function(m) m.v_email))
    End Function

    Public ReadOnly Property v_FirstTelefono As String
        Get
            ' Only the first phone in lstTelefono is shown; no phones gives an empty string.
            Return If(lstTelefono.Count > 0, lstTelefono.First.v_telefono, "")
        End Get
    End Property
    Public ReadOnly Property v_telefonosLinea As String
        Get
            Return vTelefonos
        End Get
    End Property

    ''' <summary>
    ''' Helper bound to this object; getAdicional reads named values out of the adicionales text
    ''' through it.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Table name passed to every dbTABLAS call here, and used to list the cliente columns for
    ''' CAMPOS.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "cliente"
        End Get
    End Property

    ''' <summary>
    ''' The cliente columns with the c. prefix, then entidad.CAMPOS. Every query here joins entidad e
    ''' ON c.entidad_id=e.id, and the birthday lists swap c.usuario_id out by name.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CAMPOS As String
        Get
            Return dbTABLAS.CAMPOS(tabla) & "," & entidad.CAMPOS
        End Get
    End Property

    Public Sub New()
        ' Lets dbTABLAS set up the object for the cliente table before any loading.
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

#End Region

#Region "Funciones"

    ''' <summary>
    ''' Loads the customer whose entidad_id is Id; with no match this object keeps its values.
    ''' </summary>
    Public Sub FillBycliente(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        FillByCondicion("c.entidad_id=?valor", Id, _Conexion)
    End Sub

    Public Sub FillByLegajoCliente(ByVal legajo As Object, ByRef _Conexion As MySqlConnection)
        FillByCondicion("c.legajo=?valor", legajo, _Conexion)
    End Sub

    ''' <summary>
    ''' Shared by FillBycliente and FillByLegajoCliente: the caller fixes the condition text and the
    ''' value is always bound as ?valor. LIMIT 1 means that when several rows match, such as a
    ''' repeated legajo, only one is loaded.
    ''' </summary>
    Private Sub FillByCondicion(condicion As String, valor As Object, ByRef _Conexion As MySqlConnection)
        Using _Command As New MySqlCommand
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM cliente c JOIN entidad e ON c.entidad_id=e.id WHERE " & condicion & " LIMIT 1"
                .Parameters.AddWithValue("?valor", valor)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                ' cargarFila writes into Me, so a failed lookup leaves every property as it was
                ' before the call.
                If dt.Rows.Count > 0 Then cargarFila(dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The customers whose entidad_id is in the list; an empty list returns an empty list.
    ''' </summary>
    Public Shared Function FillListByClienteIds(lstIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of cliente)
        Dim _lst As New List(Of cliente)
        ' Returns before querying because an empty IN () list is not valid SQL.
        If lstIds.Count = 0 Then Return _lst
        Using _Command As New MySqlCommand
            With _Command
                ' One placeholder is built per id, so ids {7, 9} give "IN (?id0,?id1)" and the
                ' loop below binds ?id0=7 and ?id1=9.
                .CommandText = "SELECT " & CAMPOS & " FROM cliente c JOIN entidad e ON c.entidad_id=e.id WHERE c.entidad_id IN (" & String.Join(",", lstIds.Select(Function(x, n) "?id" & n)) & ")"
                For n = 0 To lstIds.Count - 1 : .Parameters.AddWithValue("?id" & n, lstIds(n)) : Next
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, _lst)
            End With
        End Using
        Return _lst
    End Function

    ''' <summary>
    ''' Returns customers with this ocupacion_id in surname and name order, with no filter on baja,
    ''' so inactive customers are included.
    ''' </summary>
    Public Shared Function FillListByOcupacion(ocupacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente)
        Using _Command As New MySqlCommand
            Dim _lst As New List(Of cliente)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM cliente c JOIN entidad e ON c.entidad_id=e.id WHERE c.ocupacion_id=?ocupacion_id ORDER BY apellido, nombre"
                .Parameters.AddWithValue("?ocupacion_id", ocupacion_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, _lst)
            End With
            Return _lst
        End Using
    End Function

    ''' <summary>
    ''' Builds one new cliente per row, keeping the row order of the query.
    ''' </summary>
    Private Shared Sub cargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente))
        For Each Fila As DataRow In Dt.Rows
            Dim O As New cliente
            cargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub

    ''' <summary>
    ''' The entidad columns are read only when the row carries them (FillByMigracionId reads the
    ''' cliente table alone). id always follows entidad_id.
    ''' </summary>
    Private Shared Sub cargarFila(ByRef Fila As DataRow, ByRef O As cliente)
        ' The apellido column is what shows that the entidad columns are present; the entidad half
        ' is loaded through the IEntidad implementation before the cliente columns.
        If Fila.Table.Columns.Contains("apellido") Then
            Dim ent As entidad = O
            DirectCast(O, IEntidad).CargarFila(Fila, ent)
        End If
        dbTABLAS.CargarFila(O, tabla, Fila)
        O.id = O.entidad_id
    End Sub

    ''' <summary>
    ''' Builds the campaign query shared by FillListParaCampanias and getCantParaCampanias: active
    ''' customers, filtered by each argument that is set (a date left at Nothing, an id of 0 or an
    ''' empty text means no filter). Birthdays and anniversaries compare month and day only. With
    ''' soloCantidad the query returns the number of customers; otherwise their rows by surname and
    ''' name, cantLimite at a time, page nroPag counting from 0.
    ''' </summary>
    Private Shared Function getConsultaParaCampanias(soloCantidad As Boolean, cantLimite As Integer, nroPag As Integer,
                                                     cumpleanios_desde As Date, cumpleanios_hasta As Date,
                                                     aniversario_desde As Date, aniversario_hasta As Date,
                                                     sucursal_id As Integer, cliente_categoria_id As Integer,
                                                     profesion_id As Integer, ocupacion_id As Integer,
                                                     actualizado_desde As Date, actualizado_hasta As Date,
                                                     sexo As String, estadoCivil As String,
                                                     provinciaId As Integer, localidadId As Integer) As MySqlCommand
        Dim cmd As New MySqlCommand
        With cmd
            If soloCantidad Then
                ' COUNT(DISTINCT) counts each customer once even if a join repeats its row.
                .CommandText = "SELECT COUNT(DISTINCT c.entidad_id) FROM cliente c JOIN entidad e ON c.entidad_id=e.id"
            Else
                .CommandText = "SELECT DISTINCT " & CAMPOS & " FROM cliente c JOIN entidad e ON c.entidad_id=e.id"
            End If
            ' The category join is added only when a category is asked for; the matching filter is
            ' added further down.
            If cliente_categoria_id > 0 Then .CommandText &= " JOIN cliente_cliente_cat ccc ON ccc.entidad_id=c.entidad_id"
            ' Campaigns always skip customers marked baja in entidad or with a baja_cliente date,
            ' whatever the other arguments are.
            .CommandText &= " WHERE e.baja=0 AND ISNULL(c.baja_cliente)"
            ' Only cumpleanios_desde decides whether the filter applies, and the hasta value is
            ' then required. The birth month and day are placed in the year of each end, so a
            ' range from Dec 20 to Jan 10 of the next year still matches a Jan 3 birthday through
            ' the hasta year.
            If cumpleanios_desde <> Nothing Then
                .CommandText &= " AND (CONCAT(YEAR(?cumpleanios_desde),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?cumpleanios_desde) AND DATE(?cumpleanios_hasta) OR CONCAT(YEAR(?cumpleanios_hasta),DATE_FORMAT(e.fecha_nacimiento,'-%m-%d')) BETWEEN DATE(?cumpleanios_desde) AND DATE(?cumpleanios_hasta))"
                .Parameters.AddWithValue("?cumpleanios_desde", cumpleanios_desde)
                .Parameters.AddWithValue("?cumpleanios_hasta", cumpleanios_hasta)
            End If
            ' Same month-and-day test as birthdays, applied to c.fecha_casamiento.
            If aniversario_desde <> Nothing Then
                .CommandText &= " AND (CONCAT(YEAR(?aniversario_desde),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?aniversario_desde) AND DATE(?aniversario_hasta) OR CONCAT(YEAR(?aniversario_hasta),DATE_FORMAT(c.fecha_casamiento,'-%m-%d')) BETWEEN DATE(?aniversario_desde) AND DATE(?aniversario_hasta))"
                .Parameters.AddWithValue("?aniversario_desde", aniversario_desde)
                .Parameters.AddWithValue("?aniversario_hasta", aniversario_hasta)
            End If
            If actualizado_desde <> Nothing Then
                ' DATE() drops the time on both sides, so updates made at any time on the end day
                ' are included.
                .CommandText &= " AND DATE(c.fecha_actualizacion) BETWEEN DATE(?actualizado_desde) AND DATE(?actualizado_hasta)"
                .Parameters.AddWithValue("?actualizado_desde", actualizado_desde)
                .Parameters.AddWithValue("?actualizado_hasta", actualizado_hasta)
            End If
            If sucursal_id > 0 Then
                .CommandText &= " AND c.sucursal_id=?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
            End If
            If cliente_categoria_id > 0 Then
                .CommandText &= " AND ccc.cliente_categoria_id=?cliente_categoria_id"
                .Parameters.AddWithValue("?cliente_categoria_id", cliente_categoria_id)
            End If
            If profesion_id > 0 Then
                .CommandText &= " AND c.profesion_id=?profesion_id"
                .Parameters.AddWithValue("?profesion_id", profesion_id)
            End If
            If ocupacion_id > 0 Then
                .CommandText &= " AND c.ocupacion_id=?ocupacion_id"
                .Parameters.AddWithValue("?ocupacion_id", ocupacion_id)
            End If
            If sexo <> "" Then
                .CommandText &= " AND e.sexo=?sexo"
                .Parameters.AddWithValue("?sexo", sexo)
            End If
            If estadoCivil <> "" Then
                .CommandText &= " AND e.estado_civil=?estado_civil"
                .Parameters.AddWithValue("?estado_civil", estadoCivil)
            End If
            ' A locality wins over a province, as in FillListByFilterExtendido.
            If localidadId > 0 Then
                .CommandText &= " AND e.localidad_id=?localidad_id"
                .Parameters.AddWithValue("?localidad_id", localidadId)
            ElseIf provinciaId > 0 Then
                ' With no locality, a province matches every locality whose provincia_id is that
                ' province.
                .CommandText &= " AND e.localidad_id IN (SELECT id FROM localidad WHERE provincia_id=?provincia_id)"
                .Parameters.AddWithValue("?provincia_id", provinciaId)
            End If
            ' Ordering and paging apply only to the row query, never to the count.
            If Not soloCantidad Then
                .CommandText &= " ORDER BY e.apellido, e.nombre"
                ' A cantLimite of 0 returns every row. Otherwise the offset is cantLimite*nroPag,
                ' so 50 per page and nroPag 2 skip 100 rows and return rows 101 to 150.
                If cantLimite > 0 Then
                    .CommandText &= " LIMIT ?limite OFFSET ?desplazamiento"
                    .Parameters.AddWithValue("?limite", cantLimite)
                    .Parameters.AddWithValue("?desplazamiento", cantLimite * nroPag)
                End If
            End If
        End With
        Return cmd
    End Function

    ''' <summary>
    ''' Grilla de Cliente
    ''' </summary>
    ''' <param name="lstZonaIds">Grilla:Arma un listado de clientes en base al Zona asignada </param>
    ''' <param name="flagIncluirBajas">Indica si se incluye o no los clientes dados de baja</param>
    Public Function getAll(ByRef _Conexion As MySqlConnection, ByVal lstZonaIds As List(Of Integer), flagIncluirBajas As Boolean) As List(Of cliente)

        ' Lists customers linked to branches (cliente_sucursal), optionally only within the given
        ' zones. Customers without a cliente_sucursal row never appear because of the inner join.
        Using cmd As New MySqlCommand()
            Dim lstClientes As New List(Of cliente)
            With cmd
                .CommandText = vbNewLine & _
                "SELECT " & CAMPOS & vbNewLine & _
                "FROM cliente c INNER JOIN entidad e ON e.id = c.entidad_id " & vbNewLine & _
                "               INNER JOIN cliente_sucursal cs ON cs.cliente_id = c.entidad_id " & vbNewLine

                If flagIncluirBajas = False Then
                    .CommandText &= "WHERE (e.baja = 0 AND ISNULL(c.baja_cliente)) " & vbNewLine
                Else
                    .CommandText &= "WHERE 1 = 1 " & vbNewLine
                End If

                ' The zone ids are integers written straight into the text, so {3, 8} gives
                ' "cs.zona_id IN (3,8)"; an empty list adds no zone filter.
                If lstZonaIds.Count > 0 Then
                    Dim cadenaZonas As String
                    For Each zona_id As Integer In lstZonaIds
                        cadenaZonas &= CStr(zona_id) & ","
                    Next
                    cadenaZonas = cadenaZonas.Remove(cadenaZonas.Length - 1)

                    .CommandText &= "           AND (cs.zona_id IN (" & cadenaZonas & ")) " & vbNewLine
                End If

                ' A customer with several branch rows would appear once per branch; grouping by
                ' e.id collapses these to one row each.
                .CommandText &= "GROUP BY e.id" & vbNewLine
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(cmd)
                Dim _Tabla As New DataTable()
                _Adapter.Fill(_Tabla)
                Me.CargarLista(_Tabla, lstClientes)
            End With

            Return lstClientes
        End Using
    End Function
    ''' <summary>
    ''' Searches customers by keyword across their own data and their branch rows, with the same
    ''' baja and zone rules as getAll. DISTINCT removes the repeats caused by several branches.
    ''' </summary>
    Public Function FillListByClienteOClienteSucursal(ByRef _Conexion As MySqlConnection, palabraClave As String, lstZonaIds As List(Of Integer), flagIncluirBajas As Boolean) As List(Of cliente)

        Using _Command As New MySqlCommand
            Dim _cliente As New List(Of cliente)

            With _Command
                .CommandText = "
SELECT DISTINCT " & CAMPOS & "
FROM cliente c INNER JOIN entidad e ON c.entidad_id = e.id 
               INNER JOIN cliente_sucursal cs ON cs.cliente_id = c.entidad_id 
"
                If flagIncluirBajas = False Then
                    .CommandText += "WHERE (e.baja = 0 AND ISNULL(c.baja_cliente)) AND 
"
                Else
                    .CommandText += "WHERE 1 = 1 AND "
                End If
                ' A numeric keyword is trimmed but given no wildcards, so it matches a document
                ' number or legajo exactly, such as "1234" only matching "1234".
                If IsNumeric(palabraClave) Then
                    .Parameters.AddWithValue("?palabraClave", palabraClave.Trim)
                    .CommandText += "(e.nro_documento LIKE ?palabraClave OR c.legajo LIKE ?palabraClave) "
                Else
                    ' Text is wrapped in %, so "perez" matches "Perez Juan", "Juan Perez", or a
                    ' branch whose name or address contains it.
                    .Parameters.AddWithValue("?palabraClave", "%" & palabraClave.Trim & "%")
                    .CommandText += "((CONCAT(e.apellido, ' ', e.nombre)) LIKE ?palabraClave 
               OR ((CONCAT(e.nombre, ' ', e.apellido)) LIKE ?palabraClave) 
               OR (cs.nombre LIKE ?palabraClave OR cs.direccion LIKE ?palabraClave)) 
"
                End If

                If lstZonaIds.Count > 0 _
                Then
                    ' Built like the zone list in getAll: each id followed by a comma, then the
                    ' last comma removed.
                    Dim _zonas As String = Nothing
                    For Each _zonaid In lstZonaIds
                        _zonas += _zonaid & ","
                    Next
                    _zonas = _zonas.Remove(_zonas.Length - 1)
                    .CommandText += "           AND (cs.zona_id IN (" & _zonas & ")) 
"
                End If

                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, _cliente)
                Return _cliente
            End With
        End Using
    End Function

    ''' <summary>
    ''' Copies every writable, non-indexed String, Date, Integer or UInteger property of e onto the
    ''' property of Me with the same name. The property lists come from the runtime types, so
    ''' passing another cliente also copies cliente fields of those types. Decimal, Char and object
    ''' properties are never copied.
    ''' </summary>
    Public Sub cargarPropiedadesEntidad(e As entidad)

        For Each _prop As PropertyInfo In e.GetType().GetProperties().Where(Function(pt) pt.CanWrite And (pt.PropertyType Is GetType(String) Or pt.PropertyType Is GetType(Date) Or pt.PropertyType Is GetType(Integer) Or pt.PropertyType Is GetType(UInteger)) And pt.GetIndexParameters().Count = 0).ToList
            For Each item As PropertyInfo In Me.GetType().GetProperties().Where(Function(pt) pt.CanWrite And (pt.PropertyType Is GetType(String) Or pt.PropertyType Is GetType(Date) Or pt.PropertyType Is GetType(Integer) Or pt.PropertyType Is GetType(UInteger)) And pt.GetIndexParameters().Count = 0).ToList
                If item.Name = _prop.Name Then
                    item.SetValue(Me, _prop.GetValue(e))
                End If

            Next
        Next

    End Sub

    Public ReadOnly Property vTieneEntregasDisponibles(menu As menu, cant As Integer) As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Loads the customer whose id is stored in the ID_CLIENTE_CONSUMIDOR_FINAL parameter. When no
    ''' such customer is found (id not above 0), a fresh empty cliente is returned instead.
    ''' </summary>
    Public Shared Function GetClienteCONSUMIDORFINAL() As cliente
        Dim idCONSUMIDORFINAL As Integer = 0

        idCONSUMIDORFINAL = GetIdCONSUMIDORFINAL()
        Dim c As New cliente
        c.FillBycliente(idCONSUMIDORFINAL, ClsVariablesSesion.Instancia.getConn)
        If c.id > 0 _
        Then
            Return c
        Else
            Return New cliente
        End If
    End Function
    Private Shared Function GetIdCONSUMIDORFINAL() As Integer
        Dim idCONSUMIDORFINAL As Integer = 0

        idCONSUMIDORFINAL = parametro.GetValor("ID_CLIENTE_CONSUMIDOR_FINAL", 0,
                                               "ID identificador del cliente CONSUMIDOR FINAL. Consúltelo al proveedor del servicio",
                                               0, ClsEnumerados.Acceso.ALTO, "CONFIGURACION_INICIAL")

        Return idCONSUMIDORFINAL
    End Function

    ''' <summary>
    ''' Rewrites every legajo in one UPDATE: active customers get 1, 2, 3 and so on in the order the
    ''' update visits the rows, and inactive customers get 0. For example, three active customers
    ''' and one inactive one end with legajos 1, 2, 3 and 0.
    ''' </summary>
    Public Shared Sub ReordenarNumerosDeLegajos(ByRef _Conexion As MySqlConnection, ByRef _tran As MySqlTransaction)
        Using _Cmd As New MySqlCommand
            With _Cmd
                ' The connection is opened when closed because BeginTransaction and
                ' ExecuteNonQuery need an open connection.
                If _Conexion.State <> ConnectionState.Open Then
                    _Conexion.Open()
                End If
                Dim _dtstan As MySqlTransaction
                ' Reusing the caller's transaction lets the renumbering commit or roll back
                ' together with the caller's other work.
                If _tran Is Nothing Then
                    _dtstan = _Conexion.BeginTransaction
                Else
                    _dtstan = _tran
                End If
                'reenumero los legajos
                'pongo a cero los clientes que esten dados de baja
                .CommandText = "-- Re enumero los legajos, poniendo a cero los clientes que esten dados de baja 
SET @Var = 0;
UPDATE cliente c INNER JOIN entidad e ON e.id = c.entidad_id
SET c.legajo = IF((ISNULL(c.baja_cliente) AND e.baja = 0), (@Var := @Var + 1), 0);
"
                .Connection = _Conexion
                .Transaction = _dtstan
                .ExecuteNonQuery()
                ' Only a transaction begun here is committed here; a caller's stays open.
                If _tran Is Nothing Then _dtstan.Commit()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Like FillListByCategoria, but it also reads the importe_cuota value from adicionales so it
    ''' can filter on it, and it loads every returned customer's categories in one extra query.
    ''' </summary>
    Public Overloads Shared Function FillListByCategoriaCuota(ByRef _Conexion As MySqlConnection, Optional categoria_id As Integer = 0, Optional importe_cuota As Decimal? = Nothing, Optional dadosDeBaja As Boolean? = False, Optional estadoActivos As Boolean? = Nothing) As List(Of cliente)

        Using _Command As New MySqlCommand
            Dim _lst As New List(Of cliente)
            With _Command
                ' sfGetAdicional runs in the database and exposes the instalment amount as the
                ' importe_cuota column of each row.
                Dim camposContemplandoAdiconales As String = "sfGetAdicional(c.adicionales, ?vNombreAdicCuota) as importe_cuota," & CAMPOS
                .Parameters.AddWithValue("?vNombreAdicCuota", vNombreAdicCuota)
                .CommandText = "SELECT " & camposContemplandoAdiconales & " FROM cliente c
 JOIN entidad e ON c.entidad_id=e.id
"

                ' The estado join is needed only when filtering by active or inactive estado.
                If estadoActivos IsNot Nothing Then
                    .CommandText &= " JOIN estado est ON est.id=c.estado_id
"
                End If

                If categoria_id <> 0 Then
                    .CommandText &= " JOIN cliente_cliente_cat ccc ON ccc.entidad_id=c.entidad_id"
                End If

                .CommandText &= " WHERE 1=1  "

                ' A categoria_id above 0 keeps only customers in that category; 0 skips both the
                ' join and the filter.
                If categoria_id > 0 Then
                    .CommandText &= " AND ccc.cliente_categoria_id=?categoria_id"
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If

                ' Nothing skips the baja filter, True keeps only inactive customers, and False
                ' (the default) keeps only active ones.
                If dadosDeBaja IsNot Nothing _
                Then
                    If dadosDeBaja _
                    Then
                        .CommandText &= " AND (e.baja <> 0 OR NOT ISNULL(c.baja_cliente))"
                    Else
                        .CommandText &= " AND e.baja = 0 AND ISNULL(c.baja_cliente)"
                    End If
                End If

                ' Uses the negativo flag of the customer's estado: True keeps states that are not
                ' negativo, False keeps only negativo ones, and Nothing adds no filter.
                If estadoActivos IsNot Nothing _
                Then
                    If estadoActivos _
                    Then
                        .CommandText &= " AND NOT est.negativo"
                    Else
                        .CommandText &= " AND est.negativo"
                    End If
                End If

                ' HAVING is used because the computed alias importe_cuota can be compared there
                ' but not in WHERE.
                If importe_cuota IsNot Nothing Then
                    .CommandText &= "
 HAVING importe_cuota=?importe_cuota"
                    .Parameters.AddWithValue("importe_cuota", importe_cuota)
                End If

                .CommandText &= "
 ORDER BY apellido ASC, nombre ASC"

                .Connection = _Conexion


                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, _lst)
                ' Reads the categories of all returned customers in one query and groups them by
                ' entidad_id. Customers with none get an empty list, so the lazy
                ' lst_ClienteClienteCat getter does not query again for each of them.
                If _lst.Count > 0 Then
                    Dim lstIds As List(Of Integer) = _lst.Select(Function(c) c.id).ToList
                    Dim lstClienteClienteCat = cliente_cliente_cat.FillListByClientes(lstIds, _Conexion)
                    Dim diccionario As Dictionary(Of Integer, List(Of cliente_cliente_cat)) = lstClienteClienteCat.GroupBy(Function(x) x.entidad_id) _
                                                                                  .ToDictionary(Function(g) g.Key, _
                                                                                                Function(g) g.ToList())
                    For Each _cli As cliente In _lst
                        Dim _lstCCC As List(Of cliente_cliente_cat) = Nothing
                        If Not diccionario.TryGetValue(_cli.id, _lstCCC) Then
                            _lstCCC = New List(Of cliente_cliente_cat)
                        End If
                        _cli.lst_ClienteClienteCat = _lstCCC
                    Next
                End If
                Return _lst
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns active customers updated on or after the given day who have at least one category,
    ''' using the session connection. DISTINCT keeps a customer with several categories to one row.
    ''' </summary>
    Public Shared Function GetClientesParaBdMovil(fechaUltimaActualizacion As Date) As List(Of cliente)
        Using _Command As New MySqlCommand
            Dim _cli As New List(Of cliente)
            With _Command
                .CommandText = "SELECT DISTINCT " & CAMPOS & " FROM cliente c
 JOIN entidad e ON c.entidad_id=e.id
 JOIN cliente_cliente_cat cat ON cat.entidad_id = c.entidad_id
 AND e.baja = 0 AND ISNULL(c.baja_cliente)
 AND DATE(c.fecha_actualizacion) >= DATE(?fechaUltimaActualizacion)
"
                .Parameters.AddWithValue("?fechaUltimaActualizacion", fechaUltimaActualizacion)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, _cli)
                Return _cli
            End With
        End Using
    End Function
    ''' <summary>
    ''' Finds the customer whose migracion_id value in adicionales equals the argument and loads the
    ''' first match into Me; with no match the object is unchanged. Only cliente columns are read,
    ''' so the entidad properties keep their values.
    ''' </summary>
    Public Sub FillByMigracionId(ByVal IdAdicional As String)
        Using _Command As New MySqlCommand
            Dim _cli As New List(Of cliente)
            With _Command
                .CommandText = "SELECT * 
 FROM cliente c  WHERE
                                    sfGetAdicional ( adicionales, 'migracion_id' ) = ?IdAdicional"
                .Parameters.AddWithValue("IdAdicional", IdAdicional)
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    cargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Reading lst_ClienteClienteCat may load the categories from the database on first use.
    ''' </summary>
    Public Function perteneceALaCategoria(ByVal Categoria As cliente_categoria) As Boolean
        Return Me.lst_ClienteClienteCat.Exists(Function(f) f.cliente_categoria_id = Categoria.id)
    End Function

    ''' <summary>
    ''' True when at least one of the customer's categories is in lstCategoria; an empty
    ''' lstCategoria gives False.
    ''' </summary>
    Public Function perteneceALaCategoria(ByVal lstCategoria As List(Of cliente_categoria)) As Boolean
        Return Me.lst_ClienteClienteCat.Exists(Function(f) lstCategoria.Exists(Function(x) x.id = f.cliente_categoria_id))
    End Function

    ''' <summary>
    ''' Returns the next legajo: the largest numeric legajo plus 1, or 1 when there is none.
    ''' </summary>
    Public Function ReturnLastNroLegajo(Optional ByVal longPrefijo As Integer = 0 _
                                        , Optional ByVal nroPrefijo As String = "0") As Integer
        Dim p As New MySqlParameter
        Using cmd As New MySqlCommand

            With cmd
                .Connection = ClsVariablesSesion.Instancia.getConn

                ' With a prefix, only legajos whose first longPrefijo characters equal nroPrefijo
                ' (compared as a number) are counted, and the number is taken from the remaining
                ' characters. With longPrefijo 2 and nroPrefijo "05", a highest legajo of "05123"
                ' gives 124.
                If longPrefijo > 0 Then
                    .CommandText = String.Format("SELECT IFNULL(MAX(CONVERT(RIGHT(legajo, LENGTH(legajo) - {0}),UNSIGNED INTEGER))+1,1) AS nuevo FROM cliente ", longPrefijo) & "
"
                    .CommandText &= String.Format(" WHERE LEFT(legajo, {0}) = (?nroPrefijo + 0)", longPrefijo)
                    .Parameters.AddWithValue("?nroPrefijo", nroPrefijo)
                Else
                    .CommandText = "SELECT IFNULL(MAX(CONVERT(legajo,UNSIGNED INTEGER))+1,1) AS nuevo 
"
                    .CommandText &= " FROM cliente"
                End If

                Return .ExecuteScalar
            End With
        End Using
    End Function

    ''' <summary>
    ''' BlackID is the customer being edited, so a legajo is not a repeat of itself. If legajo 120
    ''' belongs to id 45, BlackID 45 gives False and BlackID 0 gives True.
    ''' </summary>
    Public Shared Function NroLegajoRepetido(ByVal nroLegajo, ByVal BlackID) As Boolean


        Dim ultUso As New cliente
        ultUso.FillByLegajoCliente(nroLegajo, ClsVariablesSesion.Instancia.getConn)

        If ultUso.id > 0 AndAlso
            BlackID <> ultUso.id Then
            Return True
        End If

        Return False
    End Function
#End Region

    Public Function EstaBloqueado() As Boolean
        ' Blocking starts on fecha_bloqueo itself and stays on afterwards; without a real blocking
        ' date the customer is never blocked.
        If vTieneFechaBloqueo Then
            If ClsMain.FechaHoy >= fecha_bloqueo Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True from the configured number of days before fecha_bloqueo onward, including after
    ''' blocking has begun. With 5 days and blocking on the 20th, it is True from the 15th. With no
    ''' blocking date or a setting of 0 or less, it is False.
    ''' </summary>
    Public Function EstaProximoASerBloqueado()
        Dim dias_antes_de_bloqueo = cfg_Configuracion.Param_DIAS_ADVERTENCIA_BLOQUEO_CLIENTE
        If vTieneFechaBloqueo AndAlso dias_antes_de_bloqueo > 0 Then
            dias_antes_de_bloqueo = dias_antes_de_bloqueo * -1
            If ClsMain.FechaHoy >= fecha_bloqueo.AddDays(dias_antes_de_bloqueo) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same category, baja and estado filters as FillListByCategoriaCuota, without the instalment
    ''' amount and without preloading categories.
    ''' </summary>
    Public Overloads Shared Function FillListByCategoria(ByRef _Conexion As MySqlConnection, Optional categoria_id As Integer = 0, Optional dadosDeBaja As Boolean? = False, Optional estadoActivos As Boolean? = Nothing) As List(Of cliente)

        Using _Command As New MySqlCommand
            Dim _lst As New List(Of cliente)
            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM cliente c
 JOIN entidad e ON c.entidad_id=e.id
"

                If estadoActivos IsNot Nothing Then
                    .CommandText &= " JOIN estado est ON est.id=c.estado_id
"
                End If

                If categoria_id <> 0 Then
                    .CommandText &= " JOIN cliente_cliente_cat ccc ON ccc.entidad_id=c.entidad_id"
                End If

                .CommandText &= " WHERE 1=1  "

                If categoria_id > 0 Then
                    .CommandText &= " AND ccc.cliente_categoria_id=?categoria_id"
                    .Parameters.AddWithValue("categoria_id", categoria_id)
                End If

                If dadosDeBaja IsNot Nothing _
                Then
                    If dadosDeBaja _
                    Then
                        .CommandText &= " AND (e.baja <> 0 OR NOT ISNULL(c.baja_cliente))"
                    Else
                        .CommandText &= " AND e.baja = 0 AND ISNULL(c.baja_cliente)"
                    End If
                End If

                If estadoActivos IsNot Nothing _
                Then
                    If estadoActivos _
                    Then
                        .CommandText &= " AND NOT est.negativo"
                    Else
                        .CommandText &= " AND est.negativo"
                    End If
                End If

                .CommandText &= "
 ORDER BY apellido ASC, nombre ASC"

                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(_Command)
                Dim dt As New DataTable
                da.Fill(dt)
                cargarLista(dt, _lst)
                Return _lst
            End With
        End Using
    End Function

    ''' <summary>
    ''' Dar de alta a una entidad para ser un Cliente
    ''' </summary>
    ''' <remarks>
    ''' NO Puede ser Migrado a IEntidad,local
    ''' </remarks>
    Public Shared Function AltaFichaClienteSiFalta(entidadId As Integer,
                                                   sucursalId As Integer,
                                                   ByRef _Conexion As MySqlConnection,
                                                   Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        ' Ids of 0 or below return False without querying.
        If entidadId <= 0 Then
            Return False

        End If

        Using cmd As New MySqlCommand
            With cmd
                .Connection = _Conexion

                If Not _tran Is Nothing Then
                    .Transaction = _tran
                End If

                ' Inserts from DUAL only when no cliente row exists for the entidad, so repeated
                ' calls add nothing and return False. The new row gets legajo 0 and cupo 0, and
                ' profesion_id and ocupacion_id are set to 0 if a row with id 0 exists, otherwise
                ' to the smallest id.
                .CommandText = "INSERT INTO cliente (entidad_id, legajo, fecha_alta, cupo, sucursal_id, profesion_id, ocupacion_id)" & vbNewLine &
                        " SELECT ?entidad_id, 0, ?fecha_alta, 0, ?sucursal_id," & vbNewLine &
                        "        IF(EXISTS(SELECT 1 FROM profesion WHERE id = 0), 0, (SELECT MIN(id) FROM profesion))," & vbNewLine &
                        "        IF(EXISTS(SELECT 1 FROM ocupacion WHERE id = 0), 0, (SELECT MIN(id) FROM ocupacion))" & vbNewLine &
                        "   FROM DUAL" & vbNewLine &
                        "  WHERE NOT EXISTS (SELECT 1 FROM cliente c WHERE c.entidad_id = ?entidad_id)"

                .Parameters.AddWithValue("?entidad_id", entidadId)
                .Parameters.AddWithValue("?fecha_alta", ClsMain.FechaHora)
                .Parameters.AddWithValue("?sucursal_id", sucursalId)

                Return .ExecuteNonQuery > 0
            End With
        End Using
    End Function
#Region "Tablas Dinamicas"
    ''' <summary>
    ''' The entidad row is written first because its id becomes entidad_id. An entidad_id already
    ''' set means the entidad exists, so it is updated instead. fecha_alta is always set to the
    ''' current date and time before the cliente row is inserted.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        'create a unique id by insert the entidad 
        Dim e As IEntidad = Me
        If entidad_id = 0 Then
            entidad_id = e.Insert(_Conexion, _tran)
            Me.id = entidad_id
        Else
            e.Update(_Conexion, _tran)
        End If
        Me.fecha_alta = ClsMain.FechaHora
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.entidad_id
    End Function

    ''' <summary>
    ''' Same steps as Insert, except that fecha_alta comes from the caller instead of the current
    ''' time.
    ''' </summary>
    Public Overloads Function InsertWithFechaAlta(ByRef fechaAlta As Date, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        'create a unique id by insert the entidad 
        Dim e As IEntidad = Me
        If entidad_id = 0 Then
            entidad_id = e.Insert(_Conexion, _tran)
            Me.id = entidad_id
        Else
            e.Update(_Conexion, _tran)
        End If
        Me.fecha_alta = fechaAlta
        dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.entidad_id
    End Function

    ''' <summary>
    ''' Updates the entidad part and then the cliente row; id is set back to entidad_id so both
    ''' halves refer to the same record.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim e As IEntidad = Me
        e.Update(_Conexion, _tran)
        Me.id = Me.entidad_id
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' No actualiza el ID, siendo este un dato recurrente en cada actuaizacion de cliente. Otros atributos se deben actualizar dinámicamente.
    ''' </summary>
    ''' <param name="_Conexion"></param>
    ''' <param name="_tran"></param>
    ''' <returns></returns>
    Public Overloads Function UpdateDimanico(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Writes only the cliente columns; the entidad row is not touched.
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim e As IEntidad = Me

        ' fecha_alta is set only for a customer that has no id yet, so existing customers keep
        ' their original date.
        If Me.id = 0 Then
            fecha_alta = ClsMain.FechaHora
        End If

        If entidad_id = 0 Then
            entidad_id = e.Insert(_Conexion, _tran)
            Me.id = entidad_id
        Else
            e.Update(_Conexion, _tran)
        End If


        ' The entidad part is already written, so dbTABLAS only has to insert or update the
        ' cliente row; the returned id equals entidad_id.
        dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
#End Region

End Class

' Maps rows of the equipo_estado table to objects and back, each holding a timestamped JSON state
' snapshot for one equipo. Reads run a MySqlCommand into a DataTable, then CargarLista and
' CargarFila hand each row to dbTABLAS, which also drives column lists, insert, update, delete and
' cloning by table name. The related equipo, the operation list and the parsed JSON are loaded on
' first access and cached in private fields, using the session connection. Shared helpers pick the
' state in force on a given date and list equipos whose latest state is old enough to need another
' service.
Imports MySql.Data.MySqlClient
Imports modEntities.dbTABLAS

Public Class equipo_estado
    Public Property id As Integer
    Public Property fechahora As Date
    Public Property json As String
    Public Property equipo_id As Integer
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Cached related equipo; stays Nothing until the getter first runs or the setter assigns it.
    ''' </summary>
    Private _Equipo As equipo
    Public Property Equipo() As equipo
        Get
            ' The field is assigned before FillByequipo runs, so the nested .Equipo access inside
            ' the With block returns this same instance instead of re-entering the lazy branch.
            ' With equipo_id of 0 or less the result is an empty equipo that is never queried.
            If _Equipo Is Nothing Then
                _Equipo = New equipo
                With Me
                    If .equipo_id > 0 Then .Equipo.FillByequipo(.equipo_id, ClsVariablesSesion.Instancia.getConn)
                End With
            End If
            Return _Equipo
        End Get
        Set
            _Equipo = Value
        End Set
    End Property

    Private _lstEquipoEstadoPresupuesto As List(Of equipo_estado_operacion)
    Public Property lstEquipoEstadoPresupuesto() As List(Of equipo_estado_operacion)
        Get
            ' Loaded once; an unsaved state (id 0) gets an empty list that is cached too, so
            ' saving later does not reload it unless the setter replaces it.
            If _lstEquipoEstadoPresupuesto Is Nothing Then
                _lstEquipoEstadoPresupuesto = New List(Of equipo_estado_operacion)
                If id > 0 Then
                    _lstEquipoEstadoPresupuesto = equipo_estado_operacion.FillListByEquipo_estado(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstEquipoEstadoPresupuesto
        End Get
        Set(ByVal value As List(Of equipo_estado_operacion))
            _lstEquipoEstadoPresupuesto = value
        End Set
    End Property

#Region " COLUMNAS "
    'Atributos de Clase para uso general, pueden usarse para hacer referencia a la tabla
    Private Shared ReadOnly Property tabla As String
        Get
            Return "equipo_estado" 'TABLA
        End Get
    End Property

    Private Shared ReadOnly Property prefijo As String
        Get
            ' Yields "e", the alias appended after the table name in every SELECT here; the custom
            ' query in FillListProximosServicios depends on that alias through e.equipo_id and
            ' e.fechahora.
            Return tabla.Substring(0, 1)
        End Get
    End Property

    Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return dbTABLAS.lstColumnas(tabla)
        End Get
    End Property

    ''' <summary>
    ''' Column names filtered by the primary-key and auto-increment flags; FillByequipo_estado asks
    ''' for the primary-key columns only.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
        End Get
    End Property

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return dbTABLAS.CAMPOS(tabla)
        End Get
    End Property
#End Region

    Public Sub New()
        dbTABLAS.Nuevo(Me, tabla)
    End Sub

    Public Function Clone() As equipo_estado
        Dim newCLASE As New equipo_estado
        dbTABLAS.Clone(Me, tabla, newCLASE)
        Return newCLASE
    End Function


#Region " CRUD BASICO "
    ''' <summary>
    ''' Loads every row with no filter; an empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of equipo_estado)
        Using consulta As New MySqlCommand
            Dim lstEntidades As New List(Of equipo_estado)
            With consulta
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(consulta)
                Dim dt As New DataTable
                da.Fill(dt)
                equipo_estado.CargarLista(dt, lstEntidades)
            End With
            Return lstEntidades
        End Using
    End Function

    Public Shared Function FillListByEquipo(equipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of equipo_estado)
        Using consulta As New MySqlCommand
            Dim lstEntidades As New List(Of equipo_estado)
            With consulta
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' Bound as a parameter, so the equipo_id value never enters the SQL text.
                .CommandText &= "WHERE equipo_id = ?equipo_id"
                .Parameters.AddWithValue("?equipo_id", equipo_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(consulta)
                Dim dt As New DataTable
                da.Fill(dt)
                equipo_estado.CargarLista(dt, lstEntidades)
            End With
            Return lstEntidades
        End Using
    End Function

    ''' <summary>
    ''' Appends to the caller's list rather than replacing it, so existing items remain; an empty
    ''' table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of equipo_estado))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New equipo_estado
                equipo_estado.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As equipo_estado)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    Public Sub FillByequipo_estado(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        Using consulta As New MySqlCommand
            With consulta
                ' The WHERE clause is built from the primary-key columns, each compared with a
                ' parameter of the same name; only ?id is bound below, so this matches a key made
                ' of the id column, giving text ending in "WHERE id=?id".
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x))
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", id)

                Dim da As New MySqlDataAdapter(consulta)
                Dim dt As New DataTable
                da.Fill(dt)
                ' When no row matches, the object keeps its current values, including those set in
                ' the constructor.
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' The key returned by dbTABLAS is stored on the object so later Update or Delete calls
        ' target the inserted row.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        ' A result of zero or less leaves the current id unchanged, so updating an existing row
        ' keeps its key.
        Dim Nid = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If Nid > 0 Then
            Me.id = Nid
        End If
        Return Me.id
    End Function
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region

#Region "Metodos Custom"
    Public ReadOnly Property vDatosCargados As Boolean
        Get
            ' True only when a JSON snapshot string is present.
            Return Not String.IsNullOrEmpty(Me.json)
        End Get
    End Property

    Public ReadOnly Property vCliente As cliente
        Get
            Return Equipo.ClienteActivo
        End Get
    End Property

    Public ReadOnly Property v_FechaUltimaSalutacion As Date
        Get
            Dim lr = New salutacion_linea
            ' Fetches the latest salutation line linked through the equipo_estado_id column to
            ' this state's id.
            lr = salutacion_linea.GetLastSalutacionVehiculo(Me.id, "equipo_estado_id")

            If lr IsNot Nothing AndAlso lr.salutacion_id > 0 Then
                Return lr.fecha_salutacion
            Else
                ' Nothing here is Date.MinValue, the marker that v_TieneAviso tests for.
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property v_TieneAviso As Boolean
        Get
            ' Each reference to v_FechaUltimaSalutacion repeats the lookup, so this condition can
            ' query twice. An aviso exists only when a salutation was recorded strictly after the
            ' state's own timestamp; an equal timestamp counts as no aviso.
            If v_FechaUltimaSalutacion <> Nothing AndAlso v_FechaUltimaSalutacion > Me.fechahora Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Plain stored value defaulting to ""; nothing in this class fills it.
    ''' </summary>
    Private Property _v_TelefonoDepurado As String = ""
    Public Property v_TelefonoDepurado As String
        Get
            Return _v_TelefonoDepurado
        End Get
        Set(value As String)
            _v_TelefonoDepurado = value
        End Set
    End Property

    Private Property _vEquipoAireEstado As npJsonEquipoAire
    Public Property vEquipoAireEstado As npJsonEquipoAire
        Get
            ' Parsed from json on first access only; changing json afterwards does not refresh it
            ' unless the property is set.
            If _vEquipoAireEstado Is Nothing Then
                _vEquipoAireEstado = New npJsonEquipoAire(Me.json)
            End If
            Return _vEquipoAireEstado
        End Get
        Set(value As npJsonEquipoAire)
            _vEquipoAireEstado = value
        End Set
    End Property
#End Region

#Region " ADICIONALES "
    ''' <summary>
    ''' The field initializer passes this instance to adicional, and every getAdicional,
    ''' setAdicional and hasAdicional overload below delegates to it.
    ''' </summary>
    Private _adicional As New adicional(Me)
    Public Function getAdicional(ByVal nombreAdicional As String) As String
        Return _adicional.getAdicional(nombreAdicional)
    End Function
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
        _adicional.setAdicional(nombreAdicional, valor)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As Decimal)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores() As String)
        _adicional.setAdicional(nombreAdicional, valores)
    End Sub
    Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
        Return _adicional.hasAdicional(nombreAdicional, unValor)
    End Function
#End Region

    Public Shared Function getVigenteHasta(lstEquipoEstado As List(Of equipo_estado), fechaHasta As Date) As equipo_estado
        ' Validity window in days read from the parameter table, with "30" passed as the fallback
        ' value.
        Dim diasVigenciaEstadoEquipo = parametro.GetValor("VIGENCIA DE ESTADO EQUIPO", "30", "Tiempo (en días) de vigencia de un estado de equipo antes de requerir cargar otra.")
        ' Sorting ascending and then FindLast picks the newest state whose calendar day is on or
        ' before fechaHasta's day, so times of day do not matter in this comparison.
        Dim uEE = lstEquipoEstado.OrderBy(Function(v) v.fechahora).ToList.FindLast(Function(v) v.fechahora.Date <= fechaHasta.Date)
        ' Example: a state at midnight on day 1 checked against midnight on day 20 gives a
        ' difference of 19, below 30, so it is returned; checked against day 31 the difference is
        ' 30 and it is rejected.
        If uEE IsNot Nothing AndAlso DateDiff(DateInterval.Day, uEE.fechahora, fechaHasta) < diasVigenciaEstadoEquipo Then
            Return uEE
        Else
            ' Returns a new, unsaved object instead of Nothing, so callers can read its members
            ' without a null check.
            Return New equipo_estado
        End If
    End Function


#Region "Metodos de Clase"
    ''' <summary>
    ''' Obtengo los equipo_estado que no poseen un siguiente servicio programado y además se pasaron los dias de proximo servicio.
    ''' </summary>
    Public Shared Function FillListProximosServicios(desde As Date, hasta As Date) As List(Of equipo_estado)
        Using consulta As New MySqlCommand
            Dim lstEntidades As New List(Of equipo_estado)
            With consulta
                ' Minimum age in days of an equipo's newest state before it is listed, with 180 as
                ' the fallback.
                Dim diasProxServ = parametro.GetValor("DIAS PARA PROXIMO SERVICIO", 180, "Cantidad de dias para considerar que es necesario algun proximo servicio a partir de lo que se registro en estado de equipo.")
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The subquery keeps only rows whose fechahora equals the newest for their equipo,
                ' then requires that state to be at least diasProxServ days old, its equipo active
                ' and its date between desde and hasta inclusive. The client filter passes when
                ' en.baja is 0, en.fecha_baja is null or c.baja_cliente is null. Example: a newest
                ' state 200 days old inside the range is listed; if a 10-day-old state exists, the
                ' older row fails the max test and the newer one fails 10 >= 180, so the equipo is
                ' skipped. GROUP BY yields one row per equipo, newest first.
                .CommandText &= "
                                JOIN cliente_equipo ce ON ce.equipo_id = e.equipo_id
                                JOIN cliente c ON c.entidad_id = ce.cliente_id
                                JOIN entidad en ON en.id = c.entidad_id
                                WHERE
                                    (
		                                    en.baja = 0
		                                    OR ISNULL(en.fecha_baja)
		                                    OR ISNULL(c.baja_cliente)
	                                    )
                                    AND
	                                fechahora = (
		                                SELECT
			                                max(fechahora)
		                                FROM
			                                equipo_estado e1
		                                WHERE
			                                e1.equipo_id = e.equipo_id
		                                LIMIT 1
	                                )
                                AND (
	                                timestampdiff(DAY, fechahora, now())) >= ?diasProxServ 
                                AND e.equipo_id IN (SELECT id FROM equipo WHERE activo=1) 
                                AND DATE(fechahora) BETWEEN DATE(?desde) AND DATE(?hasta)
                                GROUP BY
	                                e.equipo_id
                                ORDER BY e.fechahora DESC"
                .Parameters.AddWithValue("?diasProxServ", diasProxServ)
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                ' Uses the session connection rather than a caller-supplied one, unlike the other
                ' loaders in this class.
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim da As New MySqlDataAdapter(consulta)
                Dim dt As New DataTable
                da.Fill(dt)
                equipo_estado.CargarLista(dt, lstEntidades)
            End With
            Return lstEntidades
        End Using
    End Function
#End Region
End Class

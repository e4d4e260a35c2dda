' Maps rows of the tarjeta_cuenta table to objects and back, over MySQL. The shared FillList
' queries select the CAMPOS columns into a DataTable and pass it to CargarLista, which builds one
' object per row through CargarFila. FillBytarjeta_cuenta reuses CargarFila to load a single row
' into an existing instance. Related localidad, tarjeta, tarjeta_cobro and tarjeta_percepcion
' objects are looked up lazily in ClsEnumerados' cached lists by their id fields, while
' restrictions are queried on first use. Insert, Update, InsertUpdate and Delete share one
' pattern: open the connection if closed, join the caller's transaction or run their own, and
' write zero ids and empty values as NULL.
Imports MySql.Data.MySqlClient



''' <summary>
''' One instance per tarjeta_cuenta row. The lower-case scalar properties mirror the columns. The
''' capitalised navigation properties and lst_TarjetaRestriccion keep the first object they resolve,
''' so they go stale if the matching id changes unless they are reset to Nothing.
''' </summary>
Public Class tarjeta_cuenta

    ''' <summary>
    ''' Column list shared by every SELECT here, aliased to t. CargarFila reads rows by these exact
    ''' column names, so a new column must be added both here and there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.id,t.orden,t.desde,t.hasta,t.formula,t.localidad_id,t.tarjeta_cobro_id,t.tarjeta_id,t.tarjeta_percepcion_id"
        End Get
    End Property

    Private _v_descripcion As String
    ''' <summary>
    ''' Explicit description with a fallback. In VB an unset (Nothing) backing string also equals
    ''' "", so both cases return the percepcion description, which is itself "" when no percepcion
    ''' is linked.
    ''' </summary>
    Public Property v_descripcion() As String
        Get
            If _v_descripcion = "" Then
                Return v_percepcion_descripcion
            Else
                Return _v_descripcion
            End If
        End Get
        Set(value As String)
            _v_descripcion = value
        End Set
    End Property

    ''' <summary>
    ''' True when at least one restriction row exists. Reading it triggers the lazy restriction
    ''' query in lst_TarjetaRestriccion, so the first call costs a database round trip.
    ''' </summary>
    Public ReadOnly Property v_condicionada() As Boolean
        Get
            Return lst_TarjetaRestriccion.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Tests whether this row applies to a localidad on a date. The hasta sentinel set by the
    ''' constructor and CargarFila means open-ended, and localidad_id 0 means any localidad.
    ''' Example: a row with localidad_id 0, the sentinel hasta and desde before fecha is valid for
    ''' every localidadId. A row with localidad_id 5 queried with 7 is invalid.
    ''' </summary>
    Public ReadOnly Property v_valido(ByVal localidadId As Integer, Optional fecha As Date = Nothing) As Boolean
        Get
            ' A Date parameter cannot be null. Nothing is Date.MinValue, so passing that value
            ' also falls back to the session's current date.
            If fecha = Nothing Then
                fecha = ClsVariablesSesion.Instancia.FechaHoy
            End If
            ' The string literal is implicitly converted to Date for the comparison. VB And/Or
            ' evaluate both sides, so every term is always computed.
            Return desde <= fecha And (hasta >= fecha Or hasta = "1900-01-01 00:00:00") And (localidad_id = 0 Or localidad_id = localidadId)

        End Get
    End Property
    ''' <summary>
    ''' Convenience overload that takes the localidad from the coupon's lote Posnet and the date
    ''' from the coupon itself. Any missing link in that chain fails before the test runs.
    ''' </summary>
    Public ReadOnly Property v_valido(cupon As pago_tarjeta) As Boolean
        Get
            Return v_valido(cupon.Lote_.Posnet.localidad_id, cupon.fecha)
        End Get
    End Property


    ''' <summary>
    ''' Display form of formula: the setter stores Σ as @, and this turns it back. Example: stored
    ''' "@*0.03" is shown as "Σ*0.03".
    ''' </summary>
    Public ReadOnly Property v_formula() As String
        Get
            Return formula.Replace("@", "Σ")
        End Get
    End Property

    ''' <summary>
    ''' Returns "" without touching Tarjeta_Percepcion when no percepcion id is set. That avoids
    ''' creating and caching an empty placeholder object.
    ''' </summary>
    Public ReadOnly Property v_percepcion_descripcion() As String
        Get
            If tarjeta_percepcion_id > 0 Then
                Return Tarjeta_Percepcion.descripcion
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property v_percepcion_fx_name() As String
        Get
            If tarjeta_percepcion_id > 0 Then
                Return Tarjeta_Percepcion.fx_name
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' A linked tarjeta_cobro takes precedence and its own Tarjeta supplies the name. Otherwise the
    ''' direct tarjeta_id link is used. An id missing from the cache yields the name of an empty
    ''' placeholder object.
    ''' </summary>
    Public ReadOnly Property v_TarjetaNombre() As String
        Get
            If tarjeta_cobro_id > 0 Then
                Return Tarjeta_cobro.Tarjeta.nombre
            Else
                Return Tarjeta.nombre
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other v_ properties, this reads Tarjeta_cobro with no id check. With
    ''' tarjeta_cobro_id 0 it reports the plan of a new, empty tarjeta_cobro.
    ''' </summary>
    Public ReadOnly Property v_plan() As String
        Get
            Return Tarjeta_cobro.plan
        End Get
    End Property
    Public ReadOnly Property v_plan_cuotas() As Integer
        Get
            Return Tarjeta_cobro.cuota
        End Get
    End Property
    ''' <summary>
    ''' Returns "" for 0 instead of the empty localidad's name, matching the "any localidad" meaning
    ''' of 0 in v_valido.
    ''' </summary>
    Public ReadOnly Property v_localidad() As String
        Get
            If localidad_id > 0 Then
                Return Localidad.nombre
            Else
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Selects rows whose hasta falls within the given bounds; both parameters filter the hasta
    ''' column. Either bound can be left as Nothing to skip it.
    ''' </summary>
    Public Shared Function FillListByVencimiento(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date) As List(Of tarjeta_cuenta)
        Using Comm As MySqlCommand = New MySqlCommand()
            Dim Lista As New List(Of tarjeta_cuenta)
            With Comm
                ' "WHERE 1=1" lets each optional filter below start with AND, whichever of them
                ' are present.
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t WHERE 1=1"
                If desde <> Nothing Then
                    .CommandText &= " AND DATE(hasta) >= ?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If
                If hasta <> Nothing Then
                    ' With an upper bound, open-ended rows are excluded explicitly because their
                    ' sentinel hasta would otherwise pass the <= test. With only a lower bound,
                    ' the sentinel fails the >= test unless desde is earlier than the sentinel.
                    .CommandText &= " AND DATE(hasta) <= ?hasta AND DATE(hasta) <> ?sin_fin"
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                    .Parameters.AddWithValue("?sin_fin", CDate("1900-01-01"))
                End If
                ' Ordered by hasta so callers get the earliest expiry first; open-ended rows, if
                ' present, sort first.
                .CommandText &= " ORDER BY t.hasta"
                .Connection = _Conexion
                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                ' The data adapter opens the connection if it is closed and closes it again after
                ' filling. An already open connection is left open.
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    Private _id As Integer
    Public Property id As Integer

        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Private _orden As Integer
    Public Property orden As Integer

        Get
            Return _orden
        End Get
        Set(value As Integer)
            _orden = value
        End Set
    End Property

    Private _desde As Date
    Public Property desde As Date
        Get
            Return _desde
        End Get
        Set(value As Date)
            _desde = value
        End Set
    End Property

    Private _hasta As Date
    Public Property hasta As Date
        Get
            Return _hasta
        End Get
        Set(value As Date)
            _hasta = value
        End Set
    End Property

    Private _formula As String
    Public Property formula As String
        Get
            Return _formula
        End Get
        Set(value As String)
            _formula = value.Replace("Σ", "@")
        End Set
    End Property

    Private _localidad_id As Integer
    Public Property localidad_id As Integer
        Get
            Return _localidad_id
        End Get
        Set(value As Integer)
            _localidad_id = value
        End Set
    End Property

    Private _tarjeta_cobro_id As Integer
    Public Property tarjeta_cobro_id As Integer
        Get
            Return _tarjeta_cobro_id
        End Get
        Set(value As Integer)
            _tarjeta_cobro_id = value
        End Set
    End Property

    Private _tarjeta_id As Integer
    Public Property tarjeta_id As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(value As Integer)
            _tarjeta_id = value
        End Set
    End Property

    Private _tarjeta_percepcion_id As Integer
    Public Property tarjeta_percepcion_id As Integer
        Get
            Return _tarjeta_percepcion_id
        End Get
        Set(value As Integer)
            _tarjeta_percepcion_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Cached related localidad; see the getter for how it is resolved.
    ''' </summary>
    Private _Localidad As localidad

    Public Property Localidad As localidad
        Get
            ' An id of 0 yields an empty localidad, never Nothing. So does a positive id missing
            ' from the cached list. The result is kept,
            ' so changing localidad_id later does not refresh it; assign Nothing to force a new
            ' lookup.
            If _Localidad Is Nothing Then
                _Localidad = New localidad
                If _localidad_id > 0 Then
                    _Localidad = If(ClsEnumerados.Instancia.lstLocalidadUsada.FirstOrDefault(Function(l) l.id = localidad_id), _Localidad)
                End If
            End If

            Return _Localidad
        End Get
        Set(ByVal value As localidad)
            _Localidad = value
        End Set
    End Property

    Private _Tarjeta_cobro As tarjeta_cobro

    ''' <summary>
    ''' Same lazy, cached lookup as Localidad, against ClsEnumerados' tarjeta_cobro list. An id of 0
    ''' or an id missing from the cache gives an empty tarjeta_cobro.
    ''' </summary>
    Public Property Tarjeta_cobro As tarjeta_cobro
        Get
            If _Tarjeta_cobro Is Nothing Then
                _Tarjeta_cobro = New tarjeta_cobro
                If _tarjeta_cobro_id > 0 Then
                    _Tarjeta_cobro = If(ClsEnumerados.Instancia.lst_tarjeta_cobro.FirstOrDefault(Function(t) t.id = tarjeta_cobro_id), _Tarjeta_cobro)
                End If
            End If

            Return _Tarjeta_cobro
        End Get
        Set(ByVal value As tarjeta_cobro)
            _Tarjeta_cobro = value
        End Set
    End Property

    Private _Tarjeta As tarjeta
    ''' <summary>
    ''' Same lazy, cached lookup as Localidad, against the cached tarjeta list, keyed on tarjeta_id.
    ''' </summary>
    Public Property Tarjeta As tarjeta
        Get
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If _tarjeta_id > 0 Then
                    _Tarjeta = If(ClsEnumerados.Instancia.lst_tarjeta.FirstOrDefault(Function(t) t.id = _tarjeta_id), _Tarjeta)
                End If
            End If

            Return _Tarjeta
        End Get
        Set(ByVal value As tarjeta)
            _Tarjeta = value
        End Set
    End Property

    Private _Tarjeta_Percepcion As tarjeta_percepcion

    ''' <summary>
    ''' Same lazy, cached lookup as Localidad, against the cached tarjeta_percepcion list. The
    ''' v_percepcion properties check the id first so they never cache the empty placeholder.
    ''' </summary>
    Public Property Tarjeta_Percepcion As tarjeta_percepcion
        Get
            If _Tarjeta_Percepcion Is Nothing Then
                _Tarjeta_Percepcion = New tarjeta_percepcion
                If tarjeta_percepcion_id > 0 Then
                    _Tarjeta_Percepcion = If(ClsEnumerados.Instancia.lst_tarjeta_percepcion.FirstOrDefault(Function(tp) tp.id = tarjeta_percepcion_id), _Tarjeta_Percepcion)
                End If
            End If

            Return _Tarjeta_Percepcion
        End Get
        Set(ByVal value As tarjeta_percepcion)
            _Tarjeta_Percepcion = value
        End Set
    End Property

    Private _lst_TarjetaRestriccion As List(Of tarjeta_restriccion)

    ''' <summary>
    ''' Loaded once from the database using Me.id at first access, through the session connection
    ''' rather than a caller's one. Reading it before the row is inserted (id 0) caches the result
    ''' for id 0. Assign Nothing to reload after the id changes.
    ''' </summary>
    Public Property lst_TarjetaRestriccion As List(Of tarjeta_restriccion)
        Get
            If _lst_TarjetaRestriccion Is Nothing Then
                _lst_TarjetaRestriccion = New List(Of tarjeta_restriccion)
                _lst_TarjetaRestriccion = tarjeta_restriccion.FillListByTarjeta_cuenta(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _lst_TarjetaRestriccion
        End Get
        Set(ByVal value As List(Of tarjeta_restriccion))
            _lst_TarjetaRestriccion = value
        End Set
    End Property


    ''' <summary>
    ''' Sets the defaults that CargarFila also uses for NULL columns. Ids of 0 mean "not linked",
    ''' and the early sentinel date on hasta means open-ended in v_valido and FillListByVencimiento.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.id = 0

        Me.orden = 0

        Me.desde = "1900-01-01 00:00:00"

        Me.hasta = "1900-01-01 00:00:00"

        ' Goes through the formula setter, so the Σ-to-@ mapping applies even to defaults.
        Me.formula = ""

        Me.localidad_id = 0

        Me.tarjeta_cobro_id = 0

        Me.tarjeta_id = 0

        Me.tarjeta_percepcion_id = 0

    End Sub


    ''' <summary>
    ''' Loads every row in the table, unfiltered and in no guaranteed order.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cuenta)
        Using Comm As MySqlCommand = New MySqlCommand()

            Dim Lista As New List(Of tarjeta_cuenta)

            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t"

                .Connection = _Conexion

                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using


    End Function

    ''' <summary>
    ''' Matches by equality, so passing 0 does not return rows written with localidad 0. Insert and
    ''' Update store those as NULL, and NULL never equals 0.
    ''' </summary>
    Public Shared Function FillListByLocalidad(ByVal localidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cuenta)
        Using Comm As MySqlCommand = New MySqlCommand()

            Dim Lista As New List(Of tarjeta_cuenta)

            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t" & vbNewLine
                .CommandText &= "WHERE localidad_id = ?localidad_id"
                .Parameters.AddWithValue("?localidad_id", localidad_id)
                .Connection = _Conexion

                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using


    End Function

    ''' <summary>
    ''' Same equality filter on tarjeta_cobro_id; the same NULL-versus-0 rule applies when 0 is
    ''' passed.
    ''' </summary>
    Public Shared Function FillListByTarjeta_cobro(ByVal tarjeta_cobro_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cuenta)
        Using Comm As MySqlCommand = New MySqlCommand()

            Dim Lista As New List(Of tarjeta_cuenta)

            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t" & vbNewLine
                .CommandText &= "WHERE tarjeta_cobro_id = ?tarjeta_cobro_id"
                .Parameters.AddWithValue("?tarjeta_cobro_id", tarjeta_cobro_id)
                .Connection = _Conexion

                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using


    End Function

    ''' <summary>
    ''' Same equality filter on tarjeta_id. Rows saved with tarjeta_id 0 are stored as NULL and are
    ''' not found by passing 0.
    ''' </summary>
    Public Shared Function FillListByTarjeta(ByVal tarjeta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cuenta)
        Using Comm As MySqlCommand = New MySqlCommand()

            Dim Lista As New List(Of tarjeta_cuenta)

            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t" & vbNewLine
                .CommandText &= "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                .Connection = _Conexion

                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using


    End Function

    ''' <summary>
    ''' Filters on tarjeta_percepcion_id. Insert and Update write this column as its value even when
    ''' it is 0, so passing 0 can match those rows.
    ''' </summary>
    Public Shared Function FillListByTarjeta_percepcion(ByVal tarjeta_percepcion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cuenta)
        Using Comm As MySqlCommand = New MySqlCommand()

            Dim Lista As New List(Of tarjeta_cuenta)

            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t" & vbNewLine
                .CommandText &= "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
                .Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
                .Connection = _Conexion

                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                _Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using


    End Function

    ''' <summary>
    ''' Appends to the list it is given and never clears it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_cuenta))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_cuenta

                CargarFila(_Fila, O)

                Lista.Add(O)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns DBNull into the same defaults the constructor sets. Later code can therefore test ids
    ''' against 0 instead of checking for null.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_cuenta)

        If Not Fila("id") Is DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If

        If Not Fila("orden") Is DBNull.Value Then
            O.orden = CInt(Fila("orden"))
        Else
            O.orden = 0
        End If

        If Not Fila("desde") Is DBNull.Value Then
            ' Dates are round-tripped through text. ToString and Date.Parse both use the current
            ' culture, so the two steps agree with each other.
            O.desde = Date.Parse(Fila("desde").ToString())
        Else
            O.desde = "1900-01-01 00:00:00"
        End If

        If Not Fila("hasta") Is DBNull.Value Then
            O.hasta = Date.Parse(Fila("hasta").ToString())
        Else
            O.hasta = "1900-01-01 00:00:00"
        End If

        If Not Fila("formula") Is DBNull.Value Then
            ' Assigned through the setter, so any Σ stored in the column is normalised to @.
            O.formula = CStr(Fila("formula"))
        Else
            O.formula = ""
        End If

        If Not Fila("localidad_id") Is DBNull.Value Then
            O.localidad_id = CInt(Fila("localidad_id"))
        Else
            O.localidad_id = 0
        End If

        If Not Fila("tarjeta_cobro_id") Is DBNull.Value Then
            O.tarjeta_cobro_id = CInt(Fila("tarjeta_cobro_id"))
        Else
            O.tarjeta_cobro_id = 0
        End If

        If Not Fila("tarjeta_id") Is DBNull.Value Then
            O.tarjeta_id = CInt(Fila("tarjeta_id"))
        Else
            O.tarjeta_id = 0
        End If

        If Not Fila("tarjeta_percepcion_id") Is DBNull.Value Then
            O.tarjeta_percepcion_id = CInt(Fila("tarjeta_percepcion_id"))
        Else
            O.tarjeta_percepcion_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads one row into this existing instance. If no row matches, every field keeps its current
    ''' value. Cached navigation objects and restrictions are not reset, even when the ids change.
    ''' </summary>
    Public Sub FillBytarjeta_cuenta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As MySqlCommand = New MySqlCommand()
            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cuenta t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim _Adapter As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable()
                _Adapter.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With


        End Using


    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The clone's cached related objects,
    ''' restrictions and explicit description start empty and are resolved again on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_cuenta

        Dim NewObj As New tarjeta_cuenta
        With NewObj
            .id = Me.id
            .orden = Me.orden
            .desde = Me.desde
            .hasta = Me.hasta
            .formula = Me.formula
            .localidad_id = Me.localidad_id
            .tarjeta_cobro_id = Me.tarjeta_cobro_id
            .tarjeta_id = Me.tarjeta_id
            .tarjeta_percepcion_id = Me.tarjeta_percepcion_id
            .EstadoFila = Me.EstadoFila
        End With
        Return NewObj
    End Function

    ''' <summary>
    ''' Inserts this row and returns the new auto-increment id, which is also stored in Me.id. A
    ''' transaction passed in is used but never committed or rolled back here; without one, the
    ''' method runs and finishes its own.
    ''' </summary>
    Public Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            ' A closed connection is opened here and left open afterwards. Closing it is the
            ' caller's job.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = "INSERT INTO tarjeta_cuenta (orden,desde,hasta,formula,localidad_id,tarjeta_cobro_id,tarjeta_id,tarjeta_percepcion_id) VALUES (?orden,?desde,?hasta,?formula,?localidad_id,?tarjeta_cobro_id,?tarjeta_id,?tarjeta_percepcion_id)"

                Param = comm.Parameters.Add("?orden", MySqlDbType.UInt16, 3)
                Param.Value = Me.orden

                Param = comm.Parameters.Add("?desde", MySqlDbType.Date, 0)
                ' Nothing for a Date is Date.MinValue, so only that value is written as NULL. The
                ' constructor's sentinel date is written as an actual date.
                If Me.desde = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.desde
                End If

                Param = comm.Parameters.Add("?hasta", MySqlDbType.Date, 0)
                If Me.hasta = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.hasta
                End If

                Param = comm.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
                If Me.formula = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.formula
                End If

                Param = comm.Parameters.Add("?localidad_id", MySqlDbType.UInt24, 5)
                ' 0 is stored as NULL so that "not linked" shows up in the database as a missing
                ' reference. CargarFila maps the NULL back to 0.
                If Me.localidad_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.localidad_id
                End If

                Param = comm.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5)
                If Me.tarjeta_cobro_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.tarjeta_cobro_id
                End If

                Param = comm.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10)
                If Me.tarjeta_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.tarjeta_id
                End If

                ' Unlike the other ids, this one is written as is, including 0.
                Param = comm.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                Param.Value = Me.tarjeta_percepcion_id

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Rethrown as a plain Exception carrying only the message. Callers cannot catch
                ' the provider's exception type or see its original stack.
                Throw New Exception(ex.Message)
            End Try

            ' Read after commit from the command that ran the INSERT. This is the id MySQL
            ' assigned to the new row.
            Me.id = CInt(comm.LastInsertedId)

            Return CInt(comm.LastInsertedId)

        End Using

    End Function 'Insert

    ''' <summary>
    ''' Overwrites every column of the row whose id equals Me.id, using the same NULL mapping as
    ''' Insert. It returns True whenever no exception occurs, including when no row matched.
    ''' </summary>
    Public Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = "UPDATE tarjeta_cuenta SET orden=?orden,desde=?desde,hasta=?hasta,formula=?formula,localidad_id=?localidad_id,tarjeta_cobro_id=?tarjeta_cobro_id,tarjeta_id=?tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id WHERE id=?id"

                Param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Param.Value = Me.id

                Param = comm.Parameters.Add("?orden", MySqlDbType.UInt16, 3)
                Param.Value = Me.orden

                Param = comm.Parameters.Add("?desde", MySqlDbType.Date, 0)
                If Me.desde = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.desde
                End If

                Param = comm.Parameters.Add("?hasta", MySqlDbType.Date, 0)
                If Me.hasta = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.hasta
                End If

                Param = comm.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
                If Me.formula = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.formula
                End If

                Param = comm.Parameters.Add("?localidad_id", MySqlDbType.UInt24, 5)
                If Me.localidad_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.localidad_id
                End If

                Param = comm.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5)
                If Me.tarjeta_cobro_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.tarjeta_cobro_id
                End If

                Param = comm.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10)
                If Me.tarjeta_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.tarjeta_id
                End If

                Param = comm.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                Param.Value = Me.tarjeta_percepcion_id

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using

    End Function 'Update

    ''' <summary>
    ''' Upsert. An id of 0 is sent as NULL, so auto-increment assigns a new id and the row is
    ''' inserted. A nonzero id that already exists hits the primary key and the ON DUPLICATE KEY
    ''' clause updates that row instead.
    ''' </summary>
    Public Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = "INSERT INTO tarjeta_cuenta (id,orden,desde,hasta,formula,localidad_id,tarjeta_cobro_id,tarjeta_id,tarjeta_percepcion_id) VALUES (?id,?orden,?desde,?hasta,?formula,?localidad_id,?tarjeta_cobro_id,?tarjeta_id,?tarjeta_percepcion_id)" & vbNewLine _
                    & " ON DUPLICATE KEY UPDATE orden=?orden,desde=?desde,hasta=?hasta,formula=?formula,localidad_id=?localidad_id,tarjeta_cobro_id=?tarjeta_cobro_id,tarjeta_id=?tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id"

                Param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.id
                End If

                Param = comm.Parameters.Add("?orden", MySqlDbType.UInt16, 3)
                Param.Value = Me.orden

                Param = comm.Parameters.Add("?desde", MySqlDbType.Date, 0)
                If Me.desde = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.desde
                End If

                Param = comm.Parameters.Add("?hasta", MySqlDbType.Date, 0)
                If Me.hasta = Nothing Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.hasta
                End If

                Param = comm.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
                If Me.formula = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.formula
                End If

                Param = comm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 250)


                Param = comm.Parameters.Add("?localidad_id", MySqlDbType.UInt24, 5)
                If Me.localidad_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.localidad_id
                End If

                Param = comm.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5)
                If Me.tarjeta_cobro_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.tarjeta_cobro_id
                End If

                Param = comm.Parameters.Add("?tarjeta_id", MySqlDbType.UInt32, 10)
                If Me.tarjeta_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = Me.tarjeta_id
                End If

                Param = comm.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
                Param.Value = Me.tarjeta_percepcion_id


                comm.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Me.id is replaced only when the connector reports a positive inserted id. When it
            ' reports none, the current id is kept.
            If comm.LastInsertedId > 0 Then Me.id = CInt(comm.LastInsertedId)

            ' The return value is the raw id the connector reports and can be 0 when no new row
            ' was created. Me.id is the more reliable result.
            Return CInt(comm.LastInsertedId)

        End Using

    End Function 'Insert and update

    ''' <summary>
    ''' Deletes the row with Me.id. It returns True whenever no exception occurs, even if no row
    ''' matched. The instance itself, including its id, is left unchanged.
    ''' </summary>
    Public Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Same transaction ownership as Insert. Only a transaction begun here is committed or
            ' rolled back by this method.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion

            Try
                comm.CommandText = "DELETE FROM tarjeta_cuenta WHERE id=?id"

                Param = comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Param.Value = Me.id

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using

    End Function 'Delete
End Class

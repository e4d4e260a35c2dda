''' <summary>
''' Maps one row of the tarjeta_cuenta table, which holds a dated formula optionally tied to a
''' localidad, tarjeta, tarjeta_cobro and tarjeta_percepcion, and reads, writes and deletes it
''' through MySQL. The shared FillList* queries all select CAMPOS and hand the table to CargarLista,
''' which builds one object per row with CargarFila. CargarFila turns NULL columns into the same
''' zero, empty and sentinel-date defaults the constructor sets, and Insert, Update and InsertUpdate
''' turn most of those defaults back into NULL. Each write runs inside the caller's transaction when
''' one is passed, and otherwise opens, commits or rolls back its own. Related objects are resolved
''' lazily from the ClsEnumerados lists and cached, restrictions are queried on first access through
''' the session connection, and the v_ properties derive display text and validity from them.
''' </summary>
Public Class tarjeta_cuenta
    ''' <summary>
    ''' Every property starts at the same defaults CargarFila uses for NULL columns: zero ids, an
    ''' empty formula and the sentinel date for both Desde and Hasta. VB names are case-insensitive,
    ''' so spellings such as Id, Desde and Localidad_Id set the lowercase properties declared below.
    ''' Formula must get a string, not Nothing, because its setter calls Replace on the value.
    ''' </summary>
    Sub New()
        Id = 0
        orden = 0
        Desde = CDate("1900-01-01 00:00:00")
        Hasta = CDate("1900-01-01 00:00:00")
        Formula = ""
        Localidad_Id = 0
        Tarjeta_cobro_Id = 0
        Tarjeta_Id = 0
        Tarjeta_percepcion_Id = 0
    End Sub

    ''' <summary>
    ''' Column list shared by every SELECT in the class. The "t." prefix requires the table to be
    ''' aliased t, and CargarFila reads each column back by its bare name, so a new column has to be
    ''' added here, in CargarFila and in the write statements together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "t.id,t.orden,t.desde,t.hasta,t.formula,t.localidad_id,t.tarjeta_cobro_id,t.tarjeta_id,t.tarjeta_percepcion_id"
        End Get
    End Property

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _orden As Integer
    Public Property orden() As Integer
        Get
            Return _orden
        End Get
        Set(ByVal value As Integer)
            _orden = value
        End Set
    End Property
    Private _desde As DateTime
    Public Property desde() As DateTime
        Get
            Return _desde
        End Get
        Set(ByVal value As DateTime)
            _desde = value
        End Set
    End Property
    Private _hasta As DateTime
    Public Property hasta() As DateTime
        Get
            Return _hasta
        End Get
        Set(ByVal value As DateTime)
            _hasta = value
        End Set
    End Property
    Private _formula As String
    Public Property formula() As String
        Get
            Return _formula
        End Get
        Set(ByVal value As String)
            ' Each Σ is stored as @, and v_formula reverses the swap for display. For example "Σ1
            ' + 2" is kept as "@1 + 2", and a formula typed with @ will show Σ after the round
            ' trip.
            _formula = value.Replace("Σ", "@")
        End Set
    End Property
    Private _localidad_id As Integer
    Public Property localidad_id() As Integer
        Get
            Return _localidad_id
        End Get
        Set(ByVal value As Integer)
            _localidad_id = value
        End Set
    End Property
    Private _tarjeta_cobro_id As Integer
    Public Property tarjeta_cobro_id() As Integer
        Get
            Return _tarjeta_cobro_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_cobro_id = value
        End Set
    End Property
    Private _tarjeta_id As Integer
    Public Property tarjeta_id() As Integer
        Get
            Return _tarjeta_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_id = value
        End Set
    End Property
    Private _tarjeta_percepcion_id As Integer
    Public Property tarjeta_percepcion_id() As Integer
        Get
            Return _tarjeta_percepcion_id
        End Get
        Set(ByVal value As Integer)
            _tarjeta_percepcion_id = value
        End Set
    End Property
    ''' <summary>
    ''' Not in CAMPOS, not written by Insert or Update and not read by CargarFila. Only Clone copies
    ''' it, so it lives in memory only and starts as the Char default.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _v_descripcion As String
    Public Property v_descripcion() As String
        Get
            ' VB treats Nothing as equal to "", so an unset or empty description falls back to the
            ' tarjeta_percepcion description, which is itself "" when tarjeta_percepcion_id is 0.
            If _v_descripcion = "" Then
                Return v_percepcion_descripcion
            End If
            Return _v_descripcion
        End Get
        Set(value As String)
            _v_descripcion = value
        End Set
    End Property

    Public ReadOnly Property v_condicionada() As Boolean
        Get
            ' Reading this triggers the lazy load of lst_TarjetaRestriccion, which queries the
            ' database through the session connection. The rule counts as restricted when at least
            ' one tarjeta_restriccion row is returned for its id.
            Return lst_TarjetaRestriccion.Count > 0
        End Get
    End Property

    Public ReadOnly Property v_valido(localidadId As Integer, Optional fecha As Date = #12:00:00 AM#) As Boolean
        Get
            ' The optional default #12:00:00 AM# equals Date.MinValue, so an omitted or unset
            ' fecha is replaced by the session's FechaHoy.
            If fecha = Date.MinValue Then fecha = ClsVariablesSesion.Instancia.FechaHoy
            ' All three tests must hold. The rule has started on or before fecha, it has not ended
            ' yet or Hasta is the open-ended sentinel, and its locality is either 0, which matches
            ' any locality, or equal to localidadId. For example, Localidad_Id 0 with localidadId
            ' 7 passes the locality test, while Localidad_Id 5 with localidadId 7 fails whatever
            ' the dates. The comparisons include the time of day, and all three sides are
            ' evaluated because And does not short-circuit.
            Return ((Desde <= fecha) And (Hasta >= fecha Or Hasta = CDate("1900-01-01 00:00:00")) And (Localidad_Id = 0 Or Localidad_Id = localidadId))
        End Get
    End Property

    Public ReadOnly Property v_valido(cupon As pago_tarjeta) As Boolean
        Get
            ' Validity for a coupon uses the localidad_id of its Lote_'s Posnet and the coupon's
            ' own fecha. A coupon without a date falls back to FechaHoy through the overload
            ' above.
            Return Me.v_valido(cupon.Lote_.Posnet.localidad_id, cupon.fecha)
        End Get
    End Property

    Public ReadOnly Property v_formula As String
        Get
            ' Display form of Formula, with each stored @ turned back into Σ. Edits should go
            ' through the formula setter so that the swap is applied again.
            Return Formula.Replace("@", "Σ")
        End Get
    End Property

    Public ReadOnly Property v_percepcion_descripcion As String
        Get
            ' With id 0 this returns "" without touching Tarjeta_Percepcion. With an id not found
            ' in lst_tarjeta_percepcion it returns whatever descripcion an empty new
            ' tarjeta_percepcion holds.
            If Tarjeta_percepcion_id > 0 Then
                Return Tarjeta_Percepcion.descripcion
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_percepcion_fx_name As String
        Get
            ' Same pattern as v_percepcion_descripcion, but reading fx_name.
            If Tarjeta_percepcion_id > 0 Then
                Return Tarjeta_Percepcion.fx_name
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property v_TarjetaNombre As String
        Get
            ' When a tarjeta_cobro is set, its own Tarjeta supplies the name and tarjeta_id is
            ' ignored. Otherwise the name comes from this row's Tarjeta, which is an empty new
            ' tarjeta when tarjeta_id is 0.
            If Tarjeta_cobro_id > 0 Then
                Return Tarjeta_cobro.Tarjeta.nombre
            End If
            Return Tarjeta.nombre
        End Get
    End Property

    Public ReadOnly Property v_plan As String
        Get
            ' There is no id check here. With tarjeta_cobro_id 0 the getter returns an empty new
            ' tarjeta_cobro, so plan, and cuota below, are that object's defaults.
            Return Tarjeta_cobro.plan
        End Get
    End Property
    Public ReadOnly Property v_plan_cuotas As Integer
        Get
            Return Tarjeta_cobro.cuota
        End Get
    End Property
    Public ReadOnly Property v_localidad As String
        Get
            ' Locality 0 means the rule applies everywhere, so it is shown as an empty name
            ' without building a localidad.
            If Localidad_Id > 0 Then
                Return Localidad.nombre
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Loads every row with no filter or ordering. The adapter opens a closed connection for the
    ''' Fill and closes it again, and it leaves an already open connection open. An empty table
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_cuenta)
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tarjeta_cuenta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t"
            _Cmd.Connection = _Conexion

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Only rows whose stored localidad_id equals the argument are returned. Rows stored with NULL
    ''' localidad_id, which v_valido treats as matching every locality, never satisfy the equality
    ''' in SQL, so they are absent even when 0 is passed.
    ''' </summary>
    Public Shared Function FillListByLocalidad(ByVal localidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_cuenta)
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tarjeta_cuenta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t" & vbCrLf
            With _Cmd
                .CommandText &= "WHERE localidad_id = ?localidad_id"
                .Parameters.AddWithValue("?localidad_id", localidad_id)
                .Connection = _Conexion
            End With

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Same query shape as FillListByLocalidad, filtered on tarjeta_cobro_id. Since the write
    ''' methods store 0 as NULL, passing 0 does not find rows without a tarjeta_cobro.
    ''' </summary>
    Public Shared Function FillListByTarjeta_cobro(ByVal tarjeta_cobro_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_cuenta)
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tarjeta_cuenta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t" & vbCrLf
            With _Cmd
                .CommandText &= "WHERE tarjeta_cobro_id = ?tarjeta_cobro_id"
                .Parameters.AddWithValue("?tarjeta_cobro_id", tarjeta_cobro_id)
                .Connection = _Conexion
            End With

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Filtered on tarjeta_id. As with tarjeta_cobro_id, a 0 argument does not match rows stored
    ''' with NULL.
    ''' </summary>
    Public Shared Function FillListByTarjeta(ByVal tarjeta_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_cuenta)
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tarjeta_cuenta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t" & vbCrLf
            With _Cmd
                .CommandText &= "WHERE tarjeta_id = ?tarjeta_id"
                .Parameters.AddWithValue("?tarjeta_id", tarjeta_id)
                .Connection = _Conexion
            End With

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Filtered on tarjeta_percepcion_id. Unlike the other ids, the write methods store this one as
    ''' 0 rather than NULL, so passing 0 does return rows without a tarjeta_percepcion.
    ''' </summary>
    Public Shared Function FillListByTarjeta_percepcion(ByVal tarjeta_percepcion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_cuenta)
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tarjeta_cuenta)
            _Cmd.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t" & vbCrLf
            With _Cmd
                .CommandText &= "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
                .Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
                .Connection = _Conexion
            End With

            Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd)
            Dim Dt As New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Each bound is optional: Date.MinValue for either one drops that condition, and with both
    ''' unset every row comes back ordered by hasta. Times are cut off by .Date and DATE(), so the
    ''' bounds are whole days and inclusive. For a desde D and a hasta H, only rows whose end day
    ''' falls from D through H are returned, earliest end first.
    ''' </summary>
    Public Shared Function FillListByVencimiento(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal desde As DateTime, hasta As DateTime) As List(Of tarjeta_cuenta)
        Using _Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim lst As New List(Of tarjeta_cuenta)
            With _Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t " & _
                                "WHERE 1=1"

                ' Rows with a NULL hasta fail this comparison in SQL. A stored sentinel end
                ' compares as an early day, so open-ended rules drop out unless desde is on or
                ' before the sentinel.
                If desde <> Date.MinValue Then
                    .CommandText &= " AND DATE(hasta) >= ?desde"
                    .Parameters.AddWithValue("?desde", desde.Date)
                End If
                If hasta <> Date.MinValue Then
                    ' 1900-01-01 in hasta means no end date, so those rules never fall under an upper bound.
                    .CommandText &= " AND DATE(hasta) <= ?hasta AND DATE(hasta) <> ?sin_fin"
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                    .Parameters.AddWithValue("?sin_fin", CDate("1900-01-01"))
                End If
                ' Ascending by end date, so the rule that expires soonest comes first. In MySQL,
                ' NULL ends sort first when no bound has removed them.
                .CommandText &= " ORDER BY t.hasta"

                .Connection = _Conexion

                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                CargarLista(Dt, lst)

            End With
            Return lst
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_cuenta))

        ' Rows are appended to whatever Lista already holds. Nothing is cleared, and an empty
        ' table leaves Lista unchanged.
        If Dt.Rows.Count > 0 Then
            For Each r As DataRow In Dt.Rows
                Dim O As New tarjeta_cuenta
                tarjeta_cuenta.CargarFila(r, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is read by name, so a column missing from the SELECT makes the DataRow indexer
    ''' throw. DBNull becomes the same default the constructor sets.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_cuenta)

        'Id
        If Fila("id") IsNot DBNull.Value Then
            O.Id = Fila("id")
        Else
            O.Id = 0
        End If
        'orden
        If Fila("orden") IsNot DBNull.Value Then
            O.orden = Fila("orden")
        Else
            O.orden = 0
        End If
        'desde
        If Fila("desde") IsNot DBNull.Value Then
            ' Dates pass through ToString and Date.Parse, so this text round trip depends on the
            ' current culture's date format.
            O.Desde = Date.Parse(Fila("desde").ToString())
        Else
            O.Desde = CDate("1900-01-01 00:00:00")
        End If
        'hasta
        If Fila("hasta") IsNot DBNull.Value Then
            O.Hasta = Date.Parse(Fila("hasta").ToString())
        Else
            O.Hasta = CDate("1900-01-01 00:00:00")
        End If
        'formula
        If Fila("formula") IsNot DBNull.Value Then
            ' Assigning through the formula setter converts any Σ in the stored text to @.
            O.Formula = Fila("formula")
        Else
            O.Formula = ""
        End If
        'localidad_id
        If Fila("localidad_id") IsNot DBNull.Value Then
            O.Localidad_Id = Fila("localidad_id")
        Else
            O.Localidad_Id = 0
        End If
        'tarjeta_cobro_id
        If Fila("tarjeta_cobro_id") IsNot DBNull.Value Then
            O.Tarjeta_cobro_Id = Fila("tarjeta_cobro_id")
        Else
            O.Tarjeta_cobro_Id = 0
        End If
        'tarjeta_id
        If Fila("tarjeta_id") IsNot DBNull.Value Then
            O.Tarjeta_Id = Fila("tarjeta_id")
        Else
            O.Tarjeta_Id = 0
        End If
        'tarjeta_percepcion_id
        If Fila("tarjeta_percepcion_id") IsNot DBNull.Value Then
            O.Tarjeta_percepcion_Id = Fila("tarjeta_percepcion_id")
        Else
            O.Tarjeta_percepcion_Id = 0
        End If


    End Sub

    ''' <summary>
    ''' Refills this existing object from the row with the given id. When no row matches, every
    ''' field keeps its current value. The cached Localidad, Tarjeta, Tarjeta_cobro,
    ''' Tarjeta_Percepcion and restriction list are not cleared, so objects read before the call
    ''' stay as they were.
    ''' </summary>
    Public Sub FillBytarjeta_cuenta(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM tarjeta_cuenta t WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)

                If Dt.Rows.Count > 0 Then
                    Dim r As DataRow = Dt.Rows(0)
                    CargarFila(r, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the stored columns and EstadoFila only. The cached related objects and the
    ''' restriction list are left unset in the copy, so it looks them up again on first access.
    ''' Formula passes through the setter again, which changes nothing because any Σ was already
    ''' replaced.
    ''' </summary>
    Public Function Clone() As tarjeta_cuenta
        Dim Obj As New tarjeta_cuenta
        Obj.Id = Id
        Obj.orden = orden
        Obj.Desde = Desde
        Obj.Hasta = Hasta
        Obj.Formula = Formula
        Obj.Localidad_Id = Localidad_Id
        Obj.Tarjeta_cobro_Id = Tarjeta_cobro_Id
        Obj.Tarjeta_Id = Tarjeta_Id
        Obj.Tarjeta_percepcion_Id = Tarjeta_percepcion_Id
        Obj.EstadoFila = EstadoFila

        Return Obj
    End Function

    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim par As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Using cmd
            ' The connection is opened when closed and is left open afterwards, so closing it is
            ' up to the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _tr As MySql.Data.MySqlClient.MySqlTransaction
            ' With no caller transaction, the method starts, commits and rolls back its own. With
            ' one, it only enlists the command and leaves commit and rollback to the caller, so
            ' several writes can succeed or fail together.
            If _tran Is Nothing Then
                _tr = _Conexion.BeginTransaction
            Else
                _tr = _tran
            End If

            cmd.Transaction = _tr
            cmd.Connection = _Conexion

            Try
                ' id is not in the column list, so the database assigns it.
                cmd.CommandText = "INSERT INTO tarjeta_cuenta (orden,desde,hasta,formula,localidad_id,tarjeta_cobro_id,tarjeta_id,tarjeta_percepcion_id) VALUES (?orden,?desde,?hasta,?formula,?localidad_id,?tarjeta_cobro_id,?tarjeta_id,?tarjeta_percepcion_id)"
                'orden
                par = cmd.Parameters.Add("?orden", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                par.Value = orden
                'desde
                par = cmd.Parameters.Add("?desde", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                ' Only Date.MinValue becomes NULL here. The sentinel date set by the constructor
                ' and by CargarFila is sent as a real date.
                If Desde = Date.MinValue Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Desde
                End If
                'hasta
                par = cmd.Parameters.Add("?hasta", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If Hasta = Date.MinValue Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Hasta
                End If
                'formula
                par = cmd.Parameters.Add("?formula", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                ' An empty formula is stored as NULL, and CargarFila reads it back as "".
                If Formula = "" Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Formula
                End If
                'localidad_id
                par = cmd.Parameters.Add("?localidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' Zero ids are stored as NULL, and CargarFila maps them back to 0.
                If Localidad_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Localidad_Id
                End If
                'tarjeta_cobro_id
                par = cmd.Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Tarjeta_cobro_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Tarjeta_cobro_Id
                End If
                'tarjeta_id
                par = cmd.Parameters.Add("?tarjeta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Tarjeta_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Tarjeta_Id
                End If
                'tarjeta_percepcion_id
                par = cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                ' Written as is, so 0 is stored as 0 and not as NULL.
                par.Value = Tarjeta_percepcion_Id


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tr.Commit()
            Catch ex As Exception
                ' On any failure, its own transaction is rolled back and the error is rethrown as
                ' a plain Exception that keeps only the message. A caller's transaction is left
                ' for the caller to roll back.
                If _tran Is Nothing Then _tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after success. The generated id is copied into Id so that later Update
            ' or Delete calls target the new row, and it is also the return value. A restriction
            ' list loaded earlier under id 0 is not reloaded.
            Id = cmd.LastInsertedId
            Insert = cmd.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim par As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Using cmd
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _tr As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then
                _tr = _Conexion.BeginTransaction
            Else
                _tr = _tran
            End If

            cmd.Transaction = _tr
            cmd.Connection = _Conexion

            Try
                ' Every column except id is overwritten from the current properties with the same
                ' NULL mapping as Insert, and the row is found by Id.
                cmd.CommandText = "UPDATE tarjeta_cuenta SET orden=?orden,desde=?desde,hasta=?hasta,formula=?formula,localidad_id=?localidad_id,tarjeta_cobro_id=?tarjeta_cobro_id,tarjeta_id=?tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id WHERE id=?id"
                'id
                par = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                par.Value = Id
                'orden
                par = cmd.Parameters.Add("?orden", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                par.Value = orden
                'desde
                par = cmd.Parameters.Add("?desde", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If Desde = Date.MinValue Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Desde
                End If
                'hasta
                par = cmd.Parameters.Add("?hasta", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If Hasta = Date.MinValue Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Hasta
                End If
                'formula
                par = cmd.Parameters.Add("?formula", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                If Formula = "" Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Formula
                End If
                'localidad_id
                par = cmd.Parameters.Add("?localidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Localidad_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Localidad_Id
                End If
                'tarjeta_cobro_id
                par = cmd.Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Tarjeta_cobro_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Tarjeta_cobro_Id
                End If
                'tarjeta_id
                par = cmd.Parameters.Add("?tarjeta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Tarjeta_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Tarjeta_Id
                End If
                'tarjeta_percepcion_id
                par = cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                par.Value = Tarjeta_percepcion_Id


                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True only means no exception occurred. The affected row count is not checked, so an
            ' Id with no matching row still returns True.
            Update = True
        End Using
    End Function

    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim par As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Using cmd
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _tr As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then
                _tr = _Conexion.BeginTransaction
            Else
                _tr = _tran
            End If

            cmd.Transaction = _tr
            cmd.Connection = _Conexion

            Try
                ' A row with this Id is updated in place through ON DUPLICATE KEY UPDATE, and
                ' otherwise a new row is inserted. The SET clause reuses the same named parameters
                ' as VALUES.
                cmd.CommandText = "INSERT INTO tarjeta_cuenta (id,orden,desde,hasta,formula,localidad_id,tarjeta_cobro_id,tarjeta_id,tarjeta_percepcion_id) VALUES (?id,?orden,?desde,?hasta,?formula,?localidad_id,?tarjeta_cobro_id,?tarjeta_id,?tarjeta_percepcion_id)" & vbCrLf &
                                  " ON DUPLICATE KEY UPDATE orden=?orden,desde=?desde,hasta=?hasta,formula=?formula,localidad_id=?localidad_id,tarjeta_cobro_id=?tarjeta_cobro_id,tarjeta_id=?tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id"
                'id
                par = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' Id 0 is sent as NULL so that the database generates a new id for the insert.
                If Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Id
                End If
                'orden
                par = cmd.Parameters.Add("?orden", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                par.Value = orden
                'desde
                par = cmd.Parameters.Add("?desde", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If Desde = Date.MinValue Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Desde
                End If
                'hasta
                par = cmd.Parameters.Add("?hasta", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If Hasta = Date.MinValue Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Hasta
                End If
                'formula
                par = cmd.Parameters.Add("?formula", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                If Formula = "" Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Formula
                End If
                'descripcion
                par = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                'localidad_id
                par = cmd.Parameters.Add("?localidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Localidad_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Localidad_Id
                End If
                'tarjeta_cobro_id
                par = cmd.Parameters.Add("?tarjeta_cobro_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                If Tarjeta_cobro_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Tarjeta_cobro_Id
                End If
                'tarjeta_id
                par = cmd.Parameters.Add("?tarjeta_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Tarjeta_Id = 0 Then
                    par.Value = DBNull.Value
                Else
                    par.Value = Tarjeta_Id
                End If
                'tarjeta_percepcion_id
                par = cmd.Parameters.Add("?tarjeta_percepcion_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                par.Value = Tarjeta_percepcion_Id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            'devolver id insertado
            If cmd.LastInsertedId > 0 Then Id = cmd.LastInsertedId
            ' Id above is replaced only when the driver reports a positive inserted id, so
            ' otherwise the current Id stays. The return value is the driver's LastInsertedId
            ' either way.
            InsertUpdate = cmd.LastInsertedId
        End Using
    End Function

    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim par As New MySql.Data.MySqlClient.MySqlParameter
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Using cmd
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _tr As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then
                _tr = _Conexion.BeginTransaction
            Else
                _tr = _tran
            End If

            cmd.Transaction = _tr
            cmd.Connection = _Conexion

            Try
                ' Removes only this row, selected by Id. Related tarjeta_restriccion rows are not
                ' touched here.
                cmd.CommandText = "DELETE FROM tarjeta_cuenta WHERE id=?id"
                cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' As with Update, True only means no exception was raised, even if no row matched.
            Delete = True
        End Using
    End Function

    Private _Localidad As localidad
    Public Property Localidad() As localidad
        Get
            ' The locality is looked up once and cached. Changing localidad_id later does not
            ' refresh it until the property is set to Nothing. An id of 0, or one not in
            ' lstLocalidadUsada, yields an empty new localidad.
            If _Localidad Is Nothing Then
                _Localidad = New localidad
                If _localidad_id > 0 Then
                    _Localidad = If((From l As localidad In ClsEnumerados.Instancia.lstLocalidadUsada
                                          Where l.id = localidad_id).FirstOrDefault, _Localidad)
                End If
            End If
            Return _Localidad
        End Get
        Set(ByVal value As localidad)
            _Localidad = value
        End Set
    End Property
    Private _Tarjeta_cobro As tarjeta_cobro
    Public Property Tarjeta_cobro() As tarjeta_cobro
        Get
            ' Cached in the same way as Localidad, from lst_tarjeta_cobro.
            If _Tarjeta_cobro Is Nothing Then
                _Tarjeta_cobro = New tarjeta_cobro
                If _tarjeta_cobro_id > 0 Then
                    _Tarjeta_cobro = If((From t As tarjeta_cobro In ClsEnumerados.Instancia.lst_tarjeta_cobro
                                          Where t.id = tarjeta_cobro_id).FirstOrDefault, _Tarjeta_cobro)
                End If
            End If
            Return _Tarjeta_cobro
        End Get
        Set(ByVal value As tarjeta_cobro)
            _Tarjeta_cobro = value
        End Set
    End Property
    Private _Tarjeta As tarjeta
    Public Property Tarjeta() As tarjeta
        Get
            ' Cached in the same way as Localidad, from lst_tarjeta.
            If _Tarjeta Is Nothing Then
                _Tarjeta = New tarjeta
                If _tarjeta_id > 0 Then
                    _Tarjeta = If((From t As tarjeta In ClsEnumerados.Instancia.lst_tarjeta _
                    Where t.id = _tarjeta_id).FirstOrDefault, _Tarjeta)
                End If
            End If
            Return _Tarjeta
        End Get
        Set(ByVal value As tarjeta)
            _Tarjeta = value
        End Set
    End Property
    Private _Tarjeta_Percepcion As tarjeta_percepcion
    Public Property Tarjeta_Percepcion() As tarjeta_percepcion
        Get
            ' Cached in the same way as Localidad, from lst_tarjeta_percepcion.
            If _Tarjeta_Percepcion Is Nothing Then
                _Tarjeta_Percepcion = New tarjeta_percepcion
                If tarjeta_percepcion_id > 0 Then
                    _Tarjeta_Percepcion = If((From tp As tarjeta_percepcion In ClsEnumerados.Instancia.lst_tarjeta_percepcion
                                          Where tp.id = tarjeta_percepcion_id).FirstOrDefault, _Tarjeta_Percepcion)
                End If
            End If
            Return _Tarjeta_Percepcion
        End Get
        Set(ByVal value As tarjeta_percepcion)
            _Tarjeta_Percepcion = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the list has not been loaded yet.
    ''' </summary>
    Private _lst_TarjetaRestriccion As List(Of tarjeta_restriccion)
    Public Property lst_TarjetaRestriccion() As List(Of tarjeta_restriccion)
        Get
            If _lst_TarjetaRestriccion Is Nothing Then
                ' Loaded on first read with the current id through the session connection, then
                ' cached. It is not reloaded when id changes, for example after Insert, unless the
                ' property is set to Nothing. With id 0 the query still runs.
                _lst_TarjetaRestriccion = tarjeta_restriccion.FillListByTarjeta_cuenta(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_TarjetaRestriccion
        End Get
        Set(ByVal value As List(Of tarjeta_restriccion))
            _lst_TarjetaRestriccion = value
        End Set
    End Property

End Class

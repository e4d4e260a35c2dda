' Maps rows of the banco_operacion MySQL table to objects and back. The shared Fill functions run
' a SELECT over the CAMPOS column list and turn each row into an instance through CargarLista and
' CargarFila. Insert, Update, InsertUpdate and Delete write one instance through the caller's
' connection, and through the caller's transaction when one is given. Related objects load lazily
' on first read, either from shared lists in ClsEnumerados.Instancia or from the database through
' ClsVariablesSesion.Instancia.getConn, and then stay cached. CargarRelaciones fills those caches
' for a whole list in a few batched queries, so the v-prefixed display properties do not query
' once per row.
Imports MySql.Data.MySqlClient
Imports modFunciones
Imports modRecursos
Public Class banco_operacion
    ''' <summary>
    ''' Zero means the row has not been saved yet. Insert sets it from the generated key, and the
    ''' lazy child lists only query when it is above zero.
    ''' </summary>
    Public Property id As Integer
    Public Property nro_referencia As String
    Public Property fechahora As Date
    ''' <summary>
    ''' The value 1900-01-01 00:00:00 acts as "no deferred date". The write methods send it as NULL,
    ''' and CargarFila turns a NULL back into it, so the value survives a save and reload unchanged.
    ''' </summary>
    Public Property fecha_diferida As Date
    Public Property tipo As String
    Public Property importe As Decimal
    Public Property observacion As String
    Public Property usuario_id As Integer
    ''' <summary>
    ''' Zero means no origin bank account. The write methods store it as NULL, and v_importePeso,
    ''' vOrigen and vMonedaSimbolo check this id before anything else.
    ''' </summary>
    Public Property banco_sucursal_cuenta_origen_id As Integer
    Public Property banco_sucursal_cuenta_destino_id As Integer
    Public Property proceso_id As Integer
    ''' <summary>
    ''' Zero is stored as NULL on write. When the origin bank account id is zero, this id is the
    ''' fallback for the amount conversion, the currency symbol and the origin and destination
    ''' labels.
    ''' </summary>
    Public Property cuenta_id As Integer
    Public Property usuario_realiza_id As Integer
    Public Property saldo As Decimal


    ''' <summary>
    ''' None of the database methods here read or write this value; Clone is the only member that
    ''' copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _Cuenta As cuenta
    ''' <summary>
    ''' Resolves the account from the shared ClsEnumerados list, with no database query. The getter
    ''' never returns Nothing: a missing or unmatched id yields a blank cuenta. That result is
    ''' cached, so changing cuenta_id after the first read does not refresh it; assign Nothing to
    ''' force a new lookup.
    ''' </summary>
    Public Property Cuenta As cuenta
        Get
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then
                    Dim cta As cuenta = (ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_id))
                    If cta IsNot Nothing Then
                        _Cuenta = cta
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(ByVal value As cuenta)
            _Cuenta = value
        End Set
    End Property
    Private _Banco_sucursal_cuenta_origen As banco_sucursal_cuenta
    ''' <summary>
    ''' Works like Cuenta, but looks up the origin id in the shared bank account list. A blank
    ''' banco_sucursal_cuenta is returned and cached when the id is zero or not found.
    ''' </summary>
    Public Property Banco_sucursal_cuenta_origen As banco_sucursal_cuenta
        Get
            If _Banco_sucursal_cuenta_origen Is Nothing Then
                _Banco_sucursal_cuenta_origen = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_origen_id > 0 Then
                    Dim n As banco_sucursal_cuenta = (ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = banco_sucursal_cuenta_origen_id))
                    If n IsNot Nothing Then
                        _Banco_sucursal_cuenta_origen = n
                    End If
                End If
            End If
            Return _Banco_sucursal_cuenta_origen
        End Get
        Set(ByVal value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta_origen = value
        End Set
    End Property
    Private _Banco_sucursal_cuenta_destino As banco_sucursal_cuenta
    ''' <summary>
    ''' Same lookup pattern as the origin account, keyed by banco_sucursal_cuenta_destino_id.
    ''' </summary>
    Public Property Banco_sucursal_cuenta_destino As banco_sucursal_cuenta
        Get
            If _Banco_sucursal_cuenta_destino Is Nothing Then
                _Banco_sucursal_cuenta_destino = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_destino_id > 0 Then
                    Dim n As banco_sucursal_cuenta = (ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = banco_sucursal_cuenta_destino_id))
                    If n IsNot Nothing Then
                        _Banco_sucursal_cuenta_destino = n
                    End If
                End If
            End If
            Return _Banco_sucursal_cuenta_destino
        End Get
        Set(ByVal value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta_destino = value
        End Set
    End Property
    Private _Proceso As proceso
    ''' <summary>
    ''' Unlike the other lookups, this getter queries the database on the session connection to fill
    ''' a new proceso. A blank proceso stays cached when proceso_id is zero or the query finds
    ''' nothing.
    ''' </summary>
    Public Property Proceso As proceso
        Get
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                ' _proceso_id is the backing field that Visual Basic generates for the
                ' auto-implemented proceso_id property, so it holds the same value.
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(ByVal value As proceso)
            _Proceso = value
        End Set
    End Property
    Private _Usuario As usuario
    ''' <summary>
    ''' Looks up usuario_id in the shared user list. _usuario_id is the auto-property's backing
    ''' field. Returns a cached blank usuario when the id is zero or not found.
    ''' </summary>
    Public Property Usuario As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    Dim nW As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If Not nW Is Nothing Then
                        _Usuario = nW
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property
    Private _UsuarioRealiza As usuario
    ''' <summary>
    ''' Same lookup as Usuario, keyed by usuario_realiza_id. vRealizaAyN reads its name through this
    ''' property.
    ''' </summary>
    Public Property UsuarioRealiza As usuario
        Get
            If _UsuarioRealiza Is Nothing Then
                _UsuarioRealiza = New usuario
                If usuario_realiza_id > 0 Then
                    Dim nW As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_realiza_id)
                    If Not nW Is Nothing Then
                        _UsuarioRealiza = nW
                    End If
                End If
            End If
            Return _UsuarioRealiza
        End Get
        Set(ByVal value As usuario)
            _UsuarioRealiza = value
        End Set
    End Property

    Private _lst_BancoOperacionCheque As List(Of banco_operacion_cheque)
    ''' <summary>
    ''' On first read with id above zero, runs one query per operation for its cheque links.
    ''' CargarRelaciones assigns this list ahead of time, so bulk-loaded operations skip that query.
    ''' vTipo depends on this list.
    ''' </summary>
    Public Property lst_BancoOperacionCheque As List(Of banco_operacion_cheque)
        Get
            If _lst_BancoOperacionCheque Is Nothing Then
                _lst_BancoOperacionCheque = New List(Of banco_operacion_cheque)
                If id > 0 Then
                    _lst_BancoOperacionCheque = banco_operacion_cheque.FillListByBanco_operacion(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_BancoOperacionCheque
        End Get
        Set(ByVal value As List(Of banco_operacion_cheque))
            _lst_BancoOperacionCheque = value
        End Set
    End Property
    Private _lst_BancoOperacionComprobante As List(Of banco_operacion_comprobante)
    ''' <summary>
    ''' Lazily loads the voucher links for this operation by id on the session connection. Before
    ''' the first save (id zero) it holds an empty list, which stays cached.
    ''' </summary>
    Public Property lst_BancoOperacionComprobante As List(Of banco_operacion_comprobante)
        Get
            If _lst_BancoOperacionComprobante Is Nothing Then
                _lst_BancoOperacionComprobante = New List(Of banco_operacion_comprobante)
                If id > 0 Then
                    _lst_BancoOperacionComprobante = banco_operacion_comprobante.FillListByBanco_operacion(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_BancoOperacionComprobante
        End Get
        Set(ByVal value As List(Of banco_operacion_comprobante))
            _lst_BancoOperacionComprobante = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases the table as b and uses this list. CargarFila reads the columns by
    ''' their bare names, so any column added here must also be added to CargarFila, the three write
    ''' statements, Clone and the constructor.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "b.id,b.nro_referencia,b.fechahora,b.fecha_diferida,b.tipo,b.importe,b.observacion,b.usuario_id,b.banco_sucursal_cuenta_origen_id,b.banco_sucursal_cuenta_destino_id,b.proceso_id,b.cuenta_id,b.usuario_realiza_id,b.saldo"
        End Get
    End Property

    ''' <summary>
    ''' Gives each field its "empty" value. The date fields get the 1900 value that the write
    ''' methods turn into NULL for fecha_diferida; fechahora is sent as is.
    ''' </summary>
    Public Sub New()
        id = 0
        nro_referencia = ""
        ' The string is converted to Date implicitly, which relies on Option Strict being off.
        fechahora = "1900-01-01 00:00:00"
        fecha_diferida = "1900-01-01 00:00:00"
        tipo = ""
        importe = 0
        observacion = ""
        usuario_id = 0
        banco_sucursal_cuenta_origen_id = 0
        banco_sucursal_cuenta_destino_id = 0
        proceso_id = 0
        cuenta_id = 0
        usuario_realiza_id = 0
        saldo = 0
    End Sub

    ''' <summary>
    ''' Loads every row of the table with no filter. Returns an empty list when the table has no
    ''' rows.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b"
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                ' MySqlDataAdapter.Fill opens a closed connection itself and closes it again
                ' afterwards, so callers need not open it first.
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The next five functions share one pattern: a single parameterized WHERE on one foreign key
    ''' column, with every match loaded through CargarLista. A key that matches nothing yields an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByCuenta(cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbNewLine
                .CommandText &= "WHERE cuenta_id = ?cuenta_id"
                .Parameters.AddWithValue("?cuenta_id", cuenta_id)
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Matches only the origin column. FillListByFilter is the one that matches an account on
    ''' either side of an operation.
    ''' </summary>
    Public Shared Function FillListByBanco_sucursal_cuenta_origen(banco_sucursal_cuenta_origen_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbNewLine
                .CommandText &= "WHERE banco_sucursal_cuenta_origen_id = ?banco_sucursal_cuenta_origen_id"
                .Parameters.AddWithValue("?banco_sucursal_cuenta_origen_id", banco_sucursal_cuenta_origen_id)
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByBanco_sucursal_cuenta_destino(banco_sucursal_cuenta_destino_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbNewLine
                .CommandText &= "WHERE banco_sucursal_cuenta_destino_id = ?banco_sucursal_cuenta_destino_id"
                .Parameters.AddWithValue("?banco_sucursal_cuenta_destino_id", banco_sucursal_cuenta_destino_id)
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbNewLine
                .CommandText &= "WHERE proceso_id = ?proceso_id"
                .Parameters.AddWithValue("?proceso_id", proceso_id)
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbNewLine
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Builds one new instance per row, in the order the query returned them. Because each instance
    ''' starts from the constructor, all of its related-object caches begin empty.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_operacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New banco_operacion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into the matching property, using the constructor's empty value when the
    ''' column is NULL. Non-date values are converted implicitly from the row's object type.
    ''' EstadoFila and the related-object caches are left untouched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_operacion)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("nro_referencia") IsNot DBNull.Value Then O.nro_referencia = Fila("nro_referencia") Else O.nro_referencia = ""
        ' The date is turned into text and parsed back, so the result depends on the current
        ' culture reading its own ToString output.
        If Fila("fechahora") IsNot DBNull.Value Then O.fechahora = Date.Parse(Fila("fechahora").ToString) Else O.fechahora = "1900-01-01 00:00:00"
        If Fila("fecha_diferida") IsNot DBNull.Value Then O.fecha_diferida = Date.Parse(Fila("fecha_diferida").ToString) Else O.fecha_diferida = "1900-01-01 00:00:00"
        If Fila("tipo") IsNot DBNull.Value Then O.tipo = Fila("tipo") Else O.tipo = ""
        If Fila("importe") IsNot DBNull.Value Then O.importe = Fila("importe") Else O.importe = 0
        If Fila("observacion") IsNot DBNull.Value Then O.observacion = Fila("observacion") Else O.observacion = ""
        If Fila("usuario_id") IsNot DBNull.Value Then O.usuario_id = Fila("usuario_id") Else O.usuario_id = 0
        If Fila("banco_sucursal_cuenta_origen_id") IsNot DBNull.Value Then O.banco_sucursal_cuenta_origen_id = Fila("banco_sucursal_cuenta_origen_id") Else O.banco_sucursal_cuenta_origen_id = 0
        If Fila("banco_sucursal_cuenta_destino_id") IsNot DBNull.Value Then O.banco_sucursal_cuenta_destino_id = Fila("banco_sucursal_cuenta_destino_id") Else O.banco_sucursal_cuenta_destino_id = 0
        If Fila("proceso_id") IsNot DBNull.Value Then O.proceso_id = Fila("proceso_id") Else O.proceso_id = 0
        If Fila("cuenta_id") IsNot DBNull.Value Then O.cuenta_id = Fila("cuenta_id") Else O.cuenta_id = 0
        If Fila("usuario_realiza_id") IsNot DBNull.Value Then O.usuario_realiza_id = Fila("usuario_realiza_id") Else O.usuario_realiza_id = 0
        If Fila("saldo") IsNot DBNull.Value Then O.saldo = Fila("saldo") Else O.saldo = 0
    End Sub

    ''' <summary>
    ''' Overwrites this instance's fields in place with the row whose id matches. If no row matches,
    ''' the object keeps its previous values and no error is raised.
    ''' </summary>
    Public Sub FillBybanco_operacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Loads only the first row returned for the process. The query has no ORDER BY, so when
    ''' several operations share a proceso_id, which one is kept is up to the database.
    ''' </summary>
    Public Sub FillByProceso(ProcesoId As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b WHERE proceso_id=?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?proceso_id", ProcesoId)

                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                If Dt.Rows.Count > 0 Then CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila only. The copy's related objects and child lists
    ''' start empty and load again lazily from its own ids on first read.
    ''' </summary>
    Public Function Clone() As banco_operacion
        Dim mCopy As New banco_operacion
        With mCopy
            .id = Me.id
            .nro_referencia = Me.nro_referencia
            .fechahora = Me.fechahora
            .fecha_diferida = Me.fecha_diferida
            .tipo = Me.tipo
            .importe = Me.importe
            .observacion = Me.observacion
            .usuario_id = Me.usuario_id
            .banco_sucursal_cuenta_origen_id = Me.banco_sucursal_cuenta_origen_id
            .banco_sucursal_cuenta_destino_id = Me.banco_sucursal_cuenta_destino_id
            .proceso_id = Me.proceso_id
            .cuenta_id = Me.cuenta_id
            .usuario_realiza_id = Me.usuario_realiza_id
            .saldo = Me.saldo
            .EstadoFila = Me.EstadoFila
        End With
        Return mCopy
    End Function

    ''' <summary>
    ''' Writes this object as a new row, letting the database assign the id, and returns that id.
    ''' With no transaction passed, it opens and commits or rolls back its own; with one passed,
    ''' only the caller commits or rolls back. The connection is opened if needed and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Pm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Choosing between a new transaction and the caller's is what lets several writes join
            ' into one atomic unit: each method only commits a transaction it created itself.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO banco_operacion (nro_referencia,fechahora,fecha_diferida,tipo,importe,observacion,usuario_id,banco_sucursal_cuenta_origen_id,banco_sucursal_cuenta_destino_id,proceso_id,cuenta_id,usuario_realiza_id,saldo) VALUES (?nro_referencia,?fechahora,?fecha_diferida,?tipo,?importe,?observacion,?usuario_id,?banco_sucursal_cuenta_origen_id,?banco_sucursal_cuenta_destino_id,?proceso_id,?cuenta_id,?usuario_realiza_id,?saldo)"
                Pm = Comm.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                Pm.Value = nro_referencia
                Pm = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Pm.Value = fechahora
                Pm = Comm.Parameters.Add("?fecha_diferida", MySqlDbType.DateTime, 0)
                ' The 1900 value is sent as NULL. Any other date, including one in that year at a
                ' different time, is stored as is.
                If fecha_diferida = CDate("1900-01-01 00:00:00") Then Pm.Value = DBNull.Value Else Pm.Value = fecha_diferida
                Pm = Comm.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Pm.Value = tipo
                Pm = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                Pm.Value = importe
                Pm = Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                ' An empty string becomes NULL, while a non-empty one is stored verbatim. The
                ' zero-id checks below follow the same rule for optional keys.
                If observacion = "" Then Pm.Value = DBNull.Value Else Pm.Value = observacion
                Pm = Comm.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                ' Unlike the optional keys, usuario_id and proceso_id are sent even when they are
                ' zero.
                Pm.Value = usuario_id
                Pm = Comm.Parameters.Add("?banco_sucursal_cuenta_origen_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_origen_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = banco_sucursal_cuenta_origen_id
                Pm = Comm.Parameters.Add("?banco_sucursal_cuenta_destino_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_destino_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = banco_sucursal_cuenta_destino_id
                Pm = Comm.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                Pm.Value = proceso_id
                Pm = Comm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = cuenta_id
                Pm = Comm.Parameters.Add("?usuario_realiza_id", MySqlDbType.UInt32, 10)
                If usuario_realiza_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = usuario_realiza_id
                Pm = Comm.Parameters.Add("?saldo", MySqlDbType.Decimal, 12)
                Pm.Value = saldo
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reading the generated key after the commit updates this object, so a later Update or
            ' Delete targets the new row.
            Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every column of the row with this id, using the same NULL mapping as Insert and the
    ''' same transaction ownership. It returns True whenever no exception occurs, even if no row had
    ''' that id, as when id is still zero.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Pm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE banco_operacion SET nro_referencia=?nro_referencia,fechahora=?fechahora,fecha_diferida=?fecha_diferida,tipo=?tipo,importe=?importe,observacion=?observacion,usuario_id=?usuario_id,banco_sucursal_cuenta_origen_id=?banco_sucursal_cuenta_origen_id,banco_sucursal_cuenta_destino_id=?banco_sucursal_cuenta_destino_id,proceso_id=?proceso_id,cuenta_id=?cuenta_id,usuario_realiza_id=?usuario_realiza_id,saldo=?saldo WHERE id=?id"
                Pm = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Pm.Value = id
                Pm = Comm.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                Pm.Value = nro_referencia
                Pm = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Pm.Value = fechahora
                Pm = Comm.Parameters.Add("?fecha_diferida", MySqlDbType.DateTime, 0)
                If fecha_diferida = CDate("1900-01-01 00:00:00") Then Pm.Value = DBNull.Value Else Pm.Value = fecha_diferida
                Pm = Comm.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Pm.Value = tipo
                Pm = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                Pm.Value = importe
                Pm = Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then Pm.Value = DBNull.Value Else Pm.Value = observacion
                Pm = Comm.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                Pm.Value = usuario_id
                Pm = Comm.Parameters.Add("?banco_sucursal_cuenta_origen_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_origen_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = banco_sucursal_cuenta_origen_id
                Pm = Comm.Parameters.Add("?banco_sucursal_cuenta_destino_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_destino_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = banco_sucursal_cuenta_destino_id
                Pm = Comm.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                Pm.Value = proceso_id
                Pm = Comm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = cuenta_id
                Pm = Comm.Parameters.Add("?usuario_realiza_id", MySqlDbType.UInt32, 10)
                If usuario_realiza_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = usuario_realiza_id
                Pm = Comm.Parameters.Add("?saldo", MySqlDbType.Decimal, 12)
                Pm.Value = saldo
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or, when the id already exists, updates every column of it in a single
    ''' statement. The NULL mapping and transaction handling match Insert. Returns LastInsertedId,
    ''' which can be zero.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Pm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO banco_operacion (id,nro_referencia,fechahora,fecha_diferida,tipo,importe,observacion,usuario_id,banco_sucursal_cuenta_origen_id,banco_sucursal_cuenta_destino_id,proceso_id,cuenta_id,usuario_realiza_id,saldo) VALUES (?id,?nro_referencia,?fechahora,?fecha_diferida,?tipo,?importe,?observacion,?usuario_id,?banco_sucursal_cuenta_origen_id,?banco_sucursal_cuenta_destino_id,?proceso_id,?cuenta_id,?usuario_realiza_id,?saldo)" & vbNewLine &
                    " ON DUPLICATE KEY UPDATE nro_referencia=?nro_referencia,fechahora=?fechahora,fecha_diferida=?fecha_diferida,tipo=?tipo,importe=?importe,observacion=?observacion,usuario_id=?usuario_id,banco_sucursal_cuenta_origen_id=?banco_sucursal_cuenta_origen_id,banco_sucursal_cuenta_destino_id=?banco_sucursal_cuenta_destino_id,proceso_id=?proceso_id,cuenta_id=?cuenta_id,usuario_realiza_id=?usuario_realiza_id,saldo=?saldo"
                Pm = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of zero is sent as NULL, so it cannot match an existing key and the
                ' statement takes the insert path.
                If id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = id
                Pm = Comm.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                Pm.Value = nro_referencia
                Pm = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                Pm.Value = fechahora
                Pm = Comm.Parameters.Add("?fecha_diferida", MySqlDbType.DateTime, 0)
                If fecha_diferida = CDate("1900-01-01 00:00:00") Then Pm.Value = DBNull.Value Else Pm.Value = fecha_diferida
                Pm = Comm.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                Pm.Value = tipo
                Pm = Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                Pm.Value = importe
                Pm = Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then Pm.Value = DBNull.Value Else Pm.Value = observacion
                Pm = Comm.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                Pm.Value = usuario_id
                Pm = Comm.Parameters.Add("?banco_sucursal_cuenta_origen_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_origen_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = banco_sucursal_cuenta_origen_id
                Pm = Comm.Parameters.Add("?banco_sucursal_cuenta_destino_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_destino_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = banco_sucursal_cuenta_destino_id
                Pm = Comm.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                Pm.Value = proceso_id
                Pm = Comm.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = cuenta_id
                Pm = Comm.Parameters.Add("?usuario_realiza_id", MySqlDbType.UInt32, 10)
                If usuario_realiza_id = 0 Then Pm.Value = DBNull.Value Else Pm.Value = usuario_realiza_id
                Pm = Comm.Parameters.Add("?saldo", MySqlDbType.Decimal, 12)
                Pm.Value = saldo
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces this object's id, so when the result is zero
            ' the current id is kept. An update of an existing row does not reset the id.
            If Comm.LastInsertedId > 0 Then Me.id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row with this object's id under the same transaction rules as Insert. Returns
    ''' True whenever no exception occurs, including when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Pm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM banco_operacion WHERE id=?id"
                Pm = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Pm.Value = id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Private _v_lst_Billete As List(Of billete)
    ''' <summary>
    ''' Reading this with proceso_id above zero loads Proceso first, which may query the database.
    ''' It then keeps the Billete of each of that process's movements, in the same order.
    ''' </summary>
    Public Property v_lst_Billete As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then
                _v_lst_Billete = New List(Of billete)
                If proceso_id > 0 Then
                    _v_lst_Billete = Proceso.lstBilleteMovimiento.Select(Function(x) x.Billete).ToList
                End If
            End If
            Return _v_lst_Billete
        End Get
        Set(ByVal value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property

    ''' <summary>
    ''' Picks the currency to convert from in a fixed order: the origin bank account when set,
    ''' otherwise the account, otherwise importe unchanged. For example, with origin id 0 and
    ''' cuenta_id 5, the result is the account's Moneda.Cotizar(importe).
    ''' </summary>
    Public ReadOnly Property v_importePeso As Decimal
        Get
            If banco_sucursal_cuenta_origen_id <> 0 Then
                Return Banco_sucursal_cuenta_origen.Moneda.Cotizar(importe)
            ElseIf cuenta_id <> 0 Then
                Return Cuenta.Moneda.Cotizar(importe)
            Else
                Return importe
            End If
        End Get
    End Property
    Public ReadOnly Property vBancoSucursalCuentaOrigen As String
        Get
            Return Banco_sucursal_cuenta_origen.v_Descripcion
        End Get
    End Property
    Public ReadOnly Property vBancoSucursalCuentalDestino As String
        Get
            Return Banco_sucursal_cuenta_destino.v_Descripcion
        End Get
    End Property
    Public ReadOnly Property vRealizaAyN As String
        Get
            Return UsuarioRealiza.vAyN
        End Get
    End Property
    Public ReadOnly Property vCuenta As String
        Get
            Return Cuenta.descripcion
        End Get
    End Property
    ''' <summary>
    ''' Uses the origin bank account's currency when the origin id is above zero, and otherwise
    ''' always the account's currency. When cuenta_id is zero, that account is the blank cuenta the
    ''' Cuenta getter returns.
    ''' </summary>
    Public ReadOnly Property vMonedaSimbolo As String
        Get
            If banco_sucursal_cuenta_origen_id > 0 Then
                Return Banco_sucursal_cuenta_origen.Moneda.v_Base_o_Moneda.simbolo
            Else
                Return Cuenta.Moneda.v_Base_o_Moneda.simbolo
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when the date equals the default that dbCOLUMNS reports for the Date
    ''' type; otherwise it returns the short date in the current culture.
    ''' </summary>
    Public ReadOnly Property vFecha_diferida As String
        Get
            If fecha_diferida = dbCOLUMNS.getDefaultValue(Me.fecha_diferida.GetType) Then Return ""
            Return fecha_diferida.ToShortDateString
        End Get
    End Property
    ''' <summary>
    ''' Checks in this order: origin bank account, then the COBRO type, then the account, then "-".
    ''' For example, an EXTRACCION with no origin account and a cheque belonging to a TERCERO
    ''' becomes COBRO, so it shows "CHEQUES DE TERCEROS" even when cuenta_id is set.
    ''' </summary>
    Public ReadOnly Property vOrigen As String
        Get
            If banco_sucursal_cuenta_origen_id > 0 Then
                Return vBancoSucursalCuentaOrigen
            ElseIf vTipo = "COBRO" Then
                Return "CHEQUES DE TERCEROS"
            ElseIf cuenta_id > 0 Then
                Return vCuenta
            End If
            Return "-"
        End Get
    End Property
    ''' <summary>
    ''' Prefers the destination bank account and falls back to the account. When neither id is set
    ''' it returns "-".
    ''' </summary>
    Public ReadOnly Property vDestino As String
        Get
            If banco_sucursal_cuenta_destino_id > 0 Then
                Return vBancoSucursalCuentalDestino
            ElseIf cuenta_id > 0 Then
                Return vCuenta
            End If
            Return "-"
        End Get
    End Property
    ''' <summary>
    ''' An EXTRACCION is reported as COBRO when any linked cheque belongs to a TERCERO. Because And
    ''' evaluates both operands, the cheque list and each cheque's movement chain are read for every
    ''' tipo, which can query the database when CargarRelaciones has not filled the list.
    ''' </summary>
    Public ReadOnly Property vTipo As String
        Get
            If tipo = "EXTRACCION" And lst_BancoOperacionCheque.Exists(Function(x) x.ChequeMovimiento.Cheque.pertenece = "TERCERO") Then
                Return "COBRO"
            Else
                Return tipo
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns operations whose process belongs to one of the session company's branches and whose
    ''' fechahora falls between desde and hasta, both inclusive. When desde and hasta are the same
    ''' day, all of that day's rows match, because DATE() drops the time part.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional banco_sucursal_cuenta_id As Integer = 0) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbNewLine &
                    " JOIN proceso p ON p.id=b.proceso_id" & vbNewLine
                ' The branch id list is written straight into the SQL text from the session
                ' company, while the dates are passed as parameters.
                .CommandText &= "WHERE p.sucursal_id IN (" & ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales & ") AND DATE(b.fechahora) BETWEEN ?desde AND ?hasta"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)

                If banco_sucursal_cuenta_id > 0 Then
                    ' One parameter is used on both sides of the OR, so a given bank account
                    ' matches operations where it is either the source or the target.
                    .CommandText &= " AND (b.banco_sucursal_cuenta_origen_id = ?banco_sucursal_cuenta_id OR b.banco_sucursal_cuenta_destino_id = ?banco_sucursal_cuenta_id)"
                    .Parameters.AddWithValue("banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
                End If
                ' Grouping by the operation id leaves one row per operation, however many rows the
                ' join produces.
                .CommandText &= vbNewLine & " GROUP BY b.id"
                .Connection = _Conexion
                Dim AD As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                AD.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Loads the cheque links, their cheques and the processes for every operation in three batched
    ''' queries. It then assigns the results into each operation's caches, so the lazy getters never
    ''' query for these objects.
    ''' </summary>
    Public Shared Sub CargarRelaciones(lstBancoOperacion As List(Of banco_operacion), ByRef _Conexion As MySqlConnection)
        Dim lstBancoOperacionCheque As List(Of banco_operacion_cheque) = banco_operacion_cheque.FillListByBancoOperacionIds(lstBancoOperacion.Select(Function(x) x.id).Distinct.ToList, _Conexion)

        Dim lstCheque As List(Of cheque) = cheque.FillListByIds(lstBancoOperacionCheque.Select(Function(x) x.cheque_id).Distinct.ToList, _Conexion)

        Dim lstProceso As List(Of proceso) = proceso.FillListByProcesoIds(lstBancoOperacion.Select(Function(x) x.proceso_id).ToList, _Conexion)

        For Each o In lstBancoOperacion
            Dim lstBancoOperacionChequeLocal As List(Of banco_operacion_cheque) = lstBancoOperacionCheque.FindAll(Function(x) x.banco_operacion_id = o.id)
            If lstBancoOperacionChequeLocal.Count > 0 Then
                ' Every operation receives a list, empty when it has no links. A non-Nothing list
                ' stops lst_BancoOperacionCheque from running its own query later.
                o.lst_BancoOperacionCheque = lstBancoOperacionChequeLocal
            Else
                o.lst_BancoOperacionCheque = New List(Of banco_operacion_cheque)
            End If

            Dim proceso As proceso = lstProceso.Find(Function(x) x.id = o.proceso_id)
            If proceso IsNot Nothing Then
                o.Proceso = proceso
            Else
                ' Assigning a blank proceso when none matched keeps the Proceso getter from
                ' querying it again one row at a time.
                o.Proceso = New proceso
            End If
            For Each ObancoCheque In o.lst_BancoOperacionCheque
                Dim cheque As cheque = lstCheque.Find(Function(x) x.id = ObancoCheque.cheque_id)
                If cheque IsNot Nothing Then
                    ObancoCheque.Cheque = cheque
                Else
                    ObancoCheque.Cheque = New cheque
                End If
                ' Each link is pointed back at the operation object that owns it.
                ObancoCheque.Banco_operacion = o
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns an empty list without querying when no ids are given. The ids are joined into the IN
    ''' clause as text; for example, 4 and 7 become "4,7," and then "4,7" after the trailing comma
    ''' is removed.
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            If ProcesoIDs.Count > 0 Then
                With Comm
                    Dim Ids As String = ""
                    For Each p In ProcesoIDs
                        Ids &= p & ","
                    Next
                    Ids = Ids.Remove(Ids.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & vbNewLine &
                    " FROM banco_operacion b " & vbNewLine &
                    " WHERE proceso_id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim AD As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    AD.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same approach as FillListByProcesoIds but keyed on the operation id. String.Join adds no
    ''' trailing comma, and an empty id list skips the query and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByIds(BancoOperacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of banco_operacion)
            With Comm
                If BancoOperacionIds.Count > 0 Then
                    Dim Ids As String = String.Join(",", BancoOperacionIds)

                    .CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b " & vbNewLine
                    .CommandText &= "WHERE id IN (" & Ids & ")"
                    .Connection = _Conexion
                    Dim AD As New MySqlDataAdapter(Comm)
                    Dim Dt As New DataTable
                    AD.Fill(Dt)
                    CargarLista(Dt, Lista)
                End If
            End With
            Return Lista
        End Using
    End Function

End Class

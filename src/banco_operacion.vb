' Maps rows of the banco_operacion MySQL table to objects and back. The shared FillList functions
' run a SELECT over the CAMPOS column list and turn the resulting DataTable into objects through
' CargarLista and CargarFila. Insert, Update, InsertUpdate and Delete each write one object,
' either inside a transaction the caller passes or inside one they open and finish themselves.
' Linked accounts, users, process, cheques and receipts are resolved lazily on first read, from
' the lists in ClsEnumerados.Instancia or by a query on the session connection, and then cached in
' a backing field. CargarRelaciones can fill those caches for a whole list with batched queries.
' The read-only v-prefixed properties build display text and amounts from the resolved objects, so
' reading them can itself run queries.
Imports MySql.Data.MySqlClient

''' <summary>
''' Each instance holds one banco_operacion row. An id of 0 means the row is not stored yet, and a
''' foreign key of 0 means there is no link; the write methods store most of those zeros as NULL.
''' </summary>
Public Class banco_operacion

    ''' <summary>
    ''' Primary key. It stays 0 until a row is loaded or until Insert or InsertUpdate copies the
    ''' generated key back. The lazy cheque and receipt lists query only when it is above 0.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Private _nro_referencia As String
    Public Property nro_referencia() As String
        Get
            Return _nro_referencia
        End Get
        Set(ByVal value As String)
            _nro_referencia = value
        End Set
    End Property

    Private _fechahora As Date
    Public Property fechahora() As Date
        Get
            Return _fechahora
        End Get
        Set(ByVal value As Date)
            _fechahora = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor and CargarFila set this to 1900-01-01 00:00:00 when there is no deferred
    ''' date, and the three write methods turn exactly that value back into NULL.
    ''' </summary>
    Private _fecha_diferida As Date
    Public Property fecha_diferida() As Date
        Get
            Return _fecha_diferida
        End Get
        Set(ByVal value As Date)
            _fecha_diferida = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as a MySQL Enum parameter, so the text must be one of the values the column accepts.
    ''' vTipo can report COBRO in place of a stored EXTRACCION.
    ''' </summary>
    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Amount as stored. v_importePeso passes it to the Moneda of whichever linked account takes
    ''' precedence.
    ''' </summary>
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal value As Decimal)
            _importe = value
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(ByVal value As String)
            _observacion = value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal value As Integer)
            _usuario_id = value
        End Set
    End Property


    ''' <summary>
    ''' A value of 0 means there is no origin bank account. It is written as NULL, and vOrigen,
    ''' v_importePeso and vMonedaSimbolo skip the origin branch in that case.
    ''' </summary>
    Private _banco_sucursal_cuenta_origen_id As Integer
    Public Property banco_sucursal_cuenta_origen_id() As Integer
        Get
            Return _banco_sucursal_cuenta_origen_id
        End Get
        Set(ByVal value As Integer)
            _banco_sucursal_cuenta_origen_id = value
        End Set
    End Property

    Private _banco_sucursal_cuenta_destino_id As Integer
    Public Property banco_sucursal_cuenta_destino_id() As Integer
        Get
            Return _banco_sucursal_cuenta_destino_id
        End Get
        Set(ByVal value As Integer)
            _banco_sucursal_cuenta_destino_id = value
        End Set
    End Property

    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return _proceso_id
        End Get
        Set(ByVal value As Integer)
            _proceso_id = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 means there is no cuenta. It is written as NULL, and the display properties
    ''' fall back to "-" or to the raw importe when no bank account is set either.
    ''' </summary>
    Private _cuenta_id As Integer
    Public Property cuenta_id() As Integer
        Get
            Return _cuenta_id
        End Get
        Set(ByVal value As Integer)
            _cuenta_id = value
        End Set
    End Property

    Private _usuario_realiza_id As Integer
    Public Property usuario_realiza_id() As Integer
        Get
            Return _usuario_realiza_id
        End Get
        Set(ByVal value As Integer)
            _usuario_realiza_id = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and loaded like the other columns; this class only carries the value and never
    ''' computes it.
    ''' </summary>
    Private _saldo As Decimal
    Public Property saldo() As Decimal
        Get
            Return _saldo
        End Get
        Set(ByVal value As Decimal)
            _saldo = value
        End Set
    End Property

    ''' <summary>
    ''' Not in CAMPOS or in any write statement, so it exists only in memory. The constructor leaves
    ''' it at the Char default, and Clone is the only method that copies it.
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


#Region " Propiedades de la clase "

    Private _Cuenta As cuenta
    ''' <summary>
    ''' Resolved once from ClsEnumerados.Instancia.Cuentas. When cuenta_id is 0 or has no match, an
    ''' empty cuenta is cached instead, so later changes to cuenta_id are ignored until the property
    ''' is set to Nothing.
    ''' </summary>
    Public Property Cuenta() As cuenta
        Get
            If _Cuenta Is Nothing Then
                _Cuenta = New cuenta
                If cuenta_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.Cuentas.Find(Function(x) x.id = cuenta_id)
                    If obj IsNot Nothing Then
                        _Cuenta = obj
                    End If
                End If
            End If
            Return _Cuenta
        End Get
        Set(value As cuenta)
            _Cuenta = value
        End Set
    End Property

    Private _Banco_sucursal_cuenta_origen As banco_sucursal_cuenta
    Public Property Banco_sucursal_cuenta_origen() As banco_sucursal_cuenta
        Get
            If _Banco_sucursal_cuenta_origen Is Nothing Then
                _Banco_sucursal_cuenta_origen = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_origen_id > 0 Then
                    ' Same caching rule as Cuenta, searching lst_banco_sucursal_cuenta by the
                    ' origin id; the destination property below does the same with the destination
                    ' id.
                    Dim obj = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = banco_sucursal_cuenta_origen_id)
                    If obj IsNot Nothing Then
                        _Banco_sucursal_cuenta_origen = obj
                    End If
                End If
            End If
            Return _Banco_sucursal_cuenta_origen
        End Get
        Set(value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta_origen = value
        End Set
    End Property

    Private _Banco_sucursal_cuenta_destino As banco_sucursal_cuenta
    Public Property Banco_sucursal_cuenta_destino() As banco_sucursal_cuenta
        Get
            If _Banco_sucursal_cuenta_destino Is Nothing Then
                _Banco_sucursal_cuenta_destino = New banco_sucursal_cuenta
                If banco_sucursal_cuenta_destino_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.lst_banco_sucursal_cuenta.Find(Function(x) x.id = banco_sucursal_cuenta_destino_id)
                    If obj IsNot Nothing Then
                        _Banco_sucursal_cuenta_destino = obj
                    End If
                End If
            End If
            Return _Banco_sucursal_cuenta_destino
        End Get
        Set(value As banco_sucursal_cuenta)
            _Banco_sucursal_cuenta_destino = value
        End Set
    End Property

    Private _Proceso As proceso
    Public Property Proceso() As proceso
        Get
            ' Unlike the list lookups, this getter runs a database query, FillByproceso on the
            ' session connection, on the first read with a positive proceso_id. CargarRelaciones
            ' sets the field in advance so that query is not needed.
            If _Proceso Is Nothing Then
                _Proceso = New proceso
                If _proceso_id > 0 Then
                    _Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Proceso
        End Get
        Set(value As proceso)
            _Proceso = value
        End Set
    End Property

    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            If _Usuario Is Nothing Then
                _Usuario = New usuario
                If _usuario_id > 0 Then
                    ' Usuario and UsuarioRealiza search the same lst_Usuario cache, one by
                    ' usuario_id and the other by usuario_realiza_id.
                    Dim obj = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                    If obj IsNot Nothing Then
                        _Usuario = obj
                    End If
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _UsuarioRealiza As usuario
    Public Property UsuarioRealiza() As usuario
        Get
            If _UsuarioRealiza Is Nothing Then
                _UsuarioRealiza = New usuario
                If usuario_realiza_id > 0 Then
                    Dim obj = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = usuario_realiza_id)
                    If obj IsNot Nothing Then
                        _UsuarioRealiza = obj
                    End If
                End If
            End If
            Return _UsuarioRealiza
        End Get
        Set(value As usuario)
            _UsuarioRealiza = value
        End Set
    End Property

#End Region

    Private _lst_BancoOperacionCheque As List(Of banco_operacion_cheque)
    Public Property lst_BancoOperacionCheque As List(Of banco_operacion_cheque)
        Get
            ' Loaded with one query on the first read when id > 0. An object read before it was
            ' saved caches an empty list, and that list stays cached even after Insert assigns an
            ' id.
            If _lst_BancoOperacionCheque Is Nothing Then
                _lst_BancoOperacionCheque = New List(Of banco_operacion_cheque)

                If id > 0 Then
                    _lst_BancoOperacionCheque = banco_operacion_cheque.FillListByBanco_operacion(id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _lst_BancoOperacionCheque
        End Get
        Set(value As List(Of banco_operacion_cheque))
            _lst_BancoOperacionCheque = value
        End Set
    End Property

    Private _lst_BancoOperacionComprobante As List(Of banco_operacion_comprobante)
    Public Property lst_BancoOperacionComprobante As List(Of banco_operacion_comprobante)
        Get
            ' Same caching rule as the cheque list. CargarRelaciones does not fill this one, so
            ' each operation queries its receipts separately.
            If _lst_BancoOperacionComprobante Is Nothing Then
                _lst_BancoOperacionComprobante = New List(Of banco_operacion_comprobante)

                If id > 0 Then
                    _lst_BancoOperacionComprobante = banco_operacion_comprobante.FillListByBanco_operacion(id, ClsVariablesSesion.Instancia.getConn)
                End If

            End If
            Return _lst_BancoOperacionComprobante
        End Get
        Set(value As List(Of banco_operacion_comprobante))
            _lst_BancoOperacionComprobante = value
        End Set
    End Property


#Region " Constructores "

    ''' <summary>
    ''' Every SELECT here uses the alias b, and CargarFila reads the columns back by their bare
    ''' names. A new column must therefore be added here, in CargarFila, in the three write
    ''' statements and in Clone.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "b.id,b.nro_referencia,b.fechahora,b.fecha_diferida,b.tipo,b.importe,b.observacion,b.usuario_id,b.banco_sucursal_cuenta_origen_id,b.banco_sucursal_cuenta_destino_id,b.proceso_id,b.cuenta_id,b.usuario_realiza_id,b.saldo"
        End Get
    End Property

    ''' <summary>
    ''' Sets the same neutral values CargarFila uses for NULL columns, so a new object and a row
    ''' full of NULLs look the same. Visual Basic converts the date string to a Date.
    ''' </summary>
    Public Sub New()

        Me.id = 0
        Me.nro_referencia = ""
        Me.fechahora = "1900-01-01 00:00:00"
        Me.fecha_diferida = "1900-01-01 00:00:00"
        Me.tipo = ""
        Me.importe = 0
        Me.observacion = ""
        Me.usuario_id = 0
        Me.banco_sucursal_cuenta_origen_id = 0
        Me.banco_sucursal_cuenta_destino_id = 0
        Me.proceso_id = 0
        Me.cuenta_id = 0
        Me.usuario_realiza_id = 0
        Me.saldo = 0

    End Sub

    ''' <summary>
    ''' Loads every row with no filter. MySqlDataAdapter.Fill opens a closed connection for the read
    ''' and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using

    End Function

    ''' <summary>
    ''' The value is bound as a parameter. An id that matches no rows gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillListByCuenta(cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbCrLf
            cmd.CommandText += "WHERE cuenta_id = ?cuenta_id"
            cmd.Parameters.AddWithValue("?cuenta_id", cuenta_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using

    End Function

    ''' <summary>
    ''' Matches only operations whose origin is this account. FillListByFilter matches either the
    ''' origin or the destination.
    ''' </summary>
    Public Shared Function FillListByBanco_sucursal_cuenta_origen(banco_sucursal_cuenta_origen_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbCrLf
            cmd.CommandText += "WHERE banco_sucursal_cuenta_origen_id = ?banco_sucursal_cuenta_origen_id"
            cmd.Parameters.AddWithValue("?banco_sucursal_cuenta_origen_id", banco_sucursal_cuenta_origen_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using

    End Function

    Public Shared Function FillListByBanco_sucursal_cuenta_destino(banco_sucursal_cuenta_destino_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbCrLf
            cmd.CommandText += "WHERE banco_sucursal_cuenta_destino_id = ?banco_sucursal_cuenta_destino_id"
            cmd.Parameters.AddWithValue("?banco_sucursal_cuenta_destino_id", banco_sucursal_cuenta_destino_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using

    End Function

    ''' <summary>
    ''' Returns every operation of the process, while the instance method FillByProceso keeps only
    ''' the first row.
    ''' </summary>
    Public Shared Function FillListByProceso(proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbCrLf
            cmd.CommandText += "WHERE proceso_id = ?proceso_id"
            cmd.Parameters.AddWithValue("?proceso_id", proceso_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using

    End Function

    Public Shared Function FillListByUsuario(usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbCrLf
            cmd.CommandText += "WHERE usuario_id = ?usuario_id"
            cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using

    End Function

    ''' <summary>
    ''' Appends one new object per row, in table order, to the list it receives and does not clear
    ''' that list first. An empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of banco_operacion))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New banco_operacion
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps each column to its property and replaces NULL with the constructor's default.
    ''' EstadoFila and the cached related objects are left alone, so an instance that is reloaded
    ''' keeps its old caches.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As banco_operacion)

        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nro_referencia") IsNot DBNull.Value Then
            O.nro_referencia = Fila("nro_referencia")
        Else
            O.nro_referencia = ""
        End If
        If Fila("fechahora") IsNot DBNull.Value Then
            ' The value goes through text and Date.Parse, so this depends on the current culture
            ' reading back the format that ToString produced.
            O.fechahora = Date.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = "1900-01-01 00:00:00"
        End If
        If Fila("fecha_diferida") IsNot DBNull.Value Then
            O.fecha_diferida = Date.Parse(Fila("fecha_diferida").ToString)
        Else
            O.fecha_diferida = "1900-01-01 00:00:00"
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If
        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0
        End If
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = Fila("observacion")
        Else
            O.observacion = ""
        End If
        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = Fila("usuario_id")
        Else
            O.usuario_id = 0
        End If
        If Fila("banco_sucursal_cuenta_origen_id") IsNot DBNull.Value Then
            O.banco_sucursal_cuenta_origen_id = Fila("banco_sucursal_cuenta_origen_id")
        Else
            O.banco_sucursal_cuenta_origen_id = 0
        End If
        If Fila("banco_sucursal_cuenta_destino_id") IsNot DBNull.Value Then
            O.banco_sucursal_cuenta_destino_id = Fila("banco_sucursal_cuenta_destino_id")
        Else
            O.banco_sucursal_cuenta_destino_id = 0
        End If
        If Fila("proceso_id") IsNot DBNull.Value Then
            O.proceso_id = Fila("proceso_id")
        Else
            O.proceso_id = 0
        End If
        If Fila("cuenta_id") IsNot DBNull.Value Then
            O.cuenta_id = Fila("cuenta_id")
        Else
            O.cuenta_id = 0
        End If
        If Fila("usuario_realiza_id") IsNot DBNull.Value Then
            O.usuario_realiza_id = Fila("usuario_realiza_id")
        Else
            O.usuario_realiza_id = 0
        End If
        If Fila("saldo") IsNot DBNull.Value Then
            O.saldo = Fila("saldo")
        Else
            O.saldo = 0
        End If

    End Sub

    ''' <summary>
    ''' Overwrites this instance with the row whose id matches. If no row matches, the instance
    ''' keeps its current values, so an instance that started with id 0 still has id 0 after a miss.
    ''' </summary>
    Public Sub FillBybanco_operacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                CargarFila(row, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Several operations can share a proceso_id. Only the first returned row is loaded, and with
    ''' no ORDER BY the query does not fix which row that is.
    ''' </summary>
    Public Sub FillByProceso(ProcesoId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b WHERE proceso_id=?proceso_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("?proceso_id", ProcesoId)
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                CargarFila(row, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies the stored columns and EstadoFila only. The clone resolves its related objects and
    ''' lists again on first read and does not share this object's caches.
    ''' </summary>
    Public Function Clone() As banco_operacion

        Dim t As New banco_operacion
        t.id = id
        t.nro_referencia = nro_referencia
        t.fechahora = fechahora
        t.fecha_diferida = fecha_diferida
        t.tipo = tipo
        t.importe = importe
        t.observacion = observacion
        t.usuario_id = usuario_id
        t.banco_sucursal_cuenta_origen_id = banco_sucursal_cuenta_origen_id
        t.banco_sucursal_cuenta_destino_id = banco_sucursal_cuenta_destino_id
        t.proceso_id = proceso_id
        t.cuenta_id = cuenta_id
        t.usuario_realiza_id = usuario_realiza_id
        t.saldo = saldo
        t.EstadoFila = EstadoFila

        Return t
    End Function

#End Region

    ''' <summary>
    ''' Writes every column except id, then copies the generated key into id. If the caller passes a
    ''' transaction, commit and rollback are left to the caller; otherwise the method opens its own
    ''' transaction and finishes it here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()

            Dim Transaccion As MySqlTransaction

            ' Opens the connection if it is closed but never closes it, so the caller keeps
            ' ownership of the connection.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            cmd.Transaction = Transaccion
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO banco_operacion (" &
                "nro_referencia,fechahora,fecha_diferida,tipo,importe,observacion,usuario_id,banco_sucursal_cuenta_origen_id,banco_sucursal_cuenta_destino_id,proceso_id,cuenta_id,usuario_realiza_id,saldo" &
            ") VALUES (" &
                "?nro_referencia,?fechahora,?fecha_diferida,?tipo,?importe,?observacion,?usuario_id,?banco_sucursal_cuenta_origen_id,?banco_sucursal_cuenta_destino_id,?proceso_id,?cuenta_id,?usuario_realiza_id,?saldo" & ")"

                param = cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                param.Value = nro_referencia
                param = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                param.Value = fechahora
                param = cmd.Parameters.Add("?fecha_diferida", MySqlDbType.DateTime, 0)
                ' Only the sentinel date becomes NULL; any other date is stored as given.
                If fecha_diferida = CDate("1900-01-01 00:00:00") Then param.Value = DBNull.Value Else param.Value = fecha_diferida
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                param.Value = importe
                param = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                ' An empty observation is written as NULL, and CargarFila turns that NULL back
                ' into an empty string.
                If observacion = "" Then param.Value = DBNull.Value Else param.Value = observacion
                ' usuario_id and proceso_id are sent as given even when they are 0, while the
                ' other foreign keys become NULL at 0.
                param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                param.Value = usuario_id
                ' Example: an origin of 0 and a destination of 5 store NULL and 5 in the two
                ' columns.
                param = cmd.Parameters.Add("?banco_sucursal_cuenta_origen_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_origen_id = 0 Then param.Value = DBNull.Value Else param.Value = banco_sucursal_cuenta_origen_id
                param = cmd.Parameters.Add("?banco_sucursal_cuenta_destino_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_destino_id = 0 Then param.Value = DBNull.Value Else param.Value = banco_sucursal_cuenta_destino_id
                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                param.Value = proceso_id
                param = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then param.Value = DBNull.Value Else param.Value = cuenta_id
                param = cmd.Parameters.Add("?usuario_realiza_id", MySqlDbType.UInt32, 10)
                If usuario_realiza_id = 0 Then param.Value = DBNull.Value Else param.Value = usuario_realiza_id
                param = cmd.Parameters.Add("?saldo", MySqlDbType.Decimal, 12)
                param.Value = saldo

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then Transaccion.Commit()

            Catch ex As Exception
                ' Rolls back only a transaction started here and leaves a caller's transaction for
                ' the caller. The error is rethrown as a new Exception that carries only the
                ' original message.
                If _tran Is Nothing Then Transaccion.Rollback()

                Throw New Exception(ex.Message)
            End Try

            ' Reached only after a successful execute, because the catch block rethrows. The same
            ' key is also the return value.
            Me.id = cmd.LastInsertedId

            Return cmd.LastInsertedId

        End Using

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose id equals this id, using the same NULL mapping as
    ''' Insert. It returns True whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()
            Dim Transaccion As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            cmd.Transaction = Transaccion
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE banco_operacion SET " &
                    "nro_referencia=?nro_referencia," &
                    "fechahora=?fechahora," &
                    "fecha_diferida=?fecha_diferida," &
                    "tipo=?tipo," &
                    "importe=?importe," &
                    "observacion=?observacion," &
                    "usuario_id=?usuario_id," &
                    "banco_sucursal_cuenta_origen_id=?banco_sucursal_cuenta_origen_id," &
                    "banco_sucursal_cuenta_destino_id=?banco_sucursal_cuenta_destino_id," &
                    "proceso_id=?proceso_id," &
                    "cuenta_id=?cuenta_id," &
                    "usuario_realiza_id=?usuario_realiza_id," &
                    "saldo=?saldo" &
               " WHERE id=?id"

                ' id is used only in the WHERE clause, so an object with id 0 updates nothing
                ' unless a row with id 0 exists, and the method still returns True.
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = id
                param = cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                param.Value = nro_referencia
                param = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                param.Value = fechahora
                param = cmd.Parameters.Add("?fecha_diferida", MySqlDbType.DateTime, 0)
                If fecha_diferida = CDate("1900-01-01 00:00:00") Then param.Value = DBNull.Value Else param.Value = fecha_diferida
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                param.Value = importe
                param = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then param.Value = DBNull.Value Else param.Value = observacion
                param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                param.Value = usuario_id
                param = cmd.Parameters.Add("?banco_sucursal_cuenta_origen_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_origen_id = 0 Then param.Value = DBNull.Value Else param.Value = banco_sucursal_cuenta_origen_id
                param = cmd.Parameters.Add("?banco_sucursal_cuenta_destino_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_destino_id = 0 Then param.Value = DBNull.Value Else param.Value = banco_sucursal_cuenta_destino_id
                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                param.Value = proceso_id
                param = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then param.Value = DBNull.Value Else param.Value = cuenta_id
                param = cmd.Parameters.Add("?usuario_realiza_id", MySqlDbType.UInt32, 10)
                If usuario_realiza_id = 0 Then param.Value = DBNull.Value Else param.Value = usuario_realiza_id
                param = cmd.Parameters.Add("?saldo", MySqlDbType.Decimal, 12)
                param.Value = saldo

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then Transaccion.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Transaccion.Rollback()

                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using
    End Function

    ''' <summary>
    ''' With id 0 the key is sent as NULL, so the database generates one. With a nonzero id, an
    ''' existing row with that id is overwritten through ON DUPLICATE KEY UPDATE; if no such row
    ''' exists, a new row is created with that id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()
            Dim Transaccion As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            cmd.Transaction = Transaccion
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO banco_operacion (" &
                "id,nro_referencia,fechahora,fecha_diferida,tipo,importe,observacion,usuario_id,banco_sucursal_cuenta_origen_id,banco_sucursal_cuenta_destino_id,proceso_id,cuenta_id,usuario_realiza_id,saldo" &
            ") VALUES (" &
                "?id,?nro_referencia,?fechahora,?fecha_diferida,?tipo,?importe,?observacion,?usuario_id,?banco_sucursal_cuenta_origen_id,?banco_sucursal_cuenta_destino_id,?proceso_id,?cuenta_id,?usuario_realiza_id,?saldo" & ")" & vbCrLf &
                " ON DUPLICATE KEY UPDATE " &
                    "nro_referencia=?nro_referencia," &
                    "fechahora=?fechahora," &
                    "fecha_diferida=?fecha_diferida," &
                    "tipo=?tipo," &
                    "importe=?importe," &
                    "observacion=?observacion," &
                    "usuario_id=?usuario_id," &
                    "banco_sucursal_cuenta_origen_id=?banco_sucursal_cuenta_origen_id," &
                    "banco_sucursal_cuenta_destino_id=?banco_sucursal_cuenta_destino_id," &
                    "proceso_id=?proceso_id," &
                    "cuenta_id=?cuenta_id," &
                    "usuario_realiza_id=?usuario_realiza_id," &
                    "saldo=?saldo"

                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' NULL in the id column asks for a generated key in the insert branch, the same
                ' key Insert reads back.
                If id = 0 Then param.Value = DBNull.Value Else param.Value = id
                param = cmd.Parameters.Add("?nro_referencia", MySqlDbType.VarChar, 15)
                param.Value = nro_referencia
                param = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                param.Value = fechahora
                param = cmd.Parameters.Add("?fecha_diferida", MySqlDbType.DateTime, 0)
                If fecha_diferida = CDate("1900-01-01 00:00:00") Then param.Value = DBNull.Value Else param.Value = fecha_diferida
                param = cmd.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
                param.Value = tipo
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 9)
                param.Value = importe
                param = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 200)
                If observacion = "" Then param.Value = DBNull.Value Else param.Value = observacion
                param = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                param.Value = usuario_id
                param = cmd.Parameters.Add("?banco_sucursal_cuenta_origen_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_origen_id = 0 Then param.Value = DBNull.Value Else param.Value = banco_sucursal_cuenta_origen_id
                param = cmd.Parameters.Add("?banco_sucursal_cuenta_destino_id", MySqlDbType.UInt24, 5)
                If banco_sucursal_cuenta_destino_id = 0 Then param.Value = DBNull.Value Else param.Value = banco_sucursal_cuenta_destino_id
                param = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
                param.Value = proceso_id
                param = cmd.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
                If cuenta_id = 0 Then param.Value = DBNull.Value Else param.Value = cuenta_id
                param = cmd.Parameters.Add("?usuario_realiza_id", MySqlDbType.UInt32, 10)
                If usuario_realiza_id = 0 Then param.Value = DBNull.Value Else param.Value = usuario_realiza_id
                param = cmd.Parameters.Add("?saldo", MySqlDbType.Decimal, 12)
                param.Value = saldo

                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then Transaccion.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Transaccion.Rollback()

                Throw New Exception(ex.Message)
            End Try

            ' id is replaced only when the reported key is positive, so a report of 0 keeps the
            ' current id. The raw reported value is returned in every case.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId

            Return cmd.LastInsertedId

        End Using
    End Function

    ''' <summary>
    ''' Removes the row with this id under the same transaction rules as Insert. The object keeps
    ''' its values, including id, and True is returned even when no row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand()

            Dim Transaccion As MySqlTransaction

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction
            Else
                Transaccion = _tran
            End If

            cmd.Transaction = Transaccion
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM banco_operacion WHERE id=?id"
                ' Uses the current id, so an object that was never saved, with id 0, matches
                ' nothing unless a row with id 0 exists.
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then Transaccion.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then Transaccion.Rollback()

                Throw New Exception(ex.Message)
            End Try

            Return True

        End Using
    End Function

    ''' <summary>
    ''' Built from the movements of the linked proceso. Reading it reads Proceso, which may run a
    ''' query. With proceso_id 0, an empty list is cached.
    ''' </summary>
    Private _v_lst_Billete As List(Of billete)
    Public Property v_lst_Billete As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then
                _v_lst_Billete = New List(Of billete)
                If proceso_id > 0 Then
                    _v_lst_Billete = Proceso.lstBilleteMovimiento.Select(Function(x) x.Billete).ToList()
                End If
            End If
            Return _v_lst_Billete
        End Get
        Set(value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property

    ''' <summary>
    ''' The origin bank account wins over cuenta_id when both are set, and with neither set importe
    ''' is returned unchanged. Example: origin 0 and cuenta_id 4 return
    ''' Cuenta.Moneda.Cotizar(importe).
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
    ''' <summary>
    ''' Reads the lazily resolved account. With an id of 0, this is the v_Descripcion of the empty
    ''' cached object.
    ''' </summary>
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
    ''' Falls back to Cuenta whenever there is no origin account, even when cuenta_id is also 0; in
    ''' that case the empty cached cuenta supplies the Moneda.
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
    ''' Returns blank when the date equals the default that dbCOLUMNS.getDefaultValue gives for the
    ''' Date type; otherwise returns the short date in the current culture.
    ''' </summary>
    Public ReadOnly Property vFecha_diferida As String
        Get
            If fecha_diferida = dbCOLUMNS.getDefaultValue(fecha_diferida.GetType()) Then
                Return ""
            Else
                Return fecha_diferida.ToShortDateString
            End If
        End Get
    End Property


    ''' <summary>
    ''' Checked in order: the origin bank account, then an operation that vTipo reports as COBRO,
    ''' then cuenta_id, then "-". Because vTipo reads the cheque list, an operation without an
    ''' origin account may query its cheques here.
    ''' </summary>
    Public ReadOnly Property vOrigen As String
        Get
            If banco_sucursal_cuenta_origen_id > 0 Then
                Return vBancoSucursalCuentaOrigen
            ElseIf vTipo = "COBRO" Then
                Return "CHEQUES DE TERCEROS"
            ElseIf cuenta_id > 0 Then
                Return vCuenta
            Else
                Return "-"
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same order as vOrigen without the COBRO case. When only cuenta_id is set, vOrigen and
    ''' vDestino both show that same account.
    ''' </summary>
    Public ReadOnly Property vDestino As String
        Get
            If banco_sucursal_cuenta_destino_id > 0 Then
                Return vBancoSucursalCuentalDestino
            ElseIf cuenta_id > 0 Then
                Return vCuenta
            Else
                Return "-"
            End If
        End Get
    End Property

    ''' <summary>
    ''' An EXTRACCION is reported as COBRO when at least one of its cheques has pertenece =
    ''' "TERCERO". Because And does not short-circuit, lst_BancoOperacionCheque is read, and may be
    ''' queried, for every tipo.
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
    ''' Keeps operations whose process belongs to one of the session company's sucursales and whose
    ''' fechahora date falls between desde and hasta, both ends included. DATE() drops the time, so
    ''' any moment on the hasta day matches.
    ''' </summary>
    Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional banco_sucursal_cuenta_id As Integer = 0) As List(Of banco_operacion)
        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            ' The inner JOIN drops operations whose proceso_id has no proceso row. The sucursal id
            ' list is inserted into the SQL as text, while the dates and the account id are bound
            ' parameters.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b" & vbCrLf &
                              " JOIN proceso p ON p.id=b.proceso_id" & vbCrLf &
                              "WHERE p.sucursal_id IN (" + ClsVariablesSesion.Instancia.Empresa.StringIdsSucursales + ") AND DATE(b.fechahora) BETWEEN ?desde AND ?hasta"
            cmd.Parameters.AddWithValue("?desde", desde)
            cmd.Parameters.AddWithValue("?hasta", hasta)
            ' With an account id, an operation qualifies when that account is either its origin or
            ' its destination. A value of 0 leaves accounts unfiltered.
            If banco_sucursal_cuenta_id > 0 Then
                cmd.CommandText += " AND (b.banco_sucursal_cuenta_origen_id = ?banco_sucursal_cuenta_id OR b.banco_sucursal_cuenta_destino_id = ?banco_sucursal_cuenta_id)"
                cmd.Parameters.AddWithValue("banco_sucursal_cuenta_id", banco_sucursal_cuenta_id)
            End If
            ' Grouping by b.id keeps exactly one row per operation in the result.
            cmd.CommandText += vbCrLf + " GROUP BY b.id"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, L)
            Return L
        End Using
    End Function

    ''' <summary>
    ''' Loads the cheque links, their cheques and the processes for a whole list with three queries,
    ''' then wires them together in memory so the lazy getters stop querying once per operation.
    ''' </summary>
    Public Shared Sub CargarRelaciones(lstBancoOperacion As List(Of banco_operacion), ByRef _Conexion As MySqlConnection)

        Dim lst_BancoOperacion_Cheque = banco_operacion_cheque.FillListByBancoOperacionIds(lstBancoOperacion.Select(Function(x) x.id).Distinct.ToList, _Conexion)
        Dim lst_Cheque = cheque.FillListByIds(lst_BancoOperacion_Cheque.Select(Function(x) x.cheque_id).Distinct.ToList, _Conexion)
        ' Process ids are passed without Distinct, unlike the operation and cheque ids above.
        Dim lst_Proceso = proceso.FillListByProcesoIds(lstBancoOperacion.Select(Function(x) x.proceso_id).ToList, _Conexion)

        For Each BancoOperacion In lstBancoOperacion

            Dim lst_BancoOperacion_ChequeTemp = lst_BancoOperacion_Cheque.FindAll(Function(x) x.banco_operacion_id = BancoOperacion.id)
            ' An operation with no cheques still gets a new empty list, which the lazy getter
            ' treats as already loaded and does not query again.
            If lst_BancoOperacion_ChequeTemp.Count > 0 Then BancoOperacion.lst_BancoOperacionCheque = lst_BancoOperacion_ChequeTemp Else BancoOperacion.lst_BancoOperacionCheque = New List(Of banco_operacion_cheque)

            Dim lst_ProcesoTemp = lst_Proceso.Find(Function(x) x.id = BancoOperacion.proceso_id)
            ' A process that is not found is replaced by an empty proceso for the same reason, so
            ' Proceso will not query for it later.
            If lst_ProcesoTemp IsNot Nothing Then BancoOperacion.Proceso = lst_ProcesoTemp Else BancoOperacion.Proceso = New proceso

            For Each BancoOperacionCheque In BancoOperacion.lst_BancoOperacionCheque

                Dim lst_ChequeTemp = lst_Cheque.Find(Function(x) x.id = BancoOperacionCheque.cheque_id)
                If lst_ChequeTemp IsNot Nothing Then BancoOperacionCheque.Cheque = lst_ChequeTemp Else BancoOperacionCheque.Cheque = New cheque
                ' Each link gets the cheque from the batch, or an empty cheque when the id is not
                ' found, plus a back reference to the operation that owns it.
                BancoOperacionCheque.Banco_operacion = BancoOperacion

            Next
        Next

    End Sub

    ''' <summary>
    ''' An empty id list returns an empty list without touching the database. Example: ids 3 and 7
    ''' build "3,7,", and removing the trailing comma gives WHERE proceso_id IN (3,7).
    ''' </summary>
    Public Shared Function FillListByProcesoIds(ProcesoIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()
            Dim L As New List(Of banco_operacion)
            If ProcesoIDs.Count > 0 Then

                ' Starts as Nothing, and Visual Basic string concatenation treats that as an empty
                ' string on the first pass of the loop.
                Dim pIDs As String
                For Each pID In ProcesoIDs
                    pIDs += pID & ","
                Next
                pIDs = pIDs.Remove(pIDs.Length - 1)

                cmd.CommandText = "SELECT " & CAMPOS & vbCrLf &
                                  " FROM banco_operacion b " & vbCrLf &
                                  " WHERE proceso_id IN (" & pIDs & ")"
                cmd.Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, L)

            End If
            Return L
        End Using

    End Function

    ''' <summary>
    ''' Uses the same guard for an empty list, with String.Join building the IN list. Results come
    ''' back in database order rather than the order of the ids given, and unknown ids are simply
    ''' absent.
    ''' </summary>
    Public Shared Function FillListByIds(BancoOperacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of banco_operacion)

        Using cmd As New MySqlCommand()

            Dim L As New List(Of banco_operacion)

            If BancoOperacionIds.Count > 0 Then
                Dim inBancoOperacionIds As String = String.Join(",", BancoOperacionIds)
                cmd.CommandText = "SELECT " & CAMPOS & " FROM banco_operacion b " & vbCrLf
                cmd.CommandText += "WHERE id IN (" & inBancoOperacionIds & ")"
                cmd.Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, L)
            End If

            Return L

        End Using

    End Function

End Class

' Maps rows of the control_deposito_diferencia table to objects and writes them back through MySQL
' commands. Every shared FillList method builds a SELECT from CAMPOS plus an optional filter,
' fills a DataTable, and hands it to CargarLista and CargarFila. Those two turn database NULLs
' into in-memory sentinels: 0 for ids, "" for text and 1900-01-01 00:00:00 for dates. Insert,
' Update, InsertUpdate and Delete turn some of those sentinels back into NULL, and each either
' joins a caller's transaction or opens, commits and rolls back its own. Related objects (error
' stock, depot control and three users) are resolved lazily from their *_id fields on first read
' and then cached, so set the ids before any related or v_ property is first read.
Imports MySql.Data.MySqlClient
Public Class control_deposito_diferencia
    ''' <summary>
    ''' Primary key of the row. New leaves it at 0 until Insert replaces it with the generated id.
    ''' Update and Delete use it as their only WHERE condition.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    ''' <summary>
    ''' 1900-01-01 00:00:00 stands for "no date" here. Insert ignores this field and stores the
    ''' server's NOW() instead. The reload that follows Insert brings that server value back into
    ''' this field.
    ''' </summary>
    Private _fecha_correccion As Date
    Public Property fecha_correccion() As Date
        Get
            Return _fecha_correccion
        End Get
        Set(value As Date)
            _fecha_correccion = value
        End Set
    End Property
    Private _situacion As String
    Public Property situacion() As String
        Get
            Return _situacion
        End Get
        Set(value As String)
            _situacion = value
        End Set
    End Property
    Private _solucion As String
    Public Property solucion() As String
        Get
            Return _solucion
        End Get
        Set(value As String)
            _solucion = value
        End Set
    End Property
    ''' <summary>
    ''' The 1900-01-01 sentinel is written as NULL by every write method and shown as an empty
    ''' string by vNotificacionDiferencia.
    ''' </summary>
    Private _notificacion_diferencia As Date
    Public Property notificacion_diferencia() As Date
        Get
            Return _notificacion_diferencia
        End Get
        Set(value As Date)
            _notificacion_diferencia = value
        End Set
    End Property
    ''' <summary>
    ''' Same sentinel rule as notificacion_diferencia. Writes send it as NULL and
    ''' vNotificacionCoordinador shows it as "".
    ''' </summary>
    Private _notificacion_coordinador As Date
    Public Property notificacion_coordinador() As Date
        Get
            Return _notificacion_coordinador
        End Get
        Set(value As Date)
            _notificacion_coordinador = value
        End Set
    End Property
    ''' <summary>
    ''' Key used by the lazy Control_deposito getter. While it is 0 that getter returns an empty
    ''' control_deposito without querying. Writes send it as is, including 0.
    ''' </summary>
    Private _control_deposito_id As Integer
    Public Property control_deposito_id() As Integer
        Get
            Return _control_deposito_id
        End Get
        Set(value As Integer)
            _control_deposito_id = value
        End Set
    End Property
    ''' <summary>
    ''' Written as is, 0 included; unlike the other two user ids it is not turned into NULL.
    ''' UsuarioCorreccion resolves it against the in-memory user list.
    ''' </summary>
    Private _usuario_correccion_id As Integer
    Public Property usuario_correccion_id() As Integer
        Get
            Return _usuario_correccion_id
        End Get
        Set(value As Integer)
            _usuario_correccion_id = value
        End Set
    End Property
    ''' <summary>
    ''' A value of 0 is written as NULL, and a NULL column is read back as 0. The id therefore
    ''' round-trips as "no user" both ways.
    ''' </summary>
    Private _usuario_diferencia_id As Integer
    Public Property usuario_diferencia_id() As Integer
        Get
            Return _usuario_diferencia_id
        End Get
        Set(value As Integer)
            _usuario_diferencia_id = value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same 0 ↔ NULL rule as usuario_diferencia_id. The UsuarioCoordinador getter
    ''' resolves it with a database query rather than the cached list.
    ''' </summary>
    Private _usuario_coordinador_id As Integer
    Public Property usuario_coordinador_id() As Integer
        Get
            Return _usuario_coordinador_id
        End Get
        Set(value As Integer)
            _usuario_coordinador_id = value
        End Set
    End Property
    ''' <summary>
    ''' Bound as MySqlDbType.UInt24 in all writes, unlike the UInt32 used for the other ids.
    ''' Error_Stock looks this id up in the cached error list.
    ''' </summary>
    Private _error_stock_id As Integer
    Public Property error_stock_id() As Integer
        Get
            Return _error_stock_id
        End Get
        Set(value As Integer)
            _error_stock_id = value
        End Set
    End Property
    ''' <summary>
    ''' Kept only in memory: no query in this class reads or writes it. Clone is the only method
    ''' here that copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' First read creates an empty error_stock. If error_stock_id is positive, it replaces that
    ''' with the first matching entry from ClsEnumerados.Instancia.lst_error_stock. When nothing
    ''' matches, the empty object is kept and cached. Changing error_stock_id afterwards has no
    ''' effect until this property is set to Nothing.
    ''' </summary>
    Private _Error_Stock As error_stock
    Public Property Error_Stock() As error_stock
        Get
            If (_Error_Stock Is Nothing) Then
                _Error_Stock = New error_stock()
                If _error_stock_id > 0 Then
                    ' Where is deferred. Any and First each run the filter over the shared list,
                    ' and First returns the list's own instance rather than a copy.
                    Dim l_e As IEnumerable(Of error_stock) = ClsEnumerados.Instancia.lst_error_stock.Where(Function(e) e.id = _error_stock_id)
                    If l_e.Any() Then
                        _Error_Stock = l_e.First()
                    End If
                End If
            End If
            Return _Error_Stock
        End Get
        Set(value As error_stock)
            _Error_Stock = value
        End Set
    End Property
    ''' <summary>
    ''' First read loads the parent control with FillBycontrol_deposito on the session connection,
    ''' so it costs one query per object. The result is cached, including an empty object when
    ''' control_deposito_id is 0. Every v_*Control property reads through here.
    ''' </summary>
    Private _Control_deposito As control_deposito
    Public Property Control_deposito() As control_deposito
        Get
            If (_Control_deposito Is Nothing) Then
                _Control_deposito = New control_deposito()
                If _control_deposito_id > 0 Then
                    _Control_deposito.FillBycontrol_deposito(ClsVariablesSesion.Instancia.getConn, _control_deposito_id)
                End If
            End If
            Return _Control_deposito
        End Get
        Set(value As control_deposito)
            _Control_deposito = value
        End Set
    End Property
    ''' <summary>
    ''' Resolved from the cached ClsEnumerados user list, not the database. An id with no match
    ''' leaves a new, empty usuario in the cache.
    ''' </summary>
    Private _UsuarioCorreccion As usuario
    Public Property UsuarioCorreccion() As usuario
        Get
            If (_UsuarioCorreccion Is Nothing) Then
                _UsuarioCorreccion = New usuario()
                If _usuario_correccion_id > 0 Then
                    Dim l_u As IEnumerable(Of usuario) = ClsEnumerados.Instancia.lst_Usuario.Where(Function(u) u.id = _usuario_correccion_id)
                    If l_u.Any() Then
                        _UsuarioCorreccion = l_u.First()
                    End If
                End If
            End If
            Return _UsuarioCorreccion
        End Get
        Set(value As usuario)
            _UsuarioCorreccion = value
        End Set
    End Property
    ''' <summary>
    ''' Same lookup as UsuarioCorreccion, keyed on usuario_diferencia_id.
    ''' </summary>
    Private _UsuarioDiferencia As usuario
    Public Property UsuarioDiferencia() As usuario
        Get
            If (_UsuarioDiferencia Is Nothing) Then
                _UsuarioDiferencia = New usuario()
                If _usuario_diferencia_id > 0 Then
                    Dim l_u As IEnumerable(Of usuario) = ClsEnumerados.Instancia.lst_Usuario.Where(Function(u) u.id = _usuario_diferencia_id)
                    If l_u.Any() Then
                        _UsuarioDiferencia = l_u.First()
                    End If
                End If
            End If
            Return _UsuarioDiferencia
        End Get
        Set(value As usuario)
            _UsuarioDiferencia = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other two user properties, this one queries the database through FillByUsuario on
    ''' the session connection. Only the first read does so; later reads return the cached object.
    ''' </summary>
    Private _UsuarioCoordinador As usuario
    Public Property UsuarioCoordinador() As usuario
        Get
            If (_UsuarioCoordinador Is Nothing) Then
                _UsuarioCoordinador = New usuario()
                If usuario_coordinador_id > 0 Then
                    _UsuarioCoordinador.FillByUsuario(usuario_coordinador_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _UsuarioCoordinador
        End Get
        Set(value As usuario)
            _UsuarioCoordinador = value
        End Set
    End Property
    ''' <summary>
    ''' Every column is prefixed with the alias c, which all SELECTs here give the table. This keeps
    ''' the list unambiguous when FillListDiferenciaByFecha and FillListDiferencias join other
    ''' tables. The DataTable columns come back without the prefix, which is why CargarFila reads
    ''' plain names such as "id".
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fecha_correccion,c.situacion,c.solucion,c.notificacion_diferencia,c.notificacion_coordinador,c.control_deposito_id,c.usuario_correccion_id,c.error_stock_id,c.usuario_diferencia_id,c.usuario_coordinador_id"
        End Get
    End Property
    ''' <summary>
    ''' Sets the same sentinels that CargarFila uses for NULL columns. A new object and a loaded row
    ''' with empty columns therefore behave the same in the write methods. The Date fields are
    ''' assigned from strings by implicit conversion.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha_correccion = "1900-01-01 00:00:00"
        situacion = ""
        solucion = ""
        notificacion_diferencia = "1900-01-01 00:00:00"
        notificacion_coordinador = "1900-01-01 00:00:00"
        control_deposito_id = 0
        usuario_correccion_id = 0
        error_stock_id = 0
        usuario_diferencia_id = 0
        usuario_coordinador_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row with no filter, or an empty list when the table is empty. The connection
    ''' is not opened here; MySqlDataAdapter.Fill opens a closed connection and closes it again
    ''' afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' The WHERE clause names error_stock_id without the c alias. This works because only one table
    ''' appears in the query. The vbCrLf added after the FROM clause keeps "c" and "WHERE" apart.
    ''' </summary>
    Public Shared Function FillListByErrorStock(error_stock_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "WHERE error_stock_id = ?error_stock_id"
                .Parameters.AddWithValue("?error_stock_id", error_stock_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' One of five near-identical finders: the same SELECT narrowed to one foreign-key column,
    ''' returning an empty list when nothing matches.
    ''' </summary>
    Public Shared Function FillListByControl_deposito(control_deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "WHERE c.control_deposito_id = ?control_deposito_id"
                .Parameters.AddWithValue("?control_deposito_id", control_deposito_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters on usuario_correccion_id; for example, passing 7 returns every row whose correction
    ''' was registered by user 7.
    ''' </summary>
    Public Shared Function FillListByUsuarioCorreccion(usuario_correccion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "WHERE c.usuario_correccion_id = ?usuario_correccion_id"
                .Parameters.AddWithValue("?usuario_correccion_id", usuario_correccion_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Passing 0 matches no row: writes store a 0 usuario_diferencia_id as NULL, and "= 0" is never
    ''' true for NULL.
    ''' </summary>
    Public Shared Function FillListByUsuarioDiferencia(usuario_diferencia_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "WHERE c.usuario_diferencia_id = ?usuario_diferencia_id"
                .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' As with the previous finder, 0 finds nothing, because a 0 coordinator id is stored as NULL.
    ''' </summary>
    Public Shared Function FillListByUsuarioCoordinador(usuario_coordinador_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "WHERE c.usuario_coordinador_id = ?usuario_coordinador_id"
                .Parameters.AddWithValue("?usuario_coordinador_id", usuario_coordinador_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one object per row to the caller's list and leaves it untouched when the table has
    ''' no rows. The list is only added to, never replaced.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of control_deposito_diferencia))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New control_deposito_diferencia()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies each column into O. A DBNull column gets the sentinel that New uses; for example, a
    ''' NULL notificacion_coordinador becomes 1900-01-01 00:00:00, and the next Update writes it
    ''' back as NULL. Related-object caches on O are not cleared. Objects resolved before a reload
    ''' keep pointing at the old ids.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As control_deposito_diferencia)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If
        ' Dates are read by turning the cell into text and parsing it with DateTime.Parse. The
        ' value therefore passes through the current culture's date format on the way in.
        If Fila.Item("fecha_correccion") IsNot DBNull.Value Then
            O.fecha_correccion = DateTime.Parse(Fila.Item("fecha_correccion").ToString)
        Else
            O.fecha_correccion = "1900-01-01 00:00:00"
        End If
        If Fila.Item("situacion") IsNot DBNull.Value Then
            O.situacion = CStr(Fila.Item("situacion"))
        Else
            O.situacion = ""
        End If
        If Fila.Item("solucion") IsNot DBNull.Value Then
            O.solucion = CStr(Fila.Item("solucion"))
        Else
            O.solucion = ""
        End If

        ' The integer ids are converted with CInt. A stored id above Integer.MaxValue would throw
        ' here rather than wrap.
        If Fila.Item("control_deposito_id") IsNot DBNull.Value Then
            O.control_deposito_id = CInt(Fila.Item("control_deposito_id"))
        Else
            O.control_deposito_id = 0
        End If
        If Fila.Item("usuario_correccion_id") IsNot DBNull.Value Then
            O.usuario_correccion_id = CInt(Fila.Item("usuario_correccion_id"))
        Else
            O.usuario_correccion_id = 0
        End If
        If Fila.Item("error_stock_id") IsNot DBNull.Value Then
            O.error_stock_id = CInt(Fila.Item("error_stock_id"))
        Else
            O.error_stock_id = 0
        End If
        If Fila.Item("usuario_diferencia_id") IsNot DBNull.Value Then
            O.usuario_diferencia_id = CInt(Fila.Item("usuario_diferencia_id"))
        Else
            O.usuario_diferencia_id = 0
        End If
        ' The notification dates follow the same NULL-to-1900 rule as fecha_correccion.
        ' vNotificacion* later shows that value as "".
        If Fila.Item("notificacion_diferencia") IsNot DBNull.Value Then
            O.notificacion_diferencia = DateTime.Parse(Fila.Item("notificacion_diferencia").ToString)
        Else
            O.notificacion_diferencia = "1900-01-01 00:00:00"
        End If
        If Fila.Item("notificacion_coordinador") IsNot DBNull.Value Then
            O.notificacion_coordinador = DateTime.Parse(Fila.Item("notificacion_coordinador").ToString)
        Else
            O.notificacion_coordinador = "1900-01-01 00:00:00"
        End If
        If Fila.Item("usuario_coordinador_id") IsNot DBNull.Value Then
            O.usuario_coordinador_id = CInt(Fila.Item("usuario_coordinador_id"))
        Else
            O.usuario_coordinador_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads one row by id into this instance. When no row matches, every field keeps its previous
    ''' value and no error is raised. Insert and InsertUpdate call this to refresh server-set values
    ''' after writing.
    ''' </summary>
    Public Sub FillBycontrol_deposito_diferencia(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand()
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila into a new object. The cached related objects are
    ''' not copied, so the copy resolves them again from its ids on first read.
    ''' </summary>
    Public Function Clone() As control_deposito_diferencia
        Dim read_control_deposito_diferencia As New control_deposito_diferencia()
        With read_control_deposito_diferencia
            .id = id
            .control_deposito_id = control_deposito_id
            .fecha_correccion = fecha_correccion
            .situacion = situacion
            .solucion = solucion
            .notificacion_diferencia = notificacion_diferencia
            .notificacion_coordinador = notificacion_coordinador
            .usuario_correccion_id = usuario_correccion_id
            .error_stock_id = error_stock_id
            .usuario_diferencia_id = usuario_diferencia_id
            .usuario_coordinador_id = usuario_coordinador_id
            .EstadoFila = EstadoFila
        End With
        Return read_control_deposito_diferencia
    End Function
    ''' <summary>
    ''' Opens the connection if it is closed. With no transaction passed, it creates, commits or
    ''' rolls back its own; with one passed, it leaves commit and rollback to the caller. The id
    ''' column is left out of the INSERT so the database assigns it. On success the generated id is
    ''' stored and returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim NewParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                ' fecha_correccion is always the server's NOW(), whatever the object holds. The
                ' reload after execution replaces the in-memory value with the stored one.
                Cmd.CommandText = "INSERT INTO control_deposito_diferencia (fecha_correccion,situacion,solucion,notificacion_diferencia,notificacion_coordinador,control_deposito_id,usuario_correccion_id,error_stock_id,usuario_diferencia_id,usuario_coordinador_id) VALUES (NOW(),?situacion,?solucion,?notificacion_diferencia,?notificacion_coordinador,?control_deposito_id,?usuario_correccion_id,?error_stock_id,?usuario_diferencia_id,?usuario_coordinador_id)"
                NewParam = Cmd.Parameters.Add("?situacion", MySqlDbType.VarChar, 200)
                ' An empty string is stored as NULL. CargarFila maps NULL back to "", so blank
                ' text round-trips unchanged.
                If situacion = "" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = situacion
                End If
                NewParam = Cmd.Parameters.Add("?solucion", MySqlDbType.VarChar, 200)
                If solucion = "" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = solucion
                End If
                NewParam = Cmd.Parameters.Add("?notificacion_diferencia", MySqlDbType.DateTime, 0)
                ' The Date is compared with the sentinel text through implicit conversion. Only
                ' exactly 1900-01-01 00:00:00 becomes NULL, so a date on that day with any time
                ' part is stored as is.
                If notificacion_diferencia = "1900-01-01 00:00:00" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = notificacion_diferencia
                End If
                NewParam = Cmd.Parameters.Add("?notificacion_coordinador", MySqlDbType.DateTime, 0)
                If notificacion_coordinador = "1900-01-01 00:00:00" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = notificacion_coordinador
                End If
                ' control_deposito_id, usuario_correccion_id and error_stock_id are sent as is, so
                ' 0 reaches the database as 0. Only the last two user ids map 0 to NULL.
                NewParam = Cmd.Parameters.Add("?control_deposito_id", MySqlDbType.UInt32, 10)

                NewParam.Value = control_deposito_id
                NewParam = Cmd.Parameters.Add("?usuario_correccion_id", MySqlDbType.UInt32, 10)

                NewParam.Value = usuario_correccion_id
                NewParam = Cmd.Parameters.Add("?error_stock_id", MySqlDbType.UInt24, 5)

                NewParam.Value = error_stock_id
                NewParam = Cmd.Parameters.Add("?usuario_diferencia_id", MySqlDbType.UInt32, 10)
                If usuario_diferencia_id = 0 Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = usuario_diferencia_id
                End If
                NewParam = Cmd.Parameters.Add("?usuario_coordinador_id", MySqlDbType.UInt32, 10)
                If usuario_coordinador_id = 0 Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = usuario_coordinador_id
                End If

                ' Commits only the transaction this method opened. A caller's transaction stays
                ' open for further commands.
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' The caller receives a plain Exception that carries only the original message
                ' text. It cannot catch the connector's own exception type.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read from the command after the commit.
            id = CInt(Cmd.LastInsertedId)
            ' Re-reads the row just written, so fecha_correccion holds the server's NOW() value
            ' instead of the 1900 sentinel.
            FillBycontrol_deposito_diferencia(id, _Conexion)
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Writes every column of the row with this id. It returns True whenever no exception occurs,
    ''' even if no row had that id, because the affected-row count is not checked. Failures throw,
    ''' so the method never returns False.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim NewParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE control_deposito_diferencia SET control_deposito_id=?control_deposito_id,fecha_correccion=?fecha_correccion,situacion=?situacion,solucion=?solucion,notificacion_diferencia=?notificacion_diferencia,notificacion_coordinador=?notificacion_coordinador,usuario_correccion_id=?usuario_correccion_id,error_stock_id=?error_stock_id,usuario_diferencia_id=?usuario_diferencia_id,usuario_coordinador_id=?usuario_coordinador_id WHERE id=?id"
                NewParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)

                NewParam.Value = id
                ' Unlike Insert, Update writes the in-memory fecha_correccion. The field is bound
                ' as MySqlDbType.Date, while the notification columns use DateTime.
                NewParam = Cmd.Parameters.Add("?fecha_correccion", MySqlDbType.Date, 0)

                NewParam.Value = fecha_correccion
                NewParam = Cmd.Parameters.Add("?situacion", MySqlDbType.VarChar, 200)
                If situacion = "" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = situacion
                End If
                NewParam = Cmd.Parameters.Add("?solucion", MySqlDbType.VarChar, 200)
                If solucion = "" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = solucion
                End If
                NewParam = Cmd.Parameters.Add("?notificacion_diferencia", MySqlDbType.DateTime, 0)
                If notificacion_diferencia = "1900-01-01 00:00:00" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = notificacion_diferencia
                End If
                NewParam = Cmd.Parameters.Add("?notificacion_coordinador", MySqlDbType.DateTime, 0)
                If notificacion_coordinador = "1900-01-01 00:00:00" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = notificacion_coordinador
                End If
                NewParam = Cmd.Parameters.Add("?control_deposito_id", MySqlDbType.UInt32, 10)

                NewParam.Value = control_deposito_id
                NewParam = Cmd.Parameters.Add("?usuario_correccion_id", MySqlDbType.UInt32, 10)

                NewParam.Value = usuario_correccion_id
                NewParam = Cmd.Parameters.Add("?error_stock_id", MySqlDbType.UInt24, 5)

                NewParam.Value = error_stock_id
                NewParam = Cmd.Parameters.Add("?usuario_diferencia_id", MySqlDbType.UInt32, 10)
                If usuario_diferencia_id = 0 Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = usuario_diferencia_id
                End If
                NewParam = Cmd.Parameters.Add("?usuario_coordinador_id", MySqlDbType.UInt32, 10)
                If usuario_coordinador_id = 0 Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = usuario_coordinador_id
                End If

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Sends one INSERT with an explicit id. When that id already exists, ON DUPLICATE KEY UPDATE
    ''' overwrites the stored row instead. A fresh insert stores NOW() as fecha_correccion, but the
    ''' update branch writes the in-memory ?fecha_correccion value. Each parameter is bound once and
    ''' may be referenced in both halves of the statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim NewParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO control_deposito_diferencia (id,fecha_correccion,situacion,solucion,notificacion_diferencia,notificacion_coordinador,control_deposito_id,usuario_correccion_id,error_stock_id,usuario_diferencia_id,usuario_coordinador_id) VALUES (?id,NOW(),?situacion,?solucion,?notificacion_diferencia,?notificacion_coordinador,?control_deposito_id,?usuario_correccion_id,?error_stock_id,?usuario_diferencia_id,?usuario_coordinador_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fecha_correccion=?fecha_correccion,situacion=?situacion,solucion=?solucion,notificacion_diferencia=?notificacion_diferencia,notificacion_coordinador=?notificacion_coordinador,control_deposito_id=?control_deposito_id,usuario_correccion_id=?usuario_correccion_id,error_stock_id=?error_stock_id,usuario_diferencia_id=?usuario_diferencia_id,usuario_coordinador_id=?usuario_coordinador_id"
                NewParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)

                NewParam.Value = id
                NewParam = Cmd.Parameters.Add("?fecha_correccion", MySqlDbType.Date, 0)

                NewParam.Value = fecha_correccion
                NewParam = Cmd.Parameters.Add("?situacion", MySqlDbType.VarChar, 200)
                If situacion = "" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = situacion
                End If
                NewParam = Cmd.Parameters.Add("?solucion", MySqlDbType.VarChar, 200)
                If solucion = "" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = solucion
                End If
                NewParam = Cmd.Parameters.Add("?notificacion_diferencia", MySqlDbType.DateTime, 0)
                If notificacion_diferencia = "1900-01-01 00:00:00" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = notificacion_diferencia
                End If
                NewParam = Cmd.Parameters.Add("?notificacion_coordinador", MySqlDbType.DateTime, 0)
                If notificacion_coordinador = "1900-01-01 00:00:00" Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = notificacion_coordinador
                End If
                NewParam = Cmd.Parameters.Add("?control_deposito_id", MySqlDbType.UInt32, 10)

                NewParam.Value = control_deposito_id
                NewParam = Cmd.Parameters.Add("?usuario_correccion_id", MySqlDbType.UInt32, 10)

                NewParam.Value = usuario_correccion_id
                NewParam = Cmd.Parameters.Add("?error_stock_id", MySqlDbType.UInt24, 5)

                NewParam.Value = error_stock_id
                NewParam = Cmd.Parameters.Add("?usuario_diferencia_id", MySqlDbType.UInt32, 10)
                If usuario_diferencia_id = 0 Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = usuario_diferencia_id
                End If
                NewParam = Cmd.Parameters.Add("?usuario_coordinador_id", MySqlDbType.UInt32, 10)
                If usuario_coordinador_id = 0 Then
                    NewParam.Value = DBNull.Value
                Else
                    NewParam.Value = usuario_coordinador_id
                End If

                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id and triggers a reload. Otherwise id keeps
            ' the value the caller set and is returned unchanged.
            If Cmd.LastInsertedId > 0 Then
                id = CInt(Cmd.LastInsertedId)
                FillBycontrol_deposito_diferencia(id, _Conexion)
            End If
            Return id
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id only and returns True on any run that does not throw, including when id is 0
    ''' and no row is removed. The in-memory fields, id included, are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim NewParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Cmd.Transaction = Tran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM control_deposito_diferencia WHERE id=?id"
                NewParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)

                NewParam.Value = id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' The read-only v_ properties below exist for display and read through the lazy related
    ''' objects. The first access on each object runs the Control_deposito query, so showing many
    ''' rows costs one query per row.
    ''' </summary>
    Public ReadOnly Property vDuracion As TimeSpan
        Get
            Return Control_deposito.vDuracion
        End Get
    End Property
    Public ReadOnly Property v_FechaControl As Date
        Get
            Return Control_deposito.fecha
        End Get
    End Property
    Public ReadOnly Property v_FisicoControl As Integer
        Get
            Return Control_deposito.fisico
        End Get
    End Property
    Public ReadOnly Property v_RegistradoControl As Integer
        Get
            Return Control_deposito.registrado
        End Get
    End Property
    Public ReadOnly Property v_SistemaControl As Integer
        Get
            Return Control_deposito.sistema
        End Get
    End Property
    ''' <summary>
    ''' Returns the parent control's own user text, which is separate from the three user ids stored
    ''' in this row.
    ''' </summary>
    Public ReadOnly Property v_UsuarioControl As String
        Get
            Return Control_deposito.v_usuarioAyN
        End Get
    End Property

    Public ReadOnly Property vDetalleUsuarioConto As String
        Get
            Return Control_deposito.vDetalleUsuarioConto
        End Get
    End Property

    Public ReadOnly Property v_DepositoControl As String
        Get
            Return Control_deposito.v_deposito_NombreDesc
        End Get
    End Property
    Public ReadOnly Property v_SectorControl As String
        Get
            Return Control_deposito.v_sector_nombre
        End Get
    End Property
    ''' <summary>
    ''' If the id is 0 or has no match in the cached list, this reads ApeyNom from an empty usuario.
    ''' </summary>
    Public ReadOnly Property v_usuarioDiferencia As String
        Get
            Return UsuarioDiferencia.ApeyNom
        End Get
    End Property
    Public ReadOnly Property v_usuarioCorreccion As String
        Get
            Return UsuarioCorreccion.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' Reading this triggers the database lookup in UsuarioCoordinador the first time.
    ''' </summary>
    Public ReadOnly Property v_UsuarioCoordinador As String
        Get
            Return UsuarioCoordinador.ApeyNom
        End Get
    End Property
    ''' <summary>
    ''' Joins type and description with " - ", so both sides come from the same cached error_stock
    ''' entry.
    ''' </summary>
    Public ReadOnly Property v_ErrorStock As String
        Get
            Return Error_Stock.tipo & " - " & Error_Stock.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Shows "" for the sentinel date. Any other value is formatted with CStr, which uses the
    ''' current culture's date format.
    ''' </summary>
    Public ReadOnly Property vNotificacionDiferencia As String
        Get
            If notificacion_diferencia = "1900-01-01 00:00:00" Then
                Return ""
            Else
                Return CStr(notificacion_diferencia)
            End If
        End Get
    End Property

    Public ReadOnly Property vNotificacionCoordinador As String
        Get
            If notificacion_coordinador = "1900-01-01 00:00:00" Then
                Return ""
            Else
                Return CStr(notificacion_coordinador)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins up to sector so every result is limited to the session's sucursal, which
    ''' ClsVariablesSesion.Instancia.Sucursal must provide. The group join and filter are added only
    ''' when grupo_dep_id is positive. Otherwise "WHERE 1=1" lets every later condition start with
    ''' AND.
    ''' </summary>
    Public Shared Function FillListDiferenciaByFecha(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional grupo_dep_id As Integer = 0, Optional usuario_diferencia_id As Integer = 0) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "JOIN control_deposito cd ON cd.id=c.control_deposito_id" & vbCrLf
                .CommandText += " JOIN deposito d ON d.id=cd.deposito_id" & vbCrLf
                .CommandText += " JOIN sector s ON s.id=d.sector_id" & vbCrLf

                If grupo_dep_id > 0 Then
                    ' This join is present only while filtering by group. Without a group,
                    ' controls that have no grupo_dep_deposito_id are still returned.
                    .CommandText += "JOIN grupo_dep_deposito as g ON g.id=cd.grupo_dep_deposito_id " & vbCrLf
                    .CommandText += " WHERE g.grupo_dep_id=?grupo_dep_id"
                    .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                Else
                    .CommandText += " WHERE 1=1"
                End If
                ' The range is compared on the date part of the control's fecha, and BETWEEN
                ' includes both ends. For example, desde = hasta = the same day returns every
                ' control taken at any hour of that day.
                .CommandText += " AND DATE(cd.fecha) BETWEEN ?desde AND ?hasta"
                .Parameters.AddWithValue("?desde", desde)
                .Parameters.AddWithValue("?hasta", hasta)
                ' Zero or a negative value skips this filter, so rows from every user are
                ' returned.
                If usuario_diferencia_id > 0 Then
                    .CommandText += " AND usuario_diferencia_id=?usuario_diferencia_id"
                    .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
                End If
                .CommandText += " AND s.sucursal_id=?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same joins and filters as FillListDiferenciaByFecha but with no date range. Every difference
    ''' for the session's sucursal is returned, optionally narrowed by group and user.
    ''' </summary>
    Public Shared Function FillListDiferencias(ByRef _Conexion As MySqlConnection, Optional grupo_dep_id As Integer = 0, Optional usuario_diferencia_id As Integer = 0) As List(Of control_deposito_diferencia)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of control_deposito_diferencia)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
                .CommandText += "JOIN control_deposito cd ON cd.id=c.control_deposito_id" & vbCrLf
                .CommandText += " JOIN deposito d ON d.id=cd.deposito_id" & vbCrLf
                .CommandText += " JOIN sector s ON s.id=d.sector_id" & vbCrLf
                If grupo_dep_id > 0 Then
                    .CommandText += "JOIN grupo_dep_deposito as g ON g.id=cd.grupo_dep_deposito_id " & vbCrLf
                    .CommandText += " WHERE g.grupo_dep_id=?grupo_dep_id"
                    .Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
                Else
                    .CommandText += " WHERE 1=1"
                End If
                If usuario_diferencia_id > 0 Then
                    .CommandText += " AND usuario_diferencia_id=?usuario_diferencia_id"
                    .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
                End If
                .CommandText += " AND s.sucursal_id=?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
End Class

' Maps rows of the notificacion table to in-memory objects and writes them back through MySQL
' commands. Reads go through CAMPOS, CargarLista and CargarFila, which turn each DataRow into an
' object and replace database NULLs with an empty message or the 1900-01-01 00:00:00 date. Writes
' bind that same date as NULL for fecha_fin. Each write method joins the caller's transaction if
' one is passed, or opens and commits its own. The filtered lists use the session connection and
' user from ClsVariablesSesion, and the receptor list is loaded lazily from notificacion_receptor
' on first access.
Imports MySql.Data.MySqlClient

Public Class notificacion

    Public Sub New()
        ' The 1900-01-01 00:00:00 date is the "no date" marker that the read and write methods
        ' test for, so new objects start in that state.
        id = 0
        mensaje = ""
        fecha_inicio = "1900-01-01 00:00:00"
        fecha_fin = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the receptor list, so reading
    ''' lstNotificacionReceptor on the copy queries the database again.
    ''' </summary>
    Public Function Clone() As notificacion
        Dim o As New notificacion
        With o
            .id = id
            .mensaje = mensaje
            .fecha_inicio = fecha_inicio
            .fecha_fin = fecha_fin
            .EstadoFila = EstadoFila
        End With
        Return o
    End Function

    Public Property id As Integer
    Public Property mensaje As String
    Public Property fecha_inicio As Date
    Public Property fecha_fin As Date

    'referencia
    Private _EstadoFila As Char
    ''' <summary>
    ''' Only stored and returned here; no method in this file reads it except Clone.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal _Value As Char)
            Me._EstadoFila = _Value
        End Set
    End Property
    Private _lstNotificacionReceptor As List(Of notificacion_receptor)
    ''' <summary>
    ''' On the first read the receptors are loaded with the current id and the session connection,
    ''' and the result is cached. Setting the property to Nothing makes the next read query again. A
    ''' non-null assigned list is returned as is.
    ''' </summary>
    Public Property lstNotificacionReceptor() As List(Of notificacion_receptor)
        Get
            If _lstNotificacionReceptor Is Nothing Then
                _lstNotificacionReceptor = New List(Of notificacion_receptor)
                _lstNotificacionReceptor = notificacion_receptor.FillListByNotificacion(id,
                                                                                        ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._lstNotificacionReceptor
        End Get
        Set(ByVal _Value As List(Of notificacion_receptor))
            Me._lstNotificacionReceptor = _Value
        End Set
    End Property




    'METODOS AUTOGENERADOS NO EDITAR
    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Every SELECT below aliases the table as n, so this column list works in all of them.
            ' CargarFila reads the columns back by these bare names.
            Return "n.id,n.mensaje,n.fecha_inicio,n.fecha_fin"
        End Get
    End Property
    ''' <summary>
    ''' Returns every row in the table with no filter. An empty table yields an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of notificacion)
        Using _Comando As New MySqlCommand()
            Dim oLista As New List(Of notificacion)
            With _Comando
                .CommandText = "SELECT " & modEntities.notificacion.CAMPOS & " FROM notificacion n"
                .Connection = _Conexion
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                ' When the connection is closed, the data adapter opens it for the fill and closes
                ' it again afterwards.
                Adaptador.Fill(Dt)
                modEntities.notificacion.CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function
    ''' <summary>
    ''' Appends one object per row to the list the caller passes in, without clearing it first. An
    ''' empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of notificacion))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New notificacion
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column gets the same default the constructor uses. As a result, a NULL fecha_fin
    ''' in the database reads back as the 1900 marker, and the write methods turn that marker back
    ''' into NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As notificacion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("mensaje") IsNot DBNull.Value Then
            O.mensaje = Fila("mensaje")
        Else
            O.mensaje = ""
        End If
        If Fila("fecha_inicio") IsNot DBNull.Value Then
            ' The value is converted to text and parsed again, so the result depends on the
            ' current culture's date format.
            O.fecha_inicio = Date.Parse(Fila("fecha_inicio").ToString)
        Else
            O.fecha_inicio = "1900-01-01 00:00:00"
        End If
        If Fila("fecha_fin") IsNot DBNull.Value Then
            O.fecha_fin = Date.Parse(Fila("fecha_fin").ToString)
        Else
            O.fecha_fin = "1900-01-01 00:00:00"
        End If
    End Sub
    ''' <summary>
    ''' Loads the matching row into this instance in place. If no row has that id, every property
    ''' keeps its current value and no error is raised.
    ''' </summary>
    Public Sub FillBynotificacion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Comando As New MySqlCommand()
            With _Comando
                .CommandText = "SELECT " & modEntities.notificacion.CAMPOS & " FROM notificacion n WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    modEntities.notificacion.CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand()
            ' The connection must be open before BeginTransaction, so it is opened here if needed
            ' and left open afterwards.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Only a transaction created here is committed or rolled back by this method. A
            ' transaction passed in by the caller is left for the caller to finish.
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO notificacion (mensaje,fecha_inicio,fecha_fin) " &
                                       "VALUES (?mensaje,?fecha_inicio,?fecha_fin)"
                _param = _Comando.Parameters.Add("?mensaje", MySqlDbType.VarChar, 500) : _param.Value = mensaje
                ' fecha_inicio is always sent as is, so the 1900 marker is stored literally. Only
                ' fecha_fin is mapped to NULL.
                _param = _Comando.Parameters.Add("?fecha_inicio", MySqlDbType.Date, 0) : _param.Value = fecha_inicio
                _param = _Comando.Parameters.Add("?fecha_fin", MySqlDbType.Date, 0)
                ' Comparing with the marker string converts it to a Date. A fecha_fin equal to the
                ' marker, including the default from the constructor, is stored as NULL.
                If fecha_fin = "1900-01-01 00:00:00" Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = fecha_fin
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                ' The original exception is replaced by a plain Exception that keeps only its
                ' message.
                Throw New Exception(ex.Message)
            End Try
            ' The inserted id is a Long and is narrowed to Integer both here and in the return
            ' value.
            Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Returns True whenever the command runs without an exception, even if no row has the given
    ''' id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE notificacion SET mensaje=?mensaje,fecha_inicio=?fecha_inicio,fecha_fin=?fecha_fin WHERE id=?id"
                ' id is the only key in the WHERE clause, so the object must have been loaded or
                ' inserted first to hit the right row.
                _param = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10) : _param.Value = id
                _param = _Comando.Parameters.Add("?mensaje", MySqlDbType.VarChar, 500) : _param.Value = mensaje
                _param = _Comando.Parameters.Add("?fecha_inicio", MySqlDbType.Date, 0) : _param.Value = fecha_inicio
                _param = _Comando.Parameters.Add("?fecha_fin", MySqlDbType.Date, 0)
                If fecha_fin = "1900-01-01 00:00:00" Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = fecha_fin
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Works as an upsert. With id 0 the key is sent as NULL, so the server generates one and a new
    ''' row is inserted. With any other id, an existing row with that key has its message and dates
    ''' overwritten.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO notificacion (id,mensaje,fecha_inicio,fecha_fin) " &
                                       "VALUES (?id,?mensaje,?fecha_inicio,?fecha_fin)" & vbCrLf &
                                       " ON DUPLICATE KEY UPDATE mensaje=?mensaje,fecha_inicio=?fecha_inicio,fecha_fin=?fecha_fin"
                _param = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = id
                End If
                _param = _Comando.Parameters.Add("?mensaje", MySqlDbType.VarChar, 500) : _param.Value = mensaje
                _param = _Comando.Parameters.Add("?fecha_inicio", MySqlDbType.Date, 0) : _param.Value = fecha_inicio
                _param = _Comando.Parameters.Add("?fecha_fin", MySqlDbType.Date, 0)
                If fecha_fin = "1900-01-01 00:00:00" Then
                    _param.Value = DBNull.Value
                Else
                    _param.Value = fecha_fin
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only when the command reports a positive inserted id. Otherwise the
            ' current id is kept, while the return value is still whatever the command reported.
            If (_Comando.LastInsertedId > 0) Then
                Me.id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id only and returns True even when nothing matched. Receptor rows are not touched
    ''' by this method.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection,
                           Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using _Comando As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Transaccion = _Conexion.BeginTransaction()
            Else
                Transaccion = _tran
            End If
            _Comando.Transaction = Transaccion
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM notificacion WHERE id=?id"
                _param = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10) : _param.Value = id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    ''' <summary>
    ''' Display form of fecha_fin: an empty string for the 1900 marker, otherwise the date converted
    ''' to text in the current culture.
    ''' </summary>
    Public ReadOnly Property v_FechaFin As String
        Get
            If Me.fecha_fin = CDate("1900-01-01") Then
                Return ""
            Else
                Return Me.fecha_fin
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs on the session connection instead of a passed one. Active rows have a future or NULL
    ''' fecha_fin. Inactive rows need a non-null fecha_fin at or before the server's current time,
    ''' so NULL rows never appear in the inactive list.
    ''' </summary>
    Public Shared Function FillListByEstado(ByVal activas As Boolean) As List(Of notificacion)
        Using _Comando As New MySqlCommand()
            Dim oLista As New List(Of notificacion)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion n "
                .Connection = ClsVariablesSesion.Instancia.getConn
                If (activas) Then
                    .CommandText &= " WHERE n.fecha_fin > NOW() OR ISNULL(n.fecha_fin)"
                Else
                    .CommandText &= " WHERE n.fecha_fin <= NOW()"
                End If
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                modEntities.notificacion.CargarLista(Dt, oLista)
            End With
            Return oLista
        End Using
    End Function

    ''' <summary>
    ''' Returns the still-active notifications aimed at the session user, either directly or through
    ''' any of the user's roles.
    ''' </summary>
    Public Shared Function FillListByCondicionReceptor() As List(Of notificacion)
        Using _Comando As New MySqlCommand()
            Dim oLista As New List(Of notificacion)
            With _Comando
                Dim lstRoles As String = ""
                ' Builds a comma-separated id list for the IN clause. For example, roles 3 and 7
                ' give "3,7," and the trailing comma is removed below, leaving "3,7".
                For Each oUsuarioRol As usuario_rol In ClsVariablesSesion.Instancia.Usuario.lst_UsuarioRol
                    lstRoles &= oUsuarioRol.rol_id & ","
                Next

                If lstRoles.Length > 0 Then
                    lstRoles = lstRoles.Remove(lstRoles.Length - 1, 1)
                End If

                ' The string's character count is tested here. A user with no roles gets an empty
                ' list without any query, even if a receptor row names the user directly.
                If lstRoles.Count > 0 Then
                    .CommandText = "SELECT " & CAMPOS & " FROM notificacion n " &
                                   "JOIN notificacion_receptor r on r.notificacion_id=n.id"
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    ' The role ids are concatenated into the SQL text, while the user id is bound
                    ' as a parameter.
                    .CommandText &= " WHERE (r.usuario_id = ?usuario_id OR r.rol_id IN (" & lstRoles & ")) AND (n.fecha_fin > NOW() OR ISNULL(n.fecha_fin))"
                    ' A notification that matches several receptor rows, such as the user and one
                    ' of the user's roles, would appear once per match. Grouping by n.id returns
                    ' it only once.
                    .CommandText &= " GROUP BY n.id"

                    .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)

                    Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                    Dim Dt As New DataTable
                    Adaptador.Fill(Dt)
                    modEntities.notificacion.CargarLista(Dt, oLista)
                End If
            End With
            Return oLista
        End Using
    End Function


End Class

' Maps rows of the MySQL table notificacion to objects of this class and writes them back through
' parameterized commands. Readers fill a DataTable and hand each row to CargarFila, so every
' SELECT must return the columns listed in CAMPOS under the alias n. Writers open the connection
' if needed and run inside the caller's transaction when one is passed, otherwise inside their
' own, which they commit or roll back. The date 1900-01-01 00:00:00 is the in-memory marker for
' "no end date": fecha_fin holding it is written as NULL, and a NULL read back becomes the marker
' again. The receptor list is loaded lazily through the session connection.
Imports MySql.Data.MySqlClient

Public Class notificacion

#Region "Propiedades"

    Public Property id As Integer
    Public Property mensaje As String
    Public Property fecha_inicio As Date
    Public Property fecha_fin As Date

    ''' <summary>
    ''' Clone copies this flag, but nothing in this class sets it from the database or sends it in
    ''' SQL.
    ''' </summary>
    Public Property EstadoFila As Char
#End Region

#Region "Objetos"

    ''' <summary>
    ''' Backing field for the lazy list; Nothing means "not loaded yet", so assigning Nothing
    ''' through the setter forces a reload on the next read.
    ''' </summary>
    Private _lstNotificacionReceptor As List(Of notificacion_receptor)
    Public Property lstNotificacionReceptor As List(Of notificacion_receptor)
        Get
            ' Loads using the current id, so reading this before the object is filled or inserted
            ' queries receptors of id 0 and caches that result.
            If _lstNotificacionReceptor Is Nothing Then
                _lstNotificacionReceptor = notificacion_receptor.FillListByNotificacion(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstNotificacionReceptor
        End Get
        Set(value As List(Of notificacion_receptor))
            _lstNotificacionReceptor = value
        End Set
    End Property

#End Region

#Region "Campos para las consultas"
    ''' <summary>
    ''' Shared column list used by every SELECT here; the names must match the keys read in
    ''' CargarFila and the alias n must match each FROM clause.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "n.id,n.mensaje,n.fecha_inicio,n.fecha_fin"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' id 0 marks an unsaved notification (InsertUpdate relies on this), and both dates start at
    ''' the "no date" marker.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.mensaje = ""
        Me.fecha_inicio = "1900-01-01 00:00:00"
        Me.fecha_fin = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Copies the scalar fields only; the receptor list is not copied, so the clone lazy-loads its
    ''' own list on first access.
    ''' </summary>
    Public Function Clone() As notificacion
        Dim o As New notificacion

        o.id = Me.id
        o.mensaje = Me.mensaje
        o.fecha_inicio = Me.fecha_inicio
        o.fecha_fin = Me.fecha_fin
        o.EstadoFila = Me.EstadoFila

        Return o

    End Function

    ''' <summary>
    ''' Returns every notification with no filter; the adapter opens and closes the connection
    ''' itself when it is closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of notificacion)
        Using _Command As New MySqlCommand
            Dim _Lista As New List(Of notificacion)
            _Command.CommandText = "SELECT " & CAMPOS & " FROM notificacion n"
            _Command.Connection = _Conexion

            Dim _Da As New MySqlDataAdapter(_Command)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)

            CargarLista(_Dt, _Lista)

            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the given list without clearing it; an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of notificacion))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New notificacion
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' NULL columns fall back to the constructor defaults, so a NULL fecha_fin comes back as the
    ''' 1900-01-01 marker that the writers turn into NULL again. Dates are parsed from their string
    ''' form, so parsing follows the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As notificacion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("mensaje") IsNot DBNull.Value Then
            O.mensaje = CStr(Fila("mensaje"))
        Else
            O.mensaje = ""
        End If
        If Fila("fecha_inicio") IsNot DBNull.Value Then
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
    ''' Fills this instance in place; when no row matches, the object keeps whatever values it
    ''' already had.
    ''' </summary>
    Public Sub FillBynotificacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using _Command As New MySqlCommand
            _Command.CommandText = "SELECT " & CAMPOS & " FROM notificacion n WHERE id=?id"
            _Command.Connection = _Conexion
            _Command.Parameters.AddWithValue("id", Id)

            Dim _Da As New MySqlDataAdapter(_Command)
            Dim _Dt As New DataTable
            _Da.Fill(_Dt)

            If (_Dt.Rows.Count > 0) Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Returns the new auto-increment id and also stores it in id. A transaction passed in is never
    ''' committed or rolled back here; that is left to the caller. On failure the error is rethrown
    ''' as a plain Exception carrying only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion

            _Command.Connection = _Conexion

            Try
                ' id is left out so the database assigns it.
                _Command.CommandText = "INSERT INTO notificacion (mensaje,fecha_inicio,fecha_fin) VALUES (?mensaje,?fecha_inicio,?fecha_fin)"

                ' mensaje
                _Param = _Command.Parameters.Add("?mensaje", MySqlDbType.VarChar, 500)
                _Param.Value = Me.mensaje


                ' fecha_inicio
                _Param = _Command.Parameters.Add("?fecha_inicio", MySqlDbType.Date, 0)
                _Param.Value = Me.fecha_inicio

                '' fecha_fin
                _Param = _Command.Parameters.Add("?fecha_fin", MySqlDbType.Date, 0)
                ' The marker becomes NULL; for example, a notification built with New() and given
                ' no end date is stored with NULL fecha_fin and counts as active in
                ' FillListByEstado(True).
                If Me.fecha_fin = "1900-01-01 00:00:00" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.fecha_fin
                End If

                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try

            ' Read after ExecuteNonQuery so it holds the id generated by this insert.
            Me.id = _Command.LastInsertedId

            Return _Command.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, even if no row has this id and nothing changed.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion

            _Command.Connection = _Conexion

            Try
                _Command.CommandText = "UPDATE notificacion SET mensaje=?mensaje,fecha_inicio=?fecha_inicio,fecha_fin=?fecha_fin WHERE id=?id"

                'id
                _Param = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.id

                ' mensaje
                _Param = _Command.Parameters.Add("?mensaje", MySqlDbType.VarChar, 500)
                _Param.Value = Me.mensaje

                ' fecha_inicio
                _Param = _Command.Parameters.Add("?fecha_inicio", MySqlDbType.Date, 0)
                _Param.Value = Me.fecha_inicio

                ''fecha_fin
                _Param = _Command.Parameters.Add("?fecha_fin", MySqlDbType.Date, 0)
                If Me.fecha_fin = "1900-01-01 00:00:00" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.fecha_fin
                End If
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function

    ''' <summary>
    ''' Creates or updates in one statement: id 0 is sent as NULL so auto-increment makes a new row,
    ''' while an existing id hits the primary key and takes the ON DUPLICATE KEY UPDATE branch.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion

            _Command.Connection = _Conexion

            Try
                _Command.CommandText = "INSERT INTO notificacion (id,mensaje,fecha_inicio,fecha_fin) VALUES (?id,?mensaje,?fecha_inicio,?fecha_fin)
 ON DUPLICATE KEY UPDATE mensaje=?mensaje,fecha_inicio=?fecha_inicio,fecha_fin=?fecha_fin"

                'id
                _Param = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.id
                End If

                ' mensaje
                _Param = _Command.Parameters.Add("?mensaje", MySqlDbType.VarChar, 500)
                _Param.Value = Me.mensaje

                ' fecha_inicio
                _Param = _Command.Parameters.Add("?fecha_inicio", MySqlDbType.Date, 0)
                _Param.Value = Me.fecha_inicio

                '' fecha_fin
                _Param = _Command.Parameters.Add("?fecha_fin", MySqlDbType.Date, 0)
                If Me.fecha_fin = "1900-01-01 00:00:00" Then
                    _Param.Value = DBNull.Value
                Else
                    _Param.Value = Me.fecha_fin
                End If

                _Command.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If

                Throw New Exception(ex.Message)
            End Try

            ' id is overwritten only when the driver reports a positive id, so an object that
            ' already has an id is not reset to 0.
            If _Command.LastInsertedId > 0 Then
                Me.id = _Command.LastInsertedId
            End If

            Return _Command.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Deletes by id only; rows in notificacion_receptor are not touched here. Returns True
    ''' whenever no exception occurs.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _Param As New MySqlParameter
        Dim _Transaccion As MySqlTransaction
        Using _Command As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaccion = _Conexion.BeginTransaction
            Else
                _Transaccion = _tran
            End If
            _Command.Transaction = _Transaccion

            _Command.Connection = _Conexion

            Try
                _Command.CommandText = "DELETE FROM notificacion WHERE id=?id"
                _Param = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                _Param.Value = Me.id
                _Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _Transaccion.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using

    End Function
    ''' <summary>
    ''' Text for display: empty for the no-end-date marker (midnight on 1900-01-01 equals this
    ''' date-only value); otherwise the date is converted to a string in the current culture's
    ''' format.
    ''' </summary>
    Public ReadOnly Property v_FechaFin As String
        Get
            If Me.fecha_fin = "1900-01-01" Then
                Return ""
            Else
                Return Me.fecha_fin
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the session connection rather than one passed in. Active means an end date in the
    ''' future or NULL, so rows saved without an end date only ever show in the active list;
    ''' inactive means an end date now or earlier.
    ''' </summary>
    Public Shared Function FillListByEstado(activas As Boolean) As List(Of notificacion)
        Using _Command As New MySqlCommand
            Dim _Lista As New List(Of notificacion)

            With _Command
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion n "
                .Connection = ClsVariablesSesion.Instancia.getConn

                If activas Then
                    .CommandText &= " WHERE n.fecha_fin > NOW() OR ISNULL(n.fecha_fin)"
                Else
                    .CommandText &= " WHERE n.fecha_fin <= NOW()"
                End If

                Dim _Da As New MySqlDataAdapter(_Command)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)
            End With

            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns active notifications aimed at the session user, either directly by user id or
    ''' through any of the user's roles.
    ''' </summary>
    Public Shared Function FillListByCondicionReceptor() As List(Of notificacion)
        Using _Command As New MySqlCommand
            Dim _Lista As New List(Of notificacion)

            With _Command
                ' Built as a comma-separated list, e.g. roles 3 and 7 give "3,7," and then "3,7"
                ' once the trailing comma is removed.
                Dim roleslist As String = ""

                For Each ur As usuario_rol In ClsVariablesSesion.Instancia.Usuario.lst_UsuarioRol
                    roleslist &= ur.rol_id & ","
                Next

                If roleslist.Length > 0 Then
                    roleslist = roleslist.Remove(roleslist.Length - 1, 1)
                End If
                ' When the user has no roles, no query runs and the list comes back empty, even if
                ' receptor rows name the user directly.
                If roleslist.Count > 0 Then
                    .CommandText = "SELECT " & CAMPOS & " FROM notificacion n JOIN notificacion_receptor r on r.notificacion_id=n.id"
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    ' Role ids are inserted into the SQL text, while the user id goes through a
                    ' parameter.
                    .CommandText &= " WHERE (r.usuario_id = ?usuario_id OR r.rol_id IN (" & roleslist & ")) AND (n.fecha_fin > NOW() OR ISNULL(n.fecha_fin))"
                    ' A notification reached by both the user id and a role, or by several roles,
                    ' matches several receptor rows; grouping on n.id returns it once.
                    .CommandText &= " GROUP BY n.id"
                    .Parameters.AddWithValue("usuario_id", ClsVariablesSesion.Instancia.Usuario.id)

                    Dim _Da As New MySqlDataAdapter(_Command)
                    Dim _Dt As New DataTable
                    _Da.Fill(_Dt)

                    CargarLista(_Dt, _Lista)
                End If
            End With

            Return _Lista
        End Using
    End Function

End Class

' Maps rows of the caso_linea table to objects and writes them back with MySQL commands. Every
' read selects the CAMPOS columns into a DataTable and passes each row to CargarFila, which turns
' DBNull into 0, an empty string or 1900-01-01. The writes (Insert, Update, InsertUpdate, Delete)
' open the connection if it is closed. They then join the caller's transaction or run and finish
' their own. The related usuario, caso and via objects are loaded lazily on first read, from the
' id fields and the session connection, and Update, Delete and FillBycaso_linea need caso_id set
' because they match on it together with id.
Imports MySql.Data.MySqlClient

Public Class caso_linea

    ''' <summary>
    ''' Caches for the related objects; each stays Nothing until its property is first read or
    ''' assigned, and is never refreshed when the matching id field changes afterwards.
    ''' </summary>
    Private _Usuario As usuario
    Private _Caso As caso
    Private _Via As via

    Property id As Integer
    Property fechahora As DateTime
    Property estado As String
    Property observacion As String
    Property via_id As Integer
    Property caso_id As Integer
    Property usuario_id As Integer
    ''' <summary>
    ''' Neither the constructor nor CargarFila assigns this, so loaded rows keep the Char default;
    ''' Clone copies it over.
    ''' </summary>
    Property EstadoFila As Char
    Property Usuario As usuario
        Get
            If IsNothing(_Usuario) Then
                _Usuario = New usuario
                ' _usuario_id is the backing field of the auto-implemented usuario_id property, so
                ' it holds whatever was last assigned to that property.
                If _usuario_id > 0 Then
                    _Usuario.FillByUsuario(_usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property
    Property Caso As caso
        Get
            If IsNothing(_Caso) Then
                _Caso = New caso
                If _caso_id > 0 Then
                    _Caso.FillBycaso(_caso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Caso
        End Get
        Set(value As caso)
            _Caso = value
        End Set
    End Property
    Property Via As via
        Get
            If IsNothing(_Via) Then
                _Via = New via
                If _via_id > 0 Then
                    _Via.FillByvia(_via_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Via
        End Get
        Set(value As via)
            _Via = value
        End Set
    End Property
    ''' <summary>
    ''' The columns carry the alias c, so any query using this list must alias the table as c;
    ''' CargarFila reads these same seven names, so a new column has to be added in both places.
    ''' </summary>
    Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.fechahora,c.estado,c.observacion,c.via_id,c.caso_id,c.usuario_id"
        End Get
    End Property
    ''' <summary>
    ''' These defaults match the values CargarFila uses for NULL columns, so a new object and a row
    ''' of nulls look the same.
    ''' </summary>
    Sub New()
        id = 0
        fechahora = CDate("1900-01-01 00:00:00")
        estado = ""
        observacion = ""
        via_id = 0
        caso_id = 0
        usuario_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table, or an empty list when there are none; the adapter's Fill
    ''' opens a closed connection for the read and closes it again.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caso_linea)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of caso_linea)
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM caso_linea c"
            Cmd.Connection = _Conexion

            Dim Ds As New DataTable()
            Dim Da As New MySqlDataAdapter(Cmd)
            Da.Fill(Ds)
            CargarLista(Ds, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' The ?usuario_id placeholder is bound by parameter, so the id is never spliced into the SQL
    ''' text.
    ''' </summary>
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso_linea)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of caso_linea)
            Cmd.CommandText = "SELECT " & caso_linea.CAMPOS & " FROM caso_linea c" & vbCrLf
            Cmd.CommandText &= "WHERE usuario_id = ?usuario_id"
            Cmd.Parameters.AddWithValue("?usuario_id", usuario_id)
            Cmd.Connection = _Conexion

            Dim Ds As New DataTable()
            Dim Da As New MySqlDataAdapter(Cmd)
            Da.Fill(Ds)
            CargarLista(Ds, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns all lines of one caso, in whatever order the server gives, because the query has no
    ''' ORDER BY.
    ''' </summary>
    Public Shared Function FillListByCaso(ByVal caso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso_linea)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of caso_linea)
            Cmd.CommandText = "SELECT " & caso_linea.CAMPOS & " FROM caso_linea c" & vbCrLf
            Cmd.CommandText &= "WHERE caso_id = ?caso_id"
            Cmd.Parameters.AddWithValue("?caso_id", caso_id)
            Cmd.Connection = _Conexion

            Dim Ds As New DataTable()
            Dim Da As New MySqlDataAdapter(Cmd)
            Da.Fill(Ds)
            CargarLista(Ds, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same query shape as FillListByCaso, filtered on via_id instead.
    ''' </summary>
    Public Shared Function FillListByVia(ByVal via_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of caso_linea)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of caso_linea)
            Cmd.CommandText = "SELECT " & caso_linea.CAMPOS & " FROM caso_linea c" & vbCrLf
            Cmd.CommandText &= "WHERE via_id = ?via_id"
            Cmd.Parameters.AddWithValue("?via_id", via_id)
            Cmd.Connection = _Conexion

            Dim Ds As New DataTable()
            Dim Da As New MySqlDataAdapter(Cmd)
            Da.Fill(Ds)
            CargarLista(Ds, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller passes in rather than replacing it, so existing items stay
    ''' ahead of the new ones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of caso_linea))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New caso_linea()
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the columns by name, so the DataTable must contain every column listed in CAMPOS, or
    ''' the lookup throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As caso_linea)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If

        If Fila("fechahora") IsNot DBNull.Value Then
            ' The value goes through its string form and back, so the parse depends on the current
            ' culture reading the text that ToString produced.
            O.fechahora = DateTime.Parse(Fila("fechahora").ToString)
        Else
            O.fechahora = CDate("1900-01-01 00:00:00")
        End If

        If Fila("estado") IsNot DBNull.Value Then
            O.estado = CStr(Fila("estado"))
        Else
            O.estado = ""
        End If

        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CStr(Fila("observacion"))
        Else
            O.observacion = ""
        End If

        If Fila("via_id") IsNot DBNull.Value Then
            O.via_id = CInt(Fila("via_id"))
        Else
            O.via_id = 0
        End If

        If Fila("caso_id") IsNot DBNull.Value Then
            O.caso_id = CInt(Fila("caso_id"))
        Else
            O.caso_id = 0
        End If

        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = CInt(Fila("usuario_id"))
        Else
            O.usuario_id = 0
        End If

    End Sub
    ''' <summary>
    ''' The filter uses this object's current caso_id as well as the given Id, so set caso_id first;
    ''' if no row matches, every field keeps its earlier value.
    ''' </summary>
    Public Sub FillBycaso_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM caso_linea c WHERE id=?id AND caso_id=?caso_id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Cmd.Parameters.AddWithValue("caso_id", caso_id)

            Dim Ds As New DataTable()
            Dim Da As New MySqlDataAdapter(Cmd)
            Da.Fill(Ds)
            If Ds.Rows.Count > 0 Then
                CargarFila(Ds.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields; the cached Usuario, Caso and Via are not carried over, so the
    ''' clone loads them again on first access.
    ''' </summary>
    Public Function Clone() As caso_linea
        Dim Objeto As New caso_linea()

        Objeto.id = Me.id
        Objeto.fechahora = Me.fechahora
        Objeto.estado = Me.estado
        Objeto.observacion = Me.observacion
        Objeto.via_id = Me.via_id
        Objeto.caso_id = Me.caso_id
        Objeto.usuario_id = Me.usuario_id
        Objeto.EstadoFila = Me.EstadoFila
        Return Objeto
    End Function

    ''' <summary>
    ''' Returns the id generated for the new row but does not store it in the id property;
    ''' InsertUpdate is the method that does that.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim fila As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' A connection opened here is left open afterwards; closing it is up to the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' With no transaction passed in, the method runs its own transaction and commits or
            ' rolls it back itself; with one passed in, committing or rolling back is left to the
            ' caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO caso_linea (fechahora,estado,observacion,via_id,caso_id,usuario_id) VALUES (?fechahora,?estado,?observacion,?via_id,?caso_id,?usuario_id)"

                fila = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                fila.Value = fechahora

                fila = cmd.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                ' An empty estado, an empty observacion and a via_id of 0 are all written as NULL,
                ' while caso_id and usuario_id are sent as they are, even when 0.
                If estado = "" Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = estado
                End If

                fila = cmd.Parameters.Add("?observacion", MySqlDbType.Text, 0)
                If observacion = "" Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = observacion
                End If

                ' via_id is bound as a 24-bit unsigned value, so an id above 16777215 does not fit
                ' this parameter type.
                fila = cmd.Parameters.Add("?via_id", MySqlDbType.UInt24, 5)
                If via_id = 0 Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = via_id
                End If

                fila = cmd.Parameters.Add("?caso_id", MySqlDbType.UInt32, 10)
                fila.Value = caso_id

                fila = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                fila.Value = usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' The rethrown exception keeps only the message text; the original exception type
                ' and stack trace are dropped.
                Throw New Exception(ex.Message)
            End Try

            ' This runs after the Try block, so it is reached only when the insert succeeded and,
            ' for the method's own transaction, was committed.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Follows Insert's connection and transaction rules; the row is found by id and caso_id, and
    ''' caso_id is not in the SET list, so this method cannot move a line to another caso.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim fila As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                ' True is returned even when no row matched the WHERE clause, because the
                ' affected-row count from ExecuteNonQuery is not checked.
                cmd.CommandText = "UPDATE caso_linea SET fechahora=?fechahora,estado=?estado,observacion=?observacion,via_id=?via_id,usuario_id=?usuario_id WHERE id=?id AND caso_id=?caso_id"

                fila = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                fila.Value = id

                fila = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                fila.Value = fechahora

                fila = cmd.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                If estado = "" Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = estado
                End If

                fila = cmd.Parameters.Add("?observacion", MySqlDbType.Text, 0)
                If observacion = "" Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = observacion
                End If

                fila = cmd.Parameters.Add("?via_id", MySqlDbType.UInt24, 5)
                If via_id = 0 Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = via_id
                End If

                fila = cmd.Parameters.Add("?caso_id", MySqlDbType.UInt32, 10)
                fila.Value = caso_id

                fila = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                fila.Value = usuario_id

                cmd.ExecuteNonQuery()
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
    End Function

    ''' <summary>
    ''' An upsert: an id of 0 is sent as NULL, so the table assigns a new id. A nonzero id that
    ''' already exists takes the ON DUPLICATE KEY UPDATE path and overwrites that row.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim fila As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                ' caso_id is left out of the update list, so on a duplicate key the stored caso_id
                ' is kept even if this object holds a different one.
                cmd.CommandText = "INSERT INTO caso_linea (id,fechahora,estado,observacion,via_id,caso_id,usuario_id) VALUES (?id,?fechahora,?estado,?observacion,?via_id,?caso_id,?usuario_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE fechahora=?fechahora,estado=?estado,observacion=?observacion,via_id=?via_id,usuario_id=?usuario_id"

                fila = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = id
                End If

                fila = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                fila.Value = fechahora

                fila = cmd.Parameters.Add("?estado", MySqlDbType.Enum, 0)
                If estado = "" Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = estado
                End If

                fila = cmd.Parameters.Add("?observacion", MySqlDbType.Text, 0)
                If observacion = "" Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = observacion
                End If

                fila = cmd.Parameters.Add("?via_id", MySqlDbType.UInt24, 5)
                If via_id = 0 Then
                    fila.Value = DBNull.Value
                Else
                    fila.Value = via_id
                End If

                fila = cmd.Parameters.Add("?caso_id", MySqlDbType.UInt32, 10)
                fila.Value = caso_id

                fila = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                fila.Value = usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' id is overwritten only when a positive value comes back, so a result of 0 never
            ' resets an id the object already has.
            If cmd.LastInsertedId > 0 Then
                id = CInt(cmd.LastInsertedId)
            End If
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes only the row matching both id and caso_id; it follows the same transaction rules as
    ''' Insert and returns True even when nothing was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim fila As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM caso_linea WHERE id=?id AND caso_id=?caso_id"
                cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                cmd.Parameters.Add("?caso_id", MySqlDbType.UInt32, 10).Value = caso_id
                cmd.ExecuteNonQuery()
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
    End Function

    ''' <summary>
    ''' Reading this goes through the lazy Via property, so the first read can run a database query
    ''' on the session connection.
    ''' </summary>
    ReadOnly Property v_ViaSol As String
        Get
            Return Via.nombre
        End Get
    End Property
    ''' <summary>
    ''' Reading this goes through the lazy Usuario property; when usuario_id is 0 it reads the field
    ''' of an unfilled usuario object.
    ''' </summary>
    ReadOnly Property v_Registro As String
        Get
            Return Usuario.usuario
        End Get
    End Property
End Class

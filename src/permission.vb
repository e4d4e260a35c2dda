''' <summary>
''' Maps two MySQL tables onto plain objects that each hold one row and read and write themselves: a
''' link table that pairs groups with permissions, and the permission table. Reads build a SELECT
''' from the shared CAMPOS column list and fill a DataTable, and CargarLista and CargarFila turn
''' each row into an object, with NULL replaced by an empty string or by 1900-01-01. Insert, Update,
''' InsertUpdate and Delete share one pattern: they open the connection if it is closed, use the
''' caller's transaction or start their own, bind the object's fields as parameters and run one
''' statement. They commit or roll back only a transaction they started themselves. Link rows are
''' keyed by group_id and permission_id together, and permission rows by id, which Insert reads back
''' from the database. None of these methods closes the connection, and EstadoFila exists only in
''' memory.
''' </summary>
Public Class sf_guard_group_permission
    ' Clase que mapea la tabla sf_guard_group_permission
    Private _group_id As String
    ''' <summary>
    ''' group_id and permission_id together identify one row, and Update, Delete and the FillBy
    ''' lookup all match on this pair, so changing either value before one of those calls points it
    ''' at a different row.
    ''' </summary>
    Property group_id() As String
        Get
            Return _group_id
        End Get
        Set(ByVal Value As String)
            _group_id = Value
        End Set
    End Property
    Private _permission_id As String
    Property permission_id() As String
        Get
            Return _permission_id
        End Get
        Set(ByVal Value As String)
            _permission_id = Value
        End Set
    End Property
    ''' <summary>
    ''' created_at and updated_at are written exactly as held, and nothing here stamps the current
    ''' time, so callers must set them before Insert, Update or InsertUpdate.
    ''' </summary>
    Private _created_at As DateTime
    Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal Value As DateTime)
            _created_at = Value
        End Set
    End Property
    Private _updated_at As DateTime
    Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As DateTime)
            _updated_at = Value
        End Set
    End Property
    ''' <summary>
    ''' EstadoFila is never read from or written to the database; it lives only on the object and is
    ''' carried over by Clone, so its meaning is whatever callers assign to it.
    ''' </summary>
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' The s. prefixes require every query that uses this list to alias the table as s; the result
    ''' columns still come back under their bare names, which are the names CargarFila looks up.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.group_id,s.permission_id,s.created_at,s.updated_at"
        End Get
    End Property

    ''' <summary>
    ''' Every field starts at the same empty value that CargarFila uses for NULL columns, so a new
    ''' object and a loaded row whose columns are all NULL cannot be told apart.
    ''' </summary>
    Sub New()
        Me.group_id = ""
        Me.permission_id = ""
        ' The literal is converted implicitly to DateTime; 1900-01-01 midnight stands for an unset
        ' date here and in CargarFila.
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Copies every field, including the in-memory EstadoFila. Strings are immutable and DateTime
    ''' is a value type, so later changes to the clone never reach this object.
    ''' </summary>
    Public Function Clone() As sf_guard_group_permission
        Dim o As New sf_guard_group_permission
        With o
            .group_id = Me.group_id
            .permission_id = Me.permission_id
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Reads the whole table with no filter or ORDER BY, so the list order is whatever the server
    ''' returns. DataAdapter.Fill opens a closed connection and closes it again afterward, and
    ''' leaves an already open one open.
    ''' </summary>
    Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_group_permission)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of sf_guard_group_permission)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s"
                .Connection = _Conexion
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim _Dt As New DataTable

                _Da.Fill(_Dt)

                ' Conversion happens only after Fill has buffered every row, so the command and
                ' reader are finished before any object is built.
                CargarLista(_Dt, _Lista)

            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row in table order. An empty table leaves the list unchanged, and
    ''' the list passed in keeps any items it already had.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_group_permission))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New sf_guard_group_permission
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked against DBNull before it is read, because assigning DBNull to a
    ''' String or DateTime property would throw. String columns are converted implicitly from
    ''' whatever type the driver returns.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_group_permission)
        If Fila.Item("group_id") IsNot DBNull.Value Then
            O.group_id = Fila.Item("group_id")
        Else
            O.group_id = ""
        End If
        If Fila.Item("permission_id") IsNot DBNull.Value Then
            O.permission_id = Fila.Item("permission_id")
        Else
            O.permission_id = ""
        End If
        If Fila.Item("created_at") IsNot DBNull.Value Then
            ' The value goes through ToString and then DateTime.Parse, so it round-trips through
            ' the current culture's text format rather than being cast directly.
            O.created_at = DateTime.Parse(Fila.Item("created_at").ToString())
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila.Item("updated_at") IsNot DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila.Item("updated_at").ToString())
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If

    End Sub
    ''' <summary>
    ''' Loads the row named by this object's own group_id and permission_id, the pair that Update
    ''' and Delete match on; Id takes no part. The object is left unchanged when no row comes back.
    ''' </summary>
    Sub FillBysf_guard_group_permission(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Dt As New DataTable
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s WHERE group_id=?group_id AND permission_id=?permission_id"
                .Connection = _Conexion
                ' Both keys are taken from the object's current properties, so callers must set
                ' group_id and permission_id before this lookup.
                .Parameters.AddWithValue("group_id", Me.group_id)
                .Parameters.AddWithValue("permission_id", Me.permission_id)
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)


                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Adds one link row from the object's four fields. Passing _tran makes the insert part of the
    ''' caller's unit of work; leaving it out makes the insert commit on its own.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                ' The connection is opened only if it is closed, and it is left open afterward, so
                ' the caller decides when to close it.
                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                ' Without a caller transaction this method owns one and ends it with Commit or
                ' Rollback below. With one, the statement joins it and committing is left to the
                ' caller.
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        ' Both keys are sent as given, including empty strings, unlike
                        ' sf_guard_permission, which turns empty text into NULL.
                        .CommandText = "INSERT INTO sf_guard_group_permission (group_id,permission_id,created_at,updated_at) VALUES (?group_id,?permission_id,?created_at,?updated_at)"

                        ' The names here carry the ? prefix that matches the placeholders in
                        ' CommandText. The keys are bound as strings with size 20 and the dates as
                        ' DateTime.
                        _Parametro = .Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.group_id
                        _Parametro = .Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.permission_id
                        _Parametro = .Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.created_at
                        _Parametro = .Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.updated_at

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        ' Rolls back only a transaction this method began; with a caller's
                        ' transaction, undoing the failed statement is the caller's job.
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        ' Throws a new plain Exception that carries only the message, so callers
                        ' do not see the original exception type or its stack and must catch
                        ' Exception rather than a MySQL-specific type.
                        Throw New Exception(ex.Message)
                    End Try

                    ' Returns the connector's LastInsertedId for this command, converted to
                    ' Integer. This line runs only after the statement succeeded, because any
                    ' failure has already thrown.
                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Rewrites only the two date columns of the row matched by the key pair; the keys themselves
    ''' cannot be changed this way. It returns True whenever the statement runs without error, even
    ''' if no row matched.
    ''' </summary>
    Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        .CommandText = "UPDATE sf_guard_group_permission SET created_at=?created_at,updated_at=?updated_at WHERE group_id=?group_id AND permission_id=?permission_id"

                        _Parametro = .Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.group_id
                        _Parametro = .Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.permission_id
                        _Parametro = .Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.created_at
                        _Parametro = .Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.updated_at

                        .ExecuteNonQuery()
                        ' A caller-supplied transaction stays open after this returns, so the
                        ' update becomes permanent only when the caller commits it.
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    Return True
                End With
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' In a single statement, inserts the pair or, when the insert hits a duplicate key, overwrites
    ''' the dates of the existing row, so callers need not check whether the row exists first.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        ' vbCrLf only separates the clause, since MySQL treats it as whitespace.
                        ' The date placeholders appear in both the VALUES part and the UPDATE part
                        ' and receive the same bound values in each.
                        .CommandText = "INSERT INTO sf_guard_group_permission (group_id,permission_id,created_at,updated_at) VALUES (?group_id,?permission_id,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"

                        _Parametro = .Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.group_id
                        _Parametro = .Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.permission_id
                        _Parametro = .Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.created_at
                        _Parametro = .Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.updated_at

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    If .LastInsertedId > 0 Then Me.group_id = .LastInsertedId

                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching group_id and permission_id, and returns True whenever the statement
    ''' runs without error, whether it deleted one row or none.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        .CommandText = "DELETE FROM sf_guard_group_permission WHERE group_id=?group_id AND permission_id=?permission_id"

                        _Parametro = .Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.group_id
                        _Parametro = .Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.permission_id

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    Return True
                End With
            Finally
            End Try
        End Using
    End Function

End Class
''' <summary>
''' Maps a permission row keyed by a single id that the database supplies on Insert. On writes,
''' empty name and description are sent as NULL, and on reads NULL comes back as an empty string, so
''' callers see "" for both.
''' </summary>
Public Class sf_guard_permission
    ' Clase que mapea la tabla sf_guard_permission
    Private _id As String
    Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property
    Private _name As String
    Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    Private _description As String
    Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Private _created_at As DateTime
    Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal Value As DateTime)
            _created_at = Value
        End Set
    End Property
    Private _updated_at As DateTime
    Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As DateTime)
            _updated_at = Value
        End Set
    End Property
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Same s. alias rule as in the link class: any query that concatenates this list must name the
    ''' table s.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.name,s.description,s.created_at,s.updated_at"
        End Get
    End Property

    ''' <summary>
    ''' id starts empty, which InsertUpdate sends as NULL and which Update and Delete would bind as
    ''' an empty string match.
    ''' </summary>
    Sub New()
        Me.id = ""
        Me.name = ""
        Me.description = ""
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Independent copy of every field, including EstadoFila; changing the clone leaves the
    ''' original as it was.
    ''' </summary>
    Public Function Clone() As sf_guard_permission
        Dim o As New sf_guard_permission
        With o
            .id = Me.id
            .name = Me.name
            .description = Me.description
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Unfiltered read of every permission row, with no ORDER BY and the same connection handling
    ''' by Fill as the link class.
    ''' </summary>
    Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_permission)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Lista As New List(Of sf_guard_permission)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_permission s"
                .Connection = _Conexion
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
                Dim _Dt As New DataTable

                _Da.Fill(_Dt)

                CargarLista(_Dt, _Lista)

            End With
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' One object per row, appended in table order; an empty result adds nothing to the list.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_permission))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New sf_guard_permission
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Converts one row into the object, turning NULL text into "" and NULL dates into 1900-01-01,
    ''' the same values the constructor uses.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_permission)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = ""
        End If
        If Fila.Item("name") IsNot DBNull.Value Then
            O.name = Fila.Item("name")
        Else
            O.name = ""
        End If
        If Fila.Item("description") IsNot DBNull.Value Then
            O.description = Fila.Item("description")
        Else
            O.description = ""
        End If
        If Fila.Item("created_at") IsNot DBNull.Value Then
            O.created_at = DateTime.Parse(Fila.Item("created_at").ToString())
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila.Item("updated_at") IsNot DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila.Item("updated_at").ToString())
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If

    End Sub
    ''' <summary>
    ''' Unlike the link-table lookup, this one filters on its Id argument rather than on Me.id. If
    ''' no row matches, the object keeps its current values, so callers cannot tell a miss from a
    ''' hit without checking the fields.
    ''' </summary>
    Sub FillBysf_guard_permission(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim _Dt As New DataTable
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_permission s WHERE id=?id"
                .Connection = _Conexion
                ' Id is an Integer even though the id property is a String, so callers holding the
                ' property must convert it, for example "42" to 42.
                .Parameters.AddWithValue("id", Id)
                Dim _Da As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)


                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Leaves id out of the column list so the database chooses it, then copies that id back into
    ''' the object, so a following Update or Delete targets the new row.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        .CommandText = "INSERT INTO sf_guard_permission (name,description,created_at,updated_at) VALUES (?name,?description,?created_at,?updated_at)"

                        _Parametro = .Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
                        ' An empty name is sent as NULL instead of an empty string; for example,
                        ' name "" stores NULL and reads back as "".
                        If Me.name = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.name
                        End If
                        ' Text with size 0 leaves the length unconstrained on the parameter side;
                        ' empty descriptions become NULL, the same as name.
                        _Parametro = .Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                        If Me.description = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.description
                        End If
                        _Parametro = .Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.created_at
                        _Parametro = .Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.updated_at

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    ' LastInsertedId is a Long and is stored in the String id, so 42 becomes "42".
                    ' With a caller's transaction, the object gets its id before that transaction
                    ' is committed.
                    Me.id = .LastInsertedId

                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Rewrites name, description and both dates of the row whose id equals Me.id, sending blank
    ''' text as NULL. It returns True whenever no error occurs, even if no row matched.
    ''' </summary>
    Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        .CommandText = "UPDATE sf_guard_permission SET name=?name,description=?description,created_at=?created_at,updated_at=?updated_at WHERE id=?id"

                        ' id is used only in the WHERE clause, so this method cannot change a
                        ' row's id.
                        _Parametro = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.id
                        _Parametro = .Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
                        If Me.name = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.name
                        End If
                        _Parametro = .Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                        If Me.description = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.description
                        End If
                        _Parametro = .Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.created_at
                        _Parametro = .Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.updated_at

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    Return True
                End With
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' An empty id is sent as NULL, so the row goes in without a caller-chosen id, as it does in
    ''' Insert. A set id that matches an existing key instead takes the ON DUPLICATE KEY branch and
    ''' overwrites name, description and both dates.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        ' The four non-key placeholders are reused in the UPDATE part, so an
                        ' update writes the same values an insert would have written.
                        .CommandText = "INSERT INTO sf_guard_permission (id,name,description,created_at,updated_at) VALUES (?id,?name,?description,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE name=?name,description=?description,created_at=?created_at,updated_at=?updated_at"

                        _Parametro = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        If Me.id = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.id
                        End If
                        _Parametro = .Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
                        If Me.name = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.name
                        End If
                        _Parametro = .Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                        If Me.description = "" Then
                            _Parametro.Value = DBNull.Value
                        Else
                            _Parametro.Value = Me.description
                        End If
                        _Parametro = .Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.created_at
                        _Parametro = .Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                        _Parametro.Value = Me.updated_at

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    ' id is replaced only when the connector reports a positive LastInsertedId;
                    ' otherwise the object keeps the id it already had.
                    If .LastInsertedId > 0 Then Me.id = .LastInsertedId

                    Return .LastInsertedId
                End With
            Finally
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose id equals Me.id. A transaction passed by the caller keeps the delete
    ''' pending until that caller commits.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim _Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
        Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
            Try

                If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
                If _tran Is Nothing Then
                    _Transaccion = _Conexion.BeginTransaction()
                Else
                    _Transaccion = _tran
                End If
                With _Comando
                    .Transaction = _Transaccion
                    .Connection = _Conexion

                    Try
                        .CommandText = "DELETE FROM sf_guard_permission WHERE id=?id"

                        _Parametro = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                        _Parametro.Value = Me.id

                        .ExecuteNonQuery()
                        If _tran Is Nothing Then _Transaccion.Commit()

                    Catch ex As Exception
                        If _tran Is Nothing Then _Transaccion.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                    ' True means only that no exception was raised, not that a row with this id
                    ' existed.
                    Return True
                End With
            Finally
            End Try
        End Using
    End Function

End Class

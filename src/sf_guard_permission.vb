''' <summary>
''' Maps rows of the sf_guard_permission table, keyed by id, to objects holding id, name,
''' description and two timestamps, and writes them back over MySQL. Reads build a SELECT from
''' CAMPOS, fill a DataTable and pass the rows through CargarLista and CargarFila, which turn NULLs
''' into empty strings or 1900-01-01. Writes apply the reverse rule to name, description and, in
''' InsertUpdate, id: an empty string is sent as NULL. Insert leaves id out of its column list and
''' stores LastInsertedId back into id, while Update and Delete locate the row by id. Each write
''' joins a caller's transaction or runs in one it commits or rolls back itself.
''' </summary>
Public Class sf_guard_permission
    ''' <summary>
    ''' Kept as text: CargarFila converts the number read from the row, and Insert or InsertUpdate
    ''' fill it from LastInsertedId, e.g. 42 becomes "42".
    ''' </summary>
    Public Property id As String
    ''' <summary>
    ''' An empty name stands for NULL in both directions. CargarFila maps NULL to "", and the write
    ''' methods send "" as NULL, so an empty string is never stored as such.
    ''' </summary>
    Public Property name As String
    Public Property description As String
    ''' <summary>
    ''' Defaults to 1900-01-01 00:00:00, the same value CargarFila assigns when the column is NULL.
    ''' </summary>
    Public Property created_at As Date
    Public Property updated_at As Date
    ''' <summary>
    ''' No query here reads or writes this marker; only Clone copies it, and the constructor leaves
    ''' it at the Char default.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Yields "s.id,s.name,s.description,s.created_at,s.updated_at" for the alias s used by both
    ''' SELECTs; CargarFila looks these columns up by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Dim _Campos As String = ""
            _Campos &= "s.id"
            _Campos &= ",s.name"
            _Campos &= ",s.description"
            _Campos &= ",s.created_at"
            _Campos &= ",s.updated_at"
            Return _Campos
        End Get
    End Property

    ''' <summary>
    ''' Sets every string to "" and both dates to 1900-01-01, the same values CargarFila uses for
    ''' NULL columns, so an unloaded object and an all-NULL row look alike.
    ''' </summary>
    Sub New()
        Me.id = ""
        Me.name = ""
        Me.description = ""
        Me.created_at = CDate("1900-01-01 00:00:00")
        Me.updated_at = CDate("1900-01-01 00:00:00")
    End Sub

    ''' <summary>
    ''' Copies all six properties, EstadoFila included, into a new instance that shares no mutable
    ''' state with this one.
    ''' </summary>
    Public Function Clone() As sf_guard_permission
        Dim _sf_guard_permission As sf_guard_permission = New sf_guard_permission()
        _sf_guard_permission.id = Me.id
        _sf_guard_permission.name = Me.name
        _sf_guard_permission.description = Me.description
        _sf_guard_permission.created_at = Me.created_at
        _sf_guard_permission.updated_at = Me.updated_at
        _sf_guard_permission.EstadoFila = Me.EstadoFila

        Return _sf_guard_permission
    End Function

    ''' <summary>
    ''' Reads every row without a filter. The adapter opens a closed connection for the Fill and
    ''' closes it again, so an open or closed connection both work. No rows gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_permission)
        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As List(Of sf_guard_permission) = New List(Of sf_guard_permission)
            ' Expanded, this reads SELECT s.id,s.name,s.description,s.created_at,s.updated_at FROM
            ' sf_guard_permission s.
            _MySqlCommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_permission s"

            _MySqlCommand.Connection = _Conexion

            Dim _MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(_MySqlCommand)
            Dim _DataTable As DataTable = New DataTable()

            _MySqlDataAdapter.Fill(_DataTable)

            CargarLista(_DataTable, _Lista)

            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Builds one new object per row in the table's order and appends it to the list passed in; an
    ''' empty table adds nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_permission))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim sf_guard_permission As sf_guard_permission = New sf_guard_permission()
                CargarFila(_Fila, sf_guard_permission)
                Lista.Add(sf_guard_permission)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills O from one row by column name, so every column in CAMPOS must be present. Each NULL is
    ''' replaced by the same default the constructor uses.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_permission)
        '-- COLUMNA: Integer(5.%) -> Integer(INT)
        If Fila("id") IsNot DBNull.Value Then
            ' The numeric column value becomes a String through an implicit conversion, e.g. 7
            ' becomes "7".
            O.id = Fila("id")
        Else
            O.id = ""
        End If
        '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
        If Fila("name") IsNot DBNull.Value Then
            ' Non-NULL text is taken as read, so an empty string here can only come from the
            ' database storing one.
            O.name = Fila("name")
        Else
            O.name = ""
        End If
        '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
        If Fila("description") IsNot DBNull.Value Then
            O.description = Fila("description")
        Else
            O.description = ""
        End If
        '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
        If Fila("created_at") IsNot DBNull.Value Then
            ' Round-trips through text under the current culture to produce a DateTime regardless
            ' of the provider's returned type.
            O.created_at = DateTime.Parse(Fila("created_at").ToString)
        Else
            O.created_at = CDate("1900-01-01 00:00:00")
        End If
        '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = CDate("1900-01-01 00:00:00")
        End If
    End Sub

    ''' <summary>
    ''' Loads the row whose id equals the Id argument into this object. If none matches, every
    ''' property keeps its previous value.
    ''' </summary>
    Public Sub FillBysf_guard_permission(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            _MySqlCommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_permission s WHERE id=?id"

            _MySqlCommand.Connection = _Conexion

            _MySqlCommand.Parameters.AddWithValue("id", Id)

            Dim _MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(_MySqlCommand)
            Dim _DataTable As DataTable = New DataTable()

            _MySqlDataAdapter.Fill(_DataTable)

            ' Only the first row is used; CargarFila then overwrites all mapped properties from
            ' it.
            If _DataTable.Rows.Count > 0 Then
                CargarFila(_DataTable.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Leaves id out of the column list so the database supplies it, then copies LastInsertedId
    ''' into id and returns it. Empty name or description is stored as NULL.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As MySql.Data.MySqlClient.MySqlParameter = New MySql.Data.MySqlClient.MySqlParameter()
        Dim miTransaccion As MySql.Data.MySqlClient.MySqlTransaction

        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            ' Opened if closed and left open afterwards, so closing the connection stays the
            ' caller's job.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' Without a caller transaction this method owns one; with one supplied it only enlists
            ' the command.
            If _tran Is Nothing Then
                miTransaccion = _Conexion.BeginTransaction
            Else
                miTransaccion = _tran
            End If

            _MySqlCommand.Transaction = miTransaccion

            _MySqlCommand.Connection = _Conexion

            Try
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_permission (name,description,created_at,updated_at) VALUES (?name,?description,?created_at,?updated_at)"
                '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
                ' name is sent as VarChar 255, and an empty string becomes NULL rather than ''.
                If Me.name = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.name
                End If

                '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                ' description is typed as Text with size 0, leaving the length to the value; ""
                ' again becomes NULL.
                If Me.description = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.description
                End If

                '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                ' Dates go out unchanged, so an untouched object writes 1900-01-01 rather than
                ' NULL.
                _MySqlParameter.Value = Me.created_at

                '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = Me.updated_at

                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    ' Committed only when this method began the transaction; a supplied
                    ' transaction stays open for the caller.
                    miTransaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ' Only a transaction started here is rolled back. The error is rethrown as a
                    ' new System.Exception carrying only the original message.
                    miTransaccion.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            '-- COLUMNA: Integer(5.%) -> Integer(INT)
            Me.id = _MySqlCommand.LastInsertedId
            ' id has just received LastInsertedId as text, e.g. 42 becomes "42"; the same value is
            ' returned as Integer. This is reached only after a successful statement, because
            ' errors leave through the Throw.
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites name, description and both timestamps of the row whose id equals this object's
    ''' id; empty name or description become NULL. Returns True after any error-free run, including
    ''' when no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _MySqlParameter As MySql.Data.MySqlClient.MySqlParameter = New MySql.Data.MySqlClient.MySqlParameter()
        Dim miTransaccion As MySql.Data.MySqlClient.MySqlTransaction

        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                miTransaccion = _Conexion.BeginTransaction
            Else
                miTransaccion = _tran
            End If

            _MySqlCommand.Transaction = miTransaccion

            _MySqlCommand.Connection = _Conexion

            Try
                _MySqlCommand.CommandText = "UPDATE sf_guard_permission SET name=?name,description=?description,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                '-- COLUMNA: Integer(5.%) -> Integer(INT)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                ' id is sent as a String of size 20 and serves only in the WHERE clause, so it
                ' cannot itself be changed by this method.
                _MySqlParameter.Value = Me.id

                '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
                If Me.name = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.name
                End If

                '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                If Me.description = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.description
                End If

                '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = Me.created_at

                '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = Me.updated_at

                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    miTransaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    miTransaccion.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upserts in a single statement: all five columns are inserted, or, when the key already
    ''' exists, name, description and the timestamps are overwritten. Transactions and connections
    ''' follow the same rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As MySql.Data.MySqlClient.MySqlParameter = New MySql.Data.MySqlClient.MySqlParameter()
        Dim miTransaccion As MySql.Data.MySqlClient.MySqlTransaction

        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                miTransaccion = _Conexion.BeginTransaction
            Else
                miTransaccion = _tran
            End If

            _MySqlCommand.Transaction = miTransaccion

            _MySqlCommand.Connection = _Conexion

            Try
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_permission (id,name,description,created_at,updated_at) VALUES (?id,?name,?description,?created_at,?updated_at)
 ON DUPLICATE KEY UPDATE name=?name,description=?description,created_at=?created_at,updated_at=?updated_at"

                '-- COLUMNA: Integer(5.%) -> Integer(INT)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
                ' An empty id is sent as NULL. A set id is sent as text, so a row with that key is
                ' updated rather than duplicated.
                If Me.id = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.id
                End If

                '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
                ' Empty name and description become NULL here as in Insert, and also in the update
                ' branch, since it reuses the same parameters.
                If Me.name = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.name
                End If

                '-- COLUMNA: String(12.[VARCHAR]) -> String(VARCHAR)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
                If Me.description = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = Me.description
                End If

                '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = Me.created_at

                '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
                _MySqlParameter = _MySqlCommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = Me.updated_at

                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    miTransaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    miTransaccion.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            ' id is replaced only when LastInsertedId is positive; otherwise the object keeps the
            ' id it was written with.
            If _MySqlCommand.LastInsertedId > 0 Then
                Me.id = _MySqlCommand.LastInsertedId
            End If

            '-- COLUMNA: Integer(5.%) -> Integer(INT)
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose id equals this object's id. Returns True if the statement ran without
    ''' error, whether or not a row matched, and leaves the object's properties untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _MySqlParameter As MySql.Data.MySqlClient.MySqlParameter = New MySql.Data.MySqlClient.MySqlParameter()
        Dim miTransaccion As MySql.Data.MySqlClient.MySqlTransaction

        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                miTransaccion = _Conexion.BeginTransaction
            Else
                miTransaccion = _tran
            End If

            _MySqlCommand.Transaction = miTransaccion
            _MySqlCommand.Connection = _Conexion

            Try
                _MySqlCommand.CommandText = "DELETE FROM sf_guard_permission WHERE id=?id"
                _MySqlCommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.id

                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    miTransaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ' Rolls back only a transaction this method began, then rethrows as a new
                    ' System.Exception with the original message.
                    miTransaccion.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function
End Class

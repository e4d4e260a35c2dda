''' <summary>
''' Maps rows of the sf_guard_group_permission table, which are identified by the pair group_id and
''' permission_id, to objects and back over a MySQL connection. FillList and
''' FillBysf_guard_group_permission build a SELECT from CAMPOS and fill a DataTable. They then pass
''' the rows to CargarLista and CargarFila, which turn NULL columns into empty strings or the
''' 1900-01-01 date. Insert, Update, InsertUpdate and Delete write the current object's properties.
''' Each of them opens the connection if it is closed, then either joins the caller's transaction or
''' runs in one of its own that it commits or rolls back. Failures reach the caller as a
''' System.Exception carrying the original message.
''' </summary>
Public Class sf_guard_group_permission
    ''' <summary>
    ''' Held as text: CargarFila converts the column value to a string, and the write methods send
    ''' it as a String parameter of size 20.
    ''' </summary>
    Public Property group_id As String
    Public Property permission_id As String
    ''' <summary>
    ''' Starts at 1900-01-01 00:00:00, the same value CargarFila assigns for a NULL column, so a
    ''' fresh object and a loaded NULL date look identical.
    ''' </summary>
    Public Property created_at As Date
    Public Property updated_at As Date
    ''' <summary>
    ''' No query in this class reads or writes this column-less marker; only Clone copies it, and
    ''' the constructor leaves it at the Char default.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Yields "s.group_id,s.permission_id,s.created_at,s.updated_at", using the alias s that every
    ''' SELECT here gives the table; CargarFila reads columns by name, so the order matters less
    ''' than the names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Dim _Campos As String = ""
            _Campos &= "s.group_id"
            _Campos &= ",s.permission_id"
            _Campos &= ",s.created_at"
            _Campos &= ",s.updated_at"
            Return _Campos
        End Get
    End Property

    ''' <summary>
    ''' Fills every property so none is Nothing; the empty keys and the 1900-01-01 dates match what
    ''' CargarFila writes for NULL columns.
    ''' </summary>
    Sub New()
        Me.group_id = ""
        Me.permission_id = ""
        Me.created_at = CDate("1900-01-01 00:00:00")
        Me.updated_at = CDate("1900-01-01 00:00:00")
    End Sub

    ''' <summary>
    ''' Copies every property, EstadoFila included, into a new instance; all of them are strings,
    ''' dates or a char, so the copy shares no mutable state with the original.
    ''' </summary>
    Public Function Clone() As sf_guard_group_permission
        Dim _sf_guard_group_permission As sf_guard_group_permission = New sf_guard_group_permission()
        _sf_guard_group_permission.group_id = Me.group_id
        _sf_guard_group_permission.permission_id = Me.permission_id
        _sf_guard_group_permission.created_at = Me.created_at
        _sf_guard_group_permission.updated_at = Me.updated_at
        _sf_guard_group_permission.EstadoFila = Me.EstadoFila

        Return _sf_guard_group_permission
    End Function

    ''' <summary>
    ''' Reads the whole table with no filter. The adapter opens a closed connection for the Fill and
    ''' closes it afterwards, so the caller may pass it open or closed. An empty table yields an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_group_permission)
        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As List(Of sf_guard_group_permission) = New List(Of sf_guard_group_permission)
            ' With CAMPOS expanded this is SELECT
            ' s.group_id,s.permission_id,s.created_at,s.updated_at FROM sf_guard_group_permission
            ' s.
            _MySqlCommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s"

            _MySqlCommand.Connection = _Conexion

            Dim _MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(_MySqlCommand)
            Dim _DataTable As DataTable = New DataTable()

            _MySqlDataAdapter.Fill(_DataTable)

            CargarLista(_DataTable, _Lista)

            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Creates one object per DataRow in table order and appends it to the list passed in; the
    ''' Count check means a table with no rows leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_group_permission))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim sf_guard_group_permission As sf_guard_group_permission = New sf_guard_group_permission()
                CargarFila(_Fila, sf_guard_group_permission)
                Lista.Add(sf_guard_group_permission)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one row into O by column name, so the DataTable must contain every column CAMPOS
    ''' lists or the lookup throws. NULL keys become empty strings and NULL dates become 1900-01-01,
    ''' matching the constructor.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_group_permission)
        '-- COLUMNA: Integer(5.%) -> Integer(INT)
        If Fila("group_id") IsNot DBNull.Value Then
            ' The boxed column value is converted to String by an implicit conversion, e.g. a
            ' stored 5 becomes "5".
            O.group_id = Fila("group_id")
        Else
            O.group_id = ""
        End If
        '-- COLUMNA: Integer(5.%) -> Integer(INT)
        If Fila("permission_id") IsNot DBNull.Value Then
            O.permission_id = Fila("permission_id")
        Else
            O.permission_id = ""
        End If
        '-- COLUMNA: Class System.DateTime(93.System.DateTime) -> DateTime(DATETIME)
        If Fila("created_at") IsNot DBNull.Value Then
            ' The value is rendered to text and parsed back under the current culture, which
            ' yields a DateTime whatever type the provider returned for the column.
            O.created_at = DateTime.Parse(Fila("created_at").ToString)
        Else
            ' Same placeholder as the constructor, so a NULL date and an unset one cannot be told
            ' apart afterwards.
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
    ''' Matches on this object's current group_id and permission_id properties, so both must be set
    ''' before the call.
    ''' </summary>
    Public Sub FillBysf_guard_group_permission(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            _MySqlCommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s WHERE group_id=?group_id AND permission_id=?permission_id"

            _MySqlCommand.Connection = _Conexion

            _MySqlCommand.Parameters.AddWithValue("?group_id", group_id)
            _MySqlCommand.Parameters.AddWithValue("?permission_id", permission_id)

            Dim _MySqlDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(_MySqlCommand)
            Dim _DataTable As DataTable = New DataTable()

            _MySqlDataAdapter.Fill(_DataTable)

            ' With no match the object keeps its current values; with a match CargarFila
            ' overwrites every mapped property from the first row.
            If _DataTable.Rows.Count > 0 Then
                CargarFila(_DataTable.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes all four columns from the current properties and returns LastInsertedId as reported
    ''' after the statement, converted to Integer.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As MySql.Data.MySqlClient.MySqlParameter = New MySql.Data.MySqlClient.MySqlParameter()
        Dim miTransaccion As MySql.Data.MySqlClient.MySqlTransaction

        Using _MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            ' Opened here if closed but never closed by this method, so the caller keeps ownership
            ' of the connection; the other write methods follow the same rule.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' With no caller transaction this method starts and owns one; with one supplied it
            ' only enlists the command and leaves commit and rollback to the caller.
            If _tran Is Nothing Then
                miTransaccion = _Conexion.BeginTransaction
            Else
                miTransaccion = _tran
            End If

            _MySqlCommand.Transaction = miTransaccion

            _MySqlCommand.Connection = _Conexion

            Try
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_group_permission (group_id,permission_id,created_at,updated_at) VALUES (?group_id,?permission_id,?created_at,?updated_at)"
                ' Both key parts go out as String parameters of size 20, carrying the text form
                ' the properties hold.
                _MySqlCommand.Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.group_id
                _MySqlCommand.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id
                _MySqlCommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.created_at
                _MySqlCommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.updated_at

                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    ' Only a transaction begun here is committed; a supplied one stays open for
                    ' the caller's further commands.
                    miTransaccion.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    ' Rollback likewise touches only a transaction this method began. The error is
                    ' rethrown as a new System.Exception holding just the message, so callers
                    ' cannot catch it by its original type.
                    miTransaccion.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            '-- COLUMNA: Integer(5.%) -> Integer(INT)
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Only created_at and updated_at change; the row is found by the pair group_id and
    ''' permission_id. Changing a key property therefore makes the statement target a different row.
    ''' Returns True whenever the statement runs without error, including when no row matched.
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
                _MySqlCommand.CommandText = "UPDATE sf_guard_group_permission SET created_at=?created_at,updated_at=?updated_at WHERE group_id=?group_id AND permission_id=?permission_id"
                _MySqlCommand.Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.group_id
                _MySqlCommand.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id
                _MySqlCommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.created_at
                _MySqlCommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.updated_at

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
    ''' A single statement inserts the row or, when the pair group_id and permission_id hits an
    ''' existing key, overwrites that row's two timestamps. It follows the same connection and
    ''' transaction rules as Insert.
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
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_group_permission (group_id,permission_id,created_at,updated_at) VALUES (?group_id,?permission_id,?created_at,?updated_at)
 ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"

                _MySqlCommand.Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.group_id
                _MySqlCommand.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id
                _MySqlCommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.created_at
                _MySqlCommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.updated_at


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

            ' A positive LastInsertedId is written into group_id as text; otherwise group_id keeps
            ' its value. The same id is then returned as Integer.
            If _MySqlCommand.LastInsertedId > 0 Then
                Me.group_id = _MySqlCommand.LastInsertedId
            End If


            '-- COLUMNA: Integer(5.%) -> Integer(INT)
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matching this object's group_id and permission_id. Returns True if the
    ''' statement ran without error, whether or not a row matched; the object keeps its values.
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
                _MySqlCommand.CommandText = "DELETE FROM sf_guard_group_permission WHERE group_id=?group_id AND permission_id=?permission_id"
                _MySqlCommand.Parameters.Add("?group_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.group_id
                _MySqlCommand.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id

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
End Class

' Maps two MySQL tables to in-memory records, one class per table, each with the same shape and
' the same set of data-access methods. Reads go through a MySqlDataAdapter into a DataTable, and
' then one row-mapping routine turns each row into an object, replacing NULLs with empty strings
' or a 1900-01-01 date. Writes build parameterized commands from the object's properties and
' convert empty strings back to NULL for some columns. Every write method opens the connection if
' needed. It runs inside the caller's transaction when one is passed, and otherwise inside its own
' transaction, which it commits or rolls back.
Imports MySql.Data
Imports MySql.Data.MySqlClient
''' <summary>
''' One row of the sf_guard_forgot_password table. A new instance holds empty strings and the
''' 1900-01-01 date until it is filled from a query or set by the caller.
''' </summary>
Public Class sf_guard_forgot_password
    Private _id As String
    Private _user_id As String
    Private _unique_key As String
    Private _expires_at As DateTime
    Private _created_at As DateTime
    Private _updated_at As DateTime

    ''' <summary>
    ''' Row-state flag. Clone copies it, but none of the database methods here read or write it, and
    ''' the constructor leaves it at the default Char value.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            _id = value
        End Set
    End Property
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal value As String)
            _user_id = value
        End Set
    End Property
    Public Property unique_key() As String
        Get
            Return _unique_key
        End Get
        Set(ByVal value As String)
            _unique_key = value
        End Set
    End Property
    Public Property expires_at() As DateTime
        Get
            Return _expires_at
        End Get
        Set(ByVal value As DateTime)
            _expires_at = value
        End Set
    End Property
    Public Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal value As DateTime)
            _created_at = value
        End Set
    End Property
    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal value As DateTime)
            _updated_at = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT in this class. The "s" prefix must match the alias after
    ''' the table name in those queries. The unprefixed names become the DataTable column names that
    ''' CargarFila looks up.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.user_id,s.unique_key,s.expires_at,s.created_at,s.updated_at"
        End Get
    End Property

    ''' <summary>
    ''' Empty strings and the 1900-01-01 date serve as the "no value" markers. CargarFila uses the
    ''' same markers for NULL columns, so a fresh object and a row full of NULLs look alike.
    ''' </summary>
    Public Sub New()
        id = ""
        user_id = ""
        unique_key = ""
        expires_at = CDate("1900-01-01 00:00:00")
        created_at = CDate("1900-01-01 00:00:00")
        updated_at = CDate("1900-01-01 00:00:00")
    End Sub

    ''' <summary>
    ''' Copies every field, including EstadoFila, into a new instance. All fields are strings, dates
    ''' or a Char, so changing the copy's properties does not affect the original.
    ''' </summary>
    Public Function Clone() As sf_guard_forgot_password
        Dim o As New sf_guard_forgot_password
        With o
            .id = Me.id
            .user_id = Me.user_id
            .unique_key = Me.unique_key
            .expires_at = Me.expires_at
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Loads every row of the table with no filter or ordering. The connection is not opened here;
    ''' DataAdapter.Fill opens a closed connection itself and closes it again afterwards. An empty
    ''' table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_forgot_password)
        Using cmd As New MySqlCommand()
            Dim L As New List(Of sf_guard_forgot_password)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s"
                .Connection = _Conexion
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                adapter.Fill(dt)
                CargarLista(dt, L)
            End With
            Return L
        End Using
    End Function
    ''' <summary>
    ''' Appends one mapped object per DataTable row to the given list. Rows are added in the order
    ''' the adapter returned them, and the list is not cleared first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_forgot_password))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_forgot_password
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one DataRow into O column by column. Each DBNull becomes the same empty-string or
    ''' 1900-01-01 marker the constructor uses. The row must contain every column named in CAMPOS,
    ''' or the indexer throws.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_forgot_password)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CStr(Fila("id"))
        Else
            O.id = ""
        End If
        If Fila("user_id") IsNot DBNull.Value Then
            O.user_id = CStr(Fila("user_id"))
        Else
            O.user_id = ""
        End If
        If Fila("unique_key") IsNot DBNull.Value Then
            O.unique_key = CStr(Fila("unique_key"))
        Else
            O.unique_key = ""
        End If
        ' The date is turned into text and parsed back, so the result depends on the current
        ' culture being able to read the text that ToString produced.
        If Fila("expires_at") IsNot DBNull.Value Then
            O.expires_at = DateTime.Parse(Fila("expires_at").ToString)
        Else
            O.expires_at = CDate("1900-01-01 00:00:00")
        End If
        If Fila("created_at") IsNot DBNull.Value Then
            O.created_at = DateTime.Parse(Fila("created_at").ToString)
        Else
            O.created_at = CDate("1900-01-01 00:00:00")
        End If
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = CDate("1900-01-01 00:00:00")
        End If
    End Sub
    ''' <summary>
    ''' Loads a single row by id into this instance. If no row matches, the object keeps whatever
    ''' values it already had, so the caller cannot tell from the object alone whether a row was
    ''' found. If more than one row matches, only the first is used.
    ''' </summary>
    Public Sub FillBysf_guard_forgot_password(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts this object as a new row and lets the database assign the id. That id is stored in
    ''' Me.id and returned. The connection is opened if needed and stays open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Transaction ownership: when the caller passes a transaction, this method only runs
            ' the command inside it. Commit and rollback are then left to the caller, so several
            ' writes can succeed or fail together.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' id is left out of the column list, so the new key comes from the database rather
                ' than from Me.id.
                cmd.CommandText = "INSERT INTO sf_guard_forgot_password (user_id,unique_key,expires_at,created_at,updated_at) VALUES (?user_id,?unique_key,?expires_at,?created_at,?updated_at)"

                ' user_id is always sent as given, so an empty string is stored as an empty
                ' string, not NULL.
                parameter = cmd.Parameters.Add("?user_id", MySqlDbType.String, 20)
                parameter.Value = Me.user_id
                parameter = cmd.Parameters.Add("?unique_key", MySqlDbType.VarChar, 255)
                ' An empty unique_key is written as NULL. This mirrors CargarFila, which reads
                ' NULL back as "".
                If Me.unique_key = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.unique_key
                End If
                parameter = cmd.Parameters.Add("?expires_at", MySqlDbType.DateTime, 0)
                ' The dates are sent unchanged, so an unset date is stored as 1900-01-01 rather
                ' than NULL.
                parameter.Value = Me.expires_at
                parameter = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.created_at
                parameter = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                ' Only a transaction begun here is rolled back. The error is rethrown as a plain
                ' Exception that carries just the message, so the original exception type and
                ' stack are not passed on.
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            ' LastInsertedId is read after the commit. For example, if the database assigned 17,
            ' Me.id becomes "17" and 17 is returned.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes every column of this object to the row whose id equals Me.id. The result is True
    ''' whenever no exception occurs, even if no row matched, because the affected-row count is not
    ''' examined.
    ''' </summary>
    Public Function [Update](ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE sf_guard_forgot_password SET user_id=?user_id,unique_key=?unique_key,expires_at=?expires_at,created_at=?created_at,updated_at=?updated_at WHERE id=?id"

                ' The key is bound as a string parameter, matching the String id property. An
                ' empty id matches no row, so the update then changes nothing.
                parameter = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                parameter.Value = Me.id
                parameter = cmd.Parameters.Add("?user_id", MySqlDbType.String, 20)
                parameter.Value = Me.user_id
                parameter = cmd.Parameters.Add("?unique_key", MySqlDbType.VarChar, 255)
                ' Same empty-to-NULL rule as Insert, so a read-modify-write round trip keeps a
                ' NULL unique_key as NULL.
                If Me.unique_key = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.unique_key
                End If
                parameter = cmd.Parameters.Add("?expires_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.expires_at
                parameter = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.created_at
                parameter = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert: inserts the row, or updates the existing row when the id (or another unique key)
    ''' already exists. All columns except id are overwritten in that case. The result is the id the
    ''' server reports as inserted, which can be zero.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' A single statement with ON DUPLICATE KEY UPDATE, so the existence check and the
                ' write happen together on the server instead of as a separate SELECT then
                ' INSERT/UPDATE.
                cmd.CommandText = "INSERT INTO sf_guard_forgot_password (id,user_id,unique_key,expires_at,created_at,updated_at) VALUES (?id,?user_id,?unique_key,?expires_at,?created_at,?updated_at)" &
                vbCrLf & " ON DUPLICATE KEY UPDATE user_id=?user_id,unique_key=?unique_key,expires_at=?expires_at,created_at=?created_at,updated_at=?updated_at"

                parameter = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                ' An empty id is sent as NULL. If the id column is AUTO_INCREMENT, MySQL then
                ' generates a new key and the statement acts as a plain insert.
                If Me.id = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.id
                End If
                parameter = cmd.Parameters.Add("?user_id", MySqlDbType.String, 20)
                parameter.Value = Me.user_id
                parameter = cmd.Parameters.Add("?unique_key", MySqlDbType.VarChar, 255)
                If Me.unique_key = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.unique_key
                End If
                parameter = cmd.Parameters.Add("?expires_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.expires_at
                parameter = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.created_at
                parameter = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            ' Only a positive LastInsertedId replaces Me.id. For example, an insert with id ""
            ' that receives 42 sets Me.id to "42", while an update of an existing id keeps Me.id
            ' if no positive id is reported.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId.ToString()
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row whose id equals Me.id. The object itself is left unchanged, and True is
    ''' returned whether or not a row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM sf_guard_forgot_password WHERE id=?id"

                parameter = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                parameter.Value = Me.id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            ' Reached only after a successful commit, or after successful execution inside a
            ' caller's transaction, since any failure leaves through the rethrow above.
            Return True
        End Using
    End Function
End Class

''' <summary>
''' One row of the sf_guard_group table. It follows the same pattern as sf_guard_forgot_password:
''' empty-string and 1900-01-01 markers, a shared column list, one row mapper, and transaction-aware
''' write methods.
''' </summary>
Public Class sf_guard_group
    Private _id As String
    Private _name As String
    Private _description As String
    Private _created_at As DateTime
    Private _updated_at As DateTime

    ''' <summary>
    ''' Row-state flag. Only Clone copies it; the database methods neither read nor set it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            _id = value
        End Set
    End Property
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Public Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal value As DateTime)
            _created_at = value
        End Set
    End Property
    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal value As DateTime)
            _updated_at = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Columns carry the "s" alias used in this class's FROM clauses. CargarFila reads the columns
    ''' back by their unprefixed names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.name,s.description,s.created_at,s.updated_at"
        End Get
    End Property

    ''' <summary>
    ''' Same markers as the other class. An object that is never loaded or set will insert NULL name
    ''' and description, because those two are written as NULL when empty.
    ''' </summary>
    Public Sub New()
        id = ""
        name = ""
        description = ""
        created_at = CDate("1900-01-01 00:00:00")
        updated_at = CDate("1900-01-01 00:00:00")
    End Sub

    ''' <summary>
    ''' Copies all fields, including EstadoFila, into an independent instance.
    ''' </summary>
    Public Function Clone() As sf_guard_group
        Dim o As New sf_guard_group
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
    ''' Fetches the whole sf_guard_group table. DataAdapter.Fill opens and closes the connection
    ''' itself when it is closed. No rows gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_group)
        Using cmd As New MySqlCommand()
            Dim L As New List(Of sf_guard_group)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group s"
                .Connection = _Conexion
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                adapter.Fill(dt)
                CargarLista(dt, L)
            End With
            Return L
        End Using
    End Function
    ''' <summary>
    ''' Maps each DataTable row to a new sf_guard_group and appends it, in the order the adapter
    ''' returned the rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_group))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_group
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills O from one DataRow, turning DBNull into "" for the text columns and into 1900-01-01
    ''' for the dates. A missing column throws instead of being defaulted.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_group)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CStr(Fila("id"))
        Else
            O.id = ""
        End If
        If Fila("name") IsNot DBNull.Value Then
            O.name = CStr(Fila("name"))
        Else
            O.name = ""
        End If
        If Fila("description") IsNot DBNull.Value Then
            O.description = CStr(Fila("description"))
        Else
            O.description = ""
        End If
        ' Dates go through ToString and DateTime.Parse, so parsing uses the current culture's date
        ' format.
        If Fila("created_at") IsNot DBNull.Value Then
            O.created_at = DateTime.Parse(Fila("created_at").ToString)
        Else
            O.created_at = CDate("1900-01-01 00:00:00")
        End If
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = CDate("1900-01-01 00:00:00")
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance from the row with the given id. If no row is found, the existing
    ''' property values stay as they were.
    ''' </summary>
    Public Sub FillBysf_guard_group(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim adapter As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts a new group and lets the database generate the id. That id is then written to Me.id
    ''' and returned. A connection found closed is opened and not closed again.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' A transaction supplied by the caller is used but never committed or rolled back
            ' here. Only a transaction started in this method is finished in this method.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO sf_guard_group (name,description,created_at,updated_at) VALUES (?name,?description,?created_at,?updated_at)"

                ' An empty name is stored as NULL. Any NOT NULL constraint on the column would
                ' then make the insert fail.
                parameter = cmd.Parameters.Add("?name", MySqlDbType.VarChar, 255)
                If Me.name = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.name
                End If
                ' description is bound as TEXT with no size limit. As with name, an empty value
                ' becomes NULL.
                parameter = cmd.Parameters.Add("?description", MySqlDbType.Text, 0)
                If Me.description = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.description
                End If
                parameter = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.created_at
                parameter = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                ' Rollback happens only for the locally started transaction. The rethrown
                ' Exception keeps just the original message.
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            ' The generated id is read after commit and stored as text. For example, 5 becomes
            ' "5".
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites name, description and both dates on the row matching Me.id. It returns True on
    ''' any run that does not throw, whether or not a row matched.
    ''' </summary>
    Public Function [Update](ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE sf_guard_group SET name=?name,description=?description,created_at=?created_at,updated_at=?updated_at WHERE id=?id"

                parameter = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                parameter.Value = Me.id
                parameter = cmd.Parameters.Add("?name", MySqlDbType.VarChar, 255)
                ' Empty text becomes NULL, matching the NULL-to-"" mapping in CargarFila, so an
                ' unchanged round trip preserves NULLs.
                If Me.name = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.name
                End If
                parameter = cmd.Parameters.Add("?description", MySqlDbType.Text, 0)
                If Me.description = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.description
                End If
                parameter = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.created_at
                parameter = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Insert-or-update keyed on id: a new id, or an empty one sent as NULL, inserts a row, and an
    ''' existing id updates name, description and dates in one statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' The ON DUPLICATE KEY UPDATE clause reuses the same named parameters, so each
                ' value is bound only once for both the insert and the update branch.
                cmd.CommandText = "INSERT INTO sf_guard_group (id,name,description,created_at,updated_at) VALUES (?id,?name,?description,?created_at,?updated_at)" &
                vbCrLf & " ON DUPLICATE KEY UPDATE name=?name,description=?description,created_at=?created_at,updated_at=?updated_at"

                parameter = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                ' An empty id is sent as NULL. With an AUTO_INCREMENT key this makes the server
                ' assign the next id instead of inserting an empty key.
                If Me.id = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.id
                End If
                parameter = cmd.Parameters.Add("?name", MySqlDbType.VarChar, 255)
                If Me.name = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.name
                End If
                parameter = cmd.Parameters.Add("?description", MySqlDbType.Text, 0)
                If Me.description = "" Then
                    parameter.Value = DBNull.Value
                Else
                    parameter.Value = Me.description
                End If
                parameter = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.created_at
                parameter = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                parameter.Value = Me.updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            ' Me.id changes only when the server reports a positive inserted id. For example,
            ' inserting with id "" and receiving 8 sets Me.id to "8", while a reported 0 leaves
            ' Me.id as it was.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId.ToString()
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes the group row whose id equals Me.id and returns True unless an exception occurs. It
    ''' does not check how many rows were removed, and it does not clear the object.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM sf_guard_group WHERE id=?id"

                parameter = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                parameter.Value = Me.id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message())
            End Try
            Return True
        End Using
    End Function
End Class

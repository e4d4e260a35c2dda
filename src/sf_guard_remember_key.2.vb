' Maps rows of the sf_guard_remember_key table to objects and writes them back through MySQL
' commands. Shared FillList reads every row using the CAMPOS column list and passes the resulting
' DataTable to CargarLista, which builds one object per row through CargarFila.
' FillBysf_guard_remember_key reuses CargarFila to load a single row into the current instance.
' Insert, Update, InsertUpdate and Delete act on the instance's own fields and share one pattern:
' open the connection if it is closed, join the caller's transaction or start their own, and
' commit or roll back only a transaction they started. Empty strings represent NULL text in both
' directions, and 1900-01-01 00:00:00 is what an unset or NULL date reads as.
Imports MySql.Data.MySqlClient

Public Class sf_guard_remember_key
    Private _id As String
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property
    Private _user_id As String
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal Value As String)
            _user_id = Value
        End Set
    End Property
    Private _remember_key As String
    Public Property remember_key() As String
        Get
            Return _remember_key
        End Get
        Set(ByVal Value As String)
            _remember_key = Value
        End Set
    End Property
    Private _ip_address As String
    Public Property ip_address() As String
        Get
            Return _ip_address
        End Get
        Set(ByVal Value As String)
            _ip_address = Value
        End Set
    End Property
    Private _created_at As DateTime
    Public Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal Value As DateTime)
            _created_at = Value
        End Set
    End Property
    Private _updated_at As DateTime
    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As DateTime)
            _updated_at = Value
        End Set
    End Property
    ''' <summary>
    ''' Row-state marker that no query reads or writes. Only Clone copies it, and New leaves it at
    ''' the default Char value.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Column list with the s alias, shared by both SELECT statements so that CargarFila finds
    ''' every column name it reads. Adding a column here also needs matching code in CargarFila and
    ''' in the write methods.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            CAMPOS = "s.id,s.user_id,s.remember_key,s.ip_address,s.created_at,s.updated_at"
        End Get
    End Property
    ''' <summary>
    ''' Sets every text field to an empty string and both dates to 1900-01-01 00:00:00, converted
    ''' implicitly from text. A new object therefore matches what CargarFila produces for an
    ''' all-NULL row.
    ''' </summary>
    Public Sub New()
        _id = ""
        _user_id = ""
        _remember_key = ""
        _ip_address = ""
        _created_at = "1900-01-01 00:00:00"
        _updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Copies each field, EstadoFila included. The copy shares no state with the original because
    ''' every field is a String, DateTime or Char.
    ''' </summary>
    Public Function Clone() As sf_guard_remember_key
        Dim _sf_guard_remember_key As New sf_guard_remember_key
        With _sf_guard_remember_key
            .id = Me.id
            .user_id = Me.user_id
            .remember_key = Me.remember_key
            .ip_address = Me.ip_address
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return _sf_guard_remember_key
    End Function
    ''' <summary>
    ''' Loads the whole table with no filter or ordering, and returns an empty list when the table
    ''' has no rows. The DataAdapter opens the connection for the fill if it is closed and closes it
    ''' again, so the caller need not open it.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_remember_key)
        Using _MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of sf_guard_remember_key)
            With _MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_remember_key s"
                .Connection = _Conexion
                Dim MySqlDataAdapter As New MySqlDataAdapter(_MySqlCommand)
                Dim Dt As New DataTable
                MySqlDataAdapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            FillList = Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the caller's list, in the order the DataTable holds them.
    ''' Lista must already exist.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_remember_key))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_remember_key
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies one row into O, turning NULL text columns into an empty string and NULL dates into
    ''' 1900-01-01 00:00:00. Non-null dates are formatted with ToString and read back with
    ''' DateTime.Parse, so both steps use the current culture. Non-null id and user_id values reach
    ''' their String properties through implicit conversion.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_remember_key)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = ""
        End If
        If Fila.Item("user_id") IsNot DBNull.Value Then
            O.user_id = Fila.Item("user_id")
        Else
            O.user_id = ""
        End If
        If Fila.Item("remember_key") IsNot DBNull.Value Then
            O.remember_key = Fila.Item("remember_key")
        Else
            O.remember_key = ""
        End If
        If Fila.Item("ip_address") IsNot DBNull.Value Then
            O.ip_address = Fila.Item("ip_address")
        Else
            O.ip_address = ""
        End If
        If Fila.Item("created_at") IsNot DBNull.Value Then
            O.created_at = DateTime.Parse(Fila.Item("created_at").ToString)
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila.Item("updated_at") IsNot DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila.Item("updated_at").ToString)
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If
    End Sub
    ''' <summary>
    ''' Loads the row whose id equals Id into this instance. When no row matches, every field keeps
    ''' its previous value, so a caller cannot tell a miss from a hit by the fields alone unless it
    ''' cleared them first.
    ''' </summary>
    Public Sub FillBysf_guard_remember_key(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _MySqlCommand = New MySqlCommand
            With _MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_remember_key s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim MySqlDataAdapter As New MySqlDataAdapter(_MySqlCommand)
                Dim Dt As New DataTable
                MySqlDataAdapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts the instance without its id, letting the table assign one, then stores that id in
    ''' _id and returns it. When _tran is Nothing, the method starts and commits its own transaction
    ''' and rolls it back on failure. With a caller's transaction it does neither and leaves the
    ''' commit to the caller. The connection is opened if closed and stays open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As New MySqlParameter
        Dim _MySqlTransaction As MySqlTransaction
        Using _MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _MySqlTransaction = _Conexion.BeginTransaction
            Else
                _MySqlTransaction = _tran
            End If
            _MySqlCommand.Transaction = _MySqlTransaction
            _MySqlCommand.Connection = _Conexion
            Try
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_remember_key (user_id,remember_key,ip_address,created_at,updated_at) VALUES (?user_id,?remember_key,?ip_address,?created_at,?updated_at)"

                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                ' Empty text is written as SQL NULL rather than as an empty string, mirroring
                ' CargarFila, which reads NULL back as empty.
                If _user_id = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _user_id
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If _remember_key = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _remember_key
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If _ip_address = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _ip_address
                End If
                ' Dates are always sent, so an object whose dates were never set stores 1900-01-01
                ' 00:00:00 rather than NULL.
                _MySqlParameter = _MySqlCommand.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = _created_at
                _MySqlParameter = _MySqlCommand.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = _updated_at

                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _MySqlTransaction.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MySqlTransaction.Rollback()
                End If
                ' Rethrows as a plain Exception carrying only the message. Callers cannot catch
                ' the original MySqlException type or see its stack trace.
                Throw New Exception(ex.Message)
            End Try
            _id = _MySqlCommand.LastInsertedId
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose id equals _id, using the same NULL mapping as
    ''' Insert. Returns True whenever no exception occurs, including when no row matched _id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _MySqlParameter As New MySqlParameter
        Dim _MySqlTransaction As MySqlTransaction
        Using _MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _MySqlTransaction = _Conexion.BeginTransaction
            Else
                _MySqlTransaction = _tran
            End If
            _MySqlCommand.Transaction = _MySqlTransaction
            _MySqlCommand.Connection = _Conexion
            Try
                _MySqlCommand.CommandText = "UPDATE sf_guard_remember_key SET user_id=?user_id,remember_key=?remember_key,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at WHERE id=?id"

                ' The key is passed unchanged, so an empty _id matches no row rather than being
                ' sent as NULL.
                _MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If _user_id = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _user_id
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If _remember_key = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _remember_key
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If _ip_address = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _ip_address
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = _created_at
                _MySqlParameter = _MySqlCommand.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = _updated_at
                _MySqlCommand.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MySqlTransaction.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MySqlTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upserts the instance: it inserts with its own id, or updates every other column when the key
    ''' already exists. An empty _id is sent as NULL, which lets the server choose the id when the
    ''' column generates one. The transaction and connection handling are the same as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _MySqlParameter As New MySqlParameter
        Dim _MySqlTransaction As MySqlTransaction
        Using _MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _MySqlTransaction = _Conexion.BeginTransaction
            Else
                _MySqlTransaction = _tran
            End If
            _MySqlCommand.Transaction = _MySqlTransaction
            _MySqlCommand.Connection = _Conexion
            Try
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_remember_key (id,user_id,remember_key,ip_address,created_at,updated_at) VALUES (?id,?user_id,?remember_key,?ip_address,?created_at,?updated_at)
 ON DUPLICATE KEY UPDATE user_id=?user_id,remember_key=?remember_key,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at"

                _MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySqlDbType.String, 20)
                If _id = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _id
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If _user_id = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _user_id
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If _remember_key = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _remember_key
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If _ip_address = "" Then
                    _MySqlParameter.Value = DBNull.Value
                Else
                    _MySqlParameter.Value = _ip_address
                End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = _created_at
                _MySqlParameter = _MySqlCommand.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                _MySqlParameter.Value = _updated_at
                _MySqlCommand.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _MySqlTransaction.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _MySqlTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' _id is overwritten only when the command reports a positive generated id. A zero
            ' value leaves the current id in place.
            If _MySqlCommand.LastInsertedId > 0 Then _id = _MySqlCommand.LastInsertedId
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose id equals _id under the same transaction rules as Insert. Returns True
    ''' even when no row matched, and leaves the instance's fields untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _MySqlParameter As New MySqlParameter
        Dim _MySqlTransaction As MySqlTransaction
        Using _MySqlCommand = New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                _MySqlTransaction = _Conexion.BeginTransaction
            Else
                _MySqlTransaction = _tran
            End If
            _MySqlCommand.Transaction = _MySqlTransaction
            _MySqlCommand.Connection = _Conexion
            Try
                _MySqlCommand.CommandText = "DELETE FROM sf_guard_remember_key WHERE id=?id"
                _MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _id
                _MySqlCommand.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MySqlTransaction.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MySqlTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class

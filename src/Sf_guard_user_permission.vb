''' <summary>
''' Maps rows of the sf_guard_user_permission table, each linking a user_id to a permission_id with
''' two timestamps, to objects and writes them back through MySQL commands. FillList reads every row
''' into a new list, while FillBysf_guard_user_permission refreshes one instance in place; both go
''' through CargarLista or CargarFila, which turn database nulls into empty strings or a 1900-01-01
''' date. Insert, Update, InsertUpdate and Delete share one pattern: open the connection if it is
''' closed, run inside the caller's transaction when one is passed or else in one of their own, and
''' rethrow any failure. The pair user_id and permission_id is what single-row reads, updates and
''' deletes match on.
''' </summary>
Public Class sf_guard_user_permission
   Public Property user_id() As String
   Public Property permission_id() As String
   Public Property created_at() As DateTime
   Public Property updated_at() As DateTime
   ''' <summary>
   ''' EstadoFila is neither set by the constructor nor loaded from the database, so it keeps Char's
   ''' default unless a caller sets it; only Clone carries it over.
   ''' </summary>
   Public Property EstadoFila() As Char

   ''' <summary>
   ''' Every column carries the alias s, so any query that uses this list must name the table as s.
   ''' </summary>
   Public Shared ReadOnly Property CAMPOS() As String
       Get
           Return "s.user_id,s.permission_id,s.created_at,s.updated_at"
       End Get
   End Property

   Public Sub New()
       Me.user_id = ""
       Me.permission_id = ""
       ' The string is converted to DateTime on assignment, giving 1900-01-01 midnight as the "no
       ' date" value that CargarFila also uses for null columns.
       Me.created_at = "1900-01-01 00:00:00"
       Me.updated_at = "1900-01-01 00:00:00"
   End Sub

   Public Function Clone() As sf_guard_user_permission
       Dim O As New sf_guard_user_permission

       O.user_id = Me.user_id
       O.permission_id = Me.permission_id
       O.created_at = Me.created_at
       O.updated_at = Me.updated_at
       O.EstadoFila = Me.EstadoFila
       Return O
   End Function

   ''' <summary>
   ''' The connection is not opened here; the data adapter's Fill opens a closed connection for the
   ''' read and closes it again. The query has no ORDER BY, so rows come back in whatever order the
   ''' server returns them.
   ''' </summary>
   Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_user_permission)
       Using comm As New MySql.Data.MySqlClient.MySqlCommand
           Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter
           Dim Dt As DataTable
           Dim Lista As New List(Of sf_guard_user_permission)

           comm.CommandText = "SELECT " + CAMPOS + " FROM sf_guard_user_permission s"
           comm.Connection = _Conexion
           Da.SelectCommand = comm
           Dt = New Data.DataTable
           Da.Fill(Dt)
           Call CargarLista(Dt, Lista)
           Return Lista
       End Using
   End Function

   ''' <summary>
   ''' Appends one object per row to the list passed in, keeping anything it already held; an empty
   ''' table leaves the list untouched.
   ''' </summary>
   Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user_permission))
       If Dt.Rows.Count > 0 Then
           For Each Fila As DataRow In Dt.Rows
               Dim E As New sf_guard_user_permission

               Call CargarFila(Fila, E)
               Lista.Add(E)
           Next
       End If
   End Sub

   ''' <summary>
   ''' After this runs, the loaded object never holds Nothing in its ids or dates. Dates are turned
   ''' into text and parsed back with DateTime.Parse, so the text is read under the current culture.
   ''' </summary>
   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_user_permission)
       If Fila.Item("user_id") IsNot DBNull.Value Then
           O.user_id = Fila.Item("user_id")
       Else
           O.user_id = ""
       End If
       If Fila.Item("permission_id") IsNot DBNull.Value Then
           O.permission_id = Fila.Item("permission_id")
       Else
           O.permission_id = ""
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
   ''' Loads the row named by this object's own user_id and permission_id, the pair that Update and
   ''' Delete match on; Id takes no part.
   ''' </summary>
   Public Sub FillBysf_guard_user_permission(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
       ' The caller must set user_id and permission_id first; when no row matches, the object is
       ' left exactly as it was, so a miss raises no error.
       Using comm As New MySql.Data.MySqlClient.MySqlCommand
           Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter
           Dim Dt As DataTable

           comm.CommandText = "SELECT " + CAMPOS + " FROM sf_guard_user_permission s WHERE user_id=?user_id AND permission_id=?permission_id"
           comm.Connection = _Conexion
           comm.Parameters.AddWithValue("user_id", Me.user_id)
           comm.Parameters.AddWithValue("permission_id", Me.permission_id)
           Da.SelectCommand = comm
           Dt = New DataTable
           Da.Fill(Dt)
           If Dt.Rows.Count > 0 Then
               Call CargarFila(Dt.Rows(0), Me)
           End If
       End Using
   End Sub

   Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
       Dim tran As MySql.Data.MySqlClient.MySqlTransaction


       Using comm As New MySql.Data.MySqlClient.MySqlCommand
           ' A closed connection is opened here and left open when the method ends.
           If _Conexion.State = ConnectionState.Closed Then
               _Conexion.Open()
           End If
           ' With no transaction passed in, the method creates, commits or rolls back its own;
           ' with one passed in, it only enlists the command and leaves commit and rollback to the
           ' caller, so several calls can succeed or fail together.
           If _tran Is Nothing Then
               tran = _Conexion.BeginTransaction
           Else
               tran = _tran
           End If
           comm.Transaction = tran
           comm.Connection = _Conexion
           Try
               comm.CommandText = "INSERT INTO sf_guard_user_permission (user_id,permission_id,created_at,updated_at) VALUES (?user_id,?permission_id,?created_at,?updated_at)"
               ' Both id parameters are declared as strings with a size of 20.
               comm.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.user_id
               comm.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id
               comm.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.created_at
               comm.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.updated_at


               comm.ExecuteNonQuery()
               If _tran Is Nothing Then
                   tran.Commit()
               End If

           Catch ex As Exception
               If _tran Is Nothing Then
                   tran.Rollback()
               End If
               ' Only the message survives, so callers see a plain Exception without the original
               ' type or inner exception.
               Throw New Exception(ex.Message)
           End Try
           ' Returns the value the command reports as its last inserted id, read after the commit.
           Insert = comm.LastInsertedId

       End Using
   End Function

   Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
       Dim tran As MySql.Data.MySqlClient.MySqlTransaction


       Using comm As New MySql.Data.MySqlClient.MySqlCommand
           If _Conexion.State = ConnectionState.Closed Then
               _Conexion.Open()
           End If
           If _tran Is Nothing Then
               tran = _Conexion.BeginTransaction
           Else
               tran = _tran
           End If
           comm.Transaction = tran
           comm.Connection = _Conexion

           Try
               ' Only the timestamps change; the two id columns select the row, so changing which
               ' user or permission a link names takes a Delete of the old row and an Insert of
               ' the new one.
               comm.CommandText = "UPDATE sf_guard_user_permission SET created_at=?created_at,updated_at=?updated_at WHERE user_id=?user_id AND permission_id=?permission_id"
               comm.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.user_id
               comm.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id
               comm.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.created_at
               comm.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.updated_at


               comm.ExecuteNonQuery()
               If _tran Is Nothing Then
                   tran.Commit()
               End If

           Catch ex As Exception
               If _tran Is Nothing Then
                   tran.Rollback()
               End If
               Throw New Exception(ex.Message)
           End Try
           ' True is returned whenever no exception occurs, including when no row matched and
           ' nothing changed.
           Update = True

       End Using
   End Function

   Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
       Dim tran As MySql.Data.MySqlClient.MySqlTransaction

       Using comm As New MySql.Data.MySqlClient.MySqlCommand
           If _Conexion.State = ConnectionState.Closed Then
               _Conexion.Open()
           End If
           If _tran Is Nothing Then
               tran = _Conexion.BeginTransaction
           Else
               tran = _tran
           End If
           comm.Transaction = tran
           comm.Connection = _Conexion
           Try
               ' When the new values collide with an existing primary or unique key, MySQL updates
               ' that row's timestamps instead of failing, so the same call serves both new and
               ' existing links.
               comm.CommandText = "INSERT INTO sf_guard_user_permission (user_id,permission_id,created_at,updated_at) VALUES (?user_id,?permission_id,?created_at,?updated_at)" & vbCrLf &
                               " ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"
               comm.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.user_id
               comm.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id
               comm.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.created_at
               comm.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.updated_at


               comm.ExecuteNonQuery()
               If _tran Is Nothing Then
                   tran.Commit()
               End If

           Catch ex As Exception
               If _tran Is Nothing Then
                   tran.Rollback()
               End If
               Throw New Exception(ex.Message)
           End Try
           If comm.LastInsertedId > 0 Then
               Me.user_id = comm.LastInsertedId
           End If
           InsertUpdate = comm.LastInsertedId

       End Using
   End Function

   Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
       Dim tran As MySql.Data.MySqlClient.MySqlTransaction

       Using comm As New MySql.Data.MySqlClient.MySqlCommand
           If _Conexion.State = ConnectionState.Closed Then
               _Conexion.Open()
           End If
           If _tran Is Nothing Then
               tran = _Conexion.BeginTransaction
           Else
               tran = _tran
           End If
           comm.Transaction = tran
           comm.Connection = _Conexion
           Try
               ' Removes the rows matching both ids; with an unmatched pair the statement still
               ' succeeds.
               comm.CommandText = "DELETE FROM sf_guard_user_permission WHERE user_id=?user_id AND permission_id=?permission_id"
               comm.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.user_id
               comm.Parameters.Add("?permission_id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = Me.permission_id

               comm.ExecuteNonQuery()
               If _tran Is Nothing Then
                   tran.Commit()
               End If

           Catch ex As Exception
               If _tran Is Nothing Then
                   tran.Rollback()
               End If
               Throw New Exception(ex.Message)
           End Try
           ' As in Update, True means only that no exception was raised, not that a row was
           ' removed.
           Delete = True
       End Using
   End Function
End Class

' Maps rows of the sf_guard_user_group table, keyed by the pair user_id and group_id, to objects
' and writes them back through MySQL commands. FillList reads every row using the CAMPOS column
' list, and CargarLista builds one object per row. CargarFila does the per-row copy, which
' FillBysf_guard_user_group also uses to reload the current instance. The lookup, Update and
' Delete find rows by both key fields, so those must be set before calling them. Every write
' method uses the caller's transaction if one is given; otherwise it starts, commits or rolls back
' its own.
Imports MySql.Data.MySqlClient

Public Class sf_guard_user_group
    Private _user_id As String
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal Value As String)
            _user_id = Value
        End Set
    End Property
    Private _group_id As String
    Public Property group_id() As String
        Get
            Return _group_id
        End Get
        Set(ByVal Value As String)
            _group_id = Value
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
    ''' Column list with the s alias, used by both SELECT statements. Each name must match a column
    ''' that CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            CAMPOS = "s.user_id,s.group_id,s.created_at,s.updated_at"
        End Get
    End Property
    ''' <summary>
    ''' Sets both keys to empty strings and both dates to 1900-01-01 00:00:00, the same values
    ''' CargarFila gives NULL columns. A new object and an all-NULL row therefore look alike.
    ''' </summary>
    Public Sub New()
        _user_id = ""
        _group_id = ""
        _created_at = "1900-01-01 00:00:00"
        _updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Copies all five fields into a new object. The copy is independent because every field is a
    ''' String, DateTime or Char.
    ''' </summary>
    Public Function Clone() As sf_guard_user_group
        Dim _sf_guard_user_group As New sf_guard_user_group
        With _sf_guard_user_group
            .user_id = Me.user_id
            .group_id = Me.group_id
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return _sf_guard_user_group
    End Function
    ''' <summary>
    ''' Returns every row of the table, unfiltered and unordered, or an empty list. The DataAdapter
    ''' opens and closes the connection itself when it arrives closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_user_group)
        Using _MySqlCommand = New MySqlCommand
            Dim Lista As New List(Of sf_guard_user_group)
            With _MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user_group s"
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
    ''' Adds one object per DataTable row to the caller's existing list, in table order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user_group))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_user_group
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Turns NULL keys into an empty string and NULL dates into 1900-01-01 00:00:00. Non-null dates
    ''' are formatted to text and parsed back with DateTime.Parse.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_user_group)
        If Fila.Item("user_id") IsNot DBNull.Value Then
            O.user_id = Fila.Item("user_id")
        Else
            O.user_id = ""
        End If
        If Fila.Item("group_id") IsNot DBNull.Value Then
            O.group_id = Fila.Item("group_id")
        Else
            O.group_id = ""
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
    ''' Looks the row up by the instance's current user_id and group_id, which must be set
    ''' beforehand. With no match the fields are left as they were, and with a match the row's
    ''' values overwrite them.
    ''' </summary>
    Public Sub FillBysf_guard_user_group(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using _MySqlCommand = New MySqlCommand
            With _MySqlCommand
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user_group s WHERE user_id=?user_id AND group_id=?group_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?user_id", _user_id)
                .Parameters.AddWithValue("?group_id", _group_id)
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
    ''' Inserts the pair with its timestamps, inside the caller's transaction or one of its own.
    ''' Unlike the remember-key insert, empty keys are sent as empty strings, not NULL. Returns
    ''' LastInsertedId narrowed to Integer and does not store it.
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
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_user_group (user_id,group_id,created_at,updated_at) VALUES (?user_id,?group_id,?created_at,?updated_at)"

                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _user_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?group_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _group_id
                ' Dates are always sent, so unset dates are stored as 1900-01-01 00:00:00.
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
                ' Only the message survives: the original exception type and stack trace are
                ' dropped before the error reaches the caller.
                Throw New Exception(ex.Message)
            End Try
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Changes only the two timestamps of the row matching both key fields and never the pair
    ''' itself. Returns True even if no row matched.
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
                _MySqlCommand.CommandText = "UPDATE sf_guard_user_group SET created_at=?created_at,updated_at=?updated_at WHERE user_id=?user_id AND group_id=?group_id"

                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _user_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?group_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _group_id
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
    ''' Inserts the pair, or, when the key already exists, refreshes only its two timestamps and
    ''' leaves the pair untouched. The transaction and connection handling are the same as in
    ''' Insert.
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
                _MySqlCommand.CommandText = "INSERT INTO sf_guard_user_group (user_id,group_id,created_at,updated_at) VALUES (?user_id,?group_id,?created_at,?updated_at)
 ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"

                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _user_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?group_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _group_id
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
            ' user_id is overwritten only when the command reports a positive generated id.
            If _MySqlCommand.LastInsertedId > 0 Then _user_id = _MySqlCommand.LastInsertedId
            Return _MySqlCommand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row matching both key fields under the same transaction rules as Insert. Returns
    ''' True whether or not a row was deleted.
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
                _MySqlCommand.CommandText = "DELETE FROM sf_guard_user_group WHERE user_id=?user_id AND group_id=?group_id"
                _MySqlParameter = _MySqlCommand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _user_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?group_id", MySqlDbType.String, 20)
                _MySqlParameter.Value = _group_id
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

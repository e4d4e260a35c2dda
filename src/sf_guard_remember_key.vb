' Maps rows of the sf_guard_remember_key MySQL table to objects and writes them back. Reads go
' through a MySqlDataAdapter into a DataTable. CargarFila then turns each row into fields,
' replacing NULL with an empty string or the 1900-01-01 placeholder date. The write methods send
' empty strings back as NULL, so a blank field round-trips as NULL. Insert, Update, InsertUpdate
' and Delete share one pattern: open the connection if it is closed, join the caller's transaction
' or start their own, and commit or roll back only a transaction they started; the connection is
' never closed here, so the caller owns its lifetime.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Partial Public Class sf_guard_remember_key

    Private _id As String
    Private _user_id As String
    Private _remember_key As String
    Private _ip_address As String
    Private _created_at As Date
    Private _updated_at As Date
    ''' <summary>
    ''' Held only in memory: no query reads or writes it, the constructor leaves it at the Char
    ''' default, and Clone is the only method that copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal Value As String)
            _user_id = Value
        End Set
    End Property
    Public Property remember_key() As String
        Get
            Return _remember_key
        End Get
        Set(ByVal Value As String)
            _remember_key = Value
        End Set
    End Property
    Public Property ip_address() As String
        Get
            Return _ip_address
        End Get
        Set(ByVal Value As String)
            _ip_address = Value
        End Set
    End Property
    Public Property created_at() As Date
        Get
            Return _created_at
        End Get
        Set(ByVal Value As Date)
            _created_at = Value
        End Set
    End Property
    Public Property updated_at() As Date
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As Date)
            _updated_at = Value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT in this class. The s. prefix works only because each
    ''' query aliases the table as s, and the names must match the keys CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.user_id,s.remember_key,s.ip_address,s.created_at,s.updated_at"
        End Get
    End Property

    ''' <summary>
    ''' Starts every field at the values CargarFila uses for NULL columns, so a fresh object and a
    ''' loaded all-NULL row look alike. The date strings rely on Visual Basic's implicit
    ''' string-to-Date conversion.
    ''' </summary>
    Public Sub New()
        id = ""
        user_id = ""
        remember_key = ""
        ip_address = ""
        created_at = "1900-01-01 00:00:00"
        updated_at = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Copies field by field, EstadoFila included; strings and dates are immutable, so changing the
    ''' clone never affects this object.
    ''' </summary>
    Public Function Clone() As sf_guard_remember_key
        Dim _O As New sf_guard_remember_key
        _O.id = id
        _O.user_id = user_id
        _O.remember_key = remember_key
        _O.ip_address = ip_address
        _O.created_at = created_at
        _O.updated_at = updated_at
        _O.EstadoFila = EstadoFila
        Return _O
    End Function

    ''' <summary>
    ''' Loads every row of the table with no filter or ordering. MySqlDataAdapter.Fill opens the
    ''' connection if it is closed and closes it again afterwards, so this works on a connection
    ''' that was never opened.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_remember_key)
        Dim _Lista As New List(Of sf_guard_remember_key)
        Using _comando As New MySqlCommand
            _comando.CommandText = "SELECT " + CAMPOS + " FROM sf_guard_remember_key s"
            _comando.Connection = _Conexion

            Dim _Da As New MySqlDataAdapter(_comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the caller's list; an empty table leaves the list as it
    ''' was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_remember_key))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _O As New sf_guard_remember_key()
                CargarFila(Fila, _O)
                Lista.Add(_O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one row into an existing object, column by column. Each NULL becomes the
    ''' constructor's default (empty string or 1900-01-01), so callers test for blank values rather
    ''' than DBNull. Dates are converted with ToString and then Date.Parse, so they pass through the
    ''' current culture's text form.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_remember_key)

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
        If Fila("remember_key") IsNot DBNull.Value Then
            O.remember_key = CStr(Fila("remember_key"))
        Else
            O.remember_key = ""
        End If
        If Fila("ip_address") IsNot DBNull.Value Then
            O.ip_address = CStr(Fila("ip_address"))
        Else
            O.ip_address = ""
        End If
        If Fila("created_at") IsNot DBNull.Value Then
            O.created_at = Date.Parse(Fila("created_at").ToString())
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = Date.Parse(Fila("updated_at").ToString())
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If
    End Sub

    ''' <summary>
    ''' Fills this object from the first row whose id equals Id. If none matches, every field keeps
    ''' its current value, so a caller that must detect a miss should clear id first and check it
    ''' afterwards.
    ''' </summary>
    Public Sub FillBysf_guard_remember_key(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _comando As New MySqlCommand
            _comando.CommandText = "SELECT " + CAMPOS + " FROM sf_guard_remember_key s WHERE id=?id"
            _comando.Connection = _Conexion
            _comando.Parameters.AddWithValue("id", Id)
            Dim _Da As New MySqlDataAdapter(_comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts without an id so the server supplies the key, then reads that key back. With no
    ''' transaction passed, the method starts its own, commits it, and rolls it back on failure;
    ''' with one passed, commit and rollback are left to the caller. Empty user_id, remember_key or
    ''' ip_address go out as NULL. Example: if the server assigns 42, id becomes "42" and 42 is
    ''' returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter
        Using _Comando As New MySqlCommand
            ' Opened here because BeginTransaction needs an open connection; it stays open when
            ' the method returns.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            _Comando.Transaction = Tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO sf_guard_remember_key (user_id,remember_key,ip_address,created_at,updated_at) VALUES (?user_id,?remember_key,?ip_address,?created_at,?updated_at)"
                _Param = _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If user_id = "" Then _Param.Value = DBNull.Value Else _Param.Value = user_id
                _Param = _Comando.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If remember_key = "" Then _Param.Value = DBNull.Value Else _Param.Value = remember_key
                _Param = _Comando.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If ip_address = "" Then _Param.Value = DBNull.Value Else _Param.Value = ip_address
                _Param = _Comando.Parameters.Add("?created_at", MySqlDbType.Datetime, 0)
                _Param.Value = created_at
                _Param = _Comando.Parameters.Add("?updated_at", MySqlDbType.Datetime, 0)
                _Param.Value = updated_at

                _Comando.ExecuteNonQuery()
                ' Commits only a transaction this method started; a caller-supplied one stays open
                ' for further statements.
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Read after the commit from this same command, which still holds the generated key of
            ' its insert; the number is stored in id as text.
            id = _Comando.LastInsertedId()
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column except id in the row whose id matches this object's id, with the
    ''' same empty-to-NULL mapping as Insert. Returns True whenever no exception is thrown,
    ''' including when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            _Comando.Transaction = Tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE sf_guard_remember_key SET user_id=?user_id,remember_key=?remember_key,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                _Param = _Comando.Parameters.Add("?id", MySqlDbType.String, 20)
                _Param.Value = id
                _Param = _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If user_id = "" Then _Param.Value = DBNull.Value Else _Param.Value = user_id
                _Param = _Comando.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If remember_key = "" Then _Param.Value = DBNull.Value Else _Param.Value = remember_key
                _Param = _Comando.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If ip_address = "" Then _Param.Value = DBNull.Value Else _Param.Value = ip_address
                _Param = _Comando.Parameters.Add("?created_at", MySqlDbType.Datetime, 0)
                _Param.Value = created_at
                _Param = _Comando.Parameters.Add("?updated_at", MySqlDbType.Datetime, 0)
                _Param.Value = updated_at

                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert that also sends id: when the insert collides with an existing key, ON DUPLICATE KEY
    ''' UPDATE overwrites the other columns instead of failing. An empty id is sent as NULL.
    ''' Transaction handling matches Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Param As New MySqlParameter
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            _Comando.Transaction = Tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO sf_guard_remember_key (id,user_id,remember_key,ip_address,created_at,updated_at) VALUES (?id,?user_id,?remember_key,?ip_address,?created_at,?updated_at)
 ON DUPLICATE KEY UPDATE user_id=?user_id,remember_key=?remember_key,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at"
                _Param = _Comando.Parameters.Add("?id", MySqlDbType.String, 20)
                If id = "" Then _Param.Value = DBNull.Value Else _Param.Value = id
                _Param = _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If user_id = "" Then _Param.Value = DBNull.Value Else _Param.Value = user_id
                _Param = _Comando.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If remember_key = "" Then _Param.Value = DBNull.Value Else _Param.Value = remember_key
                _Param = _Comando.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If ip_address = "" Then _Param.Value = DBNull.Value Else _Param.Value = ip_address
                _Param = _Comando.Parameters.Add("?created_at", MySqlDbType.Datetime, 0)
                _Param.Value = created_at
                _Param = _Comando.Parameters.Add("?updated_at", MySqlDbType.Datetime, 0)
                _Param.Value = updated_at

                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' When only the update branch runs, the driver reports zero as the generated key; this
            ' check keeps the existing id in that case instead of overwriting it with 0.
            If _Comando.LastInsertedId > 0 Then
                id = _Comando.LastInsertedId()
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching this object's id; the object keeps its values, and True is returned
    ''' even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Param As New MySqlParameter
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim Tran As MySqlTransaction
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            _Comando.Transaction = Tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM sf_guard_remember_key WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.String, 20).Value = id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class

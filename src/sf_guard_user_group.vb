' Maps the sf_guard_user_group link table, whose rows pair a user_id with a group_id, to objects
' and back. There is no separate id: FillBysf_guard_user_group, Update and Delete all find the row
' by the user_id and group_id pair, so both fields must be set before any of them is called. Reads
' use a MySqlDataAdapter and CargarFila, which map NULL to empty strings and to the 1900-01-01
' placeholder date. Writes open the connection if it is closed, join the caller's transaction or
' run their own, and never close the connection. Unlike sf_guard_remember_key, these writes send
' empty strings as they are rather than as NULL.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Partial Public Class sf_guard_user_group

    Private _user_id As String
    Private _group_id As String
    Private _created_at As Date
    Private _updated_at As Date
    ''' <summary>
    ''' Kept only in memory, as in sf_guard_remember_key: no query here reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal Value As String)
            _user_id = Value
        End Set
    End Property
    Public Property group_id() As String
        Get
            Return _group_id
        End Get
        Set(ByVal Value As String)
            _group_id = Value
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
    ''' Columns for every SELECT in this class, prefixed with the s alias each query gives the
    ''' table; the names must match the keys CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.user_id,s.group_id,s.created_at,s.updated_at"
        End Get
    End Property

    ''' <summary>
    ''' Defaults match what CargarFila assigns for NULL columns; the dates depend on implicit
    ''' string-to-Date conversion.
    ''' </summary>
    Public Sub New()
        user_id = ""
        group_id = ""
        created_at = "1900-01-01 00:00:00"
        updated_at = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Field-by-field copy, EstadoFila included; both key fields are copied too, so the clone
    ''' addresses the same row as this object.
    ''' </summary>
    Public Function Clone() As sf_guard_user_group
        Dim _O As New sf_guard_user_group
        _O.user_id = user_id
        _O.group_id = group_id
        _O.created_at = created_at
        _O.updated_at = updated_at
        _O.EstadoFila = EstadoFila
        Return _O
    End Function

    ''' <summary>
    ''' Returns every link in the table, unfiltered; Fill opens the connection itself if it is
    ''' closed and closes it afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user_group)
        Dim _Lista As New List(Of sf_guard_user_group)
        Using _comando As New MySqlCommand
            _comando.CommandText = "SELECT " + CAMPOS + " FROM sf_guard_user_group s"
            _comando.Connection = _Conexion

            Dim _Da As New MySqlDataAdapter(_comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            CargarLista(Dt, _Lista)
            Return _Lista
        End Using
    End Function
    ''' <summary>
    ''' Adds one object per row to the caller's list; nothing is added for an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user_group))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _O As New sf_guard_user_group()
                CargarFila(Fila, _O)
                Lista.Add(_O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Converts one row into the given object. NULL keys become empty strings and NULL dates become
    ''' the 1900-01-01 placeholder, while non-null dates go through ToString and Date.Parse in the
    ''' current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_user_group)

        If Fila("user_id") IsNot DBNull.Value Then
            O.user_id = CStr(Fila("user_id"))
        Else
            O.user_id = ""
        End If
        If Fila("group_id") IsNot DBNull.Value Then
            O.group_id = CStr(Fila("group_id"))
        Else
            O.group_id = ""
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
    ''' Loads the link named by this object's own user_id and group_id, the pair that Update and
    ''' Delete match on; Id takes no part. If no row is returned, the current field values are left
    ''' as they are.
    ''' </summary>
    Public Sub FillBysf_guard_user_group(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _comando As New MySqlCommand
            ' An empty field is compared as an empty string, and in SQL that never equals NULL, so
            ' a row stored with NULL keys is not found this way. Only the first returned row is
            ' used.
            _comando.CommandText = "SELECT " + CAMPOS + " FROM sf_guard_user_group s WHERE user_id=?user_id AND group_id=?group_id"
            _comando.Connection = _Conexion
            _comando.Parameters.AddWithValue("user_id", user_id)
            _comando.Parameters.AddWithValue("group_id", group_id)
            Dim _Da As New MySqlDataAdapter(_comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Inserts the link with both key fields taken from the object, so nothing is derived from a
    ''' generated key and no field changes afterwards. Commit and rollback happen only for a
    ''' transaction started here, as in the other writes.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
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
                _Comando.CommandText = "INSERT INTO sf_guard_user_group (user_id,group_id,created_at,updated_at) VALUES (?user_id,?group_id,?created_at,?updated_at)"
                _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20).Value = user_id
                _Comando.Parameters.Add("?group_id", MySqlDbType.String, 20).Value = group_id
                _Comando.Parameters.Add("?created_at", MySqlDbType.Datetime, 0).Value = created_at
                _Comando.Parameters.Add("?updated_at", MySqlDbType.Datetime, 0).Value = updated_at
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
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Only the two timestamps can change, because the pair is what identifies the row; moving a
    ''' link to another user or group means deleting the old pair and inserting the new one. Returns
    ''' True unless an exception is thrown, even when no row matched.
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
                _Comando.CommandText = "UPDATE sf_guard_user_group SET created_at=?created_at,updated_at=?updated_at WHERE user_id=?user_id AND group_id=?group_id"
                _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20).Value = user_id
                _Comando.Parameters.Add("?group_id", MySqlDbType.String, 20).Value = group_id
                _Comando.Parameters.Add("?created_at", MySqlDbType.Datetime, 0).Value = created_at
                _Comando.Parameters.Add("?updated_at", MySqlDbType.Datetime, 0).Value = updated_at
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
    ''' Upsert on the pair: a new pair is inserted, and if the insert collides with a unique key,
    ''' only the timestamps are replaced. Transaction handling matches Insert.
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
                _Comando.CommandText = "INSERT INTO sf_guard_user_group (user_id,group_id,created_at,updated_at) VALUES (?user_id,?group_id,?created_at,?updated_at)
 ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"
                _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20).Value = user_id
                _Comando.Parameters.Add("?group_id", MySqlDbType.String, 20).Value = group_id
                _Comando.Parameters.Add("?created_at", MySqlDbType.Datetime, 0).Value = created_at
                _Comando.Parameters.Add("?updated_at", MySqlDbType.Datetime, 0).Value = updated_at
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
            If _Comando.LastInsertedId > 0 Then
                user_id = _Comando.LastInsertedId()
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes the link for this object's pair; with empty fields it targets rows whose keys are
    ''' empty strings. True is returned even if nothing matched.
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
                _Comando.CommandText = "DELETE FROM sf_guard_user_group WHERE user_id=?user_id AND group_id=?group_id"
                _Comando.Parameters.Add("?user_id", MySqlDbType.String, 20).Value = user_id
                _Comando.Parameters.Add("?group_id", MySqlDbType.String, 20).Value = group_id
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

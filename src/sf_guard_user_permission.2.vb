' Maps rows of the sf_guard_user_permission MySQL table to in-memory objects and writes them back.
' The read methods run a SELECT over the shared CAMPOS column list, fill a DataTable through a
' MySqlDataAdapter, then pass rows through CargarLista and CargarFila, which replace NULLs with
' empty strings or the 1900-01-01 date. The write methods all follow one pattern: open the
' connection if it is closed, use the caller's transaction or start their own, bind typed
' parameters, execute, and commit or roll back only a transaction they started. A row is
' identified by the pair user_id and permission_id.
Imports MySql.Data.MySqlClient

Public Class sf_guard_user_permission

#Region "Variables"
    Private _user_id As String = ""
    Private _permission_id As String = ""
    ''' <summary>
    ''' Midnight on 1900-01-01 is the starting value for both timestamps, and CargarFila assigns the
    ''' same value when the column is NULL. An object that was never loaded and an object loaded
    ''' from a NULL column therefore hold the same date.
    ''' </summary>
    Private _created_at As Date = "1900-01-01 00:00:00"
    Private _updated_at As Date = "1900-01-01 00:00:00"
    ''' <summary>
    ''' The SQL in this class never reads or writes this field, and only Clone copies it. Until a
    ''' caller assigns it, it holds the default Char value.
    ''' </summary>
    Private _EstadoFila As Char
#End Region

#Region "Propiedades"
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal Value As String)
            _user_id = Value
        End Set
    End Property

    Public Property permission_id() As String
        Get
            Return _permission_id
        End Get
        Set(ByVal Value As String)
            _permission_id = Value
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

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' Each column carries the alias s, so any query built from this list must alias the table as
    ''' s, as the SELECTs below do.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.user_id,s.permission_id,s.created_at,s.updated_at"
        End Get
    End Property

#End Region

#Region "Constructor de la clase"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Copies the fields one by one. The strings are immutable and Date is a value type, so
    ''' changing the copy afterwards does not affect the source.
    ''' </summary>
    Public Function Clone() As sf_guard_user_permission
        Dim Copia As sf_guard_user_permission = New sf_guard_user_permission

        With Copia
            .user_id = user_id
            .permission_id = permission_id
            .created_at = created_at
            .updated_at = updated_at
            .EstadoFila = EstadoFila

        End With

        Return Copia
    End Function


#End Region

#Region "Metododos Públicos"

    ''' <summary>
    ''' Reads the whole table with no filter, so the list grows with the table. If the table has no
    ''' rows, the result is an empty list, not Nothing. The adapter's Fill opens a closed connection
    ''' itself and closes it again afterwards.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user_permission)
        Using Comando As MySqlCommand = New MySqlCommand
            Dim Lista As List(Of sf_guard_user_permission) = New List(Of sf_guard_user_permission)
            With Comando
                .CommandText = "SELECT " & sf_guard_user_permission.CAMPOS & " FROM sf_guard_user_permission s"

                .Connection = _Conexion
                Dim Da As MySqlDataAdapter = New MySqlDataAdapter(Comando)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)

                ' Fill runs before this call, so every row is already in memory when it is
                ' converted.
                CargarLista(Dt, Lista)

            End With
            Return Lista
        End Using
    End Function

    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user_permission))

        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                ' Each row gets a new instance, so no two list entries share state.
                Dim O As New sf_guard_user_permission
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If

    End Sub


    ''' <summary>
    ''' Each column is checked for DBNull before it is assigned, because assigning DBNull to a
    ''' String or Date property would throw. EstadoFila is left as it was, so loading into an
    ''' existing instance keeps its previous row state.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_user_permission)
        If Fila("user_id") IsNot DBNull.Value Then
            O.user_id = Fila("user_id")
        Else
            O.user_id = ""
        End If
        If Fila("permission_id") IsNot DBNull.Value Then
            O.permission_id = Fila("permission_id")
        Else
            O.permission_id = ""
        End If
        If Fila("created_at") IsNot DBNull.Value Then
            ' The value goes through ToString before Date.Parse, so the round trip depends on
            ' Date.Parse reading back the text that the current culture produced.
            O.created_at = Date.Parse(Fila("created_at").ToString)
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = Date.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If
    End Sub
    ''' <summary>
    ''' The WHERE clause is built from the user_id and permission_id already on this instance, so
    ''' set both before calling. If no row matches, the instance is left unchanged. If a row
    ''' matches, all four columns from the first row overwrite the current values.
    ''' </summary>
    Public Sub FillBysf_guard_user_permission(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)

        Using Comando As MySqlCommand = New MySqlCommand
            With Comando
                .CommandText = "SELECT " & sf_guard_user_permission.CAMPOS & " FROM sf_guard_user_permission s WHERE user_id=?user_id AND permission_id=?permission_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?user_id", user_id)
                .Parameters.AddWithValue("?permission_id", permission_id)
                Dim Da As MySqlDataAdapter = New MySqlDataAdapter(Comando)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts the current field values and returns the LastInsertedId the command reports. When
    ''' _tran is Nothing, the method owns the transaction and commits it. When a transaction is
    ''' passed in, committing it is left to the caller, so several calls can succeed or fail
    ''' together.
    ''' </summary>
    Overloads Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _param As MySqlParameter = New MySqlParameter
        Dim _miTransaction As MySqlTransaction
        Using _comand As New MySqlCommand


            ' BeginTransaction needs an open connection, so a closed one is opened here. It is not
            ' closed again, so the connection stays open after the call.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _miTransaction = _Conexion.BeginTransaction
            Else
                _miTransaction = _tran
            End If

            _comand.Transaction = _miTransaction
            _comand.Connection = _Conexion

            Try
                _comand.CommandText = "INSERT INTO sf_guard_user_permission (user_id,permission_id,created_at,updated_at) VALUES (?user_id,?permission_id,?created_at,?updated_at)"
                ' The key columns are bound as strings with size 20, and the timestamps as
                ' DateTime. Binding by parameter keeps the values out of the SQL text.
                _param = _comand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _param.Value = user_id
                _param = _comand.Parameters.Add("?permission_id", MySqlDbType.String, 20)
                _param.Value = permission_id
                _param = _comand.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                _param.Value = created_at
                _param = _comand.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                _param.Value = updated_at
                _comand.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _miTransaction.Commit()
                End If
            Catch ex As Exception
                ' Rolls back only a transaction this method started. A caller's transaction is
                ' left for the caller to roll back. The exception is then raised again with the
                ' original message.
                If _tran Is Nothing Then
                    _miTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return _comand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Only the two timestamps are changed. The key pair appears only in the WHERE clause, so this
    ''' method cannot move a row to a different user or permission. It returns True whenever no
    ''' exception occurs, including when no row matched, because the affected-row count is not
    ''' checked.
    ''' </summary>
    Overloads Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _param As MySqlParameter = New MySqlParameter
        Dim _miTransaction As MySqlTransaction
        Using _comand As New MySqlCommand


            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _miTransaction = _Conexion.BeginTransaction
            Else
                _miTransaction = _tran
            End If

            _comand.Transaction = _miTransaction
            _comand.Connection = _Conexion

            Try
                _comand.CommandText = "UPDATE sf_guard_user_permission SET created_at=?created_at,updated_at=?updated_at WHERE user_id=?user_id AND permission_id=?permission_id"
                _param = _comand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _param.Value = user_id
                _param = _comand.Parameters.Add("?permission_id", MySqlDbType.String, 20)
                _param.Value = permission_id
                _param = _comand.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                _param.Value = created_at
                _param = _comand.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                _param.Value = updated_at
                _comand.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _miTransaction.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row. If the insert collides with an existing unique or primary key, the ON
    ''' DUPLICATE KEY clause overwrites the timestamps instead. The same ?created_at and ?updated_at
    ''' parameters feed both the VALUES list and the update clause. Transaction ownership, commit
    ''' and rollback follow the same rules as Insert.
    ''' </summary>
    Overloads Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim _param As MySqlParameter = New MySqlParameter
        Dim _miTransaction As MySqlTransaction
        Using _comand As New MySqlCommand


            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _miTransaction = _Conexion.BeginTransaction
            Else
                _miTransaction = _tran
            End If

            _comand.Transaction = _miTransaction
            _comand.Connection = _Conexion

            Try
                ' vbCrLf only separates the two clauses of the statement and does not change the
                ' SQL's meaning.
                _comand.CommandText = "INSERT INTO sf_guard_user_permission (user_id,permission_id,created_at,updated_at) VALUES (?user_id,?permission_id,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"
                _param = _comand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _param.Value = user_id
                _param = _comand.Parameters.Add("?permission_id", MySqlDbType.String, 20)
                _param.Value = permission_id
                _param = _comand.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                _param.Value = created_at
                _param = _comand.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                _param.Value = updated_at
                _comand.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _miTransaction.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            If _comand.LastInsertedId > 0 Then user_id = _comand.LastInsertedId
            Return _comand.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Removes the row that matches both key columns. As with Update, it returns True even when no
    ''' row matched, so a missing row is not reported as an error.
    ''' </summary>
    Overloads Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim _param As MySqlParameter = New MySqlParameter
        Dim _miTransaction As MySqlTransaction
        Using _comand As New MySqlCommand


            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                _miTransaction = _Conexion.BeginTransaction
            Else
                _miTransaction = _tran
            End If

            _comand.Transaction = _miTransaction
            _comand.Connection = _Conexion

            Try
                ' Both columns are needed in the WHERE clause. Filtering on user_id alone would
                ' delete every permission held by that user.
                _comand.CommandText = "DELETE FROM sf_guard_user_permission WHERE user_id=?user_id AND permission_id=?permission_id"
                _param = _comand.Parameters.Add("?user_id", MySqlDbType.String, 20)
                _param.Value = user_id
                _param = _comand.Parameters.Add("?permission_id", MySqlDbType.String, 20)
                _param.Value = permission_id
                _comand.ExecuteNonQuery()
                ' Commits only a transaction this method started. A caller's transaction stays
                ' open so that more statements can be added before the caller commits.
                If _tran Is Nothing Then
                    _miTransaction.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _miTransaction.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region

End Class

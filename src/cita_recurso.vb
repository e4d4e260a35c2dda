' Maps rows of the cita_recurso table, each pairing a cita_id with a recurso_id, to objects and
' writes them back through MySQL commands. The shared FillList methods build a SELECT from CAMPOS
' and fill a DataTable. They pass it to CargarLista, which creates one object per row and copies
' the columns in through CargarFila. Insert, Update, InsertUpdate and Delete use the caller's
' transaction when one is passed and leave commit or rollback to the caller. Otherwise they start
' their own transaction and finish it themselves. The Cita and Recurso properties load their
' related objects lazily through the session's shared connection.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class cita_recurso

    Public Property cita_id As Int32

    Public Property recurso_id As Int32

    ''' <summary>
    ''' No query in this class reads or writes this value; Clone is the only place it is copied.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Cache for Cita. Once built it is returned as is, so changing cita_id later does not reload
    ''' it unless Nothing is first assigned through the setter.
    ''' </summary>
    Private _Cita As cita
    Public Property Cita As cita
        Get
            ' On first read an empty cita is created and cached even when cita_id is 0, so the
            ' getter never returns Nothing; only a positive id triggers a database fill.
            If _Cita Is Nothing Then
                _Cita = New cita
                If _cita_id > 0 Then
                    _Cita.FillBycita(_cita_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cita
        End Get
        Set(value As cita)
            _Cita = value
        End Set
    End Property

    Private _Recurso As recurso
    Public Property Recurso As recurso
        Get
            ' Same lazy pattern as Cita: a recurso_id of 0 or less gives an empty, cached recurso
            ' without any query.
            If _Recurso Is Nothing Then
                _Recurso = New recurso
                If _recurso_id > 0 Then
                    _Recurso.FillByrecurso(_recurso_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Recurso
        End Get
        Set(value As recurso)
            _Recurso = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here takes its columns from this string, so each query must alias the table as
    ''' c for the prefixes to resolve.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.cita_id,c.recurso_id"
        End Get
    End Property

    Public Sub New()

        ' Zero ids mean nothing is loaded yet; the Cita and Recurso getters skip the database for
        ' them.
        cita_id = 0
        recurso_id = 0

    End Sub

    'Llena una lista de objetos cita_recurso 
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cita_recurso)
        Using command As New MySqlCommand

            Dim qList As New List(Of cita_recurso)
            ' With no WHERE clause every row becomes one object; an empty table yields an empty
            ' list, not Nothing.
            command.CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c"
            command.Connection = _Conexion
            ' A DataAdapter opens a closed connection for the fill and closes it again, so the
            ' readers need no explicit Open.
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)
            CargarLista(Dt, qList)

            Return qList

        End Using
    End Function

    'Llena una lista de objetos cita_recurso por cita
    Public Shared Function FillListByCita(ByVal cita_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of cita_recurso)
        Using command As New MySqlCommand

            Dim qList As New List(Of cita_recurso)
            command.CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c" & vbCrLf
            ' The vbCrLf appended above keeps the alias c apart from WHERE; without it the text
            ' would read "cWHERE".
            command.CommandText += "WHERE cita_id = ?cita_id"
            command.Parameters.AddWithValue("?cita_id", cita_id)
            command.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)
            CargarLista(Dt, qList)

            Return qList

        End Using
    End Function

    'Llena una lista de objetos cita_recurso por recurso
    Public Shared Function FillListByRecurso(ByVal recurso_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of cita_recurso)
        Using command As New MySqlCommand

            Dim qList As New List(Of cita_recurso)
            command.CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c" & vbCrLf
            command.CommandText += "WHERE recurso_id = ?recurso_id"
            command.Parameters.AddWithValue("?recurso_id", recurso_id)
            command.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)
            CargarLista(Dt, qList)

            Return qList

        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given rather than replacing it, one object per DataRow in table
    ''' order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cita_recurso))

        If Dt.Rows.Count > 0 Then

            For Each Fila As DataRow In Dt.Rows

                Dim O = New cita_recurso

                CargarFila(Fila, O)

                Lista.Add(O)

            Next

        End If

    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cita_recurso)

        ' A NULL column is set to Nothing, which for an Int32 is 0. A NULL cita_id therefore
        ' leaves O.cita_id = 0, the same as the constructor default.
        If Fila.Item("cita_id") IsNot DBNull.Value Then
            O.cita_id = Fila.Item("cita_id")
        Else
            O.cita_id = Nothing
        End If

        If Fila.Item("recurso_id") IsNot DBNull.Value Then
            O.recurso_id = Fila.Item("recurso_id")
        Else
            O.recurso_id = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Fills this instance from the first row whose cita_id equals Id. recurso_id is not filtered,
    ''' so with several resources on one cita the first row returned wins. With no match the object
    ''' keeps its current values.
    ''' </summary>
    Sub FillBycita_recurso(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand

            command.CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c WHERE cita_id=?id"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("id", Id)
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)

            If Dt.Rows.Count > 0 Then

                Dim Fila As DataRow = Dt.Rows(0)

                CargarFila(Fila, Me)

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Only the scalar columns and EstadoFila are copied. The cached Cita and Recurso are not, so
    ''' the copy loads its own on first access.
    ''' </summary>
    Function Clone() As cita_recurso
        Return New cita_recurso With {
                    .cita_id = Me.cita_id,
                    .recurso_id = Me.recurso_id,
                    .EstadoFila = Me.EstadoFila
                    }
    End Function

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' BeginTransaction needs an open connection, so a closed one is opened above.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                command.CommandText = "INSERT INTO cita_recurso (cita_id,recurso_id) VALUES (?cita_id,?recurso_id)"
                command.Parameters.Add("?cita_id", MySqlDbType.Int32, 11).Value = Me.cita_id
                command.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11).Value = Me.recurso_id
                command.ExecuteNonQuery()
                ' Commit and Rollback run only for a transaction this method began; a passed-in
                ' _tran stays open for the caller to finish.
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The caught exception is replaced by a new one that carries only its message.
                Throw New Exception(ex.Message)
            End Try
            ' Runs after the Try, so only when the insert succeeded; cita_id is set to the id the
            ' server reports for the insert, and that id is also returned.
            Me.cita_id = command.LastInsertedId()
            Return command.LastInsertedId
        End Using
    End Function

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                ' The single ?recurso_id parameter feeds both SET and WHERE, so the row is located
                ' by the cita_id and recurso_id pair.
                command.CommandText = "UPDATE cita_recurso SET recurso_id=?recurso_id WHERE cita_id=?cita_id AND recurso_id=?recurso_id"
                command.Parameters.Add("?cita_id", MySqlDbType.Int32, 11).Value = Me.cita_id
                command.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11).Value = Me.recurso_id
                command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception was thrown, including when no row matched.
            Return True
        End Using
    End Function

    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                ' A key collision turns the insert into an update of recurso_id, so one call
                ' covers both new and existing pairs.
                command.CommandText = "INSERT INTO cita_recurso (cita_id,recurso_id) VALUES (?cita_id,?recurso_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE recurso_id=?recurso_id"
                command.Parameters.Add("?cita_id", MySqlDbType.Int32, 11).Value = Me.cita_id
                command.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11).Value = Me.recurso_id
                command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current cita_id when the server reports 0 as the inserted id.
            If command.LastInsertedId > 0 Then Me.cita_id = command.LastInsertedId
            Return command.LastInsertedId
        End Using
    End Function

    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                ' Removes only the row matching both ids; True is still returned when nothing was
                ' deleted.
                command.CommandText = "DELETE FROM cita_recurso WHERE cita_id=?cita_id AND recurso_id=?recurso_id"
                command.Parameters.Add("?cita_id", MySqlDbType.Int32, 11).Value = Me.cita_id
                command.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11).Value = Me.recurso_id
                command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class

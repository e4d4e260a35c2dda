' Maps rows of the cliente_asociado table, keyed by asociado_id with a jurisdiccion text, to
' objects and writes them back through MySQL commands. Reads build a SELECT from CAMPOS, fill a
' DataTable and turn rows into objects through CargarLista and CargarFila; FillBycliente_asociado
' fills the current instance instead. Each write opens the connection unless it is already open
' and runs on the caller's transaction if given. Otherwise it starts its own and commits or rolls
' it back. An empty jurisdiccion is written as NULL, and a NULL one is read back as an empty
' string.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class cliente_asociado

    Public Property asociado_id As Int32

    Public Property jurisdiccion As String

    Public Property EstadoFila As Char
    Private _Cliente As cliente
    ''' <summary>
    ''' Built once and cached. An asociado_id of 0 or less yields an empty cliente without a query,
    ''' and later changes to asociado_id do not reload it.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _asociado_id > 0 Then
                    _Cliente.FillBycliente(_asociado_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' The c. prefixes require every query using this list to alias the table as c.
            Return "c.asociado_id,c.jurisdiccion"
        End Get
    End Property

    Public Sub New()

        asociado_id = 0
        jurisdiccion = ""

    End Sub

    'Clona de un objeto 
    Function Clone() As cliente_asociado
        ' The cached Cliente is not copied, so the clone queries it again on first access.
        Return New cliente_asociado With {
                    .asociado_id = Me.asociado_id,
                    .jurisdiccion = Me.jurisdiccion,
                    .EstadoFila = Me.EstadoFila
                    }
    End Function

    'Llena una lista de objetos cliente_asociado 
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_asociado)
        Using command As New MySqlCommand

            Dim qList As New List(Of cliente_asociado)
            command.CommandText = "SELECT " & CAMPOS & " FROM cliente_asociado c"
            command.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)
            CargarLista(Dt, qList)

            Return qList

        End Using
    End Function

    ''' <summary>
    ''' Returns every row with the given asociado_id, or an empty list when none match.
    ''' </summary>
    Public Shared Function FillListByCliente(ByVal asociado_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of cliente_asociado)
        Using command As New MySqlCommand

            Dim qList As New List(Of cliente_asociado)
            command.CommandText = "SELECT " & CAMPOS & " FROM cliente_asociado c" & vbCrLf
            command.CommandText += "WHERE asociado_id = ?asociado_id"
            command.Parameters.AddWithValue("?asociado_id", asociado_id)
            command.Connection = _Conexion
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)
            CargarLista(Dt, qList)

            Return qList

        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_asociado))

        ' With no rows the list is left exactly as passed in.
        If Dt.Rows.Count > 0 Then

            For Each Fila As DataRow In Dt.Rows

                Dim O = New cliente_asociado

                CargarFila(Fila, O)

                Lista.Add(O)

            Next

        End If

    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_asociado)

        ' A NULL asociado_id becomes Nothing, i.e. 0, which the Cliente getter treats as nothing
        ' to load.
        If Fila.Item("asociado_id") IsNot DBNull.Value Then
            O.asociado_id = Fila.Item("asociado_id")
        Else
            O.asociado_id = Nothing
        End If

        If Fila.Item("jurisdiccion") IsNot DBNull.Value Then
            O.jurisdiccion = Fila.Item("jurisdiccion")
        Else
            ' A NULL text maps to "", the constructor's default and the value the writers turn
            ' back into NULL.
            O.jurisdiccion = ""
        End If

    End Sub

    Sub FillBycliente_asociado(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using command As New MySqlCommand

            ' LIMIT 1 fetches only the first matching row; with no match the instance keeps its
            ' values.
            command.CommandText = "SELECT " & CAMPOS & " FROM cliente_asociado c WHERE asociado_id=?asociado_id LIMIT 1"
            command.Connection = _Conexion
            command.Parameters.AddWithValue("asociado_id", Id)
            Dim adapter As New MySqlDataAdapter(command)
            Dim Dt As New DataTable
            adapter.Fill(Dt)

            If Dt.Rows.Count > 0 Then

                Dim Fila As DataRow = Dt.Rows(0)

                CargarFila(Fila, Me)

            End If

        End Using

    End Sub

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            ' The check is for Open rather than Closed, so any other state also leads to an Open
            ' call.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                command.CommandText = "INSERT INTO cliente_asociado (asociado_id,jurisdiccion) VALUES (?asociado_id,?jurisdiccion)"
                ' The id is sent typed as unsigned 32-bit, while the property itself is a signed
                ' Int32.
                p = command.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                p.Value = asociado_id
                p = command.Parameters.Add("?jurisdiccion", MySqlDbType.VarChar, 10)
                ' An empty string is stored as NULL. For example, jurisdiccion = "" writes NULL,
                ' and CargarFila reads it back as "".
                If (jurisdiccion = "") Then p.Value = DBNull.Value Else p.Value = jurisdiccion
                command.ExecuteNonQuery()
                ' Commit and Rollback apply only to a transaction begun here; a passed-in _tran is
                ' left for the caller.
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when the insert succeeded; asociado_id takes the id the server reports,
            ' which is also returned.
            Me.asociado_id = command.LastInsertedId()
            Return command.LastInsertedId
        End Using
    End Function

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                ' Only jurisdiccion changes and asociado_id identifies the row; True is returned
                ' even when no row matched.
                command.CommandText = "UPDATE cliente_asociado SET jurisdiccion=?jurisdiccion WHERE asociado_id=?asociado_id"
                p = command.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                p.Value = asociado_id
                p = command.Parameters.Add("?jurisdiccion", MySqlDbType.VarChar, 10)
                If (jurisdiccion = "") Then p.Value = DBNull.Value Else p.Value = jurisdiccion
                command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                ' A duplicate key turns the insert into an update of jurisdiccion, so one call
                ' both creates and updates.
                command.CommandText = "INSERT INTO cliente_asociado (asociado_id,jurisdiccion) VALUES (?asociado_id,?jurisdiccion)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE jurisdiccion=?jurisdiccion"
                p = command.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                p.Value = asociado_id
                p = command.Parameters.Add("?jurisdiccion", MySqlDbType.VarChar, 10)
                If (jurisdiccion = "") Then p.Value = DBNull.Value Else p.Value = jurisdiccion
                command.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current asociado_id when the server reports 0 as the inserted
            ' id.
            If command.LastInsertedId > 0 Then Me.asociado_id = command.LastInsertedId
            Return command.LastInsertedId
        End Using
    End Function

    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using command As New MySqlCommand
            Dim tran As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction Else tran = _tran
            command.Transaction = tran
            command.Connection = _Conexion
            Try
                ' Deletes every row with this asociado_id and returns True whether or not any
                ' existed.
                command.CommandText = "DELETE FROM cliente_asociado WHERE asociado_id=?asociado_id"
                command.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10).Value = Me.asociado_id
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

' Maps rows of the cliente_categoria_forma_pago table, which pairs a cliente_categoria_id with a
' forma_pago_id, to objects and back through MySQL commands. The shared FillList methods run a
' SELECT into a DataTable and pass it to CargarLista, which builds one object per row through
' CargarFila. The instance methods write the current pair with INSERT, UPDATE, an upsert or
' DELETE. Each write opens the connection if needed and either joins a transaction the caller
' passes in or starts, commits and rolls back its own. The Cliente_categoria and Forma_pago
' properties load their related objects on first read, using the session connection.
#Region "Imports"



Imports MySql.Data.MySqlClient
Imports modFunciones
Imports MySql.Data

#End Region

Public Class cliente_categoria_forma_pago

#Region "Propiedades"
    ''' <summary>
    ''' Caches behind the lazily loaded properties; they stay Nothing until the first read or an
    ''' explicit set.
    ''' </summary>
    Private _Cliente_categoria As cliente_categoria
    Private _Forma_pago As forma_pago

    Public Property cliente_categoria_id As Integer
    Public Property forma_pago_id As Integer

    ''' <summary>
    ''' No query in this class reads or writes this value; only Clone carries it over to the copy.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' On first read, creates an empty cliente_categoria and fills it from the database through the
    ''' session connection. Later reads return the cached object, even if cliente_categoria_id has
    ''' changed since then.
    ''' </summary>
    Public Property Cliente_categoria As cliente_categoria
        Get
            If _Cliente_categoria Is Nothing Then
                _Cliente_categoria = New cliente_categoria
                ' An id of 0, the default and the value CargarFila gives a NULL column, skips the
                ' query, so the caller gets an empty object rather than Nothing.
                If _cliente_categoria_id > 0 Then
                    _Cliente_categoria.FillBycliente_categoria(_cliente_categoria_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente_categoria
        End Get
        Set(value As cliente_categoria)
            _Cliente_categoria = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as Cliente_categoria: an empty forma_pago is created on first read, filled
    ''' only when forma_pago_id is positive, and cached afterwards.
    ''' </summary>
    Public Property Forma_pago As forma_pago
        Get
            If _Forma_pago Is Nothing Then
                _Forma_pago = New forma_pago
                If _forma_pago_id > 0 Then
                    _Forma_pago.FillByforma_pago(_forma_pago_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Forma_pago
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
        End Set
    End Property

    ''' <summary>
    ''' The column list carries the table alias c, so every SELECT that uses it must alias the table
    ''' as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.cliente_categoria_id,c.forma_pago_id"
        End Get
    End Property

#End Region

    Public Sub New()
        cliente_categoria_id = 0
        forma_pago_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the two ids and EstadoFila; the cached related objects are not copied, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As cliente_categoria_forma_pago
        Return New cliente_categoria_forma_pago() With {
            .cliente_categoria_id = cliente_categoria_id,
            .forma_pago_id = forma_pago_id,
            .EstadoFila = EstadoFila
}
    End Function

#Region "Metodos Generador"
    ''' <summary>
    ''' Returns one object per table row, with no filter; an empty table gives an empty list, not
    ''' Nothing.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_categoria_forma_pago)
        Using cmd As New MySqlCommand()
            Dim lista As New List(Of cliente_categoria_forma_pago)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_categoria_forma_pago c"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            ' If the connection is closed, the adapter's Fill opens it and closes it again
            ' afterwards; an open connection is left open.
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillList but limited to one category; the vbCrLf keeps the appended WHERE clause
    ''' apart from the table alias.
    ''' </summary>
    Shared Function FillListByCliente_categoria(cliente_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_categoria_forma_pago)
        Using cmd As New MySqlCommand()
            Dim lista As New List(Of cliente_categoria_forma_pago)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_categoria_forma_pago c" & vbCrLf
            cmd.Parameters.AddWithValue("?cliente_categoria_id", cliente_categoria_id)
            cmd.CommandText &= "WHERE cliente_categoria_id = ?cliente_categoria_id"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Same as FillListByCliente_categoria, but filters on forma_pago_id instead.
    ''' </summary>
    Shared Function FillListByForma_pago(forma_pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_categoria_forma_pago)
        Using cmd As New MySqlCommand()
            Dim lista As New List(Of cliente_categoria_forma_pago)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_categoria_forma_pago c" & vbCrLf
            cmd.Parameters.AddWithValue("?forma_pago_id", forma_pago_id)
            cmd.CommandText &= "WHERE forma_pago_id = ?forma_pago_id"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given, so entries already in the list are kept. A table with no
    ''' rows leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_categoria_forma_pago))
        If Dt.Rows.Count > 0 Then
            For Each _fila As DataRow In Dt.Rows
                Dim _resultado As New cliente_categoria_forma_pago
                CargarFila(_fila, _resultado)
                Lista.Add(_resultado)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column becomes 0. For example, a row with forma_pago_id NULL gives forma_pago_id = 0,
    ''' and Forma_pago then returns an empty object without querying.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_categoria_forma_pago)
        If Fila("cliente_categoria_id") IsNot DBNull.Value Then
            O.cliente_categoria_id = CInt(Fila("cliente_categoria_id"))
        Else
            O.cliente_categoria_id = 0
        End If
        If Fila("forma_pago_id") IsNot DBNull.Value Then
            O.forma_pago_id = CInt(Fila("forma_pago_id"))
        Else
            O.forma_pago_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Looks up the row that matches the object's current cliente_categoria_id and forma_pago_id
    ''' and reloads those fields from it. If no row matches, the object is left as it was.
    ''' </summary>
    Public Sub FillBycliente_categoria_forma_pago(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_categoria_forma_pago c WHERE cliente_categoria_id=?cliente_categoria_id AND forma_pago_id=?forma_pago_id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("cliente_categoria_id", cliente_categoria_id)
            cmd.Parameters.AddWithValue("forma_pago_id", forma_pago_id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the current pair. If the caller passes a transaction, that transaction must belong
    ''' to _Conexion, and the caller commits or rolls it back; otherwise this method starts and ends
    ''' its own.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Using cmd As New MySqlCommand()
            ' The connection is opened here if needed, but none of the write methods close it
            ' afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _transaccion As MySqlTransaction
            If _tran Is Nothing Then
                _transaccion = _Conexion.BeginTransaction
            Else
                _transaccion = _tran
            End If
            cmd.Transaction = _transaccion
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cliente_categoria_forma_pago (cliente_categoria_id,forma_pago_id) VALUES (?cliente_categoria_id,?forma_pago_id)"
                cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.Int32, 10).Value = cliente_categoria_id
                cmd.Parameters.Add("?forma_pago_id", MySqlDbType.Int32, 10).Value = forma_pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _transaccion.Commit()
            Catch ex As Exception
                ' Rolls back only a transaction this method started. The error is then thrown
                ' again as a new Exception that carries only the original message.
                If _tran Is Nothing Then _transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Returns the id the connector reports for this command, converted from Long to
            ' Integer.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row matched the WHERE clause.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _transaccion As MySqlTransaction
            If _tran Is Nothing Then
                _transaccion = _Conexion.BeginTransaction
            Else
                _transaccion = _tran
            End If
            cmd.Transaction = _transaccion
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE cliente_categoria_forma_pago SET cliente_categoria_id=?cliente_categoria_id, forma_pago_id=?forma_pago_id WHERE cliente_categoria_id=?cliente_categoria_id AND forma_pago_id=?forma_pago_id"
                cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.Int32, 10).Value = cliente_categoria_id
                cmd.Parameters.Add("?forma_pago_id", MySqlDbType.Int32, 10).Value = forma_pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the pair. If the new row clashes with a unique or primary key, the ON DUPLICATE KEY
    ''' clause writes the same forma_pago_id back instead of raising a duplicate-key error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _transaccion As MySqlTransaction
            If _tran Is Nothing Then
                _transaccion = _Conexion.BeginTransaction
            Else
                _transaccion = _tran
            End If
            cmd.Transaction = _transaccion
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cliente_categoria_forma_pago (cliente_categoria_id,forma_pago_id) VALUES (?cliente_categoria_id,?forma_pago_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE forma_pago_id=VALUES(forma_pago_id)"
                cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.Int32, 10).Value = cliente_categoria_id
                cmd.Parameters.Add("?forma_pago_id", MySqlDbType.Int32, 10).Value = forma_pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive reported id is copied into cliente_categoria_id; a zero leaves the
            ' field as it was. The raw value is returned in either case.
            If cmd.LastInsertedId > 0 Then cliente_categoria_id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row that matches both current ids. Returns True whenever no exception occurs,
    ''' even if no row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _param As New MySqlParameter
        Using cmd As New MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            Dim _transaccion As MySqlTransaction
            If _tran Is Nothing Then
                _transaccion = _Conexion.BeginTransaction
            Else
                _transaccion = _tran
            End If
            cmd.Transaction = _transaccion
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM cliente_categoria_forma_pago WHERE cliente_categoria_id=?cliente_categoria_id AND forma_pago_id=?forma_pago_id"
                cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.Int32, 10).Value = cliente_categoria_id
                cmd.Parameters.Add("?forma_pago_id", MySqlDbType.Int32, 10).Value = forma_pago_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then _transaccion.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _transaccion.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region

End Class

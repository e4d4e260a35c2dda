' Maps rows of the concesionario_cliente link table to objects that pair a concesionario id with a
' cliente id, and writes them back with MySQL commands. Every list or single-row read runs a
' SELECT over CAMPOS, fills a DataTable and converts each row through CargarLista and CargarFila.
' The Insert, Update, InsertUpdate and Delete methods share one pattern: they open the connection
' if needed, use the caller's transaction or start their own, and commit or roll back only a
' transaction they started. The Concesionario and Cliente properties load the related objects on
' first read through the session connection, and the v-prefixed properties read through Cliente.
Imports MySql.Data.MySqlClient

Public Class concesionario_cliente
    Private _concesionario_id As Integer
    Public Property concesionario_id() As Integer
        Get
            Return _concesionario_id
        End Get
        Set(ByVal value As Integer)
            _concesionario_id = value
        End Set
    End Property
    Private _cliente_id As Integer
    Public Property cliente_id() As Integer
        Get
            Return _cliente_id
        End Get
        Set(ByVal value As Integer)
            _cliente_id = value
        End Set
    End Property
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this, so a new or loaded object holds the Char
    ''' default ChrW(0); only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Concesionario As concesionario
    ''' <summary>
    ''' Builds and caches the related object on first read, querying only when concesionario_id is
    ''' above 0, so an id of 0 yields an empty concesionario with no database call. The cache is not
    ''' refreshed if concesionario_id changes later; assign Nothing through the setter to force a
    ''' reload on the next read.
    ''' </summary>
    Public Property Concesionario As concesionario
        Get
            If _Concesionario Is Nothing Then
                _Concesionario = New concesionario
                If _concesionario_id > 0 Then
                    _Concesionario.FillByconcesionario(_concesionario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Concesionario
        End Get
        Set(value As concesionario)
            _Concesionario = value
        End Set
    End Property
    Private _Cliente As cliente
    ''' <summary>
    ''' Same lazy pattern as Concesionario: queries only when cliente_id is above 0, then keeps the
    ''' cached object even if cliente_id changes afterwards.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _cliente_id > 0 Then
                    _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    ''' <summary>
    ''' The column list is prefixed with alias c, so every SELECT that uses it must alias the table
    ''' as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.concesionario_id,c.cliente_id"
        End Get
    End Property
    ''' <summary>
    ''' Both ids start at 0, which the lazy Concesionario and Cliente getters treat as "nothing to
    ''' load".
    ''' </summary>
    Public Sub New()
        concesionario_id = 0
        cliente_id = 0
    End Sub

    ''' <summary>
    ''' Reads every link row with no filter; MySqlDataAdapter.Fill opens a closed connection itself
    ''' and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of concesionario_cliente)
        Using comm As New MySqlCommand()
            Dim lista As New List(Of concesionario_cliente)
            comm.CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c"
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all clientes linked to one concesionario; an id with no rows gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Shared Function FillListByConcesionario(ByVal concesionario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of concesionario_cliente)
        Using comm As New MySqlCommand()
            Dim lista As New List(Of concesionario_cliente)
            comm.CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c" & vbCrLf
            comm.CommandText &= "WHERE concesionario_id = ?concesionario_id"
            comm.Parameters.AddWithValue("?concesionario_id", concesionario_id)
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Mirror of FillListByConcesionario, filtering on cliente_id to list every concesionario
    ''' linked to one cliente.
    ''' </summary>
    Public Shared Function FillListByCliente(ByVal cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of concesionario_cliente)
        Using comm As New MySqlCommand()
            Dim lista As New List(Of concesionario_cliente)
            comm.CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c" & vbCrLf
            comm.CommandText &= "WHERE cliente_id = ?cliente_id"
            comm.Parameters.AddWithValue("?cliente_id", cliente_id)
            comm.Connection = _Conexion
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' An empty table leaves the list unchanged, so callers always receive a list, possibly empty.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of concesionario_cliente))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New concesionario_cliente
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column becomes 0, which the lazy getters then treat as no related record.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As concesionario_cliente)
        If (Fila("concesionario_id") IsNot DBNull.Value) Then
            O.concesionario_id = Fila("concesionario_id")
        Else
            O.concesionario_id = 0
        End If
        If (Fila("cliente_id") IsNot DBNull.Value) Then
            O.cliente_id = Fila("cliente_id")
        Else
            O.cliente_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Filters only on concesionario_id and keeps the first returned row, so when a concesionario
    ''' has several clientes the cliente_id loaded depends on row order. With no match, the object's
    ''' fields stay as they were.
    ''' </summary>
    Public Sub FillByconcesionario_cliente(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            comm.CommandText = "SELECT " & CAMPOS & " FROM concesionario_cliente c WHERE concesionario_id=?id"
            comm.Connection = _Conexion
            comm.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(comm)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Copies ids and EstadoFila but not the cached Concesionario or Cliente objects, so the clone
    ''' reloads them lazily on first access.
    ''' </summary>
    Public Function Clone() As concesionario_cliente
        Dim O As New concesionario_cliente
        O.concesionario_id = Me.concesionario_id
        O.cliente_id = Me.cliente_id
        O.EstadoFila = Me.EstadoFila
        Return O
    End Function

    ''' <summary>
    ''' Passing _tran makes the caller responsible for committing or rolling back; without it the
    ''' method runs in its own transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim T As MySqlTransaction
            ' Any state other than Open triggers Open, and the method leaves the connection open
            ' afterwards.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                T = _Conexion.BeginTransaction()
            Else
                T = _tran
            End If
            Comm.Transaction = T
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO concesionario_cliente (concesionario_id,cliente_id) VALUES (?concesionario_id,?cliente_id)"
                Comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10).Value = Me.concesionario_id
                Comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10).Value = Me.cliente_id
                Comm.ExecuteNonQuery()
                ' Commits only a transaction this method began; a caller-supplied one stays
                ' pending.
                If _tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    T.Rollback()
                End If
                ' The new exception carries only the message, so the original exception type,
                ' inner details and stack trace are not preserved.
                Throw New Exception(ex.Message)
            End Try
            Me.concesionario_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim p As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim T As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                T = _Conexion.BeginTransaction()
            Else
                T = _tran
            End If
            Comm.Transaction = T
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE concesionario_cliente SET cliente_id=?cliente_id WHERE concesionario_id=?concesionario_id AND cliente_id=?cliente_id"
                Comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10).Value = Me.concesionario_id
                Comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10).Value = Me.cliente_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    T.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the pair, or, if it collides with an existing key, rewrites cliente_id from the
    ''' supplied value instead of failing.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim p As New MySqlParameter
        Using Comm As New MySqlCommand
            Dim T As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                T = _Conexion.BeginTransaction()
            Else
                T = _tran
            End If
            Comm.Transaction = T
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO concesionario_cliente (concesionario_id,cliente_id) VALUES (?concesionario_id,?cliente_id)" & vbCrLf
                Comm.CommandText &= " ON DUPLICATE KEY UPDATE cliente_id=VALUES(cliente_id)"

                Comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10).Value = Me.concesionario_id
                Comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10).Value = Me.cliente_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    T.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The guard stops a zero LastInsertedId from overwriting concesionario_id.
            If Comm.LastInsertedId > 0 Then
                Me.concesionario_id = Comm.LastInsertedId
            End If
            Return Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Identifies the row by both ids; because the ExecuteNonQuery count is ignored, it returns
    ''' True even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _Tran As MySqlTransaction = Nothing) As Boolean
        Dim P As New MySqlParameter
        Using comm As New MySqlCommand
            Dim T As MySqlTransaction
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _Tran Is Nothing Then
                T = _Conexion.BeginTransaction
            Else
                T = _Tran
            End If
            comm.Transaction = T
            comm.Connection = _Conexion
            Try
                comm.CommandText = "DELETE FROM concesionario_cliente WHERE concesionario_id=?concesionario_id and cliente_id=?cliente_id"
                comm.Parameters.Add("?concesionario_id", MySqlDbType.UInt32, 10).Value = Me.concesionario_id
                comm.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10).Value = Me.cliente_id
                comm.ExecuteNonQuery()
                If _Tran Is Nothing Then
                    T.Commit()
                End If
            Catch ex As Exception
                If _Tran Is Nothing Then
                    T.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    'INICIO DE CONCESIONARIO_CLIENTE'
    Public ReadOnly Property vAyN As String
        Get
            ' Reading this triggers the lazy Cliente load, so it needs a valid session connection
            ' whenever cliente_id is above 0.
            Return Cliente.vAyN
        End Get
    End Property
    Public ReadOnly Property vNombreLocalidad As String
        Get
            ' Returns the cliente's vCiudad value under a locality name.
            Return Cliente.vCiudad
        End Get
    End Property
    Public ReadOnly Property vCuit As String
        Get
            Return Cliente.cuil
        End Get
    End Property
End Class

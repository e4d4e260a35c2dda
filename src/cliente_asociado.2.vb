' Maps rows of cliente_asociado, keyed by asociado_id with a jurisdiccion text, to objects and
' back. Reads run a SELECT over CAMPOS into a DataTable, then CargarLista and CargarFila build the
' objects, turning a NULL jurisdiccion into an empty string; writes send an empty jurisdiccion as
' NULL, so the two sides round-trip. Insert, Update, InsertUpdate and Delete open the connection
' if needed and commit or roll back only a transaction they started themselves. The Cliente
' property lazily loads the cliente whose id equals asociado_id.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class cliente_asociado
    Private _asociado_id As Integer
    Private _jurisdiccion As String
    ''' <summary>
    ''' Row state flag copied by Clone; no SQL in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char
#Region "Propiedades"
    Public Property asociado_id() As Integer
        Get
            Return _asociado_id
        End Get
        Set(value As Integer)
            _asociado_id = value
        End Set
    End Property
    Public Property jurisdiccion() As String
        Get
            Return _jurisdiccion
        End Get
        Set(value As String)
            _jurisdiccion = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
#End Region
#Region "Auxiliares"
    Private _Cliente As cliente
    ''' <summary>
    ''' Uses asociado_id as the key of the cliente to load. The query runs once on first read and
    ''' only when asociado_id is positive; otherwise an empty cliente is cached and returned, and
    ''' later changes to asociado_id do not reload it.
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
#End Region
    ''' <summary>
    ''' Qualified with the alias c, so every SELECT built from it must alias cliente_asociado as c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.asociado_id,c.jurisdiccion"
        End Get
    End Property
    ''' <summary>
    ''' An empty jurisdiccion is the in-memory form of NULL, matching how CargarFila reads and how
    ''' the write methods send it.
    ''' </summary>
    Public Sub New()
        asociado_id = 0
        jurisdiccion = ""
    End Sub
    ''' <summary>
    ''' Copies the scalar fields only; the cached Cliente is not shared, so the clone loads its own
    ''' on first access.
    ''' </summary>
    Public Function Clone() As cliente_asociado
        Dim Obj As New cliente_asociado
        With Obj
            .asociado_id = asociado_id
            .jurisdiccion = jurisdiccion
            .EstadoFila = EstadoFila
        End With
        Return Obj
    End Function
    ''' <summary>
    ''' Returns all rows; with an empty table the result is an empty list, not Nothing.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_asociado)
        Using comm = New MySqlCommand()
            Dim _list As New List(Of cliente_asociado)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cliente_asociado c"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _list)
            End With
            Return _list
        End Using
    End Function
    ''' <summary>
    ''' Filters on asociado_id, the same column Cliente uses as its key; the result is a list even
    ''' though Delete and Update treat asociado_id as identifying a single row.
    ''' </summary>
    Public Overloads Shared Function FillListByCliente(ByVal asociado_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cliente_asociado)
        Using comm = New MySqlCommand()
            Dim _list As New List(Of cliente_asociado)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cliente_asociado c" & vbCrLf
                .CommandText &= "WHERE asociado_id = ?asociado_id"
                .Parameters.AddWithValue("?asociado_id", asociado_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _list)
            End With
            Return _list
        End Using
    End Function
    ''' <summary>
    ''' Adds to the caller's list without clearing it; the count check only skips the loop.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_asociado))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _cliente_asociado As New cliente_asociado
                CargarFila(Fila, _cliente_asociado)
                Lista.Add(_cliente_asociado)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills O in place, so FillBycliente_asociado can pass Me. NULL values become 0 and an empty
    ''' string, the same defaults New sets.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_asociado)
        If Fila("asociado_id") IsNot DBNull.Value Then
            O.asociado_id = Fila("asociado_id")
        Else
            O.asociado_id = 0
        End If
        If Fila("jurisdiccion") IsNot DBNull.Value Then
            O.jurisdiccion = Fila("jurisdiccion")
        Else
            O.jurisdiccion = ""
        End If
    End Sub
    ''' <summary>
    ''' LIMIT 1 guarantees at most one row; when none matches, the instance keeps its current
    ''' values.
    ''' </summary>
    Public Sub FillBycliente_asociado(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm = New MySqlCommand()
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cliente_asociado c WHERE asociado_id=?asociado_id LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("asociado_id", Id)
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Comando.Transaction = tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO cliente_asociado (asociado_id,jurisdiccion) VALUES (?asociado_id,?jurisdiccion)"
                ' asociado_id is sent as an unsigned 32-bit value taken from the signed Integer
                ' property.
                _Parametro = _Comando.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = asociado_id
                _Parametro = _Comando.Parameters.Add("?jurisdiccion", MySqlDbType.VarString, 10)
                ' An empty string is stored as NULL, and CargarFila maps NULL back to an empty
                ' string, so both read back the same way.
                If jurisdiccion = "" Then
                    _Parametro.Value = System.DBNull.Value
                Else
                    _Parametro.Value = jurisdiccion
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' After a successful insert, asociado_id is replaced by the command's LastInsertedId,
            ' which is also the return value.
            asociado_id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Matches on asociado_id alone and changes only jurisdiccion; returns True whenever no
    ''' exception is raised, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Comando.Transaction = tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "UPDATE cliente_asociado SET jurisdiccion=?jurisdiccion WHERE asociado_id=?asociado_id"
                _Parametro = _Comando.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = asociado_id
                _Parametro = _Comando.Parameters.Add("?jurisdiccion", MySqlDbType.VarString, 10)
                If jurisdiccion = "" Then
                    _Parametro.Value = System.DBNull.Value
                Else
                    _Parametro.Value = jurisdiccion
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' ON DUPLICATE KEY UPDATE makes one call cover both the new-row and existing-row cases,
    ''' overwriting only jurisdiccion on a key clash.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Comando.Transaction = tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO cliente_asociado (asociado_id,jurisdiccion) VALUES (?asociado_id,?jurisdiccion)" & vbCrLf & " ON DUPLICATE KEY UPDATE jurisdiccion=?jurisdiccion"
                _Parametro = _Comando.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = asociado_id
                _Parametro = _Comando.Parameters.Add("?jurisdiccion", MySqlDbType.VarString, 10)
                If jurisdiccion = "" Then
                    _Parametro.Value = System.DBNull.Value
                Else
                    _Parametro.Value = jurisdiccion
                End If
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' asociado_id changes only for a positive LastInsertedId; a zero keeps the current id
            ' but is still returned.
            If _Comando.LastInsertedId > 0 Then
                asociado_id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes every row with this asociado_id; returns True whenever no exception is raised,
    ''' without checking how many rows were removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Comando.Transaction = tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM cliente_asociado WHERE asociado_id=?asociado_id"
                _Parametro = _Comando.Parameters.Add("?asociado_id", MySqlDbType.UInt32, 10)
                _Parametro.Value = asociado_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                ' Only a transaction started here is rolled back; a caller's transaction is left
                ' for the caller to end after the rethrow.
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class

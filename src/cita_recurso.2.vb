' Maps rows of the cita_recurso table, each pairing a cita_id with a recurso_id, to objects and
' writes them back. The shared FillList methods run a SELECT over CAMPOS, fill a DataTable and
' pass it to CargarLista, which builds one object per row through CargarFila; FillBycita_recurso
' loads a single row into the current instance instead. Insert, Update, InsertUpdate and Delete
' share one pattern: open the connection if needed, use the caller's transaction or start their
' own, and commit or roll back only the one they started. The Cita and Recurso properties load the
' related records lazily on first read.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class cita_recurso
    Private _cita_id As Integer
    Private _recurso_id As Integer
    ''' <summary>
    ''' Row state flag carried along by Clone; none of the SQL in this class reads or writes it.
    ''' </summary>
    Private _EstadoFila As Char
#Region "Propiedades"
    Public Property cita_id() As Integer
        Get
            Return _cita_id
        End Get
        Set(value As Integer)
            _cita_id = value
        End Set
    End Property
    Public Property recurso_id() As Integer
        Get
            Return _recurso_id
        End Get
        Set(value As Integer)
            _recurso_id = value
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
    Private _Cita As cita
    ''' <summary>
    ''' Loads the related cita on the first read through the session connection; with cita_id of 0
    ''' or less it returns an empty cita without querying. The object is cached afterwards, so
    ''' changing cita_id later does not reload it, while assigning Nothing makes the next read load
    ''' it again.
    ''' </summary>
    Public Property Cita As cita
        Get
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
    ''' <summary>
    ''' Same lazy pattern as Cita: one query at most, skipped when recurso_id is 0 or less, and the
    ''' cached recurso is not refreshed if recurso_id changes afterwards.
    ''' </summary>
    Public Property Recurso As recurso
        Get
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
#End Region
    ''' <summary>
    ''' Columns are qualified with the alias c, so every SELECT that uses this list must alias its
    ''' table as c; CargarFila reads the same two column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.cita_id,c.recurso_id"
        End Get
    End Property
    ''' <summary>
    ''' Both ids start at 0, the value the lazy properties treat as no related record and that
    ''' CargarFila also gives to NULL columns.
    ''' </summary>
    Public Sub New()
        cita_id = 0
        recurso_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table; an empty table yields an empty list rather than Nothing. The
    ''' data adapter can fill from a closed connection, so no explicit Open is needed here.
    ''' </summary>
    Public Overloads Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cita_recurso)
        Using comm = New MySqlCommand()
            Dim _list As New List(Of cita_recurso)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c"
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
    ''' Same flow as FillList with a bound parameter instead of text concatenation; the vbCrLf keeps
    ''' the WHERE clause apart from the table alias.
    ''' </summary>
    Public Overloads Shared Function FillListByCita(ByVal cita_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cita_recurso)
        Using comm = New MySqlCommand()
            Dim _list As New List(Of cita_recurso)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c" & vbCrLf
                .CommandText &= "WHERE cita_id = ?cita_id"
                .Parameters.AddWithValue("?cita_id", cita_id)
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
    ''' Mirror of FillListByCita, filtering on recurso_id; the list holds every pair that uses the
    ''' given resource.
    ''' </summary>
    Public Overloads Shared Function FillListByRecurso(ByVal recurso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cita_recurso)
        Using comm = New MySqlCommand()
            Dim _list As New List(Of cita_recurso)
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c" & vbCrLf
                .CommandText &= "WHERE recurso_id = ?recurso_id"
                .Parameters.AddWithValue("?recurso_id", recurso_id)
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
    ''' Appends to the list it is given rather than replacing it, so entries already in Lista stay;
    ''' the row count check only skips the loop.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cita_recurso))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _cita_recurso As New cita_recurso
                CargarFila(Fila, _cita_recurso)
                Lista.Add(_cita_recurso)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes straight into O's properties, which lets FillBycita_recurso pass Me. A NULL column
    ''' becomes 0, so a null key cannot be told apart from an unset one.
    ''' </summary>
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cita_recurso)
        If Fila("cita_id") IsNot DBNull.Value Then
            O.cita_id = Fila("cita_id")
        Else
            O.cita_id = 0
        End If
        If Fila("recurso_id") IsNot DBNull.Value Then
            O.recurso_id = Fila("recurso_id")
        Else
            O.recurso_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Filters on cita_id alone, so when a cita has several resources only the first row the server
    ''' returns is loaded. If nothing matches, the instance keeps whatever values it already had.
    ''' </summary>
    Public Sub FillBycita_recurso(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm = New MySqlCommand()
            With comm
                .CommandText = "SELECT " & CAMPOS & " FROM cita_recurso c WHERE cita_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies only the three scalar fields; the cached Cita and Recurso objects are not passed on,
    ''' so the clone runs its own queries when those properties are first read.
    ''' </summary>
    Public Function Clone() As cita_recurso
        Dim Obj As New cita_recurso
        With Obj
            .cita_id = cita_id
            .recurso_id = recurso_id
            .EstadoFila = EstadoFila
        End With
        Return Obj
    End Function
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            ' The connection is opened here when needed and left open afterwards; closing it is up
            ' to the caller.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Without a caller transaction the method owns a new one and commits or rolls it back
            ' itself; with one, both steps are left to the caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            _Comando.Transaction = tran
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO cita_recurso (cita_id,recurso_id) VALUES (?cita_id,?recurso_id)"
                _Parametro = _Comando.Parameters.Add("?cita_id", MySqlDbType.Int32, 11)
                _Parametro.Value = cita_id
                _Parametro = _Comando.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11)
                _Parametro.Value = recurso_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Rethrows as a plain Exception that carries only the message, so callers cannot
                ' catch MySqlException here.
                Throw New Exception(ex.Message)
            End Try
            ' On success cita_id is overwritten with the command's LastInsertedId, and the same
            ' value is returned.
            cita_id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Matches the row on both cita_id and recurso_id; returns True whenever no exception occurs,
    ''' however many rows matched.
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
                _Comando.CommandText = "UPDATE cita_recurso SET recurso_id=?recurso_id WHERE cita_id=?cita_id AND recurso_id=?recurso_id"
                _Parametro = _Comando.Parameters.Add("?cita_id", MySqlDbType.Int32, 11)
                _Parametro.Value = cita_id
                _Parametro = _Comando.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11)
                _Parametro.Value = recurso_id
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
    ''' ON DUPLICATE KEY UPDATE turns a key clash into an update of the existing row instead of an
    ''' error, so the call works whether or not the pair already exists.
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
                _Comando.CommandText = "INSERT INTO cita_recurso (cita_id,recurso_id) VALUES (?cita_id,?recurso_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE recurso_id=?recurso_id"
                _Parametro = _Comando.Parameters.Add("?cita_id", MySqlDbType.Int32, 11)
                _Parametro.Value = cita_id
                _Parametro = _Comando.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11)
                _Parametro.Value = recurso_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' cita_id is replaced only when LastInsertedId is positive; a zero leaves the current
            ' value, though the zero is still returned.
            If _Comando.LastInsertedId > 0 Then
                cita_id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes only the pair matching both ids; returns True even when no row matched, since the
    ''' affected row count is not checked.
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
                _Comando.CommandText = "DELETE FROM cita_recurso WHERE cita_id=?cita_id AND recurso_id=?recurso_id"
                _Parametro = _Comando.Parameters.Add("?cita_id", MySqlDbType.Int32, 11)
                _Parametro.Value = cita_id
                _Parametro = _Comando.Parameters.Add("?recurso_id", MySqlDbType.Int32, 11)
                _Parametro.Value = recurso_id
                _Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class

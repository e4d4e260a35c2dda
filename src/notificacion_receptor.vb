' Maps rows of the notificacion_receptor table to objects and back, using MySQL commands over a
' connection the caller supplies. The shared list functions run a SELECT built from CAMPOS, and
' CargarLista turns each DataRow into a new object through CargarFila. FillBynotificacion_receptor
' loads a single row into the current instance instead of returning a new one. Insert, Update,
' InsertUpdate and Delete open the connection if it is closed, then either run inside a
' transaction the caller passes or begin, commit and roll back their own. The Notificacion, Rol
' and Usuario properties turn the stored ids into objects on first read: the first from the
' database through the session connection, the other two from in-memory lists.
Imports MySql.Data.MySqlClient

''' <summary>
''' One row of notificacion_receptor. A zero in rol_id or usuario_id means "none": those columns are
''' saved as NULL by Insert, Update and InsertUpdate, and NULL columns load back as zero.
''' </summary>
Public Class notificacion_receptor
    ''' <summary>
    ''' Row key. It is zero until the object is saved; Insert sets it from LastInsertedId, and
    ''' InsertUpdate sets it only when that value is positive.
    ''' </summary>
    Private _id As Integer
    Private _notificacion_id As Integer
    Private _rol_id As Integer
    Private _usuario_id As Integer
    ''' <summary>
    ''' No method here reads this from the table or writes it back; only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Cached related objects, filled on the first read of the matching property. Assigning them
    ''' through the setters does not change notificacion_id, rol_id or usuario_id.
    ''' </summary>
    Private _Notificacion As notificacion
    Private _Rol As rol
    Private _Usuario As usuario

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Public Property notificacion_id As Integer
        Get
            Return _notificacion_id
        End Get
        Set(ByVal Value As Integer)
            _notificacion_id = Value
        End Set
    End Property

    Public Property rol_id As Integer
        Get
            Return _rol_id
        End Get
        Set(ByVal Value As Integer)
            _rol_id = Value
        End Set
    End Property

    Public Property usuario_id As Integer
        Get
            Return _usuario_id
        End Get
        Set(ByVal Value As Integer)
            _usuario_id = Value
        End Set
    End Property

    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Public Property Notificacion() As notificacion
        Get
            ' The object is built once and then cached. Changing notificacion_id later does not
            ' reload it, because only a Nothing cache triggers a load. With an id of zero or less,
            ' the getter returns an empty notificacion without querying.
            If IsNothing(_Notificacion) Then
                _Notificacion = New notificacion
                If (_notificacion_id > 0) Then
                    With ClsVariablesSesion.Instancia
                        _Notificacion.FillBynotificacion(_notificacion_id, .getConn)
                    End With
                End If

            End If
            Return _Notificacion
        End Get
        Set(ByVal Value As notificacion)
            _Notificacion = Value
        End Set
    End Property

    Public Property Rol() As rol
        Get
            ' Roles come from the in-memory list in ClsEnumerados, not from the database. If no
            ' role matches rol_id, Find returns Nothing, so the getter returns Nothing and
            ' searches again on the next read. With rol_id 0, it caches and returns an empty rol.
            If IsNothing(_Rol) Then
                _Rol = New rol
                If (_rol_id > 0) Then
                    _Rol = ClsEnumerados.Instancia.Roles.Find(Function(x) x.id = _rol_id)
                End If

            End If
            Return _Rol
        End Get
        Set(ByVal Value As rol)
            _Rol = Value
        End Set
    End Property

    Public Property Usuario() As usuario
        Get
            ' Same lookup as Rol, against lst_Usuario. An unmatched usuario_id yields Nothing, and
            ' a zero usuario_id yields an empty usuario.
            If IsNothing(_Usuario) Then
                _Usuario = New usuario
                If (_usuario_id > 0) Then
                    _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                End If

            End If
            Return _Usuario
        End Get
        Set(ByVal Value As usuario)
            _Usuario = Value
        End Set
    End Property

    Public Shared ReadOnly Property CAMPOS As String
        Get
            ' Each column is prefixed with the alias n, so every query using CAMPOS must alias the
            ' table as n, as all the FROM clauses here do. CargarFila reads these four column
            ' names from the result.
            Return "n.id,n.notificacion_id,n.rol_id,n.usuario_id"
        End Get
    End Property

    ''' <summary>
    ''' Zero in every id means unsaved with no links. EstadoFila is left at its Char default.
    ''' </summary>
    Public Sub New()

        _id = 0
        _notificacion_id = 0
        _rol_id = 0
        _usuario_id = 0
    End Sub

    Public Function Clone() As notificacion_receptor
        ' Only the scalar fields are copied. The cached Notificacion, Rol and Usuario objects are
        ' not copied, so the clone resolves them again on its first read.
        Dim o As New notificacion_receptor()
        o.id = _id
        o.notificacion_id = _notificacion_id
        o.rol_id = _rol_id
        o.usuario_id = _usuario_id
        o.EstadoFila = _EstadoFila
        Return o
    End Function

    ''' <summary>
    ''' Rellena una lista de : notificacion_receptor 
    ''' </summary>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    ''' <returns>List(Of notificacion_receptor)</returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of notificacion_receptor)
        ' Loads every row of the table. An empty table gives an empty list, not Nothing.
        ' DataAdapter.Fill opens a closed connection itself and closes it again afterwards.
        Using Comando As New MySqlCommand()
            Dim lista As New List(Of notificacion_receptor)()

            Comando.CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n"
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            da.Fill(Dt)

            CargarLista(Dt, lista)

            Return lista
        End Using

    End Function

    ''' <summary>
    ''' Rellena una lista de : notificacion_receptor desde la tabla : notificacion_receptor By notificacion_id
    ''' </summary>    
    ''' <param name="notificacion_id">notificacion_id</param>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    ''' <returns>List(Of notificacion_receptor)</returns>
    Public Shared Function FillListByNotificacion(ByVal notificacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand()
            Dim lista As New List(Of notificacion_receptor)()

            ' The vbCrLf keeps the FROM and WHERE parts apart; the id is bound through the ?name
            ' parameter syntax.
            Comando.CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n" & vbCrLf
            Comando.CommandText += "WHERE notificacion_id = ?notificacion_id"
            Comando.Parameters.AddWithValue("?notificacion_id", notificacion_id)
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Rellena una lista de : notificacion_receptor desde la tabla : notificacion_receptor By rol_id
    ''' </summary>    
    ''' <param name="rol_id">rol_id</param>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    ''' <returns>List(Of notificacion_receptor)</returns>
    Public Shared Function FillListByRol(ByVal rol_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand()
            Dim lista As New List(Of notificacion_receptor)()

            Comando.CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n" & vbCrLf
            ' Rows saved with rol_id 0 hold NULL, and NULL = 0 is never true in SQL, so
            ' FillListByRol(0) returns none of those rows.
            Comando.CommandText += "WHERE rol_id = ?rol_id"
            Comando.Parameters.AddWithValue("?rol_id", rol_id)
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Rellena una lista de : notificacion_receptor desde la tabla : notificacion_receptor By usuario_id
    ''' </summary>    
    ''' <param name="usuario_id">usuario_id</param>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    ''' <returns>List(Of notificacion_receptor)</returns>
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand()
            Dim lista As New List(Of notificacion_receptor)()

            Comando.CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n" & vbCrLf
            ' As with roles, asking for usuario_id 0 does not find rows whose usuario_id was saved
            ' as NULL.
            Comando.CommandText += "WHERE usuario_id = ?usuario_id"
            Comando.Parameters.AddWithValue("?usuario_id", usuario_id)
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Rellena una lista de : notificacion_receptor
    ''' </summary>
    ''' <param name="Dt">Datatable Con los datos</param>
    ''' <param name="Lista">Lista a Rellenar</param>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of notificacion_receptor))
        ' Each row gets its own new object, so no two entries in the list share state.
        If Dt.Rows.Count > 0 Then
            For Each R As DataRow In Dt.Rows
                Dim fila As New notificacion_receptor()
                CargarFila(R, fila)
                Lista.Add(fila)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rellena un objeto : notificacion_receptor
    ''' </summary>
    ''' <param name="Fila">DataRow Con los datos</param>
    ''' <param name="O">objeto a Rellenar</param>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As notificacion_receptor)
        'id
        If Fila("id") IsNot DBNull.Value Then
            ' The boxed column value is converted implicitly to Integer. A NULL column gives 0
            ' instead.
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        'notificacion_id
        If Fila("notificacion_id") IsNot DBNull.Value Then
            O.notificacion_id = Fila("notificacion_id")
        Else
            O.notificacion_id = 0
        End If
        'rol_id
        If Fila("rol_id") IsNot DBNull.Value Then
            ' Loading NULL as 0 mirrors the saving methods, which write 0 as NULL. For example,
            ' rol_id 0 is saved as NULL and loads back as 0, while rol_id 3 makes the round trip
            ' as 3.
            O.rol_id = Fila("rol_id")
        Else
            O.rol_id = 0
        End If
        'usuario_id
        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = Fila("usuario_id")
        Else
            O.usuario_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Rellena un objeto : notificacion_receptor por Id desde la tabla : notificacion_receptor 
    ''' </summary>
    '''<param name="Id">Id</param>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    Public Sub FillBynotificacion_receptor(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand()
            ' Only the first matching row is used. If no row has this id, the instance keeps
            ' whatever values it already held.
            Comando.CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n WHERE id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable()
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserta en la tabla : notificacion_receptor 
    ''' </summary>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand()
            ' The connection is opened here if needed and stays open afterwards; closing it is
            ' left to the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Transaction ownership: without a caller transaction, this method begins one and also
            ' commits or rolls it back. With a caller transaction, the caller alone decides its
            ' outcome.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' id is left out of the column list, so the database supplies it, and
                ' LastInsertedId is read after the insert.
                comm.CommandText = "INSERT INTO notificacion_receptor (notificacion_id,rol_id,usuario_id) VALUES (?notificacion_id,?rol_id,?usuario_id)"
                'notificacion_id
                param = comm.Parameters.Add("?notificacion_id", MySqlDbType.Int32, 10)
                param.Value = notificacion_id
                'rol_id
                param = comm.Parameters.Add("?rol_id", MySqlDbType.Int16, 5)
                If rol_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = rol_id
                End If
                'usuario_id
                param = comm.Parameters.Add("?usuario_id", MySqlDbType.Int32, 10)
                If usuario_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = usuario_id
                End If
                comm.ExecuteNonQuery()
                ' The row is committed here only when this method began the transaction. Under a
                ' caller transaction it stays uncommitted until the caller commits.
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Only a transaction this method began is rolled back; a caller transaction is
                ' left for the caller. The error is rethrown as a plain Exception carrying just
                ' the message, so callers see neither the original exception type nor its stack
                ' trace.
                Throw New Exception(ex.Message)
            End Try
            ' The generated key is stored in id, so a later Update or Delete on this object
            ' targets the new row. The Long from LastInsertedId is narrowed to Integer.
            id = comm.LastInsertedId
            Return comm.LastInsertedId
        End Using
    End Function


    ''' <summary>
    ''' Actualiza el objeto notificacion_receptor en la tabla : notificacion_receptor 
    ''' </summary>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' The row is matched by id. If no row has that id, including id 0, nothing changes
                ' and the method still returns True, because the affected-row count is not read.
                comm.CommandText = "UPDATE notificacion_receptor SET notificacion_id=?notificacion_id,rol_id=?rol_id,usuario_id=?usuario_id WHERE id=?id"
                'id
                param = comm.Parameters.Add("?id", MySqlDbType.Int32, 10)
                param.Value = id
                'notificacion_id
                param = comm.Parameters.Add("?notificacion_id", MySqlDbType.Int32, 10)
                param.Value = notificacion_id
                'rol_id
                param = comm.Parameters.Add("?rol_id", MySqlDbType.Int16, 5)
                If rol_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = rol_id
                End If
                'usuario_id
                param = comm.Parameters.Add("?usuario_id", MySqlDbType.Int32, 10)
                If usuario_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = usuario_id
                End If
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' True is returned on every completed call; failures reach the caller only as
            ' exceptions.
            Return True
        End Using
    End Function


    ''' <summary>
    ''' Inserta o Actualiza el objeto notificacion_receptor en la tabla : notificacion_receptor 
    ''' </summary>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' With id 0, NULL is sent for id, so the database chooses a new key and the row is
                ' inserted. With an id that already exists, for example 7, the duplicate key makes
                ' MySQL run the UPDATE part, which rewrites the other three columns of row 7.
                comm.CommandText = "INSERT INTO notificacion_receptor (id,notificacion_id,rol_id,usuario_id) VALUES (?id,?notificacion_id,?rol_id,?usuario_id)" & vbCrLf _
                & " ON DUPLICATE KEY UPDATE notificacion_id=?notificacion_id,rol_id=?rol_id,usuario_id=?usuario_id"
                'id
                param = comm.Parameters.Add("?id", MySqlDbType.Int32, 10)
                If id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = id
                End If
                'notificacion_id
                param = comm.Parameters.Add("?notificacion_id", MySqlDbType.Int32, 10)
                param.Value = notificacion_id
                'rol_id
                param = comm.Parameters.Add("?rol_id", MySqlDbType.Int16, 5)
                If rol_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = rol_id
                End If
                'usuario_id
                param = comm.Parameters.Add("?usuario_id", MySqlDbType.Int32, 10)
                If usuario_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = usuario_id
                End If
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when LastInsertedId is positive; otherwise the object keeps
            ' its current id. The returned value is LastInsertedId as it stands, so callers may
            ' get 0 even when a row was written.
            If comm.LastInsertedId > 0 Then
                id = comm.LastInsertedId
            End If
            Return comm.LastInsertedId
        End Using
    End Function


    ''' <summary>
    ''' Borra un objeto notificacion_receptor en la tabla : notificacion_receptor 
    ''' </summary>
    ''' <param name="_Conexion">Conexion a la base de datos</param>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using comm As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comm.Transaction = tran
            comm.Connection = _Conexion
            Try
                ' Only id selects the row; the other fields are ignored. With id 0, no row matches
                ' and the call still returns True.
                comm.CommandText = "DELETE FROM notificacion_receptor WHERE id=?id"
                'id
                comm.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The object keeps its id and other fields after the row is deleted.
            Return True
        End Using
    End Function
End Class

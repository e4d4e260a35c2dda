' Maps rows of the notificacion_receptor MySQL table to objects and back. The shared FillList
' methods run a SELECT built from CAMPOS, fill a DataTable and turn each row into an object
' through CargarLista and CargarFila, while FillBynotificacion_receptor loads one row into the
' current instance. Insert, Update, InsertUpdate and Delete write the instance's fields. They join
' a caller's transaction when one is passed, or else begin, commit or roll back their own. The
' Notificacion, Rol and Usuario properties resolve the stored ids lazily: the first from the
' database, the other two from lists held by ClsEnumerados.Instancia.
Imports MySql.Data.MySqlClient


Public Class notificacion_receptor
    Private _id As Int32
    Private _notificacion_id As Int32
    Private _rol_id As Int32
    Private _usuario_id As Int32
    ''' <summary>
    ''' No query or write in this class reads or stores EstadoFila. Only Clone copies it, so it
    ''' stays at the default Char until a caller sets it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property
    Public Property notificacion_id As Int32
        Get
            Return _notificacion_id
        End Get
        Set(value As Int32)
            _notificacion_id = value
        End Set
    End Property
    Public Property rol_id As Int32
        Get
            Return _rol_id
        End Get
        Set(value As Int32)
            _rol_id = value
        End Set
    End Property
    Public Property usuario_id As Int32
        Get
            Return _usuario_id
        End Get
        Set(value As Int32)
            _usuario_id = value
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

    Private _Notificacion As notificacion
    ''' <summary>
    ''' On first read this creates an empty notificacion and, if notificacion_id is positive, fills
    ''' it through the session connection. The result is cached in the field, so changing
    ''' notificacion_id later does not reload it unless the setter replaces it.
    ''' </summary>
    Public Property Notificacion() As notificacion
        Get
            If (_Notificacion Is Nothing) Then
                _Notificacion = New notificacion
                If (_notificacion_id > 0) Then
                    _Notificacion.FillBynotificacion(_notificacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Notificacion
        End Get
        Set(value As notificacion)
            _Notificacion = value
        End Set
    End Property

    Private _Rol As rol
    ''' <summary>
    ''' A rol_id of 0 yields a blank rol that is cached. Otherwise the rol is looked up in
    ''' ClsEnumerados.Instancia.Roles. If no entry has that id, Find returns Nothing, so the
    ''' property returns Nothing and repeats the search on the next read.
    ''' </summary>
    Public Property Rol() As rol
        Get
            If (_Rol Is Nothing) Then
                _Rol = New rol
                If (_rol_id > 0) Then
                    _Rol = ClsEnumerados.Instancia.Roles.Find(Function(x) x.id = _rol_id)
                End If
            End If
            Return _Rol
        End Get
        Set(value As rol)
            _Rol = value
        End Set
    End Property

    Private _Usuario As usuario
    ''' <summary>
    ''' Works like Rol, but searches ClsEnumerados.Instancia.lst_Usuario. An unmatched id returns
    ''' Nothing and is looked up again on every read.
    ''' </summary>
    Public Property Usuario() As usuario
        Get
            If (_Usuario Is Nothing) Then
                _Usuario = New usuario
                If (_usuario_id > 0) Then
                    _Usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                End If
            End If
            Return _Usuario
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Every column here is qualified with the alias n, so each SELECT that uses CAMPOS must alias
    ''' the table as n. The DataTable columns come back unqualified (id, notificacion_id and so on),
    ''' which is how CargarFila reads them.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "n.id,n.notificacion_id,n.rol_id,n.usuario_id"
        End Get
    End Property

    ''' <summary>
    ''' Zero stands for "not set" throughout the class. The navigation properties skip their lookups
    ''' for it, and the write methods send NULL instead of 0 for rol_id and usuario_id, and for id
    ''' in InsertUpdate.
    ''' </summary>
    Public Sub New()
        id = 0
        notificacion_id = 0
        rol_id = 0
        usuario_id = 0
    End Sub

    ''' <summary>
    ''' Only the scalar fields are copied. Cached Notificacion, Rol and Usuario objects are not
    ''' carried over, so the copy resolves them again on first read.
    ''' </summary>
    Public Function Clone() As notificacion_receptor
        Dim _copia As New notificacion_receptor
        With _copia
            .id = Me.id
            .notificacion_id = Me.notificacion_id
            .rol_id = Me.rol_id
            .usuario_id = Me.usuario_id
            .EstadoFila = Me.EstadoFila
        End With
        Return _copia
    End Function

    ''' <summary>
    ''' Returns every row of the table, or an empty list when the table has none.
    ''' MySqlDataAdapter.Fill opens a closed connection for the query and closes it again
    ''' afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand
            Dim _res As New List(Of notificacion_receptor)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim _Dt As New DataTable
                Da.Fill(_Dt)
                CargarLista(_Dt, _res)
            End With
            Return _res
        End Using
    End Function

    ''' <summary>
    ''' The id is bound as a parameter rather than concatenated into the SQL. FillListByRol and
    ''' FillListByUsuario follow the same pattern with their own column.
    ''' </summary>
    Public Shared Function FillListByNotificacion(ByVal notificacion_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand
            Dim _res As New List(Of notificacion_receptor)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n" & vbCrLf
                .CommandText &= "WHERE notificacion_id = ?notificacion_id"
                .Parameters.AddWithValue("?notificacion_id", notificacion_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim _Dt As New DataTable
                Da.Fill(_Dt)
                CargarLista(_Dt, _res)
            End With
            Return _res
        End Using
    End Function

    Public Shared Function FillListByRol(ByVal rol_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand
            Dim _res As New List(Of notificacion_receptor)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n" & vbCrLf
                .CommandText &= "WHERE rol_id = ?rol_id"
                .Parameters.AddWithValue("?rol_id", rol_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim _Dt As New DataTable
                Da.Fill(_Dt)
                CargarLista(_Dt, _res)
            End With
            Return _res
        End Using
    End Function

    Public Shared Function FillListByUsuario(ByVal usuario_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of notificacion_receptor)
        Using Comando As New MySqlCommand
            Dim _res As New List(Of notificacion_receptor)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n" & vbCrLf
                .CommandText &= "WHERE usuario_id = ?usuario_id"
                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comando)
                Dim _Dt As New DataTable
                Da.Fill(_Dt)
                CargarLista(_Dt, _res)
            End With
            Return _res
        End Using
    End Function

    ''' <summary>
    ''' Objects are appended in the order the rows came back. The list is filled in place, so
    ''' anything it already held is kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of notificacion_receptor))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim Obj As New notificacion_receptor
                CargarFila(Fila, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL column becomes 0. This mirrors the write methods, which store 0 as NULL, so a row
    ''' saved with rol_id 0 reads back as rol_id 0. Non-null values are converted implicitly to
    ''' Int32.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As notificacion_receptor)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("notificacion_id") IsNot DBNull.Value Then
            O.notificacion_id = Fila("notificacion_id")
        Else
            O.notificacion_id = 0
        End If
        If Fila("rol_id") IsNot DBNull.Value Then
            O.rol_id = Fila("rol_id")
        Else
            O.rol_id = 0
        End If
        If Fila("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = Fila("usuario_id")
        Else
            O.usuario_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads into this instance rather than returning a new one. If no row matches the id, every
    ''' field keeps its previous value.
    ''' </summary>
    Public Sub FillBynotificacion_receptor(Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM notificacion_receptor n WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim Da As New MySqlDataAdapter(Comando)
                Dim _Dt As New DataTable
                Da.Fill(_Dt)

                If (_Dt.Rows.Count > 0) Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The id column is left out, so the database assigns it. After a successful execute, the new
    ''' key is written to id and also returned. notificacion_id is sent as is, even when 0, unlike
    ''' rol_id and usuario_id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim vParam As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using Comando As New MySqlCommand
            ' A closed connection is opened here and left open afterwards, so closing it is up to
            ' the caller.
            If (_Conexion.State = ConnectionState.Closed) Then
                _Conexion.Open()
            End If
            ' Without a caller transaction, this method owns its own and commits or rolls it back.
            ' With one, it only enlists the command and leaves commit or rollback to the caller.
            If (_tran Is Nothing) Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            Comando.Transaction = ltran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO notificacion_receptor (notificacion_id,rol_id,usuario_id) VALUES (?notificacion_id,?rol_id,?usuario_id)"
                vParam = Comando.Parameters.Add("?notificacion_id", MySqlDbType.UInt32, 10)
                vParam.Value = notificacion_id
                vParam = Comando.Parameters.Add("?rol_id", MySqlDbType.UInt24, 5)
                If (rol_id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = rol_id
                End If
                vParam = Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If (usuario_id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = usuario_id
                End If
                Comando.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    ltran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    ltran.Rollback()
                End If
                ' Only the message is kept. Callers receive a plain Exception rather than the
                ' original MySqlException type or stack trace.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after a successful execute and, when the transaction is local, after
            ' the commit.
            id = Comando.LastInsertedId
            Return Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Matches the row by id and overwrites the other three columns. It returns True whenever no
    ''' exception occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim vParam As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using Comando As New MySqlCommand
            If (_Conexion.State = ConnectionState.Closed) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            Comando.Transaction = ltran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE notificacion_receptor SET notificacion_id=?notificacion_id,rol_id=?rol_id,usuario_id=?usuario_id WHERE id=?id"
                vParam = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                vParam.Value = id
                vParam = Comando.Parameters.Add("?notificacion_id", MySqlDbType.UInt32, 10)
                vParam.Value = notificacion_id
                vParam = Comando.Parameters.Add("?rol_id", MySqlDbType.UInt24, 5)
                If (rol_id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = rol_id
                End If
                vParam = Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                ' As in Insert, a usuario_id of 0 is stored as NULL. The same holds in InsertUpdate.
                If (usuario_id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = usuario_id
                End If
                Comando.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    ltran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    ltran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' An id of 0 is sent as NULL, so the database assigns a new key and a new row is inserted. A
    ''' nonzero id that already exists instead updates that row's other three columns. For example,
    ''' id 7 with an existing row 7 changes row 7 in place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim vParam As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using Comando As New MySqlCommand

            If (_Conexion.State = ConnectionState.Closed) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If

            Comando.Transaction = ltran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO notificacion_receptor (id,notificacion_id,rol_id,usuario_id) VALUES (?id,?notificacion_id,?rol_id,?usuario_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE notificacion_id=?notificacion_id,rol_id=?rol_id,usuario_id=?usuario_id"
                vParam = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If (id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = id
                End If
                vParam = Comando.Parameters.Add("?notificacion_id", MySqlDbType.UInt32, 10)
                vParam.Value = notificacion_id
                vParam = Comando.Parameters.Add("?rol_id", MySqlDbType.UInt24, 5)
                If (rol_id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = rol_id
                End If
                vParam = Comando.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If (usuario_id = 0) Then
                    vParam.Value = DBNull.Value
                Else
                    vParam.Value = usuario_id
                End If
                Comando.ExecuteNonQuery()
                If (_tran Is Nothing) Then
                    ltran.Commit()
                End If
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    ltran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive value replaces id. When the driver reports 0, the current id is
            ' kept, although the method still returns that 0.
            If (Comando.LastInsertedId > 0) Then
                id = Comando.LastInsertedId
            End If
            Return Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id and returns True unless an exception occurs, whether or not a row was removed.
    ''' The instance keeps its id and other fields afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim vParam As New MySqlParameter
        Dim ltran As MySqlTransaction
        Using Comando As New MySqlCommand
            If (_Conexion.State = ConnectionState.Closed) Then
                _Conexion.Open()
            End If
            If (_tran Is Nothing) Then
                ltran = _Conexion.BeginTransaction
            Else
                ltran = _tran
            End If
            Comando.Transaction = ltran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM notificacion_receptor WHERE id=?id"
                vParam = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                vParam.Value = id
                Comando.ExecuteNonQuery()
                If (_tran Is Nothing) Then ltran.Commit()
            Catch ex As Exception
                If (_tran Is Nothing) Then
                    ltran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class

' Maps rows of the tarjeta_liquidacion_acreditacion table to objects that hold an amount plus keys
' to a tarjeta_liquidacion and an ingreso_tipo, and writes them back. The shared FillList methods
' build a SELECT from CAMPOS and fill a DataTable. They then pass it to CargarLista, which turns
' each row into an object through CargarFila. The instance FillBy method reuses CargarFila to load
' one row into the current object. Insert, Update, InsertUpdate and Delete share one pattern: open
' a closed connection, use the caller's transaction if one is given, and otherwise run, commit or
' roll back their own.
Imports MySql.Data.MySqlClient
Imports modEntities.Entidad
Imports System.Linq

Public Class tarjeta_liquidacion_acreditacion
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            Me._id = value
        End Set
    End Property
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return Me._importe
        End Get
        Set(ByVal value As Decimal)
            Me._importe = value
        End Set
    End Property
    Private _tarjeta_liquidacion_id As Integer
    Public Property tarjeta_liquidacion_id() As Integer
        Get
            Return Me._tarjeta_liquidacion_id
        End Get
        Set(ByVal value As Integer)
            Me._tarjeta_liquidacion_id = value
        End Set
    End Property
    Private _ingreso_tipo_id As Integer
    Public Property ingreso_tipo_id() As Integer
        Get
            Return Me._ingreso_tipo_id
        End Get
        Set(ByVal value As Integer)
            Me._ingreso_tipo_id = value
        End Set
    End Property
    ''' <summary>
    ''' Row-state marker that none of the SQL here reads or writes. It is only carried in memory and
    ''' copied by Clone.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    Private _Ingreso_tipo As ingreso_tipo
    Public Property Ingreso_tipo() As ingreso_tipo
        Get
            If _Ingreso_tipo Is Nothing Then
                _Ingreso_tipo = New ingreso_tipo
                If Me._ingreso_tipo_id > 0 Then
                    ' An id missing from lstIngresoTipo leaves the empty ingreso_tipo. The result is
                    ' cached, so changing ingreso_tipo_id later does not refresh this object. An
                    ' id of zero or less yields an empty ingreso_tipo instead of a lookup.
                    _Ingreso_tipo = If(ClsEnumerados.Instancia.lstIngresoTipo.FirstOrDefault(Function(it) it.id = Me.ingreso_tipo_id), _Ingreso_tipo)
                End If
            End If
            Return _Ingreso_tipo
        End Get
        Set(ByVal value As ingreso_tipo)
            _Ingreso_tipo = value
        End Set
    End Property

    Private _Tarjeta_liquidacion As tarjeta_liquidacion
    Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
        Get
            ' Resolved lazily and cached, like Ingreso_tipo. The first read with a positive
            ' tarjeta_liquidacion_id loads that row through the session connection. An id of zero
            ' or less returns an empty tarjeta_liquidacion. Later changes to
            ' tarjeta_liquidacion_id are not reflected until the property is set again.
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If Me._tarjeta_liquidacion_id > 0 Then
                    _Tarjeta_liquidacion.FillBytarjeta_liquidacion(Me._tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(ByVal value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property

#Region " Parametros "
   
    ''' <summary>
    ''' Every SELECT here prefixes columns with the alias t. Any query that uses this list must
    ''' alias the table as t. CargarFila reads the columns by these unprefixed names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.importe,t.tarjeta_liquidacion_id,t.ingreso_tipo_id"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' EstadoFila is not set and keeps the Char default. The navigation properties stay Nothing
    ''' until first read.
    ''' </summary>
    Public Sub New()
        id = 0
        importe = 0
        tarjeta_liquidacion_id = 0
        ingreso_tipo_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the four stored values and EstadoFila. The cached Ingreso_tipo and
    ''' Tarjeta_liquidacion objects are not copied, so the clone resolves them again from its own
    ''' ids on first access.
    ''' </summary>
    Public Function Clone() As tarjeta_liquidacion_acreditacion
        Dim o As tarjeta_liquidacion_acreditacion = New tarjeta_liquidacion_acreditacion
        o.id = id
        o.importe = importe
        o.tarjeta_liquidacion_id = tarjeta_liquidacion_id
        o.ingreso_tipo_id = ingreso_tipo_id
        o.EstadoFila = EstadoFila
        Return o
    End Function

#Region " Select "

    ''' <summary>
    ''' Returns every row of the table with no filter or ordering. An empty table yields an empty
    ''' list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_acreditacion)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_acreditacion)
            _Comando.CommandText = "SELECT " & tarjeta_liquidacion_acreditacion.CAMPOS & " FROM tarjeta_liquidacion_acreditacion t"
            _Comando.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            tarjeta_liquidacion_acreditacion.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByIngreso_tipo(ingreso_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_acreditacion)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_acreditacion)
            ' The line break inside this literal is what separates the alias t from the appended
            ' WHERE. Without it the text would read "tWHERE" and the query would fail.
            _Comando.CommandText = "SELECT " & tarjeta_liquidacion_acreditacion.CAMPOS & " FROM tarjeta_liquidacion_acreditacion t
" 
            _Comando.CommandText &= "WHERE ingreso_tipo_id = ?ingreso_tipo_id"
            ' The id travels as a parameter rather than being concatenated into the SQL. A value
            ' with no matching rows returns an empty list.
            _Comando.Parameters.AddWithValue("?ingreso_tipo_id", ingreso_tipo_id)
            _Comando.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            tarjeta_liquidacion_acreditacion.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_liquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_acreditacion)
        Using _Comando As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_acreditacion)
            ' Same construction as FillListByIngreso_tipo: the embedded line break keeps the alias
            ' and the WHERE clause apart. The parameter name must match the
            ' ?tarjeta_liquidacion_id placeholder.
            _Comando.CommandText = "SELECT " & tarjeta_liquidacion_acreditacion.CAMPOS & " FROM tarjeta_liquidacion_acreditacion t
" 
            _Comando.CommandText &= "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
            _Comando.Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
            _Comando.Connection = _Conexion
            Dim _Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable
            _Da.Fill(Dt)
            tarjeta_liquidacion_acreditacion.CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and never clears it. A table with no rows leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_acreditacion))
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim o As New tarjeta_liquidacion_acreditacion
                CargarFila(_Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull and mapped to 0 in that case. For example, a row with
    ''' importe NULL and ingreso_tipo_id 3 gives importe 0 and ingreso_tipo_id 3. The other values
    ''' are converted implicitly from the row's object values to the property types.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_acreditacion)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Fila("importe") IsNot DBNull.Value Then
            O.importe = Fila("importe")
        Else
            O.importe = 0
        End If

        If Fila("tarjeta_liquidacion_id") IsNot DBNull.Value Then
            O.tarjeta_liquidacion_id = Fila("tarjeta_liquidacion_id")
        Else
            O.tarjeta_liquidacion_id = 0
        End If

        If Fila("ingreso_tipo_id") IsNot DBNull.Value Then
            O.ingreso_tipo_id = Fila("ingreso_tipo_id")
        Else
            O.ingreso_tipo_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads the row with the given Id into this instance. When no row matches, the current values
    ''' are left exactly as they were, so the caller cannot tell a miss from a hit except by
    ''' checking the fields.
    ''' </summary>
    Public Sub FillBytarjeta_liquidacion_acreditacion(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            _Comando.CommandText = "SELECT " & tarjeta_liquidacion_acreditacion.CAMPOS & " FROM tarjeta_liquidacion_acreditacion t WHERE id=?id"
            _Comando.Connection = _Conexion
            _Comando.Parameters.AddWithValue("id", Id)
            Dim _Da As New MySqlDataAdapter(_Comando)
            Dim Dt As New DataTable

            _Da.Fill(Dt)

            If Dt.Rows.Count > 0 Then
                Dim _Fila As DataRow = Dt.Rows(0)
                tarjeta_liquidacion_acreditacion.CargarFila(_Fila, Me)
            End If

        End Using
    End Sub

#End Region

#Region " Insert "
    ''' <summary>
    ''' The id column is left out of the INSERT, so the database supplies the key. The method
    ''' returns it and also stores it in id. When a transaction is passed in, the caller decides
    ''' when to commit or roll back. The connection is opened if closed but is never closed here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Reader As MySqlDataReader
        Dim _Comando As New MySqlCommand
        Dim _Parameter As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _transLocal As MySqlTransaction
            ' Ownership rule shared by all four write methods. Only a transaction created here is
            ' committed or rolled back here. A caller-supplied transaction is left open for the
            ' caller, even on failure.
            If _tran Is Nothing Then
                _transLocal = _Conexion.BeginTransaction()
            Else
                _transLocal = _tran
            End If

            _Comando.Transaction = _transLocal

            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO tarjeta_liquidacion_acreditacion (importe,tarjeta_liquidacion_id,ingreso_tipo_id) VALUES (?importe,?tarjeta_liquidacion_id,?ingreso_tipo_id)"
                _Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = importe
                _Comando.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10).Value = tarjeta_liquidacion_id
                _Comando.Parameters.Add("?ingreso_tipo_id", MySqlDbType.Int32, 10).Value = ingreso_tipo_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _transLocal.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _transLocal.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message.
                ' Catching a connector-specific exception type around these methods will therefore
                ' not match.
                Throw New Exception(ex.Message)
            End Try
            ' Read after commit on the same command. For a new object with id 0, a generated key
            ' of 27 makes both id and the return value 27.
            Me.id = _Comando.LastInsertedId
            Return _Comando.LastInsertedId
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function
#End Region

#Region " Update "

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Reader As MySqlDataReader
        Dim _Comando As New MySqlCommand
        Dim _Parameter As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _transLocal As MySqlTransaction
            If _tran Is Nothing Then
                _transLocal = _Conexion.BeginTransaction()
            Else
                _transLocal = _tran
            End If

            _Comando.Transaction = _transLocal

            _Comando.Connection = _Conexion
            Try
                ' Overwrites all three data columns of the row whose key equals id. Every field
                ' must hold its intended value before the call, not only the changed ones.
                _Comando.CommandText = "UPDATE tarjeta_liquidacion_acreditacion " _
                     & "SET importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,ingreso_tipo_id=?ingreso_tipo_id " _
                     & "WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = id
                _Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 10).Value = importe
                _Comando.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10).Value = tarjeta_liquidacion_id
                _Comando.Parameters.Add("?ingreso_tipo_id", MySqlDbType.Int32, 10).Value = ingreso_tipo_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _transLocal.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _transLocal.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Returns True whenever the statement runs without error. The affected row count is
            ' not inspected, so an id that matches no row still yields True.
            Return True
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' A single statement either inserts a row or updates the existing row with the same key. This
    ''' lets a caller save an object without knowing whether it is already stored.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Reader As MySqlDataReader
        Dim _Comando As New MySqlCommand
        Dim _Parameter As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _transLocal As MySqlTransaction
            If _tran Is Nothing Then
                _transLocal = _Conexion.BeginTransaction()
            Else
                _transLocal = _tran
            End If
            _Comando.Transaction = _transLocal
            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "INSERT INTO tarjeta_liquidacion_acreditacion (id,importe,tarjeta_liquidacion_id,ingreso_tipo_id) VALUES (?id,?importe,?tarjeta_liquidacion_id,?ingreso_tipo_id)
 ON DUPLICATE KEY UPDATE importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,ingreso_tipo_id=?ingreso_tipo_id"
                _Parameter = _Comando.Parameters.Add("?id", MySqlDbType.Int32, 10)
                ' An unsaved object (id 0) sends NULL instead of 0 for the key. With id 15, the
                ' value 15 is sent, and an existing row 15 is updated through the ON DUPLICATE KEY
                ' branch.
                If id = 0 Then
                    _Parameter.Value = DBNull.Value
                Else
                    _Parameter.Value = id
                End If
                _Parameter = _Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 10)
                _Parameter.Value = importe
                _Parameter = _Comando.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.Int32, 10)
                _Parameter.Value = tarjeta_liquidacion_id
                _Parameter = _Comando.Parameters.Add("?ingreso_tipo_id", MySqlDbType.Int32, 10)
                _Parameter.Value = ingreso_tipo_id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _transLocal.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _transLocal.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try

            ' id is only replaced when the command reports a positive generated key. Otherwise the
            ' id the object already had is kept, but the method still returns the raw
            ' LastInsertedId.
            If _Comando.LastInsertedId > 0 Then
                id = _Comando.LastInsertedId
            End If
            Return _Comando.LastInsertedId
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Removes the row whose key equals the current id. Like Update, it returns True on any
    ''' error-free run, including when no row matched. The in-memory object keeps all its values
    ''' afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Reader As MySqlDataReader
        Dim _Comando As New MySqlCommand
        Dim _Parameter As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            Dim _transLocal As MySqlTransaction
            If _tran Is Nothing Then
                _transLocal = _Conexion.BeginTransaction()
            Else
                _transLocal = _tran
            End If

            _Comando.Transaction = _transLocal

            _Comando.Connection = _Conexion
            Try
                _Comando.CommandText = "DELETE FROM tarjeta_liquidacion_acreditacion WHERE id=?id"
                _Comando.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = id
                _Comando.ExecuteNonQuery()

                If _tran Is Nothing Then
                    _transLocal.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    _transLocal.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not _Comando Is Nothing Then _Comando.Dispose()
        End Try
    End Function

#End Region

End Class
'TABLA = tarjeta_liquidacion_acreditacion
'LLAVE = id

' Maps rows of the variacion_precio table to objects and writes them back through MySQL
' Connector/NET. Reads share the CAMPOS column list and fill a DataTable, and CargarLista and
' CargarFila turn each row into an instance, replacing NULLs with the same defaults the
' constructor sets. The write methods (Insert, Update, InsertUpdate and Delete) follow one
' pattern. Each opens the connection if it is closed, then uses the caller's transaction or starts
' its own. It commits or rolls back only a transaction it started itself. The related producto_stk
' is loaded lazily on first access through the session connection.
Imports MySql.Data.MySqlClient
Public Class variacion_precio
#Region "Propiedades"
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal Value As String)
            _tipo = Value
        End Set
    End Property

    Private _valor As Decimal
    Public Property valor() As Decimal
        Get
            Return _valor
        End Get
        Set(ByVal Value As Decimal)
            _valor = Value
        End Set
    End Property

    Private _precio_ant As Decimal
    Public Property precio_ant() As Decimal
        Get
            Return _precio_ant
        End Get
        Set(ByVal Value As Decimal)
            _precio_ant = Value
        End Set
    End Property

    Private _prodcuto_stk_id As Integer
    Public Property prodcuto_stk_id() As Integer
        Get
            Return _prodcuto_stk_id
        End Get
        Set(ByVal Value As Integer)
            _prodcuto_stk_id = Value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property


    ''' <summary>
    ''' Cache for the related stock product. It stays Nothing until the first Get, or until a caller
    ''' assigns it.
    ''' </summary>
    Private _Producto_stk As producto_stk
    Public Property Producto_stk() As producto_stk
        Get
            ' The first read creates and caches the object even when prodcuto_stk_id is 0, and in
            ' that case it stays unfilled. Changing prodcuto_stk_id later does not reload the
            ' cached instance. Loading uses the session connection, not one passed in by the
            ' caller.
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                If _prodcuto_stk_id > 0 Then
                    _Producto_stk.FillByproducto_stk(_prodcuto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto_stk
        End Get
        Set(ByVal value As producto_stk)
            _Producto_stk = value
        End Set
    End Property



#End Region
    ''' <summary>
    ''' Column list with alias v, used by every SELECT in this class. Each column that CargarFila
    ''' reads must appear here, or Fila.Item throws.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "v.id,v.tipo,v.valor,v.costo_ant,v.precio_ant,v.prodcuto_stk_id"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is not set here, so it keeps the default Char value.
    ''' </summary>
    Sub New()
        id = 0
        tipo = ""
        valor = 0
        precio_ant = 0
        prodcuto_stk_id = 0

    End Sub
    ''' <summary>
    ''' Copies the scalar fields, including EstadoFila, but not the cached _Producto_stk. The clone
    ''' therefore loads its own product on first access.
    ''' </summary>
    Public Function Clone() As variacion_precio
        Dim _VariacionPrecio As New variacion_precio
        _VariacionPrecio.id = id
        _VariacionPrecio.tipo = tipo
        _VariacionPrecio.valor = valor
        _VariacionPrecio.precio_ant = precio_ant
        _VariacionPrecio.prodcuto_stk_id = prodcuto_stk_id
        _VariacionPrecio.EstadoFila = EstadoFila
        Return _VariacionPrecio
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of variacion_precio)
        Using _Mycomm As New MySqlCommand
            Dim _Resultados As New List(Of variacion_precio)
            ' No WHERE clause, so every row is returned; an empty table gives an empty list.
            _Mycomm.CommandText = "SELECT " & CAMPOS & " FROM variacion_precio v"
            _Mycomm.Connection = _Conexion
            'Ejecuta una condulta que nos devuelve VariacionPrecio 
            Dim _MyDat As New MySqlDataAdapter(_Mycomm)
            Dim _Dt As New DataTable
            _MyDat.Fill(_Dt)
            CargarLista(_Dt, _Resultados)
            Return _Resultados
        End Using
    End Function
    Public Shared Function FillListByProducto_stk(ByVal prodcuto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of variacion_precio)
        Using _Mycomm As New MySqlCommand
            Dim _Resultados As New List(Of variacion_precio)
            _Mycomm.CommandText = "SELECT " & CAMPOS & " FROM variacion_precio v" & vbCrLf
            _Mycomm.CommandText &= "WHERE prodcuto_stk_id = ?prodcuto_stk_id"
            ' The id is bound as a parameter rather than concatenated into the SQL text.
            _Mycomm.Parameters.AddWithValue("?prodcuto_stk_id", prodcuto_stk_id)

            _Mycomm.Connection = _Conexion
            'Ejecuta una condulta que nos devuelve VariacionPrecio 
            Dim _MyDat As New MySqlDataAdapter(_Mycomm)
            Dim _Dt As New DataTable
            _MyDat.Fill(_Dt)
            CargarLista(_Dt, _Resultados)
            Return _Resultados
        End Using
    End Function
    ''' <summary>
    ''' Appends to Lista in DataTable order without clearing it, so entries already in the list are
    ''' kept.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of variacion_precio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim _Tmp As New variacion_precio
                CargarFila(Fila, _Tmp)
                Lista.Add(_Tmp)
            Next
        End If
    End Sub
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As variacion_precio)
        ' Each NULL falls back to the constructor's default (0 or ""). Non-null values are
        ' converted implicitly from Object, so a value that cannot convert throws
        ' InvalidCastException.
        If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id") Else O.id = 0
        If Fila.Item("tipo") IsNot DBNull.Value Then O.tipo = Fila.Item("tipo") Else O.tipo = ""
        If Fila.Item("valor") IsNot DBNull.Value Then O.valor = Fila.Item("valor") Else O.valor = 0
        If Fila.Item("precio_ant") IsNot DBNull.Value Then O.precio_ant = Fila.Item("precio_ant") Else O.precio_ant = 0
        If Fila.Item("prodcuto_stk_id") IsNot DBNull.Value Then O.prodcuto_stk_id = Fila.Item("prodcuto_stk_id") Else O.prodcuto_stk_id = 0
    End Sub
    ''' <summary>
    ''' Fills this instance from the first matching row. If no row matches, every field keeps its
    ''' current value.
    ''' </summary>
    Public Sub FillByvariacion_precio(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Mycomm As New MySqlCommand
            _Mycomm.CommandText = "SELECT " & CAMPOS & " FROM variacion_precio v WHERE id=?id"
            _Mycomm.Connection = _Conexion
            _Mycomm.Parameters.AddWithValue("id", Id)
            Dim _MyDat As New MySqlDataAdapter(_Mycomm)
            Dim _Dt As New DataTable
            _MyDat.Fill(_Dt)
            If _Dt.Rows.Count > 0 Then
                CargarFila(_Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Returns the key reported by LastInsertedId and also stores it in id. Without _tran, the
    ''' insert runs in its own transaction.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Mycomm As New MySqlCommand
        Dim _MyTran As MySqlTransaction
        Dim _newParam As New MySqlParameter
        Try
            ' A connection opened here is not closed by the method; it stays open for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()


            End If
            ' Whoever starts the transaction owns it. A transaction passed in is never committed
            ' or rolled back here, so the caller can group several writes.
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction()
            Else
                _MyTran = _tran
            End If

            _Mycomm.Transaction = _MyTran

            _Mycomm.Connection = _Conexion
            Try
                _Mycomm.CommandText = "INSERT INTO variacion_precio (id,tipo,valor,precio_ant,prodcuto_stk_id) VALUES (?id,?tipo,?valor,?precio_ant,?prodcuto_stk_id)"
                _Mycomm.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                _Mycomm.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = tipo
                _Mycomm.Parameters.Add("?valor", MySqlDbType.Decimal, 9).Value = valor
                _Mycomm.Parameters.Add("?precio_ant", MySqlDbType.Decimal, 9).Value = precio_ant
                _Mycomm.Parameters.Add("?prodcuto_stk_id", MySqlDbType.UInt32, 10).Value = prodcuto_stk_id
                _Mycomm.ExecuteNonQuery()
                ' Commits only a transaction this method started. A caller-supplied one stays open
                ' until the caller ends it.
                If _tran Is Nothing Then
                    _MyTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTran.Rollback()
                End If
                ' Rethrown as a plain Exception with only the message, so callers lose the
                ' original exception type and stack trace.
                Throw New Exception(ex.Message)
            End Try
            ' Writes the generated key back so the object can be updated or deleted afterward. For
            ' example, if the server assigns 57, id becomes 57 and 57 is returned.
            Me.id = _Mycomm.LastInsertedId
            Return _Mycomm.LastInsertedId
        Finally
            ' Runs on every path, including the rethrow, so the command is always disposed.
            If Not _Mycomm Is Nothing Then _Mycomm.Dispose()
        End Try

    End Function

        ''' <summary>
        ''' Matches the row by id and overwrites all its other columns. It returns True whenever no
        ''' exception occurs, even if no row has that id, because the row count from ExecuteNonQuery
        ''' is ignored.
        ''' </summary>
        Public Function Update(ByRef _Conexion As MySqlConnection , Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Mycomm As New MySqlCommand
        Dim _MyTran As MySqlTransaction
        Dim _newParam As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()


            End If
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction()
            Else
                _MyTran = _tran
            End If

            _Mycomm.Transaction = _MyTran

            _Mycomm.Connection = _Conexion
            Try
                _Mycomm.CommandText = "UPDATE variacion_precio SET tipo=?tipo,valor=?valor,precio_ant=?precio_ant,prodcuto_stk_id=?prodcuto_stk_id WHERE id=?id"
                ' Parameter order does not matter, since parameters are matched by name.
                _Mycomm.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                _Mycomm.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = tipo
                _Mycomm.Parameters.Add("?valor", MySqlDbType.Decimal, 9).Value = valor
                _Mycomm.Parameters.Add("?precio_ant", MySqlDbType.Decimal, 9).Value = precio_ant
                _Mycomm.Parameters.Add("?prodcuto_stk_id", MySqlDbType.UInt32, 10).Value = prodcuto_stk_id
                _Mycomm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not _Mycomm Is Nothing Then _Mycomm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upsert: inserts a new row, or, when the insert collides with an existing key, updates tipo,
    ''' valor, precio_ant and prodcuto_stk_id of that row. It returns LastInsertedId.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection , Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _Mycomm As New MySqlCommand
        Dim _MyTran As MySqlTransaction
        Dim _newParam As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()


            End If
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction()
            Else
                _MyTran = _tran
            End If

            _Mycomm.Transaction = _MyTran

            _Mycomm.Connection = _Conexion
            Try
                _Mycomm.CommandText = "INSERT INTO variacion_precio (id,tipo,valor,precio_ant,prodcuto_stk_id) VALUES (?id,?tipo,?valor,?precio_ant,?prodcuto_stk_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE tipo=?tipo,valor=?valor,precio_ant=?precio_ant,prodcuto_stk_id=?prodcuto_stk_id"
                _Mycomm.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                _Mycomm.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = tipo
                _Mycomm.Parameters.Add("?valor", MySqlDbType.Decimal, 9).Value = valor
                _Mycomm.Parameters.Add("?precio_ant", MySqlDbType.Decimal, 9).Value = precio_ant
                _Mycomm.Parameters.Add("?prodcuto_stk_id", MySqlDbType.UInt32, 10).Value = prodcuto_stk_id
                _Mycomm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId overwrites id. A zero result leaves the caller's id
            ' unchanged while still being returned.
            If _Mycomm.LastInsertedId > 0 Then
                Me.id = _Mycomm.LastInsertedId
            End If
            Return _Mycomm.LastInsertedId
        Finally
            If Not _Mycomm Is Nothing Then _Mycomm.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Deletes by id only; the other fields are not checked. It returns True whenever no exception
    ''' occurs, even when no row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection , Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _Mycomm As New MySqlCommand
        Dim _MyTran As MySqlTransaction
        Dim _newParam As New MySqlParameter
        Try
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _MyTran = _Conexion.BeginTransaction()
            Else
                _MyTran = _tran
            End If
            ' The transaction is set before the connection, matching the other write methods. Both
            ' must be in place before ExecuteNonQuery runs.
            _Mycomm.Transaction = _MyTran
            _Mycomm.Connection = _Conexion
            Try
                _Mycomm.CommandText = "DELETE FROM variacion_precio WHERE id=?id"
                _Mycomm.Parameters.Add("?id", MySqlDbType.Int32, 11).Value = id
                _Mycomm.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _MyTran.Commit()
                End If

            Catch ex As Exception
                If _tran Is Nothing Then
                    _MyTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Not _Mycomm Is Nothing Then _Mycomm.Dispose()
        End Try

    End Function

End Class

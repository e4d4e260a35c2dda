' Maps rows of the orden_costo_material table to objects and writes them back through MySQL. Each
' row links an orden_id and a costo_material_id to an importe and a cliente flag. The shared
' FillList methods run a SELECT, fill a DataTable and pass it to CargarLista, which builds one
' object per row through CargarFila; FillByorden_moneda instead loads a single row into the
' current instance. Insert, Update, InsertUpdate and Delete share one pattern: open the connection
' if it is closed, use the caller's transaction or start their own, and commit or roll back only a
' transaction they started. Orden and CostoMaterial load their related objects lazily through the
' session connection.
Imports MySql.Data.MySqlClient
Public Class orden_costo_material
    Private _orden_id As Integer
    Private _costo_material_id As Integer
    Private _importe As Decimal
    Private _cliente As Boolean
    ''' <summary>
    ''' Row-state marker kept for callers; nothing in this class sets it beyond the property, and
    ''' the constructor leaves it at the default Char value.
    ''' </summary>
    Private _EstadoFila As Char
    Public ReadOnly Property monedaImporte As String
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Display text for the cliente flag: "Si" when True, otherwise a single space.
    ''' </summary>
    Public ReadOnly Property clienteValor As String
        Get
            If cliente Then
                Return "Si"
            Else
                Return " "
            End If
        End Get
    End Property

    Public Property orden_id As Integer
        Get
            Return _orden_id
        End Get
        Set(value As Integer)
            _orden_id = value
        End Set
    End Property
    Public Property costo_material_id As Integer
        Get
            Return _costo_material_id
        End Get
        Set(value As Integer)
            _costo_material_id = value
        End Set
    End Property
    Public Property importe As Decimal
        Get
            Return _importe
        End Get
        Set(value As Decimal)
            _importe = value
        End Set
    End Property
    Public Property cliente As Boolean
        Get
            Return _cliente
        End Get
        Set(value As Boolean)
            _cliente = value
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

    Private _CostoMaterial As costo_material
    ''' <summary>
    ''' Loaded on the first read using the current _costo_material_id over the session connection,
    ''' then cached. Changing costo_material_id afterwards does not reload it, but assigning Nothing
    ''' makes the next read load it again.
    ''' </summary>
    Public Property CostoMaterial As costo_material
        Get
            If _CostoMaterial Is Nothing Then
                _CostoMaterial = New costo_material
                _CostoMaterial.FillBycosto_material(Me._costo_material_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _CostoMaterial
        End Get
        Set(value As costo_material)
            _CostoMaterial = value
        End Set
    End Property
    Private _Orden As orden
    ''' <summary>
    ''' Same lazy load and cache as CostoMaterial, keyed by _orden_id, so a later change to orden_id
    ''' keeps returning the previously loaded orden.
    ''' </summary>
    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                _Orden.FillByorden(Me._orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property

    ''' <summary>
    ''' Zeros both keys and importe and clears cliente, so an instance with no row loaded reads as
    ''' orden_id 0 and costo_material_id 0.
    ''' </summary>
    Public Sub New()
        _orden_id = 0
        _costo_material_id = 0
        _importe = 0.0
        _cliente = False
    End Sub
    ''' <summary>
    ''' Reads every row of the table with no filter or ordering. The adapter opens the connection if
    ''' it is closed and closes it again after filling. An empty table yields an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_costo_material)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of orden_costo_material)
            Comando.CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material"
            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Returns every row for one costo_material_id, which can span many orders. The vbCrLf keeps
    ''' the WHERE clause apart from the table name when the two strings are joined.
    ''' </summary>
    Public Shared Function FillListByCostoMaterial(ByVal costo_material_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_costo_material)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of orden_costo_material)
            Comando.CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material" & vbCrLf
            Comando.CommandText &= "WHERE costo_material_id = ?costo_material_id"
            Comando.Parameters.AddWithValue("?costo_material_id", costo_material_id)


            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Returns all cost lines of one order, one object per costo_material_id; an order with no
    ''' lines gives an empty list.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_costo_material)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim lista As New List(Of orden_costo_material)
            Comando.CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material" & vbCrLf
            Comando.CommandText &= "WHERE orden_id = ?orden_id"
            Comando.Parameters.AddWithValue("?orden_id", orden_id)


            Comando.Connection = _Conexion
            Dim da As New MySqlDataAdapter(Comando)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, lista)
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the caller's list rather than replacing it, so an empty table leaves the list as
    ''' it was. Each row gets a fresh instance, so list entries share no state.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_costo_material))
        Dim Elemento As orden_costo_material
        If Dt.Rows.Count > 0 Then
            For Each oRow As DataRow In Dt.Rows
                Elemento = New orden_costo_material
                CargarFila(oRow, Elemento)
                Lista.Add(Elemento)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies only non-null columns, so a NULL keeps the constructor default; for example, a NULL
    ''' importe stays 0 and a NULL cliente stays False. Each value is converted at run time from the
    ''' Object the row returns, so a column that cannot convert to the property type throws here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_costo_material)
        If Fila.Item("orden_id") IsNot DBNull.Value Then O.orden_id = Fila.Item("orden_id")
        If Fila.Item("costo_material_id") IsNot DBNull.Value Then O.costo_material_id = Fila.Item("costo_material_id")
        If Fila.Item("importe") IsNot DBNull.Value Then O.importe = Fila.Item("importe")
        If Fila.Item("cliente") IsNot DBNull.Value Then O.cliente = Fila.Item("cliente")
    End Sub

    ''' <summary>
    ''' Loads into this instance the first row returned for the given orden_id. If the order has
    ''' several cost lines, the query has no ORDER BY, so the server decides which row comes first.
    ''' With no match, the instance keeps its current values.
    ''' </summary>
    Public Sub FillByorden_moneda(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Dt As New DataTable
            Comando.CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material WHERE orden_id=?id"
            Comando.Connection = _Conexion
            Comando.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(Comando)
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows.Item(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the four column values only; EstadoFila and any cached Orden or CostoMaterial are not
    ''' carried over, so the copy loads those afresh on first read.
    ''' </summary>
    Public Function Clone() As orden_costo_material
        Clone = New orden_costo_material
        Clone.orden_id = Me.orden_id
        Clone.costo_material_id = Me.costo_material_id
        Clone.importe = Me.importe
        Clone.cliente = Me.cliente
    End Function
    ''' <summary>
    ''' Writes this object as a new row and returns the command's LastInsertedId. When _tran is
    ''' Nothing it begins, commits and, on failure, rolls back its own transaction. With a caller's
    ''' transaction it does neither, and the caller decides the outcome.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Dim Proxy1 As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySqlTransaction
        Try
            ' BeginTransaction needs an open connection, hence the check here. The method never
            ' closes the connection, so it stays open for the caller afterwards.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comando.Transaction = tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO orden_costo_material (orden_id, costo_material_id, importe, cliente) VALUES (?orden_id, ?costo_material_id, ?importe, ?cliente)"
                Comando.Parameters.Add("?orden_id", MySqlDbType.Int32, 10).Value = orden_id
                Comando.Parameters.Add("?costo_material_id", MySqlDbType.Int32, 10).Value = costo_material_id
                Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = importe
                ' cliente travels as a Bit, which CargarFila later reads back into the Boolean
                ' property.
                Comando.Parameters.Add("?cliente", MySqlDbType.Bit, 1).Value = cliente

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return Comando.LastInsertedId
        Finally
            ' Runs on success and on failure, disposing the command while leaving the connection
            ' and any caller transaction untouched.
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes importe and cliente only; orden_id and costo_material_id together select the row, so
    ''' the keys themselves cannot be changed here. It returns True whenever no exception occurs,
    ''' because the affected-row count from ExecuteNonQuery is not checked. For example, a pair with
    ''' no row still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Dim Proxy1 As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySqlTransaction
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comando.Transaction = tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE orden_costo_material SET importe=?importe,cliente=?cliente WHERE orden_id=?orden_id AND costo_material_id=?costo_material_id"
                Comando.Parameters.Add("?orden_id", MySqlDbType.Int32, 10).Value = orden_id
                Comando.Parameters.Add("?costo_material_id", MySqlDbType.Int32, 10).Value = costo_material_id
                Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = importe
                Comando.Parameters.Add("?cliente", MySqlDbType.Bit, 1).Value = cliente

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts the pair, or overwrites importe and cliente when the insert hits a primary or unique
    ''' key on the table, which is what ON DUPLICATE KEY UPDATE reacts to. Transaction and
    ''' connection handling match Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Dim Proxy1 As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySqlTransaction
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comando.Transaction = tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO orden_costo_material (orden_id,costo_material_id,importe,cliente) VALUES (?orden_id,?costo_material_id,?importe,?cliente)" & vbCrLf & " ON DUPLICATE KEY UPDATE importe=?importe,cliente=?cliente"
                Comando.Parameters.Add("?orden_id", MySqlDbType.Int32, 10).Value = orden_id
                Comando.Parameters.Add("?costo_material_id", MySqlDbType.Int32, 10).Value = costo_material_id
                Comando.Parameters.Add("?importe", MySqlDbType.Decimal, 7).Value = importe
                Comando.Parameters.Add("?cliente", MySqlDbType.Bit, 1).Value = cliente

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' When the server reports a positive LastInsertedId, it is stored in _orden_id before
            ' being returned; a result of 0 leaves orden_id as it was.
            If Comando.LastInsertedId > 0 Then _orden_id = Comando.LastInsertedId
            Return Comando.LastInsertedId
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the same two-column key that Update uses. It returns True even if no row matched,
    ''' and handles transactions the same way as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Comando As New MySql.Data.MySqlClient.MySqlCommand
        Dim Proxy1 As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySqlTransaction
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            Comando.Transaction = tran
            Comando.Connection = _Conexion
            Try
                ' Removes only the row of this order and this costo_material_id.
                Comando.CommandText = "DELETE FROM orden_costo_material WHERE orden_id=?orden_id AND costo_material_id=?costo_material_id"
                Comando.Parameters.Add("?orden_id", MySqlDbType.Int32, 10).Value = orden_id
                Comando.Parameters.Add("?costo_material_id", MySqlDbType.Int32, 10).Value = costo_material_id

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If Comando IsNot Nothing Then Comando.Dispose()
        End Try
    End Function

End Class

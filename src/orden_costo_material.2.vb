''' <summary>
''' Maps rows of the orden_costo_material table, keyed by the pair orden_id and costo_material_id,
''' to objects holding an amount (importe) and a customer flag (cliente). The shared FillList
''' methods run a SELECT into a DataTable and pass it to CargarLista, which builds one object per
''' row through CargarFila. The instance methods Insert, Update, InsertUpdate and Delete write the
''' current field values back with parameterized SQL. Each write opens the connection if needed,
''' then either joins a transaction the caller supplies or begins, commits and rolls back its own.
''' CostoMaterial and Orden load their related objects lazily from the stored ids, using the
''' session's shared connection.
''' </summary>
Public Class orden_costo_material

    Public ReadOnly Property monedaImporte() As String
        Get
            Dim retorno As String
            Return retorno
        End Get
    End Property

    ''' <summary>
    ''' Turns the cliente flag into display text: "Si" when it is true, and a single space when it
    ''' is false.
    ''' </summary>
    Public ReadOnly Property clienteValor() As String
        Get
            If cliente Then
                Return "Si"
            Else
                Return " "
            End If
        End Get
    End Property

    Private _orden_id As Integer
    Public Property orden_id() As Integer
        Get
            Return _orden_id
        End Get
        Set(ByVal value As Integer)
            _orden_id = value
        End Set
    End Property
    Private _costo_material_id As Integer
    Public Property costo_material_id() As Integer
        Get
            Return _costo_material_id
        End Get
        Set(ByVal value As Integer)
            _costo_material_id = value
        End Set
    End Property
    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal value As Decimal)
            _importe = value
        End Set
    End Property
    Private _cliente As Boolean
    Public Property cliente() As Boolean
        Get
            Return _cliente
        End Get
        Set(ByVal value As Boolean)
            _cliente = value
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
    ''' On the first read, while the backing field is Nothing, builds a costo_material from the
    ''' current _costo_material_id using the session connection, then caches it. Changing
    ''' costo_material_id later does not reload it. Set this property to Nothing to force a fresh
    ''' load on the next read.
    ''' </summary>
    Private _CostoMaterial As costo_material
    Public Property CostoMaterial() As costo_material
        Get
            If _CostoMaterial Is Nothing Then
                _CostoMaterial = New costo_material
                _CostoMaterial.FillBycosto_material(_costo_material_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _CostoMaterial
        End Get
        Set(ByVal value As costo_material)
            _CostoMaterial = value
        End Set
    End Property
    ''' <summary>
    ''' Loads lazily in the same way as CostoMaterial, keyed by _orden_id. The cached orden stays as
    ''' it is if orden_id changes afterwards, until this property is set to Nothing.
    ''' </summary>
    Private _Orden As orden
    Public Property Orden() As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(ByVal value As orden)
            _Orden = value
        End Set
    End Property

    ''' <summary>
    ''' Starts both key ids and importe at 0 and cliente at False. CargarFila relies on these as the
    ''' values kept for NULL columns.
    ''' </summary>
    Public Sub New()
        orden_id = 0
        costo_material_id = 0
        importe = 0
        cliente = False
    End Sub

    ''' <summary>
    ''' Returns every row in the table as a new list, which is empty rather than Nothing when the
    ''' table has no rows. The connection is not opened here, because DataAdapter.Fill opens a
    ''' closed connection itself and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_costo_material)
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of orden_costo_material)
            With comm
                .CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material"
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows for one material cost, across all orders. For example, costo_material_id 5
    ''' yields one object for each order linked to cost 5. The vbCrLf keeps the concatenated SELECT
    ''' and WHERE text separated.
    ''' </summary>
    Public Shared Function FillListByCostoMaterial(ByVal costo_material_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_costo_material)
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of orden_costo_material)
            With comm
                .CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material" & vbCrLf
                .CommandText &= "WHERE costo_material_id = ?costo_material_id"
                .Parameters.AddWithValue("?costo_material_id", costo_material_id)

                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every material-cost row of one order, built the same way as FillListByCostoMaterial
    ''' but filtered on orden_id.
    ''' </summary>
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of orden_costo_material)
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            Dim _Lista As New List(Of orden_costo_material)
            With comm
                .CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material" & vbCrLf
                .CommandText &= "WHERE orden_id = ?orden_id"
                .Parameters.AddWithValue("?orden_id", orden_id)

                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list the caller passes in, so any items already in it are kept. An empty
    ''' DataTable leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_costo_material))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim obj As New orden_costo_material
                CargarFila(Fila, obj)
                Lista.Add(obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A DBNull column is skipped, so the field keeps its current value. For an object fresh from
    ''' New, a row whose importe is NULL gives importe 0 and a NULL cliente gives False.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_costo_material)
        If Fila.Item("orden_id") IsNot DBNull.Value Then O.orden_id = CType(Fila.Item("orden_id"), Integer)
        If Fila.Item("costo_material_id") IsNot DBNull.Value Then O.costo_material_id = CType(Fila.Item("costo_material_id"), Integer)
        If Fila.Item("importe") IsNot DBNull.Value Then O.importe = CType(Fila.Item("importe"), Decimal)
        If Fila.Item("cliente") IsNot DBNull.Value Then O.cliente = CType(Fila.Item("cliente"), Boolean)
    End Sub

    ''' <summary>
    ''' Loads the first row returned for this orden_id into the current instance, overwriting its
    ''' fields. Because the table key is the pair of ids, an order can have several rows, and the
    ''' query sets no ORDER BY. When nothing matches, the instance is left unchanged.
    ''' </summary>
    Public Sub FillByorden_moneda(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            With comm
                .CommandText = "SELECT orden_id,costo_material_id,importe,cliente FROM orden_costo_material WHERE orden_id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the four persisted fields. The clone's CostoMaterial and Orden start as Nothing,
    ''' so it reloads them from the database on first access. EstadoFila keeps its default value.
    ''' </summary>
    Public Function Clone() As orden_costo_material
        Dim obj As New orden_costo_material
        With obj
            .orden_id = orden_id
            .costo_material_id = costo_material_id
            .importe = importe
            .cliente = cliente
        End With
        Return obj
    End Function

    ''' <summary>
    ''' Runs the INSERT inside the caller's transaction when one is given, and leaves the commit or
    ''' rollback to the caller. Otherwise it wraps the statement in its own transaction. Errors are
    ''' rethrown as a new Exception that carries only the original message text.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            ' Opens the connection when it is not already open. No method here closes it again, so
            ' it stays open after the call.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO orden_costo_material (orden_id, costo_material_id, importe, cliente) VALUES (?orden_id, ?costo_material_id, ?importe, ?cliente)"
                param = comm.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = orden_id
                param = comm.Parameters.Add("?costo_material_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = costo_material_id
                param = comm.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7) : param.Value = importe
                param = comm.Parameters.Add("?cliente", MySql.Data.MySqlClient.MySqlDbType.Bit, 1) : param.Value = cliente
                comm.ExecuteNonQuery()
                ' Commits only a transaction this method began itself, because a caller's
                ' transaction may still hold further statements.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                ' Rolls back only its own transaction, leaving a caller's transaction for the
                ' caller to end.
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Reached only on success, and returns the id the driver reports for the inserted row.
            Return comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Changes only importe and cliente of the row matching both key ids. If no row matches, the
    ''' statement affects zero rows and the method still returns True. It uses the same transaction
    ''' handling as Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "UPDATE orden_costo_material SET importe=?importe,cliente=?cliente WHERE orden_id=?orden_id AND costo_material_id=?costo_material_id"
                param = comm.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = orden_id
                param = comm.Parameters.Add("?costo_material_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = costo_material_id
                param = comm.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7) : param.Value = importe
                param = comm.Parameters.Add("?cliente", MySql.Data.MySqlClient.MySqlDbType.Bit, 1) : param.Value = cliente
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Tries an insert first. When the new row collides with an existing unique key, MySQL's ON
    ''' DUPLICATE KEY UPDATE overwrites that row's importe and cliente instead. The ?importe and
    ''' ?cliente parameters are reused in the UPDATE part, so each is bound only once.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO orden_costo_material (orden_id,costo_material_id,importe,cliente) VALUES (?orden_id,?costo_material_id,?importe,?cliente)" & vbCrLf
                comm.CommandText &= " ON DUPLICATE KEY UPDATE importe=?importe,cliente=?cliente"
                param = comm.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = orden_id
                param = comm.Parameters.Add("?costo_material_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = costo_material_id
                param = comm.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7) : param.Value = importe
                param = comm.Parameters.Add("?cliente", MySql.Data.MySqlClient.MySqlDbType.Bit, 1) : param.Value = cliente
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Copies the driver's LastInsertedId into orden_id when it is nonzero. When it is
            ' zero, the orden_id already set is returned unchanged.
            If comm.LastInsertedId <> 0 Then orden_id = comm.LastInsertedId
            Return orden_id
        End Using
    End Function

    ''' <summary>
    ''' Uses the same transaction pattern as Insert. It returns True whenever no exception occurs,
    ''' including when no row matched the key pair.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                ' The WHERE clause filters on the pair orden_id and costo_material_id, so only
                ' this material-cost row of the order is deleted.
                comm.CommandText = "DELETE FROM orden_costo_material WHERE orden_id=?orden_id AND costo_material_id=?costo_material_id"
                param = comm.Parameters.Add("?orden_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = orden_id
                param = comm.Parameters.Add("?costo_material_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10) : param.Value = costo_material_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class

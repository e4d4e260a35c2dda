' Maps rows of the cliente_intolerancias table to objects and back, using MySQL Connector/NET. The
' static FillList methods read rows with a shared column list, and CargarLista and CargarFila turn
' each row into an object. Insert, Update, InsertUpdate and Delete write one object at a time and
' share one transaction rule: they use the caller's transaction if one is given, and otherwise
' open and finish their own. The Cliente, Producto and Rubro properties load their linked records
' only when first read, and vRestriccion builds display text from them.
Imports MySql.Data.MySqlClient

Public Class cliente_intolerancias
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    Private _entidad_id As Int32
    Public Property entidad_id() As Int32
        Get
            Return _entidad_id
        End Get
        Set(ByVal value As Int32)
            _entidad_id = value
        End Set
    End Property
    Private _cliente_intolerancia_rubro_id As Int32
    Public Property cliente_intolerancia_rubro_id() As Int32
        Get
            Return _cliente_intolerancia_rubro_id
        End Get
        Set(ByVal value As Int32)
            _cliente_intolerancia_rubro_id = value
        End Set
    End Property
    Private _cliente_intolerancia_producto_id As Int32
    Public Property cliente_intolerancia_producto_id() As Int32
        Get
            Return _cliente_intolerancia_producto_id
        End Get
        Set(ByVal value As Int32)
            _cliente_intolerancia_producto_id = value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Cached linked client. It starts empty and is filled on first read of Cliente, or replaced
    ''' through the setter.
    ''' </summary>
    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' Lazy load: a new cliente is made on first access, and it is filled from the database
            ' only when entidad_id is positive. With entidad_id 0 the caller gets a blank cliente
            ' and no query runs. Later changes to entidad_id do not refresh the cached object.
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _entidad_id > 0 Then
                    _Cliente.FillBycliente(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    Private _Producto As producto
    Public Property Producto() As producto
        Get
            ' Same lazy pattern as Cliente, keyed on cliente_intolerancia_producto_id. An id of 0
            ' yields a blank producto and no query.
            If _Producto Is Nothing Then
                _Producto = New producto
                If _cliente_intolerancia_producto_id > 0 Then
                    _Producto.FillByproducto(_cliente_intolerancia_producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property
    Private _Rubro As rubro
    Public Property Rubro() As rubro
        Get
            ' Same lazy pattern, keyed on cliente_intolerancia_rubro_id. The cached rubro is not
            ' reloaded if the id changes after the first read.
            If _Rubro Is Nothing Then
                _Rubro = New rubro
                If _cliente_intolerancia_rubro_id > 0 Then
                    _Rubro.FillByrubro(_cliente_intolerancia_rubro_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Rubro
        End Get
        Set(value As rubro)
            _Rubro = value
        End Set
    End Property
    ''' <summary>
    ''' Column list used by every SELECT in this class, with the alias c. The names must match the
    ''' keys that CargarFila reads from each DataRow.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "c.id,c.entidad_id,c.cliente_intolerancia_rubro_id,c.cliente_intolerancia_producto_id"
        End Get
    End Property

    ''' <summary>
    ''' All ids start at 0, and the save methods send 0 for the rubro and product ids as NULL.
    ''' EstadoFila is left at the default Char value.
    ''' </summary>
    Public Sub New()
        id = 0
        entidad_id = 0
        cliente_intolerancia_rubro_id = 0
        cliente_intolerancia_producto_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The cached Cliente, Producto and Rubro objects are not
    ''' shared, so the copy loads its own on first access.
    ''' </summary>
    Public Function Clone() As cliente_intolerancias
        Dim copia As New cliente_intolerancias With
         {
            .id = id,
            .entidad_id = entidad_id,
            .cliente_intolerancia_rubro_id = cliente_intolerancia_rubro_id,
            .cliente_intolerancia_producto_id = cliente_intolerancia_producto_id,
          .EstadoFila = EstadoFila
         }
        Return copia
    End Function


    ''' <summary>
    ''' Reads every row of the table with no filter. An empty table gives an empty list, not
    ''' Nothing. The connection is left in whatever state the adapter leaves it.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_intolerancias)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of cliente_intolerancias)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_intolerancias c"
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns all intolerances whose entidad_id matches, or an empty list if none match.
    ''' </summary>
    Public Shared Function FillListByCliente(entidad_id As System.Int32, ByRef _Conexion As MySqlConnection) As List(Of cliente_intolerancias)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of cliente_intolerancias)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_intolerancias c" & vbCrLf
            cmd.CommandText += "WHERE entidad_id = ?entidad_id"
            cmd.Parameters.AddWithValue("?entidad_id", entidad_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows linked to one product id. Passing 0 matches only rows stored with 0, not
    ''' rows stored as NULL.
    ''' </summary>
    Public Shared Function FillListByProducto(cliente_intolerancia_producto_id As System.Int32, ByRef _Conexion As MySqlConnection) As List(Of cliente_intolerancias)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of cliente_intolerancias)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_intolerancias c" & vbCrLf
            cmd.CommandText += "WHERE cliente_intolerancia_producto_id = ?cliente_intolerancia_producto_id"
            cmd.Parameters.AddWithValue("?cliente_intolerancia_producto_id", cliente_intolerancia_producto_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns the rows linked to one rubro id, following the same pattern as FillListByProducto.
    ''' </summary>
    Public Shared Function FillListByRubro(cliente_intolerancia_rubro_id As System.Int32, ByRef _Conexion As MySqlConnection) As List(Of cliente_intolerancias)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of cliente_intolerancias)
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_intolerancias c" & vbCrLf
            cmd.CommandText += "WHERE cliente_intolerancia_rubro_id = ?cliente_intolerancia_rubro_id"
            cmd.Parameters.AddWithValue("?cliente_intolerancia_rubro_id", cliente_intolerancia_rubro_id)
            cmd.Connection = _Conexion
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the caller's list and leaves existing entries in place. A
    ''' table with no rows leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_intolerancias))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim o As New cliente_intolerancias
                CargarFila(fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL in any of the four columns becomes 0. Because the save methods turn 0 back into NULL
    ''' for the rubro and product ids, a NULL survives a read and a later save unchanged. EstadoFila
    ''' is not read here.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_intolerancias)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = CInt(Fila.Item("id")) Else O.id = 0
        If Fila.Item("entidad_id") IsNot DBNull.Value Then O.entidad_id = CInt(Fila.Item("entidad_id")) Else O.entidad_id = 0
        If Fila.Item("cliente_intolerancia_rubro_id") IsNot DBNull.Value Then O.cliente_intolerancia_rubro_id = CInt(Fila.Item("cliente_intolerancia_rubro_id")) Else O.cliente_intolerancia_rubro_id = 0
        If Fila.Item("cliente_intolerancia_producto_id") IsNot DBNull.Value Then O.cliente_intolerancia_producto_id = CInt(Fila.Item("cliente_intolerancia_producto_id")) Else O.cliente_intolerancia_producto_id = 0
    End Sub

    ''' <summary>
    ''' Loads one row into this instance by primary key. If no row matches, every field keeps its
    ''' current value, so the caller cannot tell a miss from a hit by the return value alone.
    ''' </summary>
    Public Sub FillBycliente_intolerancias(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_intolerancias c" &
            " WHERE id=?id"
            cmd.Connection = _Conexion
            cmd.Parameters.AddWithValue("id", Id)
            Dim da As New MySqlDataAdapter(cmd)
            Dim Dt As New DataTable
            da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Inserts this object and stores the new key in id. The connection is opened if it is closed
    ''' and is never closed here. When _tran is given, the caller owns it: this method neither
    ''' commits nor rolls back, and the caller must commit it to keep the row.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim InternaTran As MySqlTransaction
            ' Opening the connection must come before BeginTransaction, which needs an open
            ' connection.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                InternaTran = _Conexion.BeginTransaction
            Else
                InternaTran = _tran
            End If
            cmd.Transaction = InternaTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cliente_intolerancias " &
            "(entidad_id,cliente_intolerancia_rubro_id,cliente_intolerancia_producto_id) " &
            "VALUES (?entidad_id,?cliente_intolerancia_rubro_id,?cliente_intolerancia_producto_id)"
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?cliente_intolerancia_rubro_id", MySqlDbType.UInt24, 5)
                ' Comparing an Int32 with Nothing tests for 0. For example, a rubro id of 0 is
                ' sent as NULL, while a rubro id of 12 is sent as 12.
                If cliente_intolerancia_rubro_id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = cliente_intolerancia_rubro_id
                End If
                param = cmd.Parameters.Add("?cliente_intolerancia_producto_id", MySqlDbType.UInt32, 10)
                ' Same rule as above: a product id of 0 is stored as NULL.
                If cliente_intolerancia_producto_id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = cliente_intolerancia_producto_id
                End If
                cmd.ExecuteNonQuery()
                ' The method commits only a transaction it started itself.
                If _tran Is Nothing Then InternaTran.Commit()
            Catch ex As Exception
                ' On failure, only its own transaction is rolled back. An outside transaction is
                ' left for the caller to roll back. The new exception carries only the original
                ' message.
                If _tran Is Nothing Then InternaTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The key is read from the command after the commit, so id is updated only when the
            ' insert succeeded.
            id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Updates the row whose key equals id. It returns True whenever no exception occurs, including
    ''' when no row has that id, because the affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim InternaTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                InternaTran = _Conexion.BeginTransaction
            Else
                InternaTran = _tran
            End If
            cmd.Transaction = InternaTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE cliente_intolerancias SET " &
                "entidad_id=?entidad_id," &
                "cliente_intolerancia_rubro_id=?cliente_intolerancia_rubro_id," &
                "cliente_intolerancia_producto_id=?cliente_intolerancia_producto_id " &
                "WHERE id=?id"
                ' Parameters are bound by name, so the order of Add calls does not have to follow
                ' the order of the placeholders in the SQL.
                param = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                param.Value = id
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?cliente_intolerancia_rubro_id", MySqlDbType.UInt24, 5)
                ' As in Insert, 0 in the rubro or product id is written as NULL.
                If cliente_intolerancia_rubro_id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = cliente_intolerancia_rubro_id
                End If
                param = cmd.Parameters.Add("?cliente_intolerancia_producto_id", MySqlDbType.UInt32, 10)
                If cliente_intolerancia_producto_id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = cliente_intolerancia_producto_id
                End If
                cmd.ExecuteNonQuery()
                ' The commit and rollback rules are the same as in Insert: a caller-supplied
                ' transaction is never ended here.
                If _tran Is Nothing Then InternaTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then InternaTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: the row is inserted with the current id, and if the key already exists the same
    ''' statement updates the other three columns instead. An id of 0 is sent as NULL, so the key is
    ''' left for the database to supply.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim InternaTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                InternaTran = _Conexion.BeginTransaction
            Else
                InternaTran = _tran
            End If
            cmd.Transaction = InternaTran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO cliente_intolerancias (" &
            "id," &
            "entidad_id," &
            "cliente_intolerancia_rubro_id," &
            "cliente_intolerancia_producto_id) " &
            "VALUES (" &
            "?id," &
            "?entidad_id," &
            "?cliente_intolerancia_rubro_id," &
            "?cliente_intolerancia_producto_id)" & vbCrLf &
            " ON DUPLICATE KEY UPDATE " &
            "entidad_id=?entidad_id," &
            "cliente_intolerancia_rubro_id=?cliente_intolerancia_rubro_id," &
            "cliente_intolerancia_producto_id=?cliente_intolerancia_producto_id"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                ' For example, a new object with id 0 sends NULL here, while an object loaded with
                ' id 45 sends 45 and hits the ON DUPLICATE KEY branch if row 45 exists.
                If id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = id
                End If
                param = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = entidad_id
                param = cmd.Parameters.Add("?cliente_intolerancia_rubro_id", MySqlDbType.UInt24, 5)
                If cliente_intolerancia_rubro_id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = cliente_intolerancia_rubro_id
                End If
                param = cmd.Parameters.Add("?cliente_intolerancia_producto_id", MySqlDbType.UInt32, 10)
                If cliente_intolerancia_producto_id = Nothing Then
                    param.Value = DBNull.Value
                Else
                    param.Value = cliente_intolerancia_producto_id
                End If
                ' One statement handles both cases, so no separate existence check or lock is
                ' needed between a read and a write.
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then InternaTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then InternaTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive generated key. Otherwise
            ' the current id is kept, and the method returns it either way.
            If cmd.LastInsertedId > 0 Then id = CInt(cmd.LastInsertedId)
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key equals id and returns True unless an exception is thrown. It
    ''' follows the same transaction ownership rules as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Using cmd As New MySqlCommand
            Dim InternaTran As MySqlTransaction
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                InternaTran = _Conexion.BeginTransaction
            Else
                InternaTran = _tran
            End If
            cmd.Transaction = InternaTran
            cmd.Connection = _Conexion
            Try
                ' The in-memory object keeps its fields after the delete. Calling Insert on it
                ' afterwards would create a new row with a new id.
                cmd.CommandText = "DELETE FROM cliente_intolerancias WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                param.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then InternaTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then InternaTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Reading this triggers the lazy load of Producto, so it may run a query on first use.
    ''' </summary>
    Public ReadOnly Property vProducto As String
        Get
            Return Producto.descripcion
        End Get
    End Property

    ''' <summary>
    ''' Builds a short description of what the client cannot take. The rubro description is used
    ''' first, then it is replaced by the product description when a product is set. For example,
    ''' rubro 3 with product 7 returns product 7's description, while rubro 3 with product 0 returns
    ''' rubro 3's description.
    ''' </summary>
    Public ReadOnly Property vRestriccion As String
        Get
            Dim sTexto As String = ""
            ' Reading Rubro and Producto here may each run one query on first access. With an id
            ' of 0 they return blank objects without touching the database.
            If Rubro.id > 0 Then
                sTexto = Rubro.descripcion
            End If
            If Producto.id > 0 Then
                sTexto = Producto.descripcion
            End If

            Return sTexto
        End Get
    End Property
End Class

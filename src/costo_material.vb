' Maps rows of the MySQL table costo_material, each linking a quantity of a material to a stock
' product, onto costo_material objects and writes them back. The shared Fill methods build a
' SELECT over the CAMPOS column list, fill a DataTable and pass it to CargarLista, which turns
' each row into an object through CargarFila. Insert, Update, InsertUpdate and Delete share one
' transaction pattern: they open the connection if needed and either run inside the caller's
' transaction or start, commit and roll back their own. Material and Producto_stk load related
' objects lazily from the stored ids, and the v_ properties derive costs and descriptions from the
' loaded material.
Imports System.Data
Imports MySql.Data.MySqlClient
Public Class costo_material
    Public Property id As Integer
    Public Property cantidad As Decimal
    Public Property producto_stk_id As Integer
    Public Property material_id As Integer
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Cache for Material; stays Nothing until the first read.
    ''' </summary>
    Private _Material As material
    Public Property Material As material
        Get
            ' The first read builds the material from material_id and caches it, so changing
            ' material_id afterwards does not refresh it unless Material is set again, for example
            ' to Nothing, which makes the next read look it up anew.
            If _Material Is Nothing Then
                _Material = New material
                ' _material_id is the backing field of the auto-property material_id, so an id of
                ' 0 or below skips the lookup and returns the empty material.
                If _material_id > 0 Then
                    ' An id missing from lstMaterial leaves the empty material.
                    _Material = If(ClsEnumerados.Instancia.lstMaterial.FirstOrDefault(Function(m) m.id = material_id), _Material)
                End If
            End If
            Return _Material
        End Get
        Set(ByVal value As material)
            _Material = value
        End Set
    End Property
    ''' <summary>
    ''' Cache for Producto_stk, filled on first read.
    ''' </summary>
    Private _Producto_stk As producto_stk
    Public Property Producto_stk As producto_stk
        Get
            ' Works like Material, but loads the product from the database through the session
            ' connection instead of an in-memory list; an id of 0 or below yields an empty product
            ' object.
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                If _producto_stk_id > 0 Then
                    _Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto_stk
        End Get
        Set(ByVal value As producto_stk)
            _Producto_stk = value
        End Set
    End Property
    ''' <summary>
    ''' Columns are qualified with the alias c, but the DataTable names them id, cantidad,
    ''' producto_stk_id and material_id, which are the names CargarFila reads; a column added here
    ''' needs a matching read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.cantidad,c.producto_stk_id,c.material_id"
        End Get
    End Property
    Public Sub New()
        Me.id = 0
        Me.cantidad = 0
        Me.producto_stk_id = 0
        Me.material_id = 0
    End Sub
    ''' <summary>
    ''' Returns every row of the table; an empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of costo_material)
        Using mCmd As New MySqlCommand
            Dim lst As New List(Of costo_material)
            mCmd.CommandText = "SELECT " & CAMPOS & " FROM costo_material c"
            mCmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(mCmd), Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function
    Public Shared Function FillListByMaterial(ByVal material_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of costo_material)
        Using mCmd As New MySqlCommand
            Dim lst As New List(Of costo_material)
            ' vbCrLf separates the FROM clause from the appended WHERE clause so the concatenated
            ' SQL stays valid.
            mCmd.CommandText = "SELECT " & CAMPOS & " FROM costo_material c" & vbCrLf
            mCmd.CommandText &= "WHERE material_id = ?material_id"
            mCmd.Parameters.AddWithValue("?material_id", material_id)
            mCmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(mCmd), Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Same query as FillListByMaterial but filtered on producto_stk_id, giving the cost lines of
    ''' one stock product.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of costo_material)
        Using mCmd As New MySqlCommand
            Dim lst As New List(Of costo_material)
            mCmd.CommandText = "SELECT " & CAMPOS & " FROM costo_material c" & vbCrLf
            mCmd.CommandText &= "WHERE producto_stk_id = ?producto_stk_id"
            mCmd.Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
            mCmd.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(mCmd), Dt As New DataTable
            Da.Fill(Dt)
            CargarLista(Dt, lst)
            Return lst
        End Using
    End Function
    ''' <summary>
    ''' Appends one new object per row to the list passed in, so a list that already holds items
    ''' keeps them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of costo_material))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim P As New costo_material
                CargarFila(Fila, P)
                Lista.Add(P)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies the four columns into O and turns each database NULL into 0; a NULL producto_stk_id
    ''' therefore reads back as 0, which the write methods in turn send as NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As costo_material)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("cantidad") IsNot DBNull.Value Then
            O.cantidad = Fila("cantidad")
        Else
            O.cantidad = 0
        End If
        If Fila("producto_stk_id") IsNot DBNull.Value Then
            O.producto_stk_id = Fila("producto_stk_id")
        Else
            O.producto_stk_id = 0
        End If
        If Fila("material_id") IsNot DBNull.Value Then
            O.material_id = Fila("material_id")
        Else
            O.material_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads one row by primary key into this instance; when no row matches, the current field
    ''' values are left unchanged.
    ''' </summary>
    Public Sub FillBycosto_material(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using mCmd As New MySqlCommand
            mCmd.CommandText = "SELECT " & CAMPOS & " FROM costo_material c WHERE id=?id"
            mCmd.Connection = _Conexion
            mCmd.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(mCmd), Dt As New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Copies the stored fields and EstadoFila but not the cached Material or Producto_stk, so the
    ''' copy loads those again on its first read.
    ''' </summary>
    Public Function Clone() As costo_material
        Dim _costo_material As New costo_material
        _costo_material.id = Me.id
        _costo_material.cantidad = Me.cantidad
        _costo_material.producto_stk_id = Me.producto_stk_id
        _costo_material.material_id = Me.material_id
        _costo_material.EstadoFila = Me.EstadoFila
        Return _costo_material
    End Function
    ''' <summary>
    ''' Inserts a new row without an id so the table assigns one, then stores that id in Me.id and
    ''' returns it.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Mypar As New MySqlParameter
        Dim vTran As MySqlTransaction
        Using mCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' When the caller passes a transaction, committing and rolling back are left to the
            ' caller; otherwise this method owns a transaction for its single statement.
            If _tran Is Nothing Then
                vTran = _Conexion.BeginTransaction
            Else
                vTran = _tran
            End If
            mCmd.Transaction = vTran
            mCmd.Connection = _Conexion
            Try
                mCmd.CommandText = "INSERT INTO costo_material (cantidad,producto_stk_id,material_id) VALUES (?cantidad,?producto_stk_id,?material_id)"
                Mypar = mCmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 5)
                Mypar.Value = Me.cantidad
                Mypar = mCmd.Parameters.Add("?producto_stk_id", MySqlDbType.Int32, 10)
                ' A producto_stk_id of 0 means no product and is written as NULL; material_id has
                ' no such mapping, so 0 is written as 0.
                If Me.producto_stk_id = 0 Then
                    Mypar.Value = DBNull.Value
                Else
                    Mypar.Value = Me.producto_stk_id
                End If
                Mypar = mCmd.Parameters.Add("?material_id", MySqlDbType.Int32, 10)
                Mypar.Value = Me.material_id
                mCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    vTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    vTran.Rollback()
                End If
                ' After rolling back an owned transaction, the original exception is replaced by a
                ' plain Exception that carries only its message.
                Throw New Exception(ex.Message)
            End Try
            ' Reached only after ExecuteNonQuery succeeded, since every failure rethrows above.
            Me.id = mCmd.LastInsertedId
            Return mCmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the row whose id equals Me.id; returns True whenever no exception occurs,
    ''' including when no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Mypar As New MySqlParameter
        Dim vTran As MySqlTransaction
        Using mCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                vTran = _Conexion.BeginTransaction
            Else
                vTran = _tran
            End If
            mCmd.Transaction = vTran
            mCmd.Connection = _Conexion
            Try
                mCmd.CommandText = "UPDATE costo_material SET cantidad=?cantidad,producto_stk_id=?producto_stk_id,material_id=?material_id WHERE id=?id"
                ' Parameters are bound by name, so ?id can be added before the others regardless
                ' of their order in the SQL text.
                Mypar = mCmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                Mypar.Value = Me.id
                Mypar = mCmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 5)
                Mypar.Value = Me.cantidad
                Mypar = mCmd.Parameters.Add("?producto_stk_id", MySqlDbType.Int32, 10)
                If Me.producto_stk_id = 0 Then
                    Mypar.Value = DBNull.Value
                Else
                    Mypar.Value = Me.producto_stk_id
                End If
                Mypar = mCmd.Parameters.Add("?material_id", MySqlDbType.Int32, 10)
                Mypar.Value = Me.material_id
                mCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    vTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    vTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Mypar As New MySqlParameter
        Dim vTran As MySqlTransaction
        Using mCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                vTran = _Conexion.BeginTransaction
            Else
                vTran = _tran
            End If
            mCmd.Transaction = vTran
            mCmd.Connection = _Conexion
            Try
                ' With id 0 the id is sent as NULL and the table assigns a new one, so the
                ' statement acts as an insert; with an existing id the duplicate key turns it into
                ' an update of the other three columns.
                mCmd.CommandText = "INSERT INTO costo_material (id,cantidad,producto_stk_id,material_id) VALUES (?id,?cantidad,?producto_stk_id,?material_id)" & vbCrLf &
                " ON DUPLICATE KEY UPDATE cantidad=?cantidad,producto_stk_id=?producto_stk_id,material_id=?material_id"
                Mypar = mCmd.Parameters.Add("?id", MySqlDbType.Int32, 10)
                If Me.id = 0 Then
                    Mypar.Value = DBNull.Value
                Else
                    Mypar.Value = Me.id
                End If
                Mypar = mCmd.Parameters.Add("?cantidad", MySqlDbType.Decimal, 5)
                Mypar.Value = Me.cantidad
                Mypar = mCmd.Parameters.Add("?producto_stk_id", MySqlDbType.Int32, 10)
                If Me.producto_stk_id = 0 Then
                    Mypar.Value = DBNull.Value
                Else
                    Mypar.Value = Me.producto_stk_id
                End If
                Mypar = mCmd.Parameters.Add("?material_id", MySqlDbType.Int32, 10)
                Mypar.Value = Me.material_id
                mCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    vTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    vTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive reported id replaces Me.id; otherwise the existing id is kept and
            ' returned, so if the id was already 12 and the driver reports 0, the method returns
            ' 12.
            If mCmd.LastInsertedId > 0 Then
                Me.id = mCmd.LastInsertedId
            End If
            Return id
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose id equals Me.id while the object keeps its field values; returns True
    ''' whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Mypar As New MySqlParameter
        Dim vTran As MySqlTransaction
        Using mCmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                vTran = _Conexion.BeginTransaction
            Else
                vTran = _tran
            End If
            mCmd.Transaction = vTran
            mCmd.Connection = _Conexion
            Try
                mCmd.CommandText = "DELETE FROM costo_material WHERE id=?id"
                mCmd.Parameters.Add("?id", MySqlDbType.Int32, 10).Value = id
                mCmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    vTran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    vTran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Cost of this line is quantity times the material's price; for example cantidad 2.5 with
    ''' v_Precio 10 gives 25.
    ''' </summary>
    Public ReadOnly Property v_costo() As Decimal
        Get
            Return Me.cantidad * Me.Material.v_Precio
        End Get
    End Property
    ''' <summary>
    ''' The material and the cost of cant units in its currency, e.g. "CUERO U$S 25".
    ''' </summary>
    Public ReadOnly Property v_costoSubtotal(ByVal cant As Integer) As String
        Get
            ' Multiplies v_costo by cant and rounds to two decimals with Math.Round's default
            ' round-half-to-even rule; for example v_costo 25 with cant 3 gives 75.
            Return Material.material & " " & Material.v_moneda & " " & Math.Round(v_costo * cant, 2)
        End Get
    End Property
    Public ReadOnly Property v_monedaDescripcion As String
        Get
            ' Goes through the lazily loaded Material, so the first read may trigger the lookup in
            ' lstMaterial.
            Return Me.Material.Moneda.nombre
        End Get
    End Property
    Public ReadOnly Property v_materialDescripcion As String
        Get
            Return Material.material
        End Get
    End Property
    Public ReadOnly Property v_materialPrecio As Decimal
        Get
            Return Material.v_Precio
        End Get
    End Property
    Public ReadOnly Property v_material As String
        Get
            ' Unlike the Material property, this searches lstMaterial on every read without using
            ' the cache, and First throws InvalidOperationException when no material has this
            ' material_id.
            Return ClsEnumerados.Instancia.lstMaterial.Where(Function(m) m.id = material_id).Select(Function(m) m.material).First
        End Get
    End Property
    ''' <summary>
    ''' Fetches the cost lines of several stock products in one query; for example {3, 7} builds
    ''' "3,7,", and once the trailing comma is removed the filter becomes IN(3,7).
    ''' </summary>
    Public Shared Function FillListByIds(ByVal ProductoStkIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of costo_material)
        Using mCmd As New MySqlCommand
            Dim lst As New List(Of costo_material)
            Dim vIds As String = ""
            For Each mId As Integer In ProductoStkIds
                vIds &= mId & ","
            Next
            ' An empty id list runs no query and returns an empty list, since IN() with nothing
            ' inside would not be valid SQL.
            If vIds.Length > 0 Then
                vIds = vIds.Remove(vIds.Length - 1)
                mCmd.CommandText = "SELECT " & CAMPOS & " FROM costo_material c" & vbCrLf
                mCmd.CommandText &= "WHERE c.producto_stk_id IN(" & vIds & ") "
                mCmd.Connection = _Conexion
                Dim Da As New MySqlDataAdapter(mCmd), Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End If
            Return lst
        End Using
    End Function
End Class

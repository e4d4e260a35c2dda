' Maps rows of the nota_pedido_linea table to objects and writes them back through MySQL
' Connector/NET. The shared list loaders run a SELECT into a DataTable and pass it to CargarLista,
' which builds one object per row through CargarFila, while FillBynota_pedido_linea loads a single
' row into the current instance the same way. Insert, Update, InsertUpdate and Delete share one
' pattern: open the connection if it is closed, use the caller's transaction or start their own,
' and commit or roll back only a transaction they started themselves. Nota_pedido and Producto
' load their related records lazily, on first read, through ClsVariablesSesion.Instancia.getConn.
Imports MySql.Data
Imports MySql.Data.MySqlClient


Public Class nota_pedido_linea
  Private Property _SubTot As String
  ''' <summary>
  ''' Computed on every read rather than stored. The Decimal product is returned as a String, so
  ''' precio 2.50 with cantidad 4 gives 10.00 as text.
  ''' </summary>
  Public ReadOnly Property SubTot As String
    Get
      Return precio * cantidad
    End Get
  End Property
  ''' <summary>
  ''' Reading this goes through the Producto property, so the first access can trigger a database
  ''' query for the product.
  ''' </summary>
  Public ReadOnly Property codigo As String
    Get
      Return Producto.cod_bar
    End Get
  End Property
  Public Property id As Integer

  Public Property descripcion As String

  Public Property cantidad As Integer

  Public Property precio As Decimal

  Public Property nota_pedido_id As Integer

  Public Property producto_id As Integer

  Public Property EstadoFila As Char

  Private _Nota_pedido As nota_pedido
  Private _Producto As producto

  Public Property Nota_pedido As nota_pedido
    Get
      ' The cache is filled from whatever nota_pedido_id holds at first access. Changing
      ' nota_pedido_id afterwards does not refresh an already cached object.
      If _Nota_pedido Is Nothing Then
        _Nota_pedido = New nota_pedido
        _Nota_pedido.FillBynota_pedido(_nota_pedido_id, ClsVariablesSesion.Instancia.getConn)
      End If

      Return _Nota_pedido
    End Get
    Set(value As nota_pedido)
      ' Replaces only the cached object. nota_pedido_id is left as it was, so the cache and the
      ' stored key can differ.
      _Nota_pedido = value
    End Set
  End Property

  Public Property Producto As producto
    Get
      ' Same lazy pattern as Nota_pedido: _producto_id is read once, and the result stays cached
      ' for the life of this instance.
      If _Producto Is Nothing Then
        _Producto = New producto
        _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
      End If

      Return _Producto
    End Get
    Set(value As producto)
      _Producto = value
    End Set
  End Property

  ''' <summary>
  ''' An id of 0 marks a line not yet stored. InsertUpdate sends that 0 as NULL so the database
  ''' assigns the key.
  ''' </summary>
  Public Sub New()
    Me.id = 0
    Me.descripcion = ""
    Me.cantidad = 0
    Me.precio = 0.0
    Me.nota_pedido_id = 0
    Me.producto_id = 0
  End Sub

  ''' <summary>
  ''' No WHERE clause, so every line of every order is loaded.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of nota_pedido_linea)
    Using Comm As New MySqlCommand
      Dim Lista As New List(Of nota_pedido_linea)
      With Comm
        .CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea"
        .Connection = _Conexion
        Dim DAdap As New MySqlDataAdapter(Comm)
        Dim dt As New DataTable
        DAdap.Fill(dt)
        nota_pedido_linea.CargarLista(dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  ''' <summary>
  ''' The order id is bound as a parameter rather than concatenated into the SQL.
  ''' </summary>
  Public Shared Function FillListByNota_pedido(ByVal nota_pedido_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido_linea)
    Using Comm As New MySqlCommand
      Dim Lista As New List(Of nota_pedido_linea)
      With Comm
        .CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea" & vbCrLf
        .CommandText += "WHERE nota_pedido_id = ?nota_pedido_id"
        .Parameters.AddWithValue("?nota_pedido_id", nota_pedido_id)
        .Connection = _Conexion
        Dim DAdap As New MySqlDataAdapter(Comm)
        Dim dt As New DataTable
        DAdap.Fill(dt)
        nota_pedido_linea.CargarLista(dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  ''' <summary>
  ''' Same query shape as FillListByNota_pedido, filtered on the product column instead.
  ''' </summary>
  Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nota_pedido_linea)
    Using Comm As New MySqlCommand
      Dim Lista As New List(Of nota_pedido_linea)
      With Comm
        .CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea" & vbCrLf
        .CommandText += "WHERE producto_id = ?producto_id"
        .Parameters.AddWithValue("?producto_id", producto_id)
        .Connection = _Conexion
        Dim DAdap As New MySqlDataAdapter(Comm)
        Dim dt As New DataTable
        DAdap.Fill(dt)
        nota_pedido_linea.CargarLista(dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  ''' <summary>
  ''' Appends to the list it is given instead of replacing it. An empty table leaves the list
  ''' untouched.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nota_pedido_linea))
    If Dt.Rows.Count > 0 Then
      Dim Fila As DataRow
      For Each Fila In Dt.Rows
        Dim O As New nota_pedido_linea
        CargarFila(Fila, O)
        Lista.Add(O)
      Next
    End If
  End Sub

  ''' <summary>
  ''' A NULL column keeps the value already on the object. For a freshly constructed line that is
  ''' the constructor default, so a NULL precio reads back as 0.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nota_pedido_linea)
    If Fila("id") IsNot DBNull.Value Then
      O.id = CType(Fila("id"), Integer)
    End If
    If Fila("descripcion") IsNot DBNull.Value Then
      O.descripcion = CType(Fila("descripcion"), String)
    End If
    If Fila("cantidad") IsNot DBNull.Value Then
      O.cantidad = CType(Fila("cantidad"), Integer)
    End If
    If Fila("precio") IsNot DBNull.Value Then
      O.precio = CType(Fila("precio"), Decimal)
    End If
    If Fila("nota_pedido_id") IsNot DBNull.Value Then
      O.nota_pedido_id = CType(Fila("nota_pedido_id"), Integer)
    End If
    If Fila("producto_id") IsNot DBNull.Value Then
      O.producto_id = CType(Fila("producto_id"), Integer)
    End If
  End Sub

  ''' <summary>
  ''' Fills the current instance in place. If no row matches, every field keeps its previous value
  ''' and no error is raised.
  ''' </summary>
  Public Sub FillBynota_pedido_linea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
    Using Comm As New MySqlCommand
      With Comm
        .CommandText = "SELECT id,descripcion,cantidad,precio,nota_pedido_id,producto_id FROM nota_pedido_linea WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim DAdap As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        DAdap.Fill(Dt)
        If Dt.Rows.Count > 0 Then
          nota_pedido_linea.CargarFila(Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub

  ''' <summary>
  ''' Copies only the six column values. The cached Nota_pedido and Producto objects and EstadoFila
  ''' are not carried over, so the clone reloads related records on demand.
  ''' </summary>
  Public Function Clone() As nota_pedido_linea
    Dim _nota_pedido_linea = New nota_pedido_linea With {
      .id = id,
      .descripcion = descripcion,
      .cantidad = cantidad,
      .precio = precio,
      .nota_pedido_id = nota_pedido_id,
      .producto_id = producto_id
      }
    Return _nota_pedido_linea
  End Function

  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim Param As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using Cmd As New MySqlCommand
      ' The connection is opened here if needed but never closed by this method.
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      ' Without a caller transaction, this method owns one and both commits and rolls it back.
      ' With one, the caller keeps control of the outcome.
      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      Cmd.Transaction = Tran
      Cmd.Connection = _Conexion
      Try
        Cmd.CommandText = "INSERT INTO nota_pedido_linea (descripcion,cantidad,precio,nota_pedido_id,producto_id) VALUES (?descripcion,?cantidad,?precio,?nota_pedido_id,?producto_id)"
        Param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
        ' An empty description and a zero price are both written as NULL. Because CargarFila keeps
        ' the default on NULL, a price of 0 saved here reads back as 0.
        If descripcion = "" Then
          Param.Value = DBNull.Value
        Else
          Param.Value = descripcion
        End If
        Param = Cmd.Parameters.Add("?cantidad", MySqlDbType.Int32, 4)
        Param.Value = cantidad
        Param = Cmd.Parameters.Add("?precio", MySqlDbType.Decimal, 5)
        If precio = 0D Then
          Param.Value = DBNull.Value
        Else
          Param.Value = precio
        End If
        ' Unlike producto_id, the order id is always sent, even when it is 0.
        Param = Cmd.Parameters.Add("?nota_pedido_id", MySqlDbType.UInt32, 10)
        Param.Value = nota_pedido_id
        Param = Cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
        If producto_id = 0 Then
          Param.Value = DBNull.Value
        Else
          Param.Value = producto_id
        End If
        Cmd.ExecuteNonQuery()
        If _tran Is Nothing Then Tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then Tran.Rollback()
        ' Callers receive a plain Exception carrying only the original message.
        Throw New Exception(ex.Message)
      End Try
      ' LastInsertedId comes from this command's INSERT, so the new auto key is copied onto the
      ' instance and also returned.
      Me.id = CInt(Cmd.LastInsertedId)
      Return CInt(Cmd.LastInsertedId)
    End Using
  End Function

  ''' <summary>
  ''' Success always returns True and failure throws. The affected-row count is not checked, so an
  ''' id with no matching row still returns True.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim Param As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using Cmd As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      Cmd.Transaction = Tran
      Cmd.Connection = _Conexion
      Try
        Cmd.CommandText = "UPDATE nota_pedido_linea SET descripcion=?descripcion,cantidad=?cantidad,precio=?precio,nota_pedido_id=?nota_pedido_id,producto_id=?producto_id WHERE id=?id"
        ' The WHERE id comes from the instance, so it must already hold a stored id.
        Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        Param.Value = id
        Param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
        If descripcion = "" Then
          Param.Value = DBNull.Value
        Else
          Param.Value = descripcion
        End If
        Param = Cmd.Parameters.Add("?cantidad", MySqlDbType.Int32, 4)
        Param.Value = cantidad
        Param = Cmd.Parameters.Add("?precio", MySqlDbType.Decimal, 5)
        If precio = 0D Then
          Param.Value = DBNull.Value
        Else
          Param.Value = precio
        End If
        Param = Cmd.Parameters.Add("?nota_pedido_id", MySqlDbType.UInt32, 10)
        Param.Value = nota_pedido_id
        Param = Cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
        If producto_id = 0 Then
          Param.Value = DBNull.Value
        Else
          Param.Value = producto_id
        End If
        Cmd.ExecuteNonQuery()
        If _tran Is Nothing Then Tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then Tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function

  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim Param As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using Cmd As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      Cmd.Transaction = Tran
      Cmd.Connection = _Conexion
      Try
        ' Acts as an insert or an update in one statement. An id of 0 goes as NULL and makes a new
        ' row, while an existing id hits the duplicate key and updates that row.
        Cmd.CommandText = "INSERT INTO nota_pedido_linea (id,descripcion,cantidad,precio,nota_pedido_id,producto_id) VALUES (?id,?descripcion,?cantidad,?precio,?nota_pedido_id,?producto_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE descripcion=?descripcion,cantidad=?cantidad,precio=?precio,nota_pedido_id=?nota_pedido_id,producto_id=?producto_id"
        Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        If id = 0 Then
          Param.Value = DBNull.Value
        Else
          Param.Value = id
        End If
        Param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
        If descripcion = "" Then
          Param.Value = DBNull.Value
        Else
          Param.Value = descripcion
        End If
        Param = Cmd.Parameters.Add("?cantidad", MySqlDbType.Int32, 4)
        Param.Value = cantidad
        Param = Cmd.Parameters.Add("?precio", MySqlDbType.Decimal, 5)
        If precio = 0D Then
          Param.Value = DBNull.Value
        Else
          Param.Value = precio
        End If
        Param = Cmd.Parameters.Add("?nota_pedido_id", MySqlDbType.UInt32, 10)
        Param.Value = nota_pedido_id
        Param = Cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
        If producto_id = 0 Then
          Param.Value = DBNull.Value
        Else
          Param.Value = producto_id
        End If
        Cmd.ExecuteNonQuery()
        If _tran Is Nothing Then Tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then Tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      ' Only a positive LastInsertedId replaces id, so a zero result leaves the id already on the
      ' instance.
      If Cmd.LastInsertedId > 0 Then Me.id = CInt(Cmd.LastInsertedId)
      Return Me.id
    End Using
  End Function

  ''' <summary>
  ''' Deletes by the instance's id under the same transaction rules as Insert. It returns True
  ''' unless the command throws, even when no row matched.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim Param As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using Cmd As New MySqlCommand
      If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      Cmd.Transaction = Tran
      Cmd.Connection = _Conexion
      Try
        Cmd.CommandText = "DELETE FROM nota_pedido_linea WHERE id=?id"
        Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        Param.Value = id
        Cmd.ExecuteNonQuery()
        If _tran Is Nothing Then Tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then Tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function

End Class

' Maps rows of the comision_producto table, which pairs a comision_id with a producto_id, to
' objects and back through MySQL commands. Read methods build a SELECT from CAMPOS, fill a
' DataTable and pass each row through CargarLista and CargarFila, which turn NULL columns into 0.
' Write methods use the object's two ids as the key and run on the given connection, opening it if
' needed. They run either inside the caller's transaction or inside one they begin and finish
' themselves. Producto and Comision are loaded lazily from those ids on first read and then
' cached, so the ids should be set before that first read.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class comision_producto

   Public Property comision_id As Integer
   Public Property producto_id As Integer

   ''' <summary>
   ''' EstadoFila is copied by Clone but is not set by CargarFila and not used by any SQL in this
   ''' class.
   ''' </summary>
   Public Property EstadoFila As Char
   ''' <summary>
   ''' Backing field for Producto; it stays Nothing until the first read or an explicit set.
   ''' </summary>
   Private _Producto As producto
   Public Property Producto As producto
      Get
         ' Only on the first read, an empty producto is created; when producto_id is positive it
         ' is filled from the database through the session connection. With producto_id 0 no query
         ' runs and the empty object is returned. The result is cached, so a later change to
         ' producto_id does not reload it unless Producto is first set back to Nothing.
         If _Producto Is Nothing Then
            _Producto = New producto()
            If _producto_id > 0 Then
               _Producto.FillByproducto(_producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
         End If
         Return _Producto
      End Get
      Set(ByVal value As producto)
         _Producto = value
      End Set
   End Property
   Private _Comision As comision
   Public Property Comision As comision
      Get
         ' Same lazy pattern as Producto: created once, filled by FillBycomision only when
         ' comision_id is above 0, then kept for every later read.
         If _Comision Is Nothing Then
            _Comision = New comision()
            If _comision_id > 0 Then
               _Comision.FillBycomision(_comision_id, ClsVariablesSesion.Instancia.getConn)
            End If
         End If
         Return _Comision
      End Get
      Set(ByVal value As comision)
         _Comision = value
      End Set
   End Property
   Public Sub New()
      Me.comision_id = 0
      Me.producto_id = 0
   End Sub

   ''' <summary>
   ''' Column list shared by every SELECT in this class; it uses the alias c, so each query must
   ''' alias the table as c.
   ''' </summary>
   Public Shared ReadOnly Property CAMPOS() As String
      Get
         Return "c.comision_id,c.producto_id"
      End Get
   End Property

   ''' <summary>
   ''' Copies only the two ids and EstadoFila; the cached Producto and Comision are not carried
   ''' over, so the clone loads its own on first read.
   ''' </summary>
   Public Function Clone() As comision_producto
      Dim nueva = New comision_producto()
      With nueva
         .comision_id = Me.comision_id
         .producto_id = Me.producto_id
         .EstadoFila = Me.EstadoFila
      End With
      Return nueva
   End Function
   ''' <summary>
   ''' Reads the whole table with no filter. If the connection is closed, the adapter's Fill opens
   ''' it for the query and closes it again afterwards.
   ''' </summary>
   Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of comision_producto)
      Using cmdFill As New MySqlCommand()
         Dim Lista As New List(Of comision_producto)
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_producto c"
            .Connection = _Conexion
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
         End With
         Return Lista
      End Using
   End Function

   ''' <summary>
   ''' Appends one new object per row to the list passed in, keeping whatever it already held; an
   ''' empty table adds nothing.
   ''' </summary>
   Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of comision_producto))
      If Dt.Rows.Count > 0 Then
         For Each Fila As DataRow In Dt.Rows
            Dim O As New comision_producto()
            CargarFila(Fila, O)
            Lista.Add(O)
         Next
      End If
   End Sub
   ''' <summary>
   ''' Copies each id column into O, using 0 when the column is NULL; the value is converted
   ''' implicitly from the column's type to Integer.
   ''' </summary>
   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As comision_producto)
      If Fila.Item("comision_id") IsNot DBNull.Value Then
         O.comision_id = Fila.Item("comision_id")
      Else
         O.comision_id = 0
      End If
      If Fila.Item("producto_id") IsNot DBNull.Value Then
         O.producto_id = Fila.Item("producto_id")
      Else
         O.producto_id = 0
      End If

   End Sub
   ''' <summary>
   ''' Looks up the row by the object's own comision_id and producto_id, so both must be set before
   ''' calling; when no row matches, the object keeps its current values.
   ''' </summary>
   Public Sub FillBycomision_producto(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
      Using cmdFill As New MySqlCommand()
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_producto c WHERE comision_id=?comision_id AND producto_id=?producto_id"
            .Connection = _Conexion
            .Parameters.AddWithValue("?comision_id", Me.comision_id)
            .Parameters.AddWithValue("?producto_id", Me.producto_id)
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
               CargarFila(dt.Rows(0), Me)
            End If
         End With
      End Using
   End Sub
   ''' <summary>
   ''' Returns every pairing for one product. The first string ends with a newline, which separates
   ''' the table alias from the WHERE clause appended next.
   ''' </summary>
   Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_producto)
      Using cmdFill As New MySqlCommand()
         Dim Lista As New List(Of comision_producto)
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_producto c
"
            .CommandText += "WHERE producto_id=?producto_id"
            .Parameters.AddWithValue("?producto_id", producto_id)
            .Connection = _Conexion
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
         End With
         Return Lista
      End Using
   End Function
   ''' <summary>
   ''' Same as FillListByProducto but filtered on comision_id, giving every pairing for one
   ''' comision.
   ''' </summary>
   Public Shared Function FillListByComision(ByVal comision_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of comision_producto)
      Using cmdFill As New MySqlCommand()
         Dim Lista As New List(Of comision_producto)
         With cmdFill
            .CommandText = "SELECT " & CAMPOS & " FROM comision_producto c
"
            .CommandText += "WHERE comision_id=?comision_id"
            .Parameters.AddWithValue("?comision_id", comision_id)
            .Connection = _Conexion
            Dim da = New MySqlDataAdapter(cmdFill)
            Dim dt As New DataTable()
            da.Fill(dt)
            CargarLista(dt, Lista)
         End With
         Return Lista
      End Using
   End Function

   ''' <summary>
   ''' Adds the pair as a new row. With no _tran the method begins its own transaction and commits
   ''' or rolls it back; with one supplied it only joins it and leaves commit or rollback to the
   ''' caller. Any failure is rethrown as a new Exception carrying only the original message. The
   ''' returned value is the command's LastInsertedId converted to Integer.
   ''' </summary>
   Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
      Dim NewParameter As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using cmd As New MySqlCommand
         ' BeginTransaction needs an open connection, so it is opened here when needed and left
         ' open afterwards.
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
         cmd.Transaction = Tran
         cmd.Connection = _Conexion
         Try
            cmd.CommandText = "INSERT INTO comision_producto (comision_id,producto_id) VALUES (?comision_id,?producto_id)"
            ' comision_id is declared as an unsigned 16-bit parameter and producto_id as unsigned
            ' 32-bit, the same types used by every write in this class.
            NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
            NewParameter.Value = Me.comision_id
            NewParameter = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
            NewParameter.Value = Me.producto_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return cmd.LastInsertedId
      End Using
   End Function
   ''' <summary>
   ''' Uses the same two ids in SET and WHERE, so the row is matched by the object's current ids. It
   ''' returns True whenever no exception is raised, whatever the number of rows matched.
   ''' </summary>
   Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim NewParameter As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using cmd As New MySqlCommand
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
         cmd.Transaction = Tran
         cmd.Connection = _Conexion
         Try
            cmd.CommandText = "UPDATE comision_producto SET comision_id=?comision_id, producto_id=?producto_id WHERE comision_id=?comision_id AND producto_id=?producto_id"
            NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
            NewParameter.Value = Me.comision_id
            NewParameter = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
            NewParameter.Value = Me.producto_id
            cmd.ExecuteNonQuery()
            If _tran Is Nothing Then Tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return True
      End Using
   End Function
    ''' <summary>
    ''' Inserts the pair or, when it collides with an existing unique or primary key, updates
    ''' producto_id on that row instead. Transaction handling is the same as in Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim NewParameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO comision_producto (comision_id,producto_id) VALUES (?comision_id,?producto_id)
 ON DUPLICATE KEY UPDATE producto_id=VALUES(producto_id)"
                NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
                NewParameter.Value = Me.comision_id
                NewParameter = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                NewParameter.Value = Me.producto_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the server reports a positive inserted id, it is copied into comision_id before
            ' being returned; otherwise comision_id keeps its value.
            If cmd.LastInsertedId > 0 Then
                Me.comision_id = cmd.LastInsertedId()
            End If
            Return cmd.LastInsertedId
        End Using
    End Function


   ''' <summary>
   ''' Removes the row matching both ids. Like Update, it returns True whenever no exception is
   ''' raised, even if nothing was deleted.
   ''' </summary>
   Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim NewParameter As New MySqlParameter
      Dim Tran As MySqlTransaction
      Using cmd As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
      cmd.Transaction = Tran
      cmd.Connection = _Conexion
      Try
         cmd.CommandText = "DELETE FROM comision_producto WHERE comision_id=?comision_id AND producto_id=?producto_id"
         NewParameter = cmd.Parameters.Add("?comision_id", MySqlDbType.UInt16, 3)
         NewParameter.Value = Me.comision_id
         NewParameter = cmd.Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
         NewParameter.Value = Me.producto_id
         cmd.ExecuteNonQuery()
         If _tran Is Nothing Then Tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return True
      End Using
   End Function
   ''' <summary>
   ''' Reading this goes through the lazy Producto getter, so the first read may query the database.
   ''' </summary>
   Public ReadOnly Property v_ProductoNombre As String
      Get
         Return Producto.descripcion
      End Get
   End Property
End Class

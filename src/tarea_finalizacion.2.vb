' Maps rows of the MySQL table tarea_finalizacion to objects, each holding an id, a description
' and the id of its category. FillList and FillBytarea_finalizacion read rows through a data
' adapter and share CargarLista and CargarFila to copy the columns into properties. Insert,
' Update, InsertUpdate and Delete write one object with parameterized commands. Each of them runs
' inside the caller's transaction when one is passed, or else opens its own transaction and
' commits it. The Tarea_categoria property loads the related category the first time it is read,
' using the session connection.
Imports MySql.Data.MySqlClient
Public Class tarea_finalizacion
 Private _id As Integer 
 Private _descripcion As String 
 Private _tarea_categoria_id As Integer 
''' <summary>
''' Row-state marker that no database method here reads or writes, and that Clone does not copy.
''' </summary>
Private _EstadoFila As Char

''' <summary>
''' Cache for the related category: it stays Nothing until the Tarea_categoria getter first runs.
''' </summary>
Private _Tarea_categoria As tarea_categoria
Public Property id() As Integer
  Get
   Return _id
  End Get
  Set(value As Integer)
   _id = value
  End Set
 End Property

Public Property descripcion() As String
  Get
   Return _descripcion
  End Get
  Set(value As String)
   _descripcion = value
  End Set
 End Property

Public Property tarea_categoria_id() As Integer
  Get
   Return _tarea_categoria_id
  End Get
  Set(value As Integer)
   _tarea_categoria_id = value
  End Set
 End Property

Public Property EstadoFila() As Char
 Get
  Return _EstadoFila
 End Get
 Set(ByVal value As Char)
  _EstadoFila = value
 End Set
End Property

Public Property Tarea_categoria As tarea_categoria
 Get
  ' Loads the category only once. If tarea_categoria_id is 3 at the first read, category 3 is
  ' cached, and later setting tarea_categoria_id to 5 still returns category 3 until the setter
  ' assigns a new object.
  If _Tarea_categoria Is Nothing Then
  _Tarea_categoria=New tarea_categoria
  _Tarea_categoria.FillBytarea_categoria(_tarea_categoria_id, ClsVariablesSesion.Instancia.getConn)
End If
  Return _Tarea_categoria
 End Get
 Set(value As tarea_categoria)
  _Tarea_categoria=value
 End Set
End Property
''' <summary>
''' Zero and the empty string are also the values left in place when CargarFila meets a DBNull
''' column.
''' </summary>
Public Sub New()
 id=0
 descripcion=""
 tarea_categoria_id=0
End Sub
''' <summary>
''' Reads every row in the table. An empty table gives an empty list rather than Nothing.
''' </summary>
Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarea_finalizacion)
 Using Cmd As New MySqlCommand
 Dim Lista As New List(Of tarea_finalizacion)
  With Cmd
    .CommandText = "SELECT id,descripcion,tarea_categoria_id FROM tarea_finalizacion"
    .Connection = _Conexion
    Dim da As New MySqlDataAdapter(Cmd)
    Dim Dt As New DataTable
    da.Fill(Dt)
    CargarLista(Dt, Lista)
  End With
  Return Lista
 End Using
End Function
	
''' <summary>
''' Builds one new object per row and appends it, so Lista keeps whatever it already held and the
''' table order is kept.
''' </summary>
Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista as List(Of tarea_finalizacion))
 If Dt.Rows.Count > 0 Then
  For Each Fila As DataRow In Dt.Rows
   Dim O As New tarea_finalizacion
   CargarFila(Fila, O)
   Lista.Add(O)
  Next	
 End If
	
End Sub
''' <summary>
''' Each column is checked for DBNull before conversion, so a NULL description stays "" and a NULL
''' id stays 0 instead of making CInt or CStr throw.
''' </summary>
Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarea_finalizacion)
If Fila("id") IsNot DBNull.Value Then O.id = CInt(Fila("id"))
If Fila("descripcion") IsNot DBNull.Value Then O.descripcion = CStr(Fila("descripcion"))
If Fila("tarea_categoria_id") IsNot DBNull.Value Then O.tarea_categoria_id = CInt(Fila("tarea_categoria_id"))
End Sub	
 ''' <summary>
 ''' Fills this same instance rather than returning a new one. The Tarea_categoria getter of
 ''' tarea_tarea_finalizacion relies on this after creating an empty object.
 ''' </summary>
 Public Sub FillBytarea_finalizacion(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
  Using Cmd As New MySqlCommand
   With Cmd
    .CommandText = "SELECT id,descripcion,tarea_categoria_id FROM tarea_finalizacion WHERE id=?id"
    .Connection = _Conexion
    .Parameters.AddWithValue("id", Id)
    Dim da As New MySqlDataAdapter(Cmd)
    Dim Dt As New DataTable
    da.Fill(Dt)
    ' When no row matches Id, the object keeps its current values, so a fresh instance stays at id
    ' 0.
    If Dt.Rows.Count > 0 Then
     Dim Fila As DataRow = Dt.Rows(0)
     CargarFila(Fila, Me)
    End If
   End With
  End Using
 End Sub
	
 ''' <summary>
 ''' Copies id, descripcion and tarea_categoria_id only. The clone starts with no cached category
 ''' and loads it again on first access.
 ''' </summary>
 Public Function Clone() As tarea_finalizacion
  Clone = New tarea_finalizacion
  With Clone
   .id = id
   .descripcion = descripcion
   .tarea_categoria_id = tarea_categoria_id
  End With
 End Function

 ''' <summary>
 ''' Returns the generated key and stores it in id. Id is left out of the column list, so the server
 ''' picks the key.
 ''' </summary>
 Public Function Insert(ByRef _Conexion As MySqlConnection,
  Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
  Dim Param As New MySqlParameter
  Using Cmd As New MySqlCommand
    ' An open connection is reused as is, and a closed one is opened here and left open after the
    ' call.
    If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
    Dim tran As MySqlTransaction
    ' With no transaction passed, this call owns one and must finish it. A passed transaction is
    ' left for the caller to commit or roll back.
    If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
    Cmd.Transaction = tran
    Cmd.Connection = _Conexion
    Try
     Cmd.CommandText = "INSERT INTO tarea_finalizacion (descripcion,tarea_categoria_id) VALUES (?descripcion,?tarea_categoria_id)"
     Param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarString, 60)
     Param.Value = Me.descripcion
     Param = Cmd.Parameters.Add("?tarea_categoria_id", MySqlDbType.Int32, 4)
     Param.Value = Me.tarea_categoria_id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     ' Only the message of the original error reaches the caller, wrapped in a plain Exception.
     Throw New Exception(ex.Message)
    End Try
    ' LastInsertedId is read after the commit, from the same command that ran the INSERT.
    id = CInt(Cmd.LastInsertedId)
    Return CInt(Cmd.LastInsertedId)
  End Using
 End Function
	
 ''' <summary>
 ''' Writes descripcion and tarea_categoria_id to the row whose key equals id. It returns True
 ''' whenever no exception is raised, even if no row matched.
 ''' </summary>
 Public Function Update(ByRef _Conexion As MySqlConnection,
  Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
  Dim Param As New MySqlParameter
  Using Cmd As New MySqlCommand
    If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
    Dim tran As MySqlTransaction
    If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
    Cmd.Transaction = tran
    Cmd.Connection = _Conexion
    Try
     Cmd.CommandText = "UPDATE tarea_finalizacion SET descripcion=?descripcion,tarea_categoria_id=?tarea_categoria_id WHERE id=?id"
     Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 5)
     Param.Value = Me.id
     Param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarString, 60)
     Param.Value = Me.descripcion
     Param = Cmd.Parameters.Add("?tarea_categoria_id", MySqlDbType.Int32, 4)
     Param.Value = Me.tarea_categoria_id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     Throw New Exception(ex.Message)
    End Try
    Return True
  End Using
 End Function
	
 ''' <summary>
 ''' Inserts the row, or on a key clash updates descripcion and tarea_categoria_id of the existing
 ''' row, then returns the resulting id.
 ''' </summary>
 Public Function InsertUpdate(ByRef _Conexion As MySqlConnection,
  Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
  Dim Param As New MySqlParameter
  Using Cmd As New MySqlCommand
    If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
    Dim tran As MySqlTransaction
    If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
    Cmd.Transaction = tran
    Cmd.Connection = _Conexion
    Try
     Cmd.CommandText = "INSERT INTO tarea_finalizacion (id,descripcion,tarea_categoria_id) VALUES (?id,?descripcion,?tarea_categoria_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE descripcion=?descripcion,tarea_categoria_id=?tarea_categoria_id"
     Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 5)
     ' An id of 0 is sent as NULL, so a new object gets a server-chosen key the way Insert does.
     If Me.id = 0 Then Param.Value = DBNull.Value Else Param.Value = Me.id
     Param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarString, 60)
     Param.Value = Me.descripcion
     Param = Cmd.Parameters.Add("?tarea_categoria_id", MySqlDbType.Int32, 4)
     Param.Value = Me.tarea_categoria_id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     Throw New Exception(ex.Message)
    End Try
    ' Only a positive generated key replaces id. When the statement takes the update path and
    ' reports no new key, the existing id is kept and returned.
    If Cmd.LastInsertedId > 0 Then id = CInt(Cmd.LastInsertedId)
    Return id
  End Using
 End Function

 ''' <summary>
 ''' Deletes the row whose key equals id and returns True whenever no exception is raised.
 ''' </summary>
 Public Function Delete(ByRef _Conexion As MySqlConnection,
  Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
  Dim Param As New MySqlParameter
  Using Cmd As New MySqlCommand
    If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
    Dim tran As MySqlTransaction
    If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
    Cmd.Transaction = tran
    Cmd.Connection = _Conexion
    Try
     Cmd.CommandText = "DELETE FROM tarea_finalizacion WHERE id=?id"
     Param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 5)
     Param.Value = Me.id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     Throw New Exception(ex.Message)
    End Try
    Return True
  End Using
 End Function
End Class

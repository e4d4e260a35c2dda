' Maps rows of tarea_tarea_finalizacion, which pair a tarea_id with a tarea_finalizacion_id, to
' objects. FillList reads all pairs and FillListByTarea reads the pairs of one task, both through
' the shared CargarLista and CargarFila. The write methods follow the same transaction rule as
' tarea_finalizacion: they use a caller-supplied transaction when one is given, or otherwise open
' their own and commit or roll it back. Tarea and Tarea_finalizacion load their related objects
' lazily on first read, using the session connection.
Imports MySql.Data.MySqlClient
Public Class tarea_tarea_finalizacion
 Private _tarea_id As Integer 
 Private _tarea_finalizacion_id As Integer 
''' <summary>
''' Row-state marker. The database methods do not use it, but Clone copies it.
''' </summary>
Private _EstadoFila As Char

''' <summary>
''' Caches for the two related objects. Each stays Nothing until its getter first runs.
''' </summary>
Private _Tarea As tarea
Private _Tarea_finalizacion As tarea_finalizacion
Public Property tarea_id() As Integer
  Get
   Return _tarea_id
  End Get
  Set(value As Integer)
   _tarea_id = value
  End Set
 End Property

Public Property tarea_finalizacion_id() As Integer
  Get
   Return _tarea_finalizacion_id
  End Get
  Set(value As Integer)
   _tarea_finalizacion_id = value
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

Public Property Tarea As tarea
 Get
  ' Loaded once from the current tarea_id. Changing tarea_id afterwards does not refresh the
  ' cached task unless the setter assigns a new one.
  If _Tarea Is Nothing Then
  _Tarea=New tarea
  _Tarea.FillBytarea(_tarea_id, ClsVariablesSesion.Instancia.getConn)
End If
  Return _Tarea
 End Get
 Set(value As tarea)
  _Tarea=value
 End Set
End Property

Public Property Tarea_finalizacion As tarea_finalizacion
 Get
  ' Builds an empty tarea_finalizacion and fills it in place. If no row matches, the cached object
  ' keeps id 0 and an empty description instead of being Nothing.
  If _Tarea_finalizacion Is Nothing Then
  _Tarea_finalizacion=New tarea_finalizacion
  _Tarea_finalizacion.FillBytarea_finalizacion(_tarea_finalizacion_id, ClsVariablesSesion.Instancia.getConn)
End If
  Return _Tarea_finalizacion
 End Get
 Set(value As tarea_finalizacion)
  _Tarea_finalizacion=value
 End Set
End Property
''' <summary>
''' Both keys default to 0, the same values CargarFila leaves when a column is DBNull.
''' </summary>
Public Sub New()
 tarea_id=0
 tarea_finalizacion_id=0
End Sub
''' <summary>
''' Reads every pair in the table. An empty table gives an empty list.
''' </summary>
Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarea_tarea_finalizacion)
 Using Cmd As New MySqlCommand
 Dim Lista As New List(Of tarea_tarea_finalizacion)
  With Cmd
    .CommandText = "SELECT tarea_id,tarea_finalizacion_id FROM tarea_tarea_finalizacion"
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
''' Appends one new object per row to the list passed in, keeping the table order.
''' </summary>
Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista as List(Of tarea_tarea_finalizacion))
 If Dt.Rows.Count > 0 Then
  For Each Fila As DataRow In Dt.Rows
   Dim O As New tarea_tarea_finalizacion
   CargarFila(Fila, O)
   Lista.Add(O)
  Next	
 End If
	
End Sub
''' <summary>
''' DBNull checks keep a NULL column at its default of 0 instead of letting CInt throw.
''' </summary>
Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarea_tarea_finalizacion)
If Fila("tarea_id") IsNot DBNull.Value Then O.tarea_id = CInt(Fila("tarea_id"))
If Fila("tarea_finalizacion_id") IsNot DBNull.Value Then O.tarea_finalizacion_id = CInt(Fila("tarea_finalizacion_id"))
End Sub	
	
 ''' <summary>
 ''' Returns all pairs for one task. For example, a task with two finalization rows yields two
 ''' objects that share the same tarea_id.
 ''' </summary>
 Public Shared Function FillListByTarea(ByVal Id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarea_tarea_finalizacion)
  Using Cmd As New MySqlCommand
   Dim Lista As New List(Of tarea_tarea_finalizacion)
   With Cmd
    .CommandText = "SELECT tarea_id,tarea_finalizacion_id FROM tarea_tarea_finalizacion WHERE tarea_id=?id"
    .Connection = _Conexion
    .Parameters.AddWithValue("?id", Id)
    Dim da As New MySqlDataAdapter(Cmd)
    Dim Dt As New DataTable
    da.Fill(Dt)
    ' The row check only skips CargarLista, which already does nothing on an empty table, so no
    ' match still returns an empty list.
    If Dt.Rows.Count > 0 Then
     CargarLista(Dt, Lista)
    End If
   End With
   Return Lista
  End Using
 End Function
 ''' <summary>
 ''' Copies both keys and EstadoFila. The related objects are not copied and load again on first
 ''' access.
 ''' </summary>
 Public Function Clone() As tarea_tarea_finalizacion
  Clone = New tarea_tarea_finalizacion
  With Clone
   .tarea_id = tarea_id
   .tarea_finalizacion_id = tarea_finalizacion_id
   .EstadoFila=EstadoFila
  End With
 End Function

 ''' <summary>
 ''' Inserts both keys as given and returns LastInsertedId. Unlike tarea_finalizacion.Insert, this
 ''' does not store the returned value on the object.
 ''' </summary>
 Public Function Insert(ByRef _Conexion As MySqlConnection,
  Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
  Dim Param As New MySqlParameter
  Using Cmd As New MySqlCommand
    If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
    Dim tran As MySqlTransaction
    ' With no transaction passed, this call owns one and must commit or roll it back. A passed
    ' transaction is left to the caller.
    If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
    Cmd.Transaction = tran
    Cmd.Connection = _Conexion
    Try
     Cmd.CommandText = "INSERT INTO tarea_tarea_finalizacion (tarea_id,tarea_finalizacion_id) VALUES (?tarea_id,?tarea_finalizacion_id)"
     Param = Cmd.Parameters.Add("?tarea_id", MySqlDbType.UInt32, 10)
     Param.Value = Me.tarea_id
     Param = Cmd.Parameters.Add("?tarea_finalizacion_id", MySqlDbType.UInt32, 5)
     Param.Value = Me.tarea_finalizacion_id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     ' Only the message of the original error reaches the caller.
     Throw New Exception(ex.Message)
    End Try
    Return CInt(Cmd.LastInsertedId)
  End Using
 End Function
	
 ''' <summary>
 ''' Returns True whenever no exception is raised. Both parameters are bound, but only ?tarea_id
 ''' appears in the SQL text.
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
     Cmd.CommandText = "UPDATE tarea_tarea_finalizacion SET tarea_id=?tarea_id WHERE tarea_id=?tarea_id"
     Param = Cmd.Parameters.Add("?tarea_id", MySqlDbType.UInt32, 10)
     Param.Value = Me.tarea_id
     Param = Cmd.Parameters.Add("?tarea_finalizacion_id", MySqlDbType.UInt32, 5)
     Param.Value = Me.tarea_finalizacion_id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     Throw New Exception(ex.Message)
    End Try
    Return True
  End Using
 End Function
	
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
     ' On a key clash only tarea_finalizacion_id is rewritten, so the pair row is kept and pointed
     ' at the new finalization.
     Cmd.CommandText = "INSERT INTO tarea_tarea_finalizacion (tarea_id,tarea_finalizacion_id) VALUES (?tarea_id,?tarea_finalizacion_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE tarea_finalizacion_id=?tarea_finalizacion_id"
     Param = Cmd.Parameters.Add("?tarea_id", MySqlDbType.UInt32, 10)
     Param.Value = Me.tarea_id
     Param = Cmd.Parameters.Add("?tarea_finalizacion_id", MySqlDbType.UInt32, 5)
     Param.Value = Me.tarea_finalizacion_id
     Cmd.ExecuteNonQuery()
     If _tran Is Nothing Then tran.Commit()
    Catch ex As Exception
     If _tran Is Nothing Then tran.Rollback()
     Throw New Exception(ex.Message)
    End Try
    ' A positive generated key overwrites tarea_id. Otherwise the tarea_id already held is
    ' returned unchanged.
    If Cmd.LastInsertedId > 0 Then tarea_id = CInt(Cmd.LastInsertedId)
    Return tarea_id
  End Using
 End Function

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
     ' The filter uses tarea_id alone, so every pair for that task is removed, not just this
     ' object's pair.
     Cmd.CommandText = "DELETE FROM tarea_tarea_finalizacion WHERE tarea_id=?tarea_id"
     Param = Cmd.Parameters.Add("?tarea_id", MySqlDbType.UInt32, 10)
     Param.Value = Me.tarea_id
     Param = Cmd.Parameters.Add("?tarea_finalizacion_id", MySqlDbType.UInt32, 5)
     Param.Value = Me.tarea_finalizacion_id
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

' Maps rows of the bienes_uso table to objects and back, using MySQL commands on a connection the
' caller supplies. Reads build a SELECT from CAMPOS, fill a DataTable and pass each row through
' CargarFila, which leaves a field at its existing value when the column is NULL. Writes open the
' connection if needed and either run inside a transaction the caller passes or begin and finish
' their own. Related proceso, rubro and improvement rows are loaded on first read through the
' session connection and then cached.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class bien_uso
''' <summary>
''' The underscored members are auto-implemented properties holding the values behind the same-named
''' properties below; both are public, so setting one is seen through the other.
''' </summary>
Public Property _id As Integer
Public Property _bien_uso_mejora_id As Integer
Public Property _fechaalta As Date
Public Property _nro_serie As String
Public Property _descripcion As String
Public Property _valor_nuevo As Decimal
Public Property _vida_util As Integer
Public Property _amortizacion As Decimal
Public Property _fechabaja As Date
Public Property _rubro_id As Integer
Public Property _proceso_id As Integer
''' <summary>
''' _EstadoFila is not in CAMPOS, is not written by any command here and is not copied by Clone, so
''' it exists only in memory.
''' </summary>
Public Property _EstadoFila As Char
Public Property _Proceso As modEntities.proceso
Public Property _Rubro As modEntities.rubro
Public Property _lstBienUsoMejora As List(Of modEntities.bien_uso)
Public Property id As Integer
Get
Return _id
End Get
Set(ByVal Value As Integer)
_id = Value
End Set
End Property
Public Property bien_uso_mejora_id As Integer
Get
Return _bien_uso_mejora_id
End Get
Set(ByVal Value As Integer)
_bien_uso_mejora_id = Value
End Set
End Property
Public Property fechaalta As Date
Get
Return _fechaalta
End Get
Set(ByVal Value As Date)
_fechaalta = Value
End Set
End Property
Public Property nro_serie As String
Get
Return _nro_serie
End Get
Set(ByVal Value As String)
_nro_serie = Value
End Set
End Property
Public Property descripcion As String
Get
Return _descripcion
End Get
Set(ByVal Value As String)
_descripcion = Value
End Set
End Property
Public Property valor_nuevo As Decimal
Get
Return _valor_nuevo
End Get
Set(ByVal Value As Decimal)
_valor_nuevo = Value
End Set
End Property
Public Property vida_util As Integer
Get
Return _vida_util
End Get
Set(ByVal Value As Integer)
_vida_util = Value
End Set
End Property
Public Property amortizacion As Decimal
Get
Return _amortizacion
End Get
Set(ByVal Value As Decimal)
_amortizacion = Value
End Set
End Property
Public Property fechabaja As Date
Get
Return _fechabaja
End Get
Set(ByVal Value As Date)
_fechabaja = Value
End Set
End Property
Public Property rubro_id As Integer
Get
Return _rubro_id
End Get
Set(ByVal Value As Integer)
_rubro_id = Value
End Set
End Property
Public Property proceso_id As Integer
Get
Return _proceso_id
End Get
Set(ByVal Value As Integer)
_proceso_id = Value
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
Public Property Proceso() As modEntities.proceso
Get
' Loaded once with the proceso_id current at the first read; changing proceso_id afterwards keeps
' the cached object until Proceso is set to Nothing or replaced.
If _Proceso Is Nothing Then
_Proceso = New modEntities.proceso
_Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
End If
Return _Proceso
End Get
Set(ByVal Value As modEntities.proceso)
_Proceso = Value
End Set
End Property
Public Property Rubro() As modEntities.rubro
Get
' Same caching rule as Proceso: the rubro_id in effect at the first read decides which row is
' loaded.
If _Rubro Is Nothing Then
_Rubro = New modEntities.rubro
_Rubro.FillByrubro(_rubro_id, ClsVariablesSesion.Instancia.getConn)
End If
Return _Rubro
End Get
Set(ByVal Value As modEntities.rubro)
_Rubro = Value
End Set
End Property
''' <summary>
''' The improvements of this asset: the rows whose bien_uso_mejora_id is its id. The result is cached
''' after the first read.
''' </summary>
Public Property lstBienUsoMejora() As List(Of modEntities.bien_uso)
Get
If _lstBienUsoMejora Is Nothing Then
' The query uses the id at the time of the first read; an object still at id 0 gets the rows
' stored with bien_uso_mejora_id 0, which is what the write methods store for the constructor
' default.
_lstBienUsoMejora = FillListByBienesUsoMejora(id, ClsVariablesSesion.Instancia.getConn)
End If
Return _lstBienUsoMejora
End Get
Set(ByVal Value As List(Of modEntities.bien_uso))
_lstBienUsoMejora = Value
End Set
End Property
''' <summary>
''' Every SELECT here aliases bienes_uso as b to match this list; the result columns come back
''' without the prefix, which is how CargarFila looks them up.
''' </summary>
Public Shared ReadOnly Property CAMPOS As String
Get
Return "b.id,b.bien_uso_mejora_id,b.fechaalta,b.nro_serie,b.descripcion,b.valor_nuevo,b.vida_util,b.amortizacion,b.fechabaja,b.rubro_id,b.proceso_id"
End Get
End Property

''' <summary>
''' Defaults double as empty markers: the write methods store an empty descripcion and a fechabaja
''' of 1900-01-01 as NULL, and reading a NULL column leaves these defaults, so such values survive a
''' save and reload unchanged.
''' </summary>
Public Sub New()
id = 0
bien_uso_mejora_id = 0
' Unlike fechabaja, a fechaalta at this default is written as the literal date, not as NULL.
fechaalta = CDate("1900-01-01 00:00:00")
nro_serie = ""
descripcion = ""
valor_nuevo = 0
vida_util = 0
amortizacion = 0
fechabaja = CDate("1900-01-01 00:00:00")
rubro_id = 0
proceso_id = 0
End Sub
Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntities.bien_uso)
Using da As New MySqlCommand
Dim _List As New List(Of modEntities.bien_uso)
Dim Dt As System.Data.DataTable
Dim adp As MySqlDataAdapter
' No WHERE or ORDER BY: every row comes back, in whatever order the server returns.
da.CommandText = "SELECT " & CAMPOS & " FROM bienes_uso b "
da.Connection = _Conexion

adp = New MySqlDataAdapter(da)
Dt = New DataTable
adp.Fill(Dt)
CargarLista(Dt, _List)
Return _List
End Using
End Function
Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntities.bien_uso))
' An empty table leaves Lista as passed in; rows are appended, so a list that already has items
' keeps them.
If Dt.Rows.Count > 0 Then
Dim O As modEntities.bien_uso
For Each Fila As DataRow In Dt.Rows
O = New modEntities.bien_uso
CargarFila(Fila, O)
Lista.Add(O)
Next
End If
End Sub
Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntities.bien_uso)
' Each column is copied only when not NULL, so a NULL keeps whatever O already holds: the
' constructor default for new objects, or the current value when FillBybienes_uso fills Me.
If Not Fila("id") Is DBNull.Value Then
O.id = CInt(Fila("id"))
End If
If Not Fila("bien_uso_mejora_id") Is DBNull.Value Then
O.bien_uso_mejora_id = CInt(Fila("bien_uso_mejora_id"))
End If
If Not Fila("fechaalta") Is DBNull.Value Then
' Dates go through their string form and Date.Parse, so the result depends on Date.Parse reading
' the text that the value's own string conversion produced.
O.fechaalta = Date.Parse(Fila("fechaalta").ToString)
End If
If Not Fila("nro_serie") Is DBNull.Value Then
O.nro_serie = CStr(Fila("nro_serie"))
End If
If Not Fila("descripcion") Is DBNull.Value Then
O.descripcion = CStr(Fila("descripcion"))
End If
If Not Fila("valor_nuevo") Is DBNull.Value Then
O.valor_nuevo = CDec(Fila("valor_nuevo"))
End If
If Not Fila("vida_util") Is DBNull.Value Then
O.vida_util = CInt(Fila("vida_util"))
End If
If Not Fila("amortizacion") Is DBNull.Value Then
O.amortizacion = CDec(Fila("amortizacion"))
End If
If Not Fila("fechabaja") Is DBNull.Value Then
O.fechabaja = Date.Parse(CStr(Fila("fechabaja")))
End If
If Not Fila("rubro_id") Is DBNull.Value Then
O.rubro_id = CInt(Fila("rubro_id"))
End If
If Not Fila("proceso_id") Is DBNull.Value Then
O.proceso_id = CInt(Fila("proceso_id"))
End If
End Sub
Public Sub FillBybienes_uso(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
Using da As New MySqlCommand
Dim Dt As System.Data.DataTable
Dim adp As MySqlDataAdapter
da.CommandText = "SELECT " & CAMPOS & " FROM bienes_uso b WHERE id=?id"
da.Connection = _Conexion
da.Parameters.AddWithValue("id", Id)
adp = New MySqlDataAdapter(da)
Dt = New DataTable
adp.Fill(Dt)
' When no row has this id, the object is left exactly as it was and no error is raised; only the
' first row is used.
If Dt.Rows.Count > 0 Then
CargarFila(Dt.Rows(0), Me)
End If
End Using
End Sub
''' <summary>
''' Copies only the stored columns; the cached Proceso, Rubro and improvement list and EstadoFila
''' are not copied, so the copy loads its related data again on first read.
''' </summary>
Public Function Clone() As modEntities.bien_uso
Dim O As New modEntities.bien_uso
O.id = id
O.bien_uso_mejora_id = bien_uso_mejora_id
O.fechaalta = fechaalta
O.nro_serie = nro_serie
O.descripcion = descripcion
O.valor_nuevo = valor_nuevo
O.vida_util = vida_util
O.amortizacion = amortizacion
O.fechabaja = fechabaja
O.rubro_id = rubro_id
O.proceso_id = proceso_id
Return O
End Function
''' <summary>
''' Returns the rows linked to the given bien_uso_mejora_id, or an empty list; lstBienUsoMejora
''' calls it with the object's own id.
''' </summary>
Public Shared Function FillListByBienesUsoMejora(ByVal bien_uso_mejora_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntities.bien_uso)
Using da As New MySqlCommand
Dim _List As New List(Of modEntities.bien_uso)
Dim Dt As System.Data.DataTable
Dim adp As MySqlDataAdapter
da.CommandText = "SELECT " & CAMPOS & " FROM bienes_uso b " & vbCrLf
da.CommandText = da.CommandText & "WHERE bien_uso_mejora_id = ?bien_uso_mejora_id"
da.Parameters.AddWithValue("?bien_uso_mejora_id", bien_uso_mejora_id)
da.Connection = _Conexion

adp = New MySqlDataAdapter(da)
Dt = New DataTable
adp.Fill(Dt)
CargarLista(Dt, _List)
Return _List
End Using
End Function
Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
Dim param As New MySqlParameter
Dim tran As MySqlTransaction
Using cm As New MySqlCommand
' An unopened connection is opened here and is not closed by this method, so the caller controls
' when it closes.
If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
' With no caller transaction the method begins, commits and rolls back its own; with one, it only
' enlists the command and leaves commit or rollback to the caller.
If _tran Is Nothing Then
tran = _Conexion.BeginTransaction()
Else
tran = _tran
End If
cm.Transaction = tran
cm.Connection = _Conexion
Try
' id is left out of the column list, so the database supplies the key, which is read back below
' from LastInsertedId.
cm.CommandText = "INSERT INTO bienes_uso (bien_uso_mejora_id,fechaalta,nro_serie,descripcion,valor_nuevo,vida_util,amortizacion,fechabaja,rubro_id,proceso_id) VALUES (?bien_uso_mejora_id,?fechaalta,?nro_serie,?descripcion,?valor_nuevo,?vida_util,?amortizacion,?fechabaja,?rubro_id,?proceso_id)"
param = cm.Parameters.Add("?bien_uso_mejora_id", MySqlDbType.UInt32, 10) : param.Value = bien_uso_mejora_id
param = cm.Parameters.Add("?fechaalta", MySqlDbType.DateTime, 0) : param.Value = fechaalta
param = cm.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 20) : param.Value = nro_serie
' An empty descripcion is stored as NULL; likewise a fechabaja at the 1900-01-01 default becomes
' NULL two lines below.
param = cm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : If descripcion = "" Then : param.Value = DBNull.Value : Else : param.Value = descripcion : End If
param = cm.Parameters.Add("?valor_nuevo", MySqlDbType.Decimal, 9) : param.Value = valor_nuevo
param = cm.Parameters.Add("?vida_util", MySqlDbType.Int32, 4) : param.Value = vida_util
param = cm.Parameters.Add("?amortizacion", MySqlDbType.Decimal, 9) : param.Value = amortizacion
param = cm.Parameters.Add("?fechabaja", MySqlDbType.Date, 0) : If fechabaja = CDate("1900-01-01 00:00:00") Then : param.Value = DBNull.Value : Else : param.Value = fechabaja : End If
param = cm.Parameters.Add("?rubro_id", MySqlDbType.UInt32, 5) : param.Value = rubro_id
param = cm.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10) : param.Value = proceso_id
cm.ExecuteNonQuery()
If _tran Is Nothing Then tran.Commit()
Catch ex As Exception
If _tran Is Nothing Then tran.Rollback()
' The rethrown exception is a plain Exception carrying only the original message, so callers
' cannot catch MySqlException here or see the inner stack.
Throw New Exception(ex.Message)
End Try
' Reached only after a successful execute; the new key is stored on the object so later Update or
' Delete calls target the inserted row.
id = CInt(cm.LastInsertedId)
Return CInt(cm.LastInsertedId)
End Using
End Function
Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
Dim param As New MySqlParameter
Dim tran As MySqlTransaction
Using cm As New MySqlCommand
If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
If _tran Is Nothing Then
tran = _Conexion.BeginTransaction()
Else
tran = _tran
End If
cm.Transaction = tran
cm.Connection = _Conexion
Try
' Every column except id is overwritten from the object, so fields never loaded or set are written
' back as their defaults.
cm.CommandText = "UPDATE bienes_uso SET bien_uso_mejora_id=?bien_uso_mejora_id,fechaalta=?fechaalta,nro_serie=?nro_serie,descripcion=?descripcion,valor_nuevo=?valor_nuevo,vida_util=?vida_util,amortizacion=?amortizacion,fechabaja=?fechabaja,rubro_id=?rubro_id,proceso_id=?proceso_id WHERE id=?id"
param = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10) : param.Value = id
param = cm.Parameters.Add("?bien_uso_mejora_id", MySqlDbType.UInt32, 10) : param.Value = bien_uso_mejora_id
param = cm.Parameters.Add("?fechaalta", MySqlDbType.DateTime, 0) : param.Value = fechaalta
param = cm.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 20) : param.Value = nro_serie
param = cm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : If descripcion = "" Then : param.Value = DBNull.Value : Else : param.Value = descripcion : End If
param = cm.Parameters.Add("?valor_nuevo", MySqlDbType.Decimal, 9) : param.Value = valor_nuevo
param = cm.Parameters.Add("?vida_util", MySqlDbType.Int32, 4) : param.Value = vida_util
param = cm.Parameters.Add("?amortizacion", MySqlDbType.Decimal, 9) : param.Value = amortizacion
param = cm.Parameters.Add("?fechabaja", MySqlDbType.Date, 0) : If fechabaja = CDate("1900-01-01 00:00:00") Then : param.Value = DBNull.Value : Else : param.Value = fechabaja : End If
param = cm.Parameters.Add("?rubro_id", MySqlDbType.UInt32, 5) : param.Value = rubro_id
param = cm.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10) : param.Value = proceso_id
cm.ExecuteNonQuery()
If _tran Is Nothing Then tran.Commit()
Catch ex As Exception
If _tran Is Nothing Then tran.Rollback()
Throw New Exception(ex.Message)
End Try
' Returns True whenever no exception occurs, even if the WHERE matched no row, for example when id
' is still 0.
Return True
End Using
End Function
Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
Dim param As New MySqlParameter
Dim tran As MySqlTransaction
Using cm As New MySqlCommand
If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
If _tran Is Nothing Then
tran = _Conexion.BeginTransaction()
Else
tran = _tran
End If
cm.Transaction = tran
cm.Connection = _Conexion
Try
cm.CommandText = "INSERT INTO bienes_uso (id,bien_uso_mejora_id,fechaalta,nro_serie,descripcion,valor_nuevo,vida_util,amortizacion,fechabaja,rubro_id,proceso_id) VALUES (?id,?bien_uso_mejora_id,?fechaalta,?nro_serie,?descripcion,?valor_nuevo,?vida_util,?amortizacion,?fechabaja,?rubro_id,?proceso_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE bien_uso_mejora_id=?bien_uso_mejora_id,fechaalta=?fechaalta,nro_serie=?nro_serie,descripcion=?descripcion,valor_nuevo=?valor_nuevo,vida_util=?vida_util,amortizacion=?amortizacion,fechabaja=?fechabaja,rubro_id=?rubro_id,proceso_id=?proceso_id"
' An id of 0 is sent as NULL, so the statement inserts a new row; a non-zero id that already
' exists hits the duplicate key and updates that row's other columns instead.
param = cm.Parameters.Add("?id", MySqlDbType.UInt32, 10) : If id = 0 Then : param.Value = DBNull.Value : Else : param.Value = id : End If
param = cm.Parameters.Add("?bien_uso_mejora_id", MySqlDbType.UInt32, 10) : param.Value = bien_uso_mejora_id
param = cm.Parameters.Add("?fechaalta", MySqlDbType.DateTime, 0) : param.Value = fechaalta
param = cm.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 20) : param.Value = nro_serie
param = cm.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150) : If descripcion = "" Then : param.Value = DBNull.Value : Else : param.Value = descripcion : End If
param = cm.Parameters.Add("?valor_nuevo", MySqlDbType.Decimal, 9) : param.Value = valor_nuevo
param = cm.Parameters.Add("?vida_util", MySqlDbType.Int32, 4) : param.Value = vida_util
param = cm.Parameters.Add("?amortizacion", MySqlDbType.Decimal, 9) : param.Value = amortizacion
param = cm.Parameters.Add("?fechabaja", MySqlDbType.Date, 0) : If fechabaja = CDate("1900-01-01 00:00:00") Then : param.Value = DBNull.Value : Else : param.Value = fechabaja : End If
param = cm.Parameters.Add("?rubro_id", MySqlDbType.UInt32, 5) : param.Value = rubro_id
param = cm.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10) : param.Value = proceso_id
cm.ExecuteNonQuery()
If _tran Is Nothing Then tran.Commit()
Catch ex As Exception
If _tran Is Nothing Then tran.Rollback()
Throw New Exception(ex.Message)
End Try
' Only a positive LastInsertedId replaces id, so when the reported value is 0 the object keeps its
' current id; the return value is the raw reported value either way.
If cm.LastInsertedId > 0 Then id = CInt(cm.LastInsertedId)
Return CInt(cm.LastInsertedId)
End Using
End Function
Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
Dim param As New MySqlParameter
Dim tran As MySqlTransaction
Using cm As New MySqlCommand
If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
If _tran Is Nothing Then
tran = _Conexion.BeginTransaction()
Else
tran = _tran
End If
cm.Transaction = tran
cm.Connection = _Conexion
Try
cm.CommandText = "DELETE FROM bienes_uso WHERE id=?id"
cm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
cm.ExecuteNonQuery()
If _tran Is Nothing Then tran.Commit()
Catch ex As Exception
If _tran Is Nothing Then tran.Rollback()
Throw New Exception(ex.Message)
End Try
' True means only that the DELETE ran without error; it does not show whether a row with this id
' existed.
Return True
End Using
End Function
End Class

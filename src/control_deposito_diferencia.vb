' Maps rows of the control_deposito_diferencia table to objects and writes them back through
' MySqlClient. The shared FillList functions build a SELECT from CAMPOS, fill a DataTable with a
' data adapter, and turn each row into an object through CargarLista and CargarFila. Insert,
' Update, InsertUpdate and Delete write one object, either inside a transaction the caller passes
' or inside one they open and finish themselves. The related error_stock, control_deposito and
' usuario objects are loaded lazily on first read, either from lists held by
' ClsEnumerados.Instancia or by querying with the session connection from
' ClsVariablesSesion.Instancia. Empty strings, ids of 0 and the date 1900-01-01 00:00:00 mean "no
' value"; database NULLs become these markers on read, and several of them are sent back as NULL
' on write.
Imports MySql.Data.MySqlClient
Public Class control_deposito_diferencia
	Private _id As Integer
	''' <summary>
	''' Dates use 1900-01-01 00:00:00 as the "no value" marker instead of Nothing, because Date is a
	''' value type; the same literal is compared against in the write methods and the vNotificacion
	''' properties, so it must stay identical everywhere.
	''' </summary>
	Private _fecha_correccion As Date
	Private _situacion As String
	Private _solucion As String
	Private _notificacion_diferencia As Date
	Private _notificacion_coordinador As Date
	''' <summary>
	''' Foreign-key ids; 0 means unset, and the lazy properties below only look up a related object
	''' when the id is greater than 0.
	''' </summary>
	Private _control_deposito_id As Integer
	Private _usuario_correccion_id As Integer
	Private _usuario_diferencia_id As Integer
	Private _usuario_coordinador_id As Integer
	Private _error_stock_id As Integer
	''' <summary>
	''' Valor temporal para indicar el estado de la fila en una grilla
	''' </summary>
	Private _EstadoFila As Char
	''' <summary>
	''' Caches for the related objects; Nothing means "not loaded yet". Changing the matching id
	''' field afterwards leaves an already cached object as it is.
	''' </summary>
	Private _Error_Stock As error_stock
	Private _Control_deposito As control_deposito
	Private _UsuarioCorreccion As usuario
	Private _UsuarioDiferencia As usuario
	Private _UsuarioCoordinador As usuario
	Public Property id As Integer
		Set(value As Integer)
			_id = value
		End Set
		Get
			Return _id
		End Get
	End Property
	Public Property fecha_correccion As Date
		Set(value As Date)
			_fecha_correccion = value
		End Set
		Get
			Return _fecha_correccion
		End Get
	End Property
	Public Property situacion As String
		Set(value As String)
			_situacion = value
		End Set
		Get
			Return _situacion
		End Get
	End Property
	Public Property solucion As String
		Set(value As String)
			_solucion = value
		End Set
		Get
			Return _solucion
		End Get
	End Property
	Public Property notificacion_diferencia As Date
		Set(value As Date)
			_notificacion_diferencia = value
		End Set
		Get
			Return _notificacion_diferencia
		End Get
	End Property
	Public Property notificacion_coordinador As Date
		Set(value As Date)
			_notificacion_coordinador = value
		End Set
		Get
			Return _notificacion_coordinador
		End Get
	End Property
	Public Property control_deposito_id As Integer
		Set(value As Integer)
			_control_deposito_id = value
		End Set
		Get
			Return _control_deposito_id
		End Get
	End Property
	Public Property usuario_correccion_id As Integer
		Set(value As Integer)
			_usuario_correccion_id = value
		End Set
		Get
			Return _usuario_correccion_id
		End Get
	End Property
	Public Property usuario_diferencia_id As Integer
		Set(value As Integer)
			_usuario_diferencia_id = value
		End Set
		Get
			Return _usuario_diferencia_id
		End Get
	End Property
	Public Property usuario_coordinador_id As Integer
		Set(value As Integer)
			_usuario_coordinador_id = value
		End Set
		Get
			Return _usuario_coordinador_id
		End Get
	End Property
	Public Property error_stock_id As Integer
		Set(value As Integer)
			_error_stock_id = value
		End Set
		Get
			Return _error_stock_id
		End Get
	End Property
	Public Property EstadoFila As Char
		Set(value As Char)
			_EstadoFila = value
		End Set
		Get
			Return _EstadoFila
		End Get
	End Property
	''' <summary>
	''' The first read creates an empty error_stock, then replaces it with the entry of
	''' ClsEnumerados.Instancia.lst_error_stock whose id matches; with id 0 or no match the empty
	''' object is kept. The getter therefore never returns Nothing, and assigning Nothing through
	''' the setter makes the next read look it up again.
	''' </summary>
	Public Property Error_Stock() As error_stock
		Get
			If _Error_Stock Is Nothing Then
				_Error_Stock = New error_stock()
				If _error_stock_id > 0 Then
					' The query is deferred: Any and First each run it over the list, and with
					' duplicate ids First takes the earliest entry.
					Dim obj = (From e As error_stock In ClsEnumerados.Instancia.lst_error_stock
										Where (e.id = _error_stock_id))
					If obj.Any() Then
						_Error_Stock = obj.First()
					End If
				End If
			End If
			Return _Error_Stock
		End Get
		Set(value As error_stock)
			_Error_Stock = value
		End Set
	End Property
	''' <summary>
	''' Unlike Error_Stock, this one queries the database through FillBycontrol_deposito using the
	''' session connection, so the first read of any property that goes through Control_deposito
	''' costs one round trip per object.
	''' </summary>
	Public Property Control_deposito() As control_deposito
		Get
			If _Control_deposito Is Nothing Then
				_Control_deposito = New control_deposito()
				If _control_deposito_id > 0 Then
					_Control_deposito.FillBycontrol_deposito(ClsVariablesSesion.Instancia.getConn, _control_deposito_id)
				End If
			End If
			Return _Control_deposito
		End Get
		Set(value As control_deposito)
			_Control_deposito = value
		End Set
	End Property
	''' <summary>
	''' Resolved from the in-memory list ClsEnumerados.Instancia.lst_Usuario in the same way as
	''' Error_Stock; an unmatched id yields a new empty usuario.
	''' </summary>
	Public Property UsuarioCorreccion() As usuario
		Get
			If _UsuarioCorreccion Is Nothing Then
				_UsuarioCorreccion = New usuario()
				If _usuario_correccion_id > 0 Then
					Dim obj = (From u As usuario In ClsEnumerados.Instancia.lst_Usuario
										Where (u.id = _usuario_correccion_id))
					If obj.Any() Then
						_UsuarioCorreccion = obj.First()
					End If
				End If
			End If
			Return _UsuarioCorreccion
		End Get
		Set(value As usuario)
			_UsuarioCorreccion = value
		End Set
	End Property
	Public Property UsuarioDiferencia() As usuario
		Get
			If _UsuarioDiferencia Is Nothing Then
				_UsuarioDiferencia = New usuario()
				If _usuario_diferencia_id > 0 Then
					Dim obj = (From u As usuario In ClsEnumerados.Instancia.lst_Usuario
										Where (u.id = _usuario_diferencia_id))
					If obj.Any() Then
						_UsuarioDiferencia = obj.First()
					End If
				End If
			End If
			Return _UsuarioDiferencia
		End Get
		Set(value As usuario)
			_UsuarioDiferencia = value
		End Set
	End Property
	''' <summary>
	''' This user is loaded from the database with FillByUsuario on the session connection rather
	''' than from lst_Usuario like the other two usuario properties.
	''' </summary>
	Public Property UsuarioCoordinador() As usuario
		Get
			If _UsuarioCoordinador Is Nothing Then
				_UsuarioCoordinador = New usuario()
				If usuario_coordinador_id > 0 Then
					_UsuarioCoordinador.FillByUsuario(usuario_coordinador_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _UsuarioCoordinador
		End Get
		Set(value As usuario)
			_UsuarioCoordinador = value
		End Set
	End Property
	''' <summary>
	''' Every SELECT here aliases the table as c. CargarFila reads each of these columns by name, so
	''' a column removed from this list makes the DataRow indexer throw there, and a new column must
	''' be added to both.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "c.id,c.fecha_correccion,c.situacion,c.solucion,c.notificacion_diferencia,c.notificacion_coordinador,c.control_deposito_id,c.usuario_correccion_id,c.error_stock_id,c.usuario_diferencia_id,c.usuario_coordinador_id"
		End Get
	End Property
	''' <summary>
	''' The date marker is assigned from a string through VB's implicit String-to-Date conversion;
	''' EstadoFila is left at the default Char.
	''' </summary>
	Public Sub New()
		Me.id = 0
		Me.fecha_correccion = "1900-01-01 00:00:00"
		Me.situacion = ""
		Me.solucion = ""
		Me.notificacion_diferencia = "1900-01-01 00:00:00"
		Me.notificacion_coordinador = "1900-01-01 00:00:00"
		Me.control_deposito_id = 0
		Me.usuario_correccion_id = 0
		Me.error_stock_id = 0
		Me.usuario_diferencia_id = 0
		Me.usuario_coordinador_id = 0
	End Sub
	''' <summary>
	''' Returns every row without a filter, as an empty list when the table is empty. The data
	''' adapter opens and closes the connection itself if it is closed.
	''' </summary>
	Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			' The trailing vbCrLf keeps a WHERE clause appended by the other functions on its own
			' line; nothing is appended here.
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' The WHERE column has no c. prefix; it resolves because only one table is in the query. ?name
	''' is MySqlClient's named-parameter syntax.
	''' </summary>
	Shared Function FillListByErrorStock(error_stock_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
			Comm.CommandText += "WHERE error_stock_id = ?error_stock_id"
			Comm.Parameters.AddWithValue("?error_stock_id", error_stock_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Same pattern as the other FillList functions, filtered by the parent control; a typical way
	''' to get every difference recorded for one control.
	''' </summary>
	Shared Function FillListByControl_deposito(control_deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
			Comm.CommandText += "WHERE c.control_deposito_id = ?control_deposito_id"
			Comm.Parameters.AddWithValue("?control_deposito_id", control_deposito_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Filters by the user who made the correction; the argument is bound as a parameter, not
	''' concatenated into the SQL.
	''' </summary>
	Shared Function FillListByUsuarioCorreccion(usuario_correccion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
			Comm.CommandText += "WHERE c.usuario_correccion_id = ?usuario_correccion_id"
			Comm.Parameters.AddWithValue("?usuario_correccion_id", usuario_correccion_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Filters by the user that the difference is attributed to.
	''' </summary>
	Shared Function FillListByUsuarioDiferencia(usuario_diferencia_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
			Comm.CommandText += "WHERE c.usuario_diferencia_id = ?usuario_diferencia_id"
			Comm.Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Filters by the coordinator. Rows whose coordinator column is NULL load with id 0 and never
	''' match a positive argument.
	''' </summary>
	Shared Function FillListByUsuarioCoordinador(usuario_coordinador_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
			Comm.CommandText += "WHERE c.usuario_coordinador_id = ?usuario_coordinador_id"
			Comm.Parameters.AddWithValue("?usuario_coordinador_id", usuario_coordinador_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Appends one new object per row, in the order the DataTable holds them, to the list the
	''' caller passes; rows are never merged or deduplicated.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of control_deposito_diferencia))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New control_deposito_diferencia
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	''' <summary>
	''' Copies each column into O, replacing DBNull with the same markers the constructor uses (0,
	''' "", 1900-01-01 00:00:00). Integer and string columns go through VB's implicit conversion
	''' from Object. Date columns round-trip through ToString and Date.Parse, so both run under the
	''' same current culture. EstadoFila and the cached related objects are left untouched.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As control_deposito_diferencia)
		If Fila("id") IsNot DBNull.Value Then
			O.id = Fila("id")
		Else
			O.id = 0
		End If
		If Fila("fecha_correccion") IsNot DBNull.Value Then
			' Example: a NULL fecha_correccion becomes the 1900 marker, which a later Update
			' writes back as that date, not as NULL.
			O.fecha_correccion = Date.Parse(Fila("fecha_correccion").ToString())
		Else
			O.fecha_correccion = "1900-01-01 00:00:00"
		End If
		If Fila("situacion") IsNot DBNull.Value Then
			O.situacion = Fila("situacion")
		Else
			O.situacion = ""
		End If
		If Fila("solucion") IsNot DBNull.Value Then
			O.solucion = Fila("solucion")
		Else
			O.solucion = ""
		End If
		If Fila("control_deposito_id") IsNot DBNull.Value Then
			O.control_deposito_id = Fila("control_deposito_id")
		Else
			O.control_deposito_id = 0
		End If
		If Fila("usuario_correccion_id") IsNot DBNull.Value Then
			O.usuario_correccion_id = Fila("usuario_correccion_id")
		Else
			O.usuario_correccion_id = 0
		End If
		If Fila("error_stock_id") IsNot DBNull.Value Then
			O.error_stock_id = Fila("error_stock_id")
		Else
			O.error_stock_id = 0
		End If
		If Fila("usuario_diferencia_id") IsNot DBNull.Value Then
			O.usuario_diferencia_id = Fila("usuario_diferencia_id")
		Else
			O.usuario_diferencia_id = 0
		End If
		If Fila("notificacion_diferencia") IsNot DBNull.Value Then
			O.notificacion_diferencia = Date.Parse(Fila("notificacion_diferencia").ToString())
		Else
			O.notificacion_diferencia = "1900-01-01 00:00:00"
		End If
		If Fila("notificacion_coordinador") IsNot DBNull.Value Then
			O.notificacion_coordinador = Date.Parse(Fila("notificacion_coordinador").ToString())
		Else
			O.notificacion_coordinador = "1900-01-01 00:00:00"
		End If
		If Fila("usuario_coordinador_id") IsNot DBNull.Value Then
			O.usuario_coordinador_id = Fila("usuario_coordinador_id")
		Else
			O.usuario_coordinador_id = 0
		End If
	End Sub
	''' <summary>
	''' Reloads this instance in place from the row with the given id; if no row is found the object
	''' keeps its current values. Used by Insert and InsertUpdate to pick up values set by the
	''' server.
	''' </summary>
	Sub FillBycontrol_deposito_diferencia(Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comm As New MySqlCommand
			Comm.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & " WHERE id=?id"
			Comm.Connection = _Conexion
			' The parameter is named "id" without the ? prefix, while the SQL uses ?id; the named
			' placeholder in the SQL is the one it must match.
			Comm.Parameters.AddWithValue("id", Id)
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using
	End Sub
	''' <summary>
	''' Copies the scalar fields and EstadoFila but not the cached related objects, so the copy
	''' resolves its own error_stock, usuarios and control_deposito from the copied ids on first
	''' read.
	''' </summary>
	Function Clone() As control_deposito_diferencia
		Dim O As New control_deposito_diferencia
		O.id = Me.id
		O.control_deposito_id = Me.control_deposito_id
		O.fecha_correccion = Me.fecha_correccion
		O.situacion = Me.situacion
		O.solucion = Me.solucion
		O.notificacion_diferencia = Me.notificacion_diferencia
		O.notificacion_coordinador = Me.notificacion_coordinador
		O.usuario_correccion_id = Me.usuario_correccion_id
		O.error_stock_id = Me.error_stock_id
		O.usuario_diferencia_id = Me.usuario_diferencia_id
		O.usuario_coordinador_id = Me.usuario_coordinador_id
		O.EstadoFila = Me.EstadoFila
		Return O
	End Function
	''' <summary>
	''' Opens the connection if it is closed. Without _tran it begins, commits or rolls back its own
	''' transaction; with _tran it only runs inside it and leaves commit and rollback to the caller.
	''' Any failure is rethrown as a plain Exception carrying only the original message.
	''' </summary>
	Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim vce = New MySqlParameter()
		Dim tran As MySqlTransaction
		Using Comm As New MySqlCommand()
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction()
			Else
				tran = _tran
			End If
			Comm.Transaction = tran
			Comm.Connection = _Conexion
			Try
				' The id is left to the server and fecha_correccion is always NOW(), so the values
				' in Me.id and Me.fecha_correccion are ignored here.
				Comm.CommandText = "INSERT INTO control_deposito_diferencia (fecha_correccion,situacion,solucion,notificacion_diferencia,notificacion_coordinador,control_deposito_id,usuario_correccion_id,error_stock_id,usuario_diferencia_id,usuario_coordinador_id) VALUES (NOW(),?situacion,?solucion,?notificacion_diferencia,?notificacion_coordinador,?control_deposito_id,?usuario_correccion_id,?error_stock_id,?usuario_diferencia_id,?usuario_coordinador_id)"
				vce = Comm.Parameters.Add("?situacion", MySqlDbType.VarChar, 200)
				' An empty string is stored as NULL; CargarFila turns that NULL back into "" on
				' read.
				If Me.situacion = "" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.situacion
				End If
				vce = Comm.Parameters.Add("?solucion", MySqlDbType.VarChar, 200)
				If Me.solucion = "" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.solucion
				End If
				vce = Comm.Parameters.Add("?notificacion_diferencia", MySqlDbType.DateTime, 0)
				' The Date is compared with the marker string through implicit conversion; only
				' the exact marker becomes NULL.
				If Me.notificacion_diferencia = "1900-01-01 00:00:00" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.notificacion_diferencia
				End If
				vce = Comm.Parameters.Add("?notificacion_coordinador", MySqlDbType.DateTime, 0)
				If Me.notificacion_coordinador = "1900-01-01 00:00:00" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.notificacion_coordinador
				End If
				' These three ids are always sent as they are, 0 included, unlike
				' usuario_diferencia_id and usuario_coordinador_id below, which go as NULL when 0.
				vce = Comm.Parameters.Add("?control_deposito_id", MySqlDbType.UInt32, 10)
				vce.Value = Me.control_deposito_id
				vce = Comm.Parameters.Add("?usuario_correccion_id", MySqlDbType.UInt32, 10)
				vce.Value = Me.usuario_correccion_id
				' Sent as an unsigned 24-bit value, not UInt32 like the other ids.
				vce = Comm.Parameters.Add("?error_stock_id", MySqlDbType.UInt24, 5)
				vce.Value = Me.error_stock_id
				vce = Comm.Parameters.Add("?usuario_diferencia_id", MySqlDbType.UInt32, 10)
				If Me.usuario_diferencia_id = 0 Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.usuario_diferencia_id
				End If
				vce = Comm.Parameters.Add("?usuario_coordinador_id", MySqlDbType.UInt32, 10)
				If Me.usuario_coordinador_id = 0 Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.usuario_coordinador_id
				End If
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' LastInsertedId is read after the commit. The row is then reloaded so the object
			' holds the server's values: for example fecha_correccion gets the NOW() timestamp and
			' a solucion of "" comes back as "" after being stored as NULL.
			Me.id = Comm.LastInsertedId
			FillBycontrol_deposito_diferencia(Me.id, _Conexion)
			Return Me.id
		End Using
	End Function
	''' <summary>
	''' Writes every column of the row with Me.id using the same connection and transaction rules as
	''' Insert. Unlike Insert, fecha_correccion comes from the property. It returns True whenever no
	''' exception occurs, including when no row has that id.
	''' </summary>
	Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim vce = New MySqlParameter()
		Dim tran As MySqlTransaction
		Using Comm As New MySqlCommand()
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction()
			Else
				tran = _tran
			End If
			Comm.Transaction = tran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "UPDATE control_deposito_diferencia SET control_deposito_id=?control_deposito_id,fecha_correccion=?fecha_correccion,situacion=?situacion,solucion=?solucion,notificacion_diferencia=?notificacion_diferencia,notificacion_coordinador=?notificacion_coordinador,usuario_correccion_id=?usuario_correccion_id,error_stock_id=?error_stock_id,usuario_diferencia_id=?usuario_diferencia_id,usuario_coordinador_id=?usuario_coordinador_id WHERE id=?id"
				vce = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				vce.Value = Me.id
				' Bound as MySqlDbType.Date, while the two notification dates use DateTime.
				vce = Comm.Parameters.Add("?fecha_correccion", MySqlDbType.Date, 0)
				vce.Value = Me.fecha_correccion
				vce = Comm.Parameters.Add("?situacion", MySqlDbType.VarChar, 200)
				If Me.situacion = "" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.situacion
				End If
				vce = Comm.Parameters.Add("?solucion", MySqlDbType.VarChar, 200)
				If Me.solucion = "" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.solucion
				End If
				vce = Comm.Parameters.Add("?notificacion_diferencia", MySqlDbType.DateTime, 0)
				If Me.notificacion_diferencia = "1900-01-01 00:00:00" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.notificacion_diferencia
				End If
				vce = Comm.Parameters.Add("?notificacion_coordinador", MySqlDbType.DateTime, 0)
				If Me.notificacion_coordinador = "1900-01-01 00:00:00" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.notificacion_coordinador
				End If
				vce = Comm.Parameters.Add("?control_deposito_id", MySqlDbType.UInt32, 10)
				vce.Value = Me.control_deposito_id
				vce = Comm.Parameters.Add("?usuario_correccion_id", MySqlDbType.UInt32, 10)
				vce.Value = Me.usuario_correccion_id
				vce = Comm.Parameters.Add("?error_stock_id", MySqlDbType.UInt24, 5)
				vce.Value = Me.error_stock_id
				vce = Comm.Parameters.Add("?usuario_diferencia_id", MySqlDbType.UInt32, 10)
				If Me.usuario_diferencia_id = 0 Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.usuario_diferencia_id
				End If
				vce = Comm.Parameters.Add("?usuario_coordinador_id", MySqlDbType.UInt32, 10)
				If Me.usuario_coordinador_id = 0 Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.usuario_coordinador_id
				End If
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
	''' <summary>
	''' Inserts with the explicit id and, when that key already exists, updates the row instead. The
	''' insert branch stamps fecha_correccion with NOW(), while the update branch takes it from the
	''' property. The ?situacion, ?solucion and similar placeholders appear twice in the SQL and are
	''' filled by the same parameter each time.
	''' </summary>
	Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim vce = New MySqlParameter()
		Dim tran As MySqlTransaction
		Using Comm As New MySqlCommand()
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction()
			Else
				tran = _tran
			End If
			Comm.Transaction = tran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "INSERT INTO control_deposito_diferencia (id,fecha_correccion,situacion,solucion,notificacion_diferencia,notificacion_coordinador,control_deposito_id,usuario_correccion_id,error_stock_id,usuario_diferencia_id,usuario_coordinador_id) VALUES (?id,NOW(),?situacion,?solucion,?notificacion_diferencia,?notificacion_coordinador,?control_deposito_id,?usuario_correccion_id,?error_stock_id,?usuario_diferencia_id,?usuario_coordinador_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE fecha_correccion=?fecha_correccion,situacion=?situacion,solucion=?solucion,notificacion_diferencia=?notificacion_diferencia,notificacion_coordinador=?notificacion_coordinador,control_deposito_id=?control_deposito_id,usuario_correccion_id=?usuario_correccion_id,error_stock_id=?error_stock_id,usuario_diferencia_id=?usuario_diferencia_id,usuario_coordinador_id=?usuario_coordinador_id"
				vce = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				vce.Value = Me.id
				vce = Comm.Parameters.Add("?fecha_correccion", MySqlDbType.Date, 0)
				vce.Value = Me.fecha_correccion
				vce = Comm.Parameters.Add("?situacion", MySqlDbType.VarChar, 200)
				If Me.situacion = "" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.situacion
				End If
				vce = Comm.Parameters.Add("?solucion", MySqlDbType.VarChar, 200)
				If Me.solucion = "" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.solucion
				End If
				vce = Comm.Parameters.Add("?notificacion_diferencia", MySqlDbType.DateTime, 0)
				If Me.notificacion_diferencia = "1900-01-01 00:00:00" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.notificacion_diferencia
				End If
				vce = Comm.Parameters.Add("?notificacion_coordinador", MySqlDbType.DateTime, 0)
				If Me.notificacion_coordinador = "1900-01-01 00:00:00" Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.notificacion_coordinador
				End If
				vce = Comm.Parameters.Add("?control_deposito_id", MySqlDbType.UInt32, 10)
				vce.Value = Me.control_deposito_id
				vce = Comm.Parameters.Add("?usuario_correccion_id", MySqlDbType.UInt32, 10)
				vce.Value = Me.usuario_correccion_id
				vce = Comm.Parameters.Add("?error_stock_id", MySqlDbType.UInt24, 5)
				vce.Value = Me.error_stock_id
				vce = Comm.Parameters.Add("?usuario_diferencia_id", MySqlDbType.UInt32, 10)
				If Me.usuario_diferencia_id = 0 Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.usuario_diferencia_id
				End If
				vce = Comm.Parameters.Add("?usuario_coordinador_id", MySqlDbType.UInt32, 10)
				If Me.usuario_coordinador_id = 0 Then
					vce.Value = DBNull.Value
				Else
					vce.Value = Me.usuario_coordinador_id
				End If
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' Only when the server reports a positive LastInsertedId does the object take the new
			' id and reload itself. Otherwise Me.id is returned unchanged and the object is not
			' refreshed.
			If Comm.LastInsertedId > 0 Then
				Me.id = Comm.LastInsertedId
				FillBycontrol_deposito_diferencia(Me.id, _Conexion)
			End If
			Return Me.id
		End Using
	End Function
	''' <summary>
	''' Deletes the row with Me.id under the same transaction rules as Insert. It returns True even
	''' if no row matched, and the object keeps its values, id included.
	''' </summary>
	Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim vce = New MySqlParameter()
		Dim tran As MySqlTransaction
		Using Comm As New MySqlCommand()
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction()
			Else
				tran = _tran
			End If
			Comm.Transaction = tran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "DELETE FROM control_deposito_diferencia WHERE id=?id"
				vce = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				vce.Value = Me.id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
	''' <summary>
	''' This and the following v_ properties pass values through from Control_deposito. The first of
	''' them read on an object triggers its database load, so binding a grid of N rows can issue N
	''' queries.
	''' </summary>
	Public ReadOnly Property vDuracion As TimeSpan
		Get
			Return Control_deposito.vDuracion
		End Get
	End Property
	Public ReadOnly Property v_FechaControl As Date
		Get
			Return Control_deposito.fecha
		End Get
	End Property
	Public ReadOnly Property v_FisicoControl As Integer
		Get
			Return Control_deposito.fisico
		End Get
	End Property
	Public ReadOnly Property v_RegistradoControl As Integer
		Get
			Return Control_deposito.registrado
		End Get
	End Property
	Public ReadOnly Property v_SistemaControl As Integer
		Get
			Return Control_deposito.sistema
		End Get
	End Property
	Public ReadOnly Property v_UsuarioControl As String
		Get
			Return Control_deposito.v_usuarioAyN
		End Get
	End Property
	Public ReadOnly Property vDetalleUsuarioConto As String
		Get
			Return Control_deposito.vDetalleUsuarioConto
		End Get
	End Property
	Public ReadOnly Property v_DepositoControl As String
		Get
			Return Control_deposito.v_deposito_NombreDesc
		End Get
	End Property
	Public ReadOnly Property v_SectorControl As String
		Get
			Return Control_deposito.v_sector_nombre
		End Get
	End Property
	''' <summary>
	''' Reads the name from UsuarioDiferencia; with id 0 this is the name held by a newly created
	''' usuario.
	''' </summary>
	Public ReadOnly Property v_usuarioDiferencia As String
		Get
			Return Me.UsuarioDiferencia.ApeyNom
		End Get
	End Property
	Public ReadOnly Property v_usuarioCorreccion As String
		Get
			Return Me.UsuarioCorreccion.ApeyNom
		End Get
	End Property
	Public ReadOnly Property v_UsuarioCoordinador As String
		Get
			Return Me.UsuarioCoordinador.ApeyNom
		End Get
	End Property
	''' <summary>
	''' Formatted as "tipo - descripcion"; with an unmatched or zero error_stock_id both parts come
	''' from an empty error_stock.
	''' </summary>
	Public ReadOnly Property v_ErrorStock As String
		Get
			Return Me.Error_Stock.tipo & " - " & Me.Error_Stock.descripcion
		End Get
	End Property
	''' <summary>
	''' Returns "" for the 1900 marker so grids show a blank cell; any other date is converted to
	''' text by implicit conversion under the current culture.
	''' </summary>
	Public ReadOnly Property vNotificacionDiferencia As String
		Get
			If Me.notificacion_diferencia = "1900-01-01 00:00:00" Then
				Return ""
			Else
				Return Me.notificacion_diferencia
			End If
		End Get
	End Property
	Public ReadOnly Property vNotificacionCoordinador As String
		Get
			If Me.notificacion_coordinador = "1900-01-01 00:00:00" Then
				Return ""
			Else
				Return Me.notificacion_coordinador
			End If
		End Get
	End Property
	''' <summary>
	''' Returns differences whose parent control is dated from desde to hasta, limited to the
	''' session's branch through control_deposito → deposito → sector.sucursal_id. grupo_dep_id and
	''' usuario_diferencia_id narrow the result only when greater than 0. The joins are inner, so a
	''' difference whose control, deposit or sector row is missing is left out.
	''' </summary>
	Shared Function FillListDiferenciaByFecha(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional ByVal grupo_dep_id As Integer = 0, Optional ByVal usuario_diferencia_id As Integer = 0) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			With Comm
				.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
				.CommandText += "JOIN control_deposito cd ON cd.id=c.control_deposito_id" & vbCrLf
				.CommandText += " JOIN deposito d ON d.id=cd.deposito_id" & vbCrLf
				.CommandText += " JOIN sector s ON s.id=d.sector_id" & vbCrLf
				If grupo_dep_id > 0 Then
					' The group filter needs the extra join to grupo_dep_deposito, matched on the
					' control's grupo_linea_id.
					.CommandText += "JOIN grupo_dep_deposito as g ON g.id=cd.grupo_linea_id " & vbCrLf
					.CommandText += " WHERE g.grupo_dep_id=?grupo_dep_id"
					.Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
				Else
					' WHERE 1=1 lets every clause added later start with AND, whichever branch
					' ran.
					.CommandText += " WHERE 1=1"
				End If

				' The range is inclusive at both ends and uses the control's date, not
				' fecha_correccion; for example, desde and hasta both set to the same day at
				' midnight return that day's controls.
				.CommandText += " AND DATE(cd.fecha) BETWEEN ?desde AND ?hasta"
				.Parameters.AddWithValue("?desde", desde)
				.Parameters.AddWithValue("?hasta", hasta)
				If usuario_diferencia_id > 0 Then
					.CommandText += " AND usuario_diferencia_id=?usuario_diferencia_id"
					.Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
				End If
				' The branch filter is always applied, and ClsVariablesSesion.Instancia.Sucursal
				' must be set before this is called.
				.CommandText += " AND s.sucursal_id=?sucursal_id"
				.Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
				.Connection = _Conexion
			End With
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Same query as FillListDiferenciaByFecha without the date range, so it returns every
	''' difference for the session's branch that passes the optional group and user filters.
	''' </summary>
	Shared Function FillListDiferencias(ByRef _Conexion As MySqlConnection, Optional ByVal grupo_dep_id As Integer = 0, Optional ByVal usuario_diferencia_id As Integer = 0) As List(Of control_deposito_diferencia)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of control_deposito_diferencia)
			With Comm
				.CommandText = "SELECT " & CAMPOS & " FROM control_deposito_diferencia c" & vbCrLf
				.CommandText += "JOIN control_deposito cd ON cd.id=c.control_deposito_id" & vbCrLf
				.CommandText += " JOIN deposito d ON d.id=cd.deposito_id" & vbCrLf
				.CommandText += " JOIN sector s ON s.id=d.sector_id" & vbCrLf
				If grupo_dep_id > 0 Then
					.CommandText += "JOIN grupo_dep_deposito as g ON g.id=cd.grupo_linea_id " & vbCrLf
					.CommandText += " WHERE g.grupo_dep_id=?grupo_dep_id"
					.Parameters.AddWithValue("?grupo_dep_id", grupo_dep_id)
				Else
					.CommandText += " WHERE 1=1"
				End If

				If usuario_diferencia_id > 0 Then
					.CommandText += " AND usuario_diferencia_id=?usuario_diferencia_id"
					.Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
				End If
				.CommandText += " AND s.sucursal_id=?sucursal_id"
				.Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
				.Connection = _Conexion
			End With
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function
End Class

''' <summary>
''' Maps rows of the MySQL caso_categoria table to objects and writes them back, with categories
''' forming a tree through caso_categoria_padre_id. The read methods all select the CAMPOS column
''' list and pass rows through CargarLista and CargarFila, which turn database NULLs into 0 or an
''' empty string. The write methods share one pattern: open the connection if it is closed, then use
''' the caller's transaction or start their own, and commit or roll back only their own. The child
''' lists and the parent category load on first read through the session connection and stay cached
''' after that.
''' </summary>
Public Class caso_categoria

#Region "Propiedades" 
	Public Property id As Integer
	Public Property descripcion As String
	''' <summary>
	''' 0 means no parent. The write methods store 0 as NULL, and CargarFila reads NULL back as 0.
	''' </summary>
	Public Property caso_categoria_padre_id As Integer
	Public Property EstadoFila As Char

	Private _lstCaso As List(Of caso)
	Public Overloads Property lstCaso() As List(Of caso)
		Get
			' The list loads once, using the id at the time of the first read. An empty result is
			' cached too, so a later change of id leaves the list stale until it is set to
			' Nothing.
			If _lstCaso Is Nothing Then
				_lstCaso = caso.FillListByCaso_categoria(id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstCaso
		End Get
		Set(ByVal Value As List(Of caso))
			_lstCaso = Value
		End Set
	End Property
	Private _lstCasoCategoria As List(Of caso_categoria)
	Public Overloads Property lstCasoCategoria() As List(Of caso_categoria)
		Get
			If _lstCasoCategoria Is Nothing Then
				' Holds the child categories, meaning the rows whose parent id equals this
				' object's id.
				_lstCasoCategoria = caso_categoria.FillListByCaso_categoria(id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstCasoCategoria
		End Get
		Set(ByVal Value As List(Of caso_categoria))
			_lstCasoCategoria = Value
		End Set
	End Property
	Private _lstRecomendacion As List(Of recomendacion)
	Public Overloads Property lstRecomendacion() As List(Of recomendacion)
		Get
			If _lstRecomendacion Is Nothing Then
				_lstRecomendacion = recomendacion.FillListByCaso_categoria(id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstRecomendacion
		End Get
		Set(ByVal Value As List(Of recomendacion))
			_lstRecomendacion = Value
		End Set
	End Property

#End Region

#Region "Constructores" 
	Sub New()
		' An id of 0 marks an object that is not stored yet. InsertUpdate sends it as NULL.
		id = 0
		descripcion = ""
		caso_categoria_padre_id = 0
	End Sub
#End Region

#Region "Metodos Generador" 
	Public Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of caso_categoria)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Adp As MySql.Data.MySqlClient.MySqlDataAdapter
			Dim Dt As DataTable

			Dim _Lista As New List(Of caso_categoria)

			' The CAMPOS columns are prefixed with c, so every query must alias the table as c.
			cmd.CommandText = "SELECT " & CAMPOS & " FROM caso_categoria c"
			cmd.Connection = _Conexion

			Adp = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dt = New DataTable()
			Adp.Fill(Dt)
			CargarLista(Dt, _Lista)

			Return _Lista
		End Using
	End Function


	Public Overloads Shared Function FillListByCaso_categoria(
			ByVal caso_categoria_padre_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of caso_categoria)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Adp As MySql.Data.MySqlClient.MySqlDataAdapter
			Dim Dt As DataTable

			Dim _Lista As New List(Of caso_categoria)

			cmd.CommandText = "SELECT " & CAMPOS & " FROM caso_categoria c" & vbCrLf _
									  & "WHERE caso_categoria_padre_id = ?caso_categoria_padre_id"
			cmd.Parameters.AddWithValue("?caso_categoria_padre_id", caso_categoria_padre_id)
			cmd.Connection = _Conexion

			Adp = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			Dt = New DataTable()
			Adp.Fill(Dt)
			CargarLista(Dt, _Lista)

			Return _Lista
		End Using
	End Function


	''' <summary>
	''' Rows are appended to the caller's list, which is never cleared. An empty table leaves the
	''' list unchanged.
	''' </summary>
	Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of caso_categoria))
		If Dt.Rows.Count > 0 Then
			For Each dr As DataRow In Dt.Rows
				Dim o As New caso_categoria
				CargarFila(dr, o)
				Lista.Add(o)
			Next
		End If
	End Sub

	Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As caso_categoria)
		' Each column is checked for DBNull before the cast, because CInt or CStr on DBNull would
		' throw. NULL becomes 0 or "", the same values the constructor uses.
		If Fila("id") IsNot DBNull.Value Then
			O.id = CInt(Fila("id"))
		Else
			O.id = 0
		End If
		If Fila("descripcion") IsNot DBNull.Value Then
			O.descripcion = CStr(Fila("descripcion"))
		Else
			O.descripcion = ""
		End If
		If Fila("caso_categoria_padre_id") IsNot DBNull.Value Then
			O.caso_categoria_padre_id = CInt(Fila("caso_categoria_padre_id"))
		Else
			O.caso_categoria_padre_id = 0
		End If
	End Sub

	''' <summary>
	''' Fills this instance from the row with the given id. If no row matches, every field keeps its
	''' current value, including id, so callers cannot tell a miss from a hit without comparing id.
	''' </summary>
	Public Sub FillBycaso_categoria(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			Dim Adp As MySql.Data.MySqlClient.MySqlDataAdapter
			Dim dt As DataTable

			cmd.CommandText = "SELECT " & CAMPOS & " FROM caso_categoria c WHERE id=?id"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("id", Id)
			Adp = New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
			dt = New DataTable()
			Adp.Fill(dt)
			If dt.Rows.Count > 0 Then
				CargarFila(dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Only the scalar fields are copied. The cached lists and parent are not, so the clone reloads
	''' them from the database on first access.
	''' </summary>
	Public Function Clone() As caso_categoria
		Dim _caso_categoria As New caso_categoria()
		_caso_categoria.id = id
		_caso_categoria.descripcion = descripcion
		_caso_categoria.caso_categoria_padre_id = caso_categoria_padre_id
		_caso_categoria.EstadoFila = EstadoFila
		Return _caso_categoria
	End Function

	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim p As New MySql.Data.MySqlClient.MySqlParameter
		Dim tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			' Only the Closed state triggers Open. Any other state is passed on to the command as
			' it is.
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			' A transaction is created only when the caller passes none. Commit and Rollback below
			' run only for that own transaction, so a caller's shared transaction stays under the
			' caller's control.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO caso_categoria (descripcion,caso_categoria_padre_id) VALUES (?descripcion,?caso_categoria_padre_id)"
				p = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 100)
				' An empty description and a parent of 0 are stored as NULL, so that CargarFila
				' maps them back to the same values on read.
				If descripcion = "" Then
					p.Value = DBNull.Value
				Else
					p.Value = descripcion
				End If
				p = cmd.Parameters.Add("?caso_categoria_padre_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
				If caso_categoria_padre_id = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = caso_categoria_padre_id
				End If
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then tran.Rollback()
				' The new Exception carries only the message. Callers therefore cannot catch the
				' original MySqlException type or see its stack trace.
				Throw New Exception(ex.Message)
			End Try
			' Setting id here lets a later Update, Delete or child lookup on this object target
			' the new row.
			id = CInt(cmd.LastInsertedId)
			Return CInt(cmd.LastInsertedId)
		End Using
	End Function

	Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim p As New MySql.Data.MySqlClient.MySqlParameter
		Dim tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "UPDATE caso_categoria SET descripcion=?descripcion,caso_categoria_padre_id=?caso_categoria_padre_id WHERE id=?id"
				' id appears only in the WHERE clause. True is returned whenever no exception
				' occurs, even if no row matched.
				p = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
				p.Value = id
				p = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 100)
				If descripcion = "" Then
					p.Value = DBNull.Value
				Else
					p.Value = descripcion
				End If
				p = cmd.Parameters.Add("?caso_categoria_padre_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
				If caso_categoria_padre_id = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = caso_categoria_padre_id
				End If
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

	Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim p As New MySql.Data.MySqlClient.MySqlParameter
		Dim tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				' If id matches an existing key, that row's description and parent are
				' overwritten. An id of 0 is sent as NULL, which leaves the key to the database as
				' Insert does.
				cmd.CommandText = "INSERT INTO caso_categoria (id,descripcion,caso_categoria_padre_id) VALUES (?id,?descripcion,?caso_categoria_padre_id)" & vbCrLf _
					 & " ON DUPLICATE KEY UPDATE descripcion=?descripcion,caso_categoria_padre_id=?caso_categoria_padre_id"
				p = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
				If id = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = id
				End If
				p = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 100)
				If descripcion = "" Then
					p.Value = DBNull.Value
				Else
					p.Value = descripcion
				End If
				p = cmd.Parameters.Add("?caso_categoria_padre_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
				If caso_categoria_padre_id = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = caso_categoria_padre_id
				End If
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' This guard keeps the current id when LastInsertedId is 0, for example after the
			' update branch. The return value below is not guarded, so it can be 0 while id still
			' holds the row's key.
			If cmd.LastInsertedId > 0 Then
				id = CInt(cmd.LastInsertedId)
			End If
			Return CInt(cmd.LastInsertedId)
		End Using
	End Function

	Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim p As New MySql.Data.MySqlClient.MySqlParameter
		Dim tran As MySql.Data.MySqlClient.MySqlTransaction
		Using cmd As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "DELETE FROM caso_categoria WHERE id=?id"
				' Returns True after any statement that does not throw, including one that deleted
				' no row.
				cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then tran.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

#End Region

#Region "Metodos Foraneos"
	Private _CasoCategoriaPadre As caso_categoria
	Public Overloads Property CasoCategoriaPadre() As caso_categoria
		Get
			' When the parent id is 0, or no row matches, the result is a new empty instance with
			' id 0 rather than Nothing. It is cached, so later changes to caso_categoria_padre_id
			' are not reflected until the property is set to Nothing.
			If _CasoCategoriaPadre Is Nothing Then
				_CasoCategoriaPadre = New modEntities.caso_categoria
				If _caso_categoria_padre_id > 0 Then
					_CasoCategoriaPadre.FillBycaso_categoria(_caso_categoria_padre_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _CasoCategoriaPadre
		End Get
		Set(value As caso_categoria)
			_CasoCategoriaPadre = value
		End Set
	End Property
#End Region

	''' <summary>
	''' CargarFila reads these columns by name, so removing one here makes every load throw. A new
	''' column also needs handling in CargarFila.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "c.id,c.descripcion,c.caso_categoria_padre_id"
		End Get
	End Property
	Public Property v_descripcion As String
End Class

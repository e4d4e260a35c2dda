' Maps rows of the rol_restriccion_linea table to objects holding four integer link ids, and saves
' them back. The shared FillList methods build a SELECT from CAMPOS, run it through a data
' adapter, and turn each row into an object via CargarLista and CargarFila. The instance methods
' Insert, Update, InsertUpdate and Delete write the current field values, using either a
' transaction they own or one the caller passes in. The related objects behind the ids are loaded
' only when first read, through the session connection, and then kept cached on the instance.
Imports modFunciones
Imports MySql.Data.MySqlClient
Imports Newtonsoft

Public Class rol_restriccion_linea	

	''' <summary>
	''' Caches for the related objects, filled on first read by the matching property getter and
	''' kept until a setter replaces them; changing an id property after the first read does not
	''' reload the cached object.
	''' </summary>
	Private _Rol_restriccion As rol_restriccion
	Private _Cliente_categoria As cliente_categoria
	Private _Proveedor_categoria As proveedor_categoria
	Private _Rol_restriccion_seccion As rol_restriccion_seccion

	Public Property id As Integer
	Public Property rol_restriccion_id As Integer
	Public Property rol_restriccion_seccion_id As Integer
	Public Property proveedor_categoria_id As Integer
	Public Property cliente_categoria_id As Integer
	''' <summary>
	''' No SQL in this class reads or writes this value; only Clone copies it, and New leaves it at
	''' the Char default.
	''' </summary>
	Public Property EstadoFila As Char
	Public Property Rol_restriccion As rol_restriccion
		Get
			' Lazy load: the first read always creates an object, so this getter never returns
			' Nothing; it is filled from the database only when the id is above zero. For example,
			' with rol_restriccion_id = 0 callers get an empty rol_restriccion, and later reads
			' return that same cached instance.
			If _Rol_restriccion Is Nothing Then
				_Rol_restriccion = New rol_restriccion
				If _rol_restriccion_id > 0 Then
					_Rol_restriccion.FillByrol_restriccion(_rol_restriccion_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Rol_restriccion
		End Get
		Set(value As rol_restriccion)
			_Rol_restriccion = value
		End Set
	End Property
	''' <summary>
	''' Same lazy pattern as Rol_restriccion, keyed on cliente_categoria_id.
	''' </summary>
	Public Property Cliente_categoria As cliente_categoria
		Get
			If _Cliente_categoria Is Nothing Then
				_Cliente_categoria = New cliente_categoria
				If _cliente_categoria_id > 0 Then
					_Cliente_categoria.FillBycliente_categoria(_cliente_categoria_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Cliente_categoria
		End Get
		Set(value As cliente_categoria)
			_Cliente_categoria = value
		End Set
	End Property
	''' <summary>
	''' Same lazy pattern, keyed on proveedor_categoria_id.
	''' </summary>
	Public Property Proveedor_categoria As proveedor_categoria
		Get
			If _Proveedor_categoria Is Nothing Then
				_Proveedor_categoria = New proveedor_categoria
				If _proveedor_categoria_id > 0 Then
					_Proveedor_categoria.FillByproveedor_categoria(_proveedor_categoria_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Proveedor_categoria
		End Get
		Set(value As proveedor_categoria)
			_Proveedor_categoria = value
		End Set
	End Property
	''' <summary>
	''' Same lazy pattern, keyed on rol_restriccion_seccion_id.
	''' </summary>
	Public Property Rol_restriccion_seccion As rol_restriccion_seccion
		Get
			If _Rol_restriccion_seccion Is Nothing Then
				_Rol_restriccion_seccion = New rol_restriccion_seccion
				If _rol_restriccion_seccion_id > 0 Then
					_Rol_restriccion_seccion.FillByrol_restriccion_seccion(_rol_restriccion_seccion_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Rol_restriccion_seccion
		End Get
		Set(value As rol_restriccion_seccion)
			_Rol_restriccion_seccion = value
		End Set
	End Property
	''' <summary>
	''' Every column is prefixed with the alias r, so any query that uses this list must alias the
	''' table as r.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "r.id,r.rol_restriccion_id,r.rol_restriccion_seccion_id,r.proveedor_categoria_id,r.cliente_categoria_id"
		End Get
	End Property
	''' <summary>
	''' Zero stands for "no link" across the class: the write methods send 0 as NULL for the three
	''' optional ids, and CargarFila turns NULL back into 0.
	''' </summary>
	Public Sub New()
		id = 0
		rol_restriccion_id = 0
		rol_restriccion_seccion_id = 0
		proveedor_categoria_id = 0
		cliente_categoria_id = 0

	End Sub
	''' <summary>
	''' Copies only the scalar fields; the cached related objects are not shared, so the clone loads
	''' its own on first access.
	''' </summary>
	Public Function Clone() As rol_restriccion_linea
		Return New rol_restriccion_linea With {
		.id=id,
		.rol_restriccion_id=rol_restriccion_id,
		.rol_restriccion_seccion_id=rol_restriccion_seccion_id,
		.proveedor_categoria_id=proveedor_categoria_id,
		.cliente_categoria_id=cliente_categoria_id,
		.EstadoFila=EstadoFila
		}
	End Function
	''' <summary>
	''' Returns every row in the table, in whatever order the server gives; an empty table yields an
	''' empty list, not Nothing.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of rol_restriccion_linea)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of rol_restriccion_linea)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r"
				.Connection = _Conexion
				Dim Da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
				Dim Dt As New DataTable
				Da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	''' <summary>
	''' Same flow as FillList, filtered by a bound parameter; no match yields an empty list.
	''' </summary>
	Public Shared Function FillListByRol_restriccion(rol_restriccion_id As Integer,ByRef _Conexion As MySqlConnection) As List(Of rol_restriccion_linea)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of rol_restriccion_linea)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
				.CommandText &= "WHERE rol_restriccion_id = ?rol_restriccion_id"
				.Parameters.AddWithValue("?rol_restriccion_id",rol_restriccion_id)
				.Connection = _Conexion
				Dim Da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
				Dim Dt As New DataTable
				Da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByCliente_categoria(cliente_categoria_id As Integer,ByRef _Conexion As MySqlConnection) As List(Of rol_restriccion_linea)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of rol_restriccion_linea)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
				.CommandText &= "WHERE cliente_categoria_id = ?cliente_categoria_id"
				.Parameters.AddWithValue("?cliente_categoria_id",cliente_categoria_id)
				.Connection = _Conexion
				Dim Da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
				Dim Dt As New DataTable
				Da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByProveedor_categoria(proveedor_categoria_id As Integer,ByRef _Conexion As MySqlConnection) As List(Of rol_restriccion_linea)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of rol_restriccion_linea)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
				.CommandText &= "WHERE proveedor_categoria_id = ?proveedor_categoria_id"
				.Parameters.AddWithValue("?proveedor_categoria_id",proveedor_categoria_id)
				.Connection = _Conexion
				Dim Da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
				Dim Dt As New DataTable
				Da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByRol_restriccion_seccion(rol_restriccion_seccion_id As Integer,ByRef _Conexion As MySqlConnection) As List(Of rol_restriccion_linea)
		Using cmd As New MySqlCommand
			Dim Lista As New List(Of rol_restriccion_linea)
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r" & vbCrLf
				.CommandText &= "WHERE rol_restriccion_seccion_id = ?rol_restriccion_seccion_id"
				.Parameters.AddWithValue("?rol_restriccion_seccion_id",rol_restriccion_seccion_id)
				.Connection = _Conexion
				Dim Da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
				Dim Dt As New DataTable
				Da.Fill(dt)
				CargarLista(dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Appends one new object per row to the caller's list, so rows already in Lista are kept.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of rol_restriccion_linea))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New rol_restriccion_linea
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	''' <summary>
	''' NULL columns become 0, which is the inverse of the writes. For example, a row with
	''' cliente_categoria_id NULL loads as 0, and a later Update writes NULL again. CInt is applied
	''' to non-NULL values as they come back.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As rol_restriccion_linea)
		If Fila("id") IsNot System.DBNull.Value Then
			O.id = CInt(Fila("id"))
		Else
			O.id = 0
		End If
		If Fila("rol_restriccion_id") IsNot System.DBNull.Value Then
			O.rol_restriccion_id = CInt(Fila("rol_restriccion_id"))
		Else
			O.rol_restriccion_id = 0
		End If
		If Fila("rol_restriccion_seccion_id") IsNot System.DBNull.Value Then
			O.rol_restriccion_seccion_id = CInt(Fila("rol_restriccion_seccion_id"))
		Else
			O.rol_restriccion_seccion_id = 0
		End If
		If Fila("proveedor_categoria_id") IsNot System.DBNull.Value Then
			O.proveedor_categoria_id = CInt(Fila("proveedor_categoria_id"))
		Else
			O.proveedor_categoria_id = 0
		End If
		If Fila("cliente_categoria_id") IsNot System.DBNull.Value Then
			O.cliente_categoria_id = CInt(Fila("cliente_categoria_id"))
		Else
			O.cliente_categoria_id = 0
		End If
	End Sub
	''' <summary>
	''' Fills this instance in place from the row with the given id, using the same CargarFila
	''' mapping as the list loaders.
	''' </summary>
	Public Sub FillByrol_restriccion_linea(Id As Integer,ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM rol_restriccion_linea r WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
				Dim Dt As New DataTable
				Da.Fill(dt)
				' With no matching row the fields keep whatever values they had before the call;
				' with more than one row only the first is used.
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub
	''' <summary>
	''' Inserts a new row and returns the generated id, also storing it in id. The id field itself
	''' is not sent, so the database assigns it.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim Param1 As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
			' The connection is opened here when closed and is left open on return.
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			' Transaction ownership: without a caller transaction this method begins, commits and
			' rolls back its own; with one, commit and rollback stay with the caller, so several
			' writes can share one unit.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else 
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO rol_restriccion_linea (rol_restriccion_id,rol_restriccion_seccion_id,proveedor_categoria_id,cliente_categoria_id) "
				cmd.CommandText &= "VALUES (?rol_restriccion_id,?rol_restriccion_seccion_id,?proveedor_categoria_id,?cliente_categoria_id)"
				' rol_restriccion_id is always sent as is, including 0, unlike the three ids
				' below.
				Param1 = cmd.Parameters.Add("?rol_restriccion_id", MySqlDbType.UInt24, 5)
				Param1.Value =rol_restriccion_id
				Param1 = cmd.Parameters.Add("?rol_restriccion_seccion_id", MySqlDbType.UInt24, 5)
				' A zero id becomes SQL NULL. For example, proveedor_categoria_id = 0 and
				' cliente_categoria_id = 7 store NULL and 7.
				If (rol_restriccion_seccion_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = rol_restriccion_seccion_id
				End If
				Param1 = cmd.Parameters.Add("?proveedor_categoria_id", MySqlDbType.UInt32, 10)
				If (proveedor_categoria_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = proveedor_categoria_id
				End If
				Param1 = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
				If (cliente_categoria_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = cliente_categoria_id
				End If
				cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				' Only the message of the original error is kept in the new exception that is
				' thrown.
				Throw New Exception(ex.Message)
			End Try
			' Reached only after a successful execute, so id is never changed when the insert
			' fails.
			id = CInt(cmd.LastInsertedId)
			Return CInt(cmd.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' Overwrites all four link columns of the row whose key equals id, with the same zero-to-NULL
	''' rule as Insert.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim Param1 As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "UPDATE rol_restriccion_linea SET rol_restriccion_id=?rol_restriccion_id,rol_restriccion_seccion_id=?rol_restriccion_seccion_id,proveedor_categoria_id=?proveedor_categoria_id,cliente_categoria_id=?cliente_categoria_id WHERE id=?id"
				Param1 = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				Param1.Value =id
				Param1 = cmd.Parameters.Add("?rol_restriccion_id", MySqlDbType.UInt24, 5)
				Param1.Value =rol_restriccion_id
				Param1 = cmd.Parameters.Add("?rol_restriccion_seccion_id", MySqlDbType.UInt24, 5)
				If (rol_restriccion_seccion_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = rol_restriccion_seccion_id
				End If
				Param1 = cmd.Parameters.Add("?proveedor_categoria_id", MySqlDbType.UInt32, 10)
				If (proveedor_categoria_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = proveedor_categoria_id
				End If
				Param1 = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
				If (cliente_categoria_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = cliente_categoria_id
				End If
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' True whenever no exception occurred, even if no row had this id.
			Return True
		End Using
	End Function
	''' <summary>
	''' Upsert: inserts with the given id, or updates the existing row when the key already exists.
	''' Returns LastInsertedId, which can be zero or negative when no new id is generated, for
	''' example on the update path.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim Param1 As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO rol_restriccion_linea (id,rol_restriccion_id,rol_restriccion_seccion_id,proveedor_categoria_id,cliente_categoria_id) "
				cmd.CommandText &= "VALUES (?id,?rol_restriccion_id,?rol_restriccion_seccion_id,?proveedor_categoria_id,?cliente_categoria_id)"
				cmd.CommandText &= vbCrLf & " ON DUPLICATE KEY UPDATE rol_restriccion_id=?rol_restriccion_id,rol_restriccion_seccion_id=?rol_restriccion_seccion_id,proveedor_categoria_id=?proveedor_categoria_id,cliente_categoria_id=?cliente_categoria_id"
				Param1 = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				' An id of 0 is sent as NULL, so the database assigns a new id and this acts as a
				' plain insert.
				If (id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = id
				End If
				Param1 = cmd.Parameters.Add("?rol_restriccion_id", MySqlDbType.UInt24, 5)
				Param1.Value =rol_restriccion_id
				Param1 = cmd.Parameters.Add("?rol_restriccion_seccion_id", MySqlDbType.UInt24, 5)
				If (rol_restriccion_seccion_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = rol_restriccion_seccion_id
				End If
				Param1 = cmd.Parameters.Add("?proveedor_categoria_id", MySqlDbType.UInt32, 10)
				If (proveedor_categoria_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = proveedor_categoria_id
				End If
				Param1 = cmd.Parameters.Add("?cliente_categoria_id", MySqlDbType.UInt32, 10)
				If (cliente_categoria_id) = 0 Then
					Param1.Value = DBNull.Value
				Else
					Param1.Value = cliente_categoria_id
				End If
				cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' id is overwritten only by a positive generated value, so an updated row keeps its
			' current id.
			If cmd.LastInsertedId > 0 Then id = CInt(cmd.LastInsertedId)
			Return CInt(cmd.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' Deletes the row matching id under the same transaction rules as Insert; returns True even
	''' when no row matched.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim Param1 As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "DELETE FROM rol_restriccion_linea WHERE id=?id"
				Param1 = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				Param1.Value =id
				cmd.ExecuteNonQuery()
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


	'###############PROPIEDADES PERSONALIZADAS#############
	Public ReadOnly Property v_seccion As String
		Get
			' These display properties go through the lazy getters, so the first read may query
			' the database via the session connection. When the id is 0 they read from an empty
			' related object.
			Return Rol_restriccion_seccion.v_nombreSeccion
		End Get
	End Property

	Public ReadOnly Property v_categoria_proveedor As String
		Get
			Return Proveedor_categoria.categoria
		End Get
	End Property
	Public ReadOnly Property v_categoria_cliente As String
		Get
			Return Cliente_categoria.categoria
		End Get
	End Property

End Class

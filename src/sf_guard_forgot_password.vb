''' <summary>
''' Loads rows of the sf_guard_forgot_password table into objects of this class and writes them back
''' through MySQL Connector/NET. FillList and FillBysf_guard_forgot_password fill a DataTable
''' through an adapter and hand each row to CargarFila, which swaps NULL for "" or the 1900-01-01
''' date also set by the constructor. Insert, Update, InsertUpdate and Delete share one pattern:
''' open the connection if it is closed, use the caller's transaction or start their own, and commit
''' or roll back only a transaction they started. An empty unique_key is written as NULL and read
''' back as "", so it survives a round trip.
''' </summary>
Public Class sf_guard_forgot_password
	Public Property id As String
	Public Property user_id As String
	Public Property unique_key As String
	Public Property expires_at As Date
	Public Property created_at As Date
	Public Property updated_at As Date

	''' <summary>
	''' No query reads or writes this. Only Clone copies it, and the constructor leaves it at the
	''' Char default.
	''' </summary>
	Public Property EstadoFila As Char
	''' <summary>
	''' The columns carry the alias s, so every SELECT that uses this list must alias the table as
	''' s. CargarFila reads columns by name, so their order here does not matter.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "s.id,s.user_id,s.unique_key,s.expires_at,s.created_at,s.updated_at"
		End Get
	End Property

	''' <summary>
	''' These values match what CargarFila sets for NULL columns, so a new object and one loaded
	''' from an all-NULL row are equal. The date strings are turned into Date by implicit
	''' conversion.
	''' </summary>
	Public Sub New()
		id = ""
		user_id = ""
		unique_key = ""
		expires_at = "1900-01-01 00:00:00"
		created_at = "1900-01-01 00:00:00"
		updated_at = "1900-01-01 00:00:00"
	End Sub

	''' <summary>
	''' Copies field by field, EstadoFila included. Strings and dates cannot be changed in place, so
	''' editing the copy leaves the original as it was.
	''' </summary>
	Public Function Clone() As sf_guard_forgot_password
		Dim mI As New sf_guard_forgot_password
		mI.id = id
		mI.user_id = user_id
		mI.unique_key = unique_key
		mI.expires_at = expires_at
		mI.created_at = created_at
		mI.updated_at = updated_at
		mI.EstadoFila = EstadoFila
		Return mI
	End Function

	''' <summary>
	''' Reads the whole table with no filter. The adapter opens a closed connection for the fill and
	''' closes it again. No rows gives an empty list, not Nothing.
	''' </summary>
	Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_forgot_password)
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of sf_guard_forgot_password)
			Mycommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s"
			Mycommand.Connection = _Conexion
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Mycommand)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_forgot_password))
		Dim Row As DataRow
		If Dt.Rows.Count > 0 Then
			For Each Row In Dt.Rows
				Dim T As New sf_guard_forgot_password
				CargarFila(Row, T)
				Lista.Add(T)
			Next
		End If
	End Sub

	''' <summary>
	''' Reads columns by name. A non-null id is turned into a String implicitly, so a numeric 42
	''' becomes "42". Dates go through ToString and then Date.Parse, so both steps use the current
	''' culture.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_forgot_password)
		If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = ""
		If Fila("user_id") IsNot DBNull.Value Then O.user_id = Fila("user_id") Else O.user_id = ""
		If Fila("unique_key") IsNot DBNull.Value Then O.unique_key = Fila("unique_key") Else O.unique_key = ""
		If Fila("expires_at") IsNot DBNull.Value Then O.expires_at = Date.Parse(Fila("expires_at").ToString()) Else O.expires_at = "1900-01-01 00:00:00"
		If Fila("created_at") IsNot DBNull.Value Then O.created_at = Date.Parse(Fila("created_at").ToString()) Else O.created_at = "1900-01-01 00:00:00"
		If Fila("updated_at") IsNot DBNull.Value Then O.updated_at = Date.Parse(Fila("updated_at").ToString()) Else O.updated_at = "1900-01-01 00:00:00"
	End Sub

	''' <summary>
	''' On a miss no field changes, so callers must compare id with its earlier value to detect it.
	''' </summary>
	Public Sub FillBysf_guard_forgot_password(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Mycommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s WHERE id=?id"
			Mycommand.Connection = _Conexion
			Mycommand.Parameters.AddWithValue("id", Id)
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Mycommand)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
			Dim Fila As DataRow = Dt.Rows(0)
			CargarFila(Fila,Me)
		End If
		End Using
	End Sub

	''' <summary>
	''' The INSERT leaves out id so the database provides it. The generated key is then stored in id
	''' and returned. A connection this method opens is left open.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			' With no transaction from the caller, the method starts one and owns it. With one, it
			' only enlists the command, and the caller must commit or roll back, which lets
			' several writes form one unit.
			If _tran Is Nothing Then
				Trans = _Conexion.BeginTransaction()
			Else
				Trans = _tran
			End If
			Mycommand.Transaction = Trans
			Mycommand.Connection = _Conexion
			Try
			Mycommand.CommandText = "INSERT INTO sf_guard_forgot_password (user_id,unique_key,expires_at,created_at,updated_at) VALUES (?user_id,?unique_key,?expires_at,?created_at,?updated_at)"
			Parametro = Mycommand.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			Parametro.Value = user_id
			Parametro = Mycommand.Parameters.Add("?unique_key", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
			' user_id is sent as is even when empty, but an empty unique_key becomes NULL.
			If unique_key = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = unique_key
			Parametro = Mycommand.Parameters.Add("?expires_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = expires_at
			Parametro = Mycommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = created_at
			Parametro = Mycommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = updated_at

			Mycommand.ExecuteNonQuery()
			If _tran Is Nothing Then
				Trans.Commit()
			End If

			Catch ex As Exception
				' Only a transaction this method began is rolled back. The rethrow keeps just the
				' message, so callers get a plain Exception instead of the driver's own type.
				If _tran Is Nothing Then
					Trans.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' This line sits after the Try, so it runs only on success. For example, a new key of
			' 57 sets id to "57" and the method returns 57.
			id = Mycommand.LastInsertedId
			Return Mycommand.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Writes every column, created_at included, to the row whose key equals id. Returns True
	''' whenever nothing throws, even if no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Trans = _Conexion.BeginTransaction()
			Else
				Trans = _tran
			End If
			Mycommand.Transaction = Trans
			Mycommand.Connection = _Conexion
			Try
			Mycommand.CommandText = "UPDATE sf_guard_forgot_password SET user_id=?user_id,unique_key=?unique_key,expires_at=?expires_at,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
			Parametro = Mycommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			Parametro.Value = id
			Parametro = Mycommand.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			Parametro.Value = user_id
			Parametro = Mycommand.Parameters.Add("?unique_key", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
			If unique_key = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = unique_key
			Parametro = Mycommand.Parameters.Add("?expires_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = expires_at
			Parametro = Mycommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = created_at
			Parametro = Mycommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = updated_at

			Mycommand.ExecuteNonQuery()
			If _tran Is Nothing Then
				Trans.Commit()
			End If

			Catch ex As Exception
				If _tran Is Nothing Then
					Trans.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

	''' <summary>
	''' Inserts with the current id, or updates the other columns of the row when that key already
	''' exists. An empty id is sent as NULL.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Trans = _Conexion.BeginTransaction()
			Else
				Trans = _tran
			End If
			Mycommand.Transaction = Trans
			Mycommand.Connection = _Conexion
			Try
			Mycommand.CommandText = "INSERT INTO sf_guard_forgot_password (id,user_id,unique_key,expires_at,created_at,updated_at) VALUES (?id,?user_id,?unique_key,?expires_at,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE user_id=?user_id,unique_key=?unique_key,expires_at=?expires_at,created_at=?created_at,updated_at=?updated_at"
			Parametro = Mycommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			If id = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = id
			Parametro = Mycommand.Parameters.Add("?user_id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			Parametro.Value = user_id
			Parametro = Mycommand.Parameters.Add("?unique_key", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
			If unique_key = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = unique_key
			Parametro = Mycommand.Parameters.Add("?expires_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = expires_at
			Parametro = Mycommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = created_at
			Parametro = Mycommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = updated_at

			Mycommand.ExecuteNonQuery()
			If _tran Is Nothing Then
				Trans.Commit()
			End If

			Catch ex As Exception
				If _tran Is Nothing Then
					Trans.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' Only a positive reported id replaces id. When 0 is reported, id keeps its value and
			' the method returns 0.
			If Mycommand.LastInsertedId > 0 Then id = Mycommand.LastInsertedId
			Return Mycommand.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Follows the same transaction rules as the other writes. Returns True even when no row had
	''' this id.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Trans = _Conexion.BeginTransaction()
			Else
				Trans = _tran
			End If
			Mycommand.Transaction = Trans
			Mycommand.Connection = _Conexion
			Try
			Mycommand.CommandText = "DELETE FROM sf_guard_forgot_password WHERE id=?id"
			Mycommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20).Value = id

			Mycommand.ExecuteNonQuery()
			If _tran Is Nothing Then
				Trans.Commit()
			End If

			Catch ex As Exception
				If _tran Is Nothing Then
					Trans.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

End Class

''' <summary>
''' Maps rows of the sf_guard_group table to objects and saves them back through MySQL
''' Connector/NET. The read path fills a DataTable through an adapter, and CargarFila copies each
''' row into an object, putting "" or a 1900-01-01 date where the column is NULL. Every write method
''' opens a closed connection, joins the caller's transaction or starts one of its own, and ends
''' only its own. An empty name or description is stored as NULL, which reads back as "".
''' </summary>
Public Class sf_guard_group
	Public Property id As String
	Public Property name As String
	Public Property description As String
	Public Property created_at As Date
	Public Property updated_at As Date

	''' <summary>
	''' Not used by any statement here. Clone is the only place that carries it.
	''' </summary>
	Public Property EstadoFila As Char
	''' <summary>
	''' Queries that use this list must alias the table as s.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "s.id,s.name,s.description,s.created_at,s.updated_at"
		End Get
	End Property

	''' <summary>
	''' The same defaults CargarFila uses for NULL, so an unloaded object looks like a row whose
	''' columns are all NULL.
	''' </summary>
	Public Sub New()
		id = ""
		name = ""
		description = ""
		created_at = "1900-01-01 00:00:00"
		updated_at = "1900-01-01 00:00:00"
	End Sub

	''' <summary>
	''' Makes a separate object with equal values, EstadoFila included.
	''' </summary>
	Public Function Clone() As sf_guard_group
		Dim mI As New sf_guard_group
		mI.id = id
		mI.name = name
		mI.description = description
		mI.created_at = created_at
		mI.updated_at = updated_at
		mI.EstadoFila = EstadoFila
		Return mI
	End Function

	''' <summary>
	''' Runs without a WHERE clause. The adapter leaves the connection in the state it found it. No
	''' rows returns an empty list.
	''' </summary>
	Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of sf_guard_group)
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of sf_guard_group)
			Mycommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group s"
			Mycommand.Connection = _Conexion
			Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Mycommand)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_group))
		Dim Row As DataRow
		If Dt.Rows.Count > 0 Then
			For Each Row In Dt.Rows
				Dim T As New sf_guard_group
				CargarFila(Row, T)
				Lista.Add(T)
			Next
		End If
	End Sub

	''' <summary>
	''' NULL text becomes "" and a NULL date becomes 1900-01-01. Other dates are read back by
	''' formatting and parsing in the current culture, and a numeric id becomes its String form.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_group)
		If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = ""
		If Fila("name") IsNot DBNull.Value Then O.name = Fila("name") Else O.name = ""
		If Fila("description") IsNot DBNull.Value Then O.description = Fila("description") Else O.description = ""
		If Fila("created_at") IsNot DBNull.Value Then O.created_at = Date.Parse(Fila("created_at").ToString()) Else O.created_at = "1900-01-01 00:00:00"
		If Fila("updated_at") IsNot DBNull.Value Then O.updated_at = Date.Parse(Fila("updated_at").ToString()) Else O.updated_at = "1900-01-01 00:00:00"
	End Sub

	''' <summary>
	''' When no row has Id, this instance stays as it was.
	''' </summary>
	Public Sub FillBysf_guard_group(Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Mycommand.CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group s WHERE id=?id"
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
	''' id is not in the column list, so the database assigns it, and the method stores the new key
	''' in id. The connection stays open after the call.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
		Using Mycommand As New MySql.Data.MySqlClient.MySqlCommand
			Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			' A transaction is created only when the caller gives none, and only that one is
			' committed or rolled back here.
			If _tran Is Nothing Then
				Trans = _Conexion.BeginTransaction()
			Else
				Trans = _tran
			End If
			Mycommand.Transaction = Trans
			Mycommand.Connection = _Conexion
			Try
			Mycommand.CommandText = "INSERT INTO sf_guard_group (name,description,created_at,updated_at) VALUES (?name,?description,?created_at,?updated_at)"
			Parametro = Mycommand.Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
			' name is a VarChar of 255 and description is a Text column. Both are sent as NULL
			' when empty.
			If name = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = name
			Parametro = Mycommand.Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
			If description = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = description
			Parametro = Mycommand.Parameters.Add("?created_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = created_at
			Parametro = Mycommand.Parameters.Add("?updated_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
			Parametro.Value = updated_at

			Mycommand.ExecuteNonQuery()
			If _tran Is Nothing Then
				Trans.Commit()
			End If

			Catch ex As Exception
				' Rolls back only its own transaction. The new Exception keeps just ex.Message,
				' not the original type or stack.
				If _tran Is Nothing Then
					Trans.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' Reached only when the insert succeeded. A generated key of 12 gives id "12" and a
			' return of 12.
			id = Mycommand.LastInsertedId
			Return Mycommand.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Writes all columns to the row matching id and returns True even when none matched.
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
			Mycommand.CommandText = "UPDATE sf_guard_group SET name=?name,description=?description,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
			Parametro = Mycommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			Parametro.Value = id
			Parametro = Mycommand.Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
			If name = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = name
			Parametro = Mycommand.Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
			If description = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = description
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
	''' Inserts the row, or updates the existing one when id is already used. An empty id goes out
	''' as NULL.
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
			Mycommand.CommandText = "INSERT INTO sf_guard_group (id,name,description,created_at,updated_at) VALUES (?id,?name,?description,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE name=?name,description=?description,created_at=?created_at,updated_at=?updated_at"
			Parametro = Mycommand.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.String, 20)
			If id = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = id
			Parametro = Mycommand.Parameters.Add("?name", MySql.Data.MySqlClient.MySqlDbType.VarChar, 255)
			If name = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = name
			Parametro = Mycommand.Parameters.Add("?description", MySql.Data.MySqlClient.MySqlDbType.Text, 0)
			If description = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = description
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
			' A reported id of 0 leaves id unchanged and is still returned.
			If Mycommand.LastInsertedId > 0 Then id = Mycommand.LastInsertedId
			Return Mycommand.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Removes the row matching id under the same transaction rules, and returns True whether or
	''' not a row was removed.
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
			Mycommand.CommandText = "DELETE FROM sf_guard_group WHERE id=?id"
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

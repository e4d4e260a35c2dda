' Maps rows of the motivacion table to motivacion objects and writes them back through MySQL
' commands. The shared FillList methods run a SELECT over the CAMPOS column list, optionally
' filtered by entidad_id or fuente_id, fill a DataTable and pass it to CargarLista, which builds
' one object per row through CargarFila. CargarFila turns NULL ids into 0 and a NULL fecha_alta
' into 1900-01-01, and Update and InsertUpdate turn that date back into NULL. The write methods
' share one transaction rule: they commit or roll back only a transaction they opened themselves,
' and leave one supplied by the caller to the caller.
Partial Public Class motivacion

	''' <summary>
	''' Reads every row of the table, and returns an empty list rather than Nothing when the table
	''' has no rows.
	''' </summary>
	Public Overloads Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of motivacion)

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of motivacion)
			With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM motivacion m"
				.Connection = _Conexion

				Dim _Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
				Dim dt As New DataTable
				_Adapter.Fill(dt)
				CargarLista(dt, Lista)

			End With

			Return Lista

		End Using

	End Function

	''' <summary>
	''' Trae todas las motivaciones de un cliente en especial
	''' </summary>
	''' <param name="_Conexion"> Conexcion a la base de datos</param>
	Public Shared Function FillListByCliente(ByVal entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of motivacion)

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of motivacion)
			With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM motivacion m" & vbCrLf
				.CommandText &= "WHERE entidad_id = ?entidad_id"
				' The id is bound as a parameter instead of being concatenated into the SQL text,
				' and the placeholder name matches the one in the WHERE clause.
				.Parameters.AddWithValue("?entidad_id", entidad_id)
				.Connection = _Conexion

				Dim _Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
				Dim dt As New DataTable
				_Adapter.Fill(dt)
				CargarLista(dt, Lista)

			End With

			Return Lista

		End Using

	End Function

	''' <summary>
	''' Works the same way as FillListByCliente but filters on fuente_id, so an id with no matching
	''' rows gives an empty list.
	''' </summary>
	Public Shared Function FillListByFuente(ByVal fuente_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of motivacion)

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			Dim Lista As New List(Of motivacion)
			With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM motivacion m" & vbCrLf
				.CommandText &= "WHERE fuente_id = ?fuente_id"
				.Parameters.AddWithValue("?fuente_id", fuente_id)
				.Connection = _Conexion

				Dim _Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
				Dim dt As New DataTable
				_Adapter.Fill(dt)
				CargarLista(dt, Lista)

			End With

			Return Lista

		End Using

	End Function

	''' <summary>
	''' Appends to the list passed in rather than replacing it, so new objects follow any items it
	''' already holds, in DataTable row order.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of motivacion))
		If Dt.Rows.Count > 0 Then
			Dim row As DataRow
			For Each row In Dt.Rows
				Dim o As New motivacion
				CargarFila(row, o)
				Lista.Add(o)
			Next
		End If

	End Sub
	''' <summary>
	''' Fills O in place from one row and gives each NULL column a default, 0 for ids and 1900-01-01
	''' for fecha_alta, so the object never holds DBNull.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As motivacion)
		If Fila("id") IsNot DBNull.Value Then
			O.id = Fila("id")
		Else
			O.id = 0
		End If

		If Fila("fecha_alta") IsNot DBNull.Value Then
			' The value is converted through its string form, so the result depends on
			' DateTime.Parse reading that text.
			O.fecha_alta = DateTime.Parse(Fila("fecha_alta").ToString)
		Else
			O.fecha_alta = CDate("1900-01-01 00:00:00")
		End If

		If Fila("entidad_id") IsNot DBNull.Value Then
			O.entidad_id = Fila("entidad_id")
		Else
			O.entidad_id = 0
		End If

		If Fila("fuente_id") IsNot DBNull.Value Then
			O.fuente_id = Fila("fuente_id")
		Else
			O.fuente_id = 0
		End If

	End Sub
	''' <summary>
	''' Loads the row with the given id into this instance, and if no row matches, the current field
	''' values stay as they were.
	''' </summary>
	Public Sub FillBymotivacion(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			With _Comando
				.CommandText = "SELECT " & CAMPOS & " FROM motivacion m WHERE id=?id"
				.Connection = _Conexion

				.Parameters.AddWithValue("id", Id)

				Dim _Adapter As New MySql.Data.MySqlClient.MySqlDataAdapter(_Comando)
				Dim Tabla As New DataTable

				_Adapter.Fill(Tabla)

				If Tabla.Rows.Count > 0 Then
					CargarFila(Tabla.Rows(0), Me)

				End If
			End With
		End Using

	End Sub
	''' <summary>
	''' Copies each field, including EstadoFila, into a new instance, so the copy can change without
	''' affecting this one.
	''' </summary>
	Public Function Clone() As motivacion
		Dim o As New motivacion
		With o
			.id = id
			.fecha_alta = fecha_alta
			.entidad_id = entidad_id
			.fuente_id = fuente_id
			.EstadoFila = EstadoFila
		End With
		Return o
	End Function
	''' <summary>
	''' Inserts a new row and returns its generated id. The server sets fecha_alta with NOW()
	''' instead of taking it from the object, which is why the row is reloaded afterwards.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

		Dim _Error As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			' Opens the connection here if it is closed, because BeginTransaction needs an open
			' connection, and leaves it open on return.
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

			' Uses a transaction passed by the caller without committing it or rolling it back
			' here, so several writes can share it; otherwise the method owns a transaction of its
			' own.
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If

			_Comando.Transaction = _Transaccion

			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "INSERT INTO motivacion (fecha_alta,entidad_id,fuente_id) VALUES (NOW(),?entidad_id,?fuente_id)"

				_Error = _Comando.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
				_Error.Value = entidad_id

				_Error = _Comando.Parameters.Add("?fuente_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
				_Error.Value = fuente_id

				_Comando.ExecuteNonQuery()

				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				' Rethrows as a plain Exception that carries only the original message, after
				' rolling back any transaction the method opened itself.
				Throw New Exception(ex.Message)
			End Try

			' For example, if the server assigns id 42, Me.id becomes 42 and the reload pulls in
			' fecha_alta as NOW() stored it.
			Me.id = _Comando.LastInsertedId
			FillBymotivacion(Me.id, _Conexion)

			Return Me.id
		End Using

	End Function

	''' <summary>
	''' Overwrites every column of the row whose id matches this instance and returns True once the
	''' command succeeds, so failures show up as exceptions, not False.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

		Dim _Error As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If

			_Comando.Transaction = _Transaccion

			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "UPDATE motivacion SET fecha_alta=?fecha_alta,entidad_id=?entidad_id,fuente_id=?fuente_id WHERE id=?id"

				_Error = _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
				_Error.Value = id

				_Error = _Comando.Parameters.Add("?fecha_alta", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
				' Sends the 1900-01-01 placeholder that CargarFila writes for a NULL date back as
				' NULL, so a load-then-save round trip keeps the column NULL.
				If fecha_alta = CDate("1900-01-01 00:00:00") Then _Error.Value = DBNull.Value Else _Error.Value = fecha_alta

				_Error = _Comando.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
				_Error.Value = entidad_id

				_Error = _Comando.Parameters.Add("?fuente_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
				_Error.Value = fuente_id

				_Comando.ExecuteNonQuery()

				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using
	End Function

	''' <summary>
	''' Inserts the row, or updates it in the same statement when the id already exists, and returns
	''' the resulting id.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

		Dim _Error As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If

			_Comando.Transaction = _Transaccion

			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "INSERT INTO motivacion (id,fecha_alta,entidad_id,fuente_id) VALUES (?id,?fecha_alta,?entidad_id,?fuente_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE fecha_alta=?fecha_alta,entidad_id=?entidad_id,fuente_id=?fuente_id"

				_Error = _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
				' Sends an id of 0 as NULL so the server assigns one, as in Insert, while a
				' non-zero id reaches ON DUPLICATE KEY UPDATE when that row exists.
				If id = 0 Then _Error.Value = DBNull.Value Else _Error.Value = id

				_Error = _Comando.Parameters.Add("?fecha_alta", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
				If fecha_alta = CDate("1900-01-01 00:00:00") Then _Error.Value = DBNull.Value Else _Error.Value = fecha_alta

				_Error = _Comando.Parameters.Add("?entidad_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
				_Error.Value = entidad_id

				_Error = _Comando.Parameters.Add("?fuente_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
				_Error.Value = fuente_id

				_Comando.ExecuteNonQuery()
				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			' Replaces id only when the driver reports a positive generated id, and otherwise
			' returns the id the object already had; for example, a new row sent with id 0 and
			' assigned 17 returns 17.
			If _Comando.LastInsertedId > 0 Then id = _Comando.LastInsertedId

			Return id
		End Using
	End Function

	''' <summary>
	''' Deletes the row matching this instance's id and returns True even when no row matched,
	''' because the affected-row count is not checked; the object's own fields stay unchanged.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim _Error As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction

		Using _Comando As New MySql.Data.MySqlClient.MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If

			_Comando.Transaction = _Transaccion
			_Comando.Connection = _Conexion

			Try
				_Comando.CommandText = "DELETE FROM motivacion WHERE id=?id"

				_Error = _Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
				_Error.Value = id

				_Comando.ExecuteNonQuery()

				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try


			Return True
		End Using

	End Function


End Class

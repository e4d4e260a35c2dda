' Maps rows of the estado table (an id, the estado text and the negativo integer) to objects and
' writes them back. Leer returns the raw DataTable, FillList builds one object per row, and
' FillByestado loads a single row into the current instance. Insert and Update follow the same
' pattern: they open the connection if it is closed, use the caller's transaction or start their
' own, and commit or roll back only a transaction they started. Any failure is rethrown as a plain
' Exception that keeps only the original message.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class estado

	Private _id As Integer
	Private _estado As String
	Private _negativo As Integer
	''' <summary>
	''' None of the database methods here read or write it, and the constructor leaves it at the
	''' default Char.
	''' </summary>
	Private m_EstadoFila As Char
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property
	Public Property estado() As String
		Get
			' The getter calls Trim, so estado must not be set to Nothing; the constructor starts
			' it as an empty string.
			Return _estado.Trim
		End Get
		Set(value As String)
			_estado = value
		End Set
	End Property
	Public Property negativo() As Integer
		Get
			Return _negativo
		End Get
		Set(value As Integer)
			_negativo = value
		End Set
	End Property
	Public Property EstadoFila() As Char
		Get
			Return m_EstadoFila
		End Get

		Set(value As Char)
			m_EstadoFila = value
		End Set
	End Property
	Public Sub New()
		id = 0
		estado = ""
		negativo = 0
	End Sub
	'Defino funcion para devolver un dataTable para que, quien lo llame pueda definir como implementalo/listarlo
	Public Function Leer(ByRef _Conexion As MySqlConnection) As DataTable
		' The connection is not opened here; the data adapter's Fill opens a closed connection
		' itself and closes it again afterwards.
		Using oCmd As New MySqlCommand

			oCmd.CommandText = "SELECT id,estado,negativo FROM estado"
			oCmd.Connection = _Conexion
			Dim da As New MySqlDataAdapter(oCmd)
			Dim dt As New DataTable
			da.Fill(dt)
			Leer = dt
		End Using
	End Function

	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of estado)
		Using oCmd As New MySqlCommand

			Dim Lista As New List(Of estado)
			oCmd.CommandText = "SELECT id,estado,negativo FROM estado"
			oCmd.Connection = _Conexion
			Dim da As New MySqlDataAdapter(oCmd)
			Dim dt As New DataTable
			da.Fill(dt)

			For Each Fila As DataRow In dt.Rows
				Dim O As New estado()

				' A column is copied only when it is not DBNull, so a null column keeps the
				' constructor default (0 or an empty string), and estado is never set to Nothing.
				If Fila("id") IsNot System.DBNull.Value Then
					O.id = Fila("id")
				End If

				If Fila("estado") IsNot System.DBNull.Value Then
					O.estado = Fila("estado")
				End If

				If Fila("negativo") IsNot System.DBNull.Value Then
					O.negativo = Fila("negativo")
				End If


				Lista.Add(O)
			Next

			FillList = Lista
		End Using
	End Function

	''' <summary>
	''' When no row has this id, no field of the instance changes.
	''' </summary>
	Public Sub FillByestado(id As Integer, ByRef _Conexion As MySqlConnection)

		Using oCmd As New MySqlCommand

			oCmd.CommandText = "SELECT id,estado,negativo FROM estado where id=?id LIMIT 1"
			oCmd.Parameters.AddWithValue("?id", id)
			oCmd.Connection = _Conexion

			Dim da As New MySqlDataAdapter(oCmd)
			Dim dt As New DataTable()
			da.Fill(dt)

			If dt.Rows.Count > 0 Then
				Dim Fila As DataRow = dt.Rows(0)

				If Fila("id") IsNot System.DBNull.Value Then
					Me.id = Fila("id")
				End If

				If Fila("estado") IsNot System.DBNull.Value Then
					Me.estado = Fila("estado")
				End If

				If Fila("negativo") IsNot System.DBNull.Value Then
					Me.negativo = Fila("negativo")
				End If
			End If
		End Using
	End Sub


	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

		Dim oCmd As New MySqlCommand
		Dim Parameter As New MySqlParameter
		Dim tran As MySqlTransaction

		' A connection opened here is not closed by this method and stays open for the caller.
		If _Conexion.State = ConnectionState.Closed Then
			_Conexion.Open()
		End If

		' When no transaction is passed, this method owns the one it starts and commits or rolls
		' it back itself; with a passed transaction, committing is left to the caller.
		If _tran Is Nothing Then
			tran = _Conexion.BeginTransaction
		Else
			tran = _tran
		End If
		oCmd.Transaction = tran
		oCmd.Connection = _Conexion

		Try
			oCmd.CommandText = "INSERT INTO estado (estado,negativo) " & _
						"VALUES (?estado,?negativo)"

			oCmd.Parameters.Add("?estado", MySqlDbType.VarChar, 60).Value = estado
			oCmd.Parameters.Add("?negativo", MySqlDbType.Int16, 1).Value = negativo

			oCmd.ExecuteNonQuery()

			If _tran Is Nothing Then
				tran.Commit()
			End If

		Catch ex As Exception
			If _tran Is Nothing Then
				tran.Rollback()
			End If
			' Callers see only the message text; the original exception type and inner exception
			' are not kept.
			Throw New Exception(ex.Message)
		End Try

		' The new key is only returned; unlike feriado.Insert, this method does not store it in
		' id.
		Insert = CInt(oCmd.LastInsertedId)

	End Function

	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim oCmd As New MySqlCommand
		Dim Parameter As New MySqlParameter
		Dim tran As MySqlTransaction

		If _Conexion.State = ConnectionState.Closed Then
			_Conexion.Open()
		End If

		If _tran Is Nothing Then
			tran = _Conexion.BeginTransaction
		Else
			tran = _tran
		End If
		oCmd.Transaction = tran
		oCmd.Connection = _Conexion

		Try
			oCmd.CommandText = "UPDATE estado SET " & _
				" estado = ?estado" &
				", negativo = ?negativo " &
				" WHERE " &
				" id = ?id "

			' id is used only in the WHERE clause, so it selects the row to change and is not
			' itself updated.
			oCmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
			oCmd.Parameters.Add("?estado", MySqlDbType.VarChar, 60).Value = estado
			oCmd.Parameters.Add("?negativo", MySqlDbType.Int16, 1).Value = negativo
			oCmd.ExecuteNonQuery()
			If _tran Is Nothing Then
				tran.Commit()
			End If

		Catch ex As Exception
			If _tran Is Nothing Then
				tran.Rollback()
			End If
			Throw New Exception(ex.Message)
		End Try

		' Returns True whenever no exception occurs, even if no row matched the id, because the
		' affected-row count from ExecuteNonQuery is not checked.
		Return True
	End Function


End Class

' Maps rows of the tarjeta_promocion_plan table, each pairing a promotion id with a charge-card id
' plus two flags, to objects and writes them back with MySQL commands. The three shared list
' loaders build a SELECT from CAMPOS, fill a DataTable and pass it to CargarLista, which builds
' one object per row through CargarFila. FillBytarjeta_promocion_plan loads a single matching row
' into the current instance. Insert, Update, InsertUpdate and Delete share one pattern: open the
' connection if it is closed, use the caller's transaction or start their own, and commit or roll
' back only a transaction they started themselves.
Imports MySql.Data.MySqlClient

Public Class tarjeta_promocion_plan
	Private _tarjeta_promocion_id As Integer
	Public Property tarjeta_promocion_id() As Integer
		Get
			Return _tarjeta_promocion_id
		End Get
		Set
			_tarjeta_promocion_id = Value
		End Set
	End Property
	Private _tarjeta_cobro_id As Integer
	Public Property tarjeta_cobro_id() As Integer
		Get
			Return _tarjeta_cobro_id
		End Get
		Set
			_tarjeta_cobro_id = Value
		End Set
	End Property
	Private _sin_percepcion As Boolean
	Public Property sin_percepcion() As Boolean
		Get
			Return _sin_percepcion
		End Get
		Set
			_sin_percepcion = Value
		End Set
	End Property
	Private _predeterminada As Boolean
	Public Property predeterminada() As Boolean
		Get
			Return _predeterminada
		End Get
		Set
			_predeterminada = Value
		End Set
	End Property
	''' <summary>
	''' No SQL here reads or writes this value; only Clone copies it, and the constructor leaves it
	''' at the default Char.
	''' </summary>
	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set
			_EstadoFila = Value
		End Set
	End Property
	Private _Tarjeta_cobro As tarjeta_cobro
	Public Property Tarjeta_cobro() As tarjeta_cobro
		Get
			' Lazy load on first read. An id of 0 or less yields a blank tarjeta_cobro without a
			' query, never Nothing. The cached object is not reloaded if tarjeta_cobro_id changes
			' afterward; assign Nothing to force a reload.
			If _Tarjeta_cobro Is Nothing Then
				_Tarjeta_cobro = New tarjeta_cobro
				If _tarjeta_cobro_id > 0 Then
					_Tarjeta_cobro.FillBytarjeta_cobro(_tarjeta_cobro_id,
					ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Tarjeta_cobro
		End Get
		Set
			_Tarjeta_cobro = Value
		End Set
	End Property
	Private _Tarjeta_promocion As tarjeta_promocion
	Public Property Tarjeta_promocion() As tarjeta_promocion
		Get
			' Same lazy rule as Tarjeta_cobro: a blank tarjeta_promocion when the id is not
			' positive, loaded once through the session connection otherwise.
			If _Tarjeta_promocion Is Nothing Then
				_Tarjeta_promocion = New tarjeta_promocion
				If _tarjeta_promocion_id > 0 Then
					_Tarjeta_promocion.FillBytarjeta_promocion(_tarjeta_promocion_id,
					ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Tarjeta_promocion
		End Get
		Set
			_Tarjeta_promocion = Value
		End Set
	End Property

	''' <summary>
	''' Every SELECT in this class uses the alias t, so these prefixes must match it, and CargarFila
	''' reads the resulting columns by these unprefixed names.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "t.tarjeta_promocion_id,t.tarjeta_cobro_id,t.sin_percepcion,t.predeterminada"
		End Get
	End Property

	Public Sub New()

		tarjeta_promocion_id = 0
		tarjeta_cobro_id = 0
		sin_percepcion = False
		predeterminada = False
	End Sub


	''' <summary>
	''' Returns every row; an empty table gives an empty list rather than Nothing.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_plan)
		Using Com As New MySqlCommand
			Dim Lista As New List(Of tarjeta_promocion_plan)
			Com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t"
			Com.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Com)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function


	''' <summary>
	''' Returns all plans for one charge card; the id is bound as a parameter, not concatenated.
	''' </summary>
	Public Shared Function FillListByTarjeta_cobro(ByVal tarjeta_cobro_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_plan)
		Using Com As New MySqlCommand
			Dim Lista As New List(Of tarjeta_promocion_plan)
			Com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t" & vbCrLf
			Com.CommandText &= "WHERE tarjeta_cobro_id = ?tarjeta_cobro_id"
			Com.Parameters.AddWithValue("?tarjeta_cobro_id", tarjeta_cobro_id)
			Com.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Com)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function


	''' <summary>
	''' Returns all plans for one promotion; the id is bound as a parameter.
	''' </summary>
	Public Shared Function FillListByTarjeta_promocion(ByVal tarjeta_promocion_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of tarjeta_promocion_plan)
		Using Com As New MySqlCommand
			Dim Lista As New List(Of tarjeta_promocion_plan)
			Com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t" & vbCrLf
			Com.CommandText &= "WHERE tarjeta_promocion_id = ?tarjeta_promocion_id"
			Com.Parameters.AddWithValue("?tarjeta_promocion_id", tarjeta_promocion_id)
			Com.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Com)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
		End Using
	End Function


	''' <summary>
	''' Appends to the list it is given, so a list that already has items keeps them.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_promocion_plan))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New tarjeta_promocion_plan
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub


	''' <summary>
	''' Each column falls back to 0 or False when it is DBNull. For example, a row with
	''' tarjeta_promocion_id 3, tarjeta_cobro_id NULL and sin_percepcion 1 gives 3, 0 and True.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_promocion_plan)
        If Fila("tarjeta_promocion_id") IsNot DBNull.Value Then
            O.tarjeta_promocion_id = CInt(Fila("tarjeta_promocion_id"))
        Else
            O.tarjeta_promocion_id = 0
        End If
        If Fila("tarjeta_cobro_id") IsNot DBNull.Value Then
            O.tarjeta_cobro_id = CInt(Fila("tarjeta_cobro_id"))
        Else
            O.tarjeta_cobro_id = 0
        End If
        If Fila("sin_percepcion") IsNot DBNull.Value Then
            O.sin_percepcion = CBool(Fila("sin_percepcion"))
        Else
            O.sin_percepcion = False
        End If
        If Fila("predeterminada") IsNot DBNull.Value Then
            O.predeterminada = CBool(Fila("predeterminada"))
        Else
            O.predeterminada = False
        End If
    End Sub

	''' <summary>
	''' Filters only on tarjeta_promocion_id, so when several cards share the promotion only the
	''' first row the server returns is loaded. When no row matches, the instance keeps its current
	''' values.
	''' </summary>
	Public Sub FillBytarjeta_promocion_plan(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using Com As New MySqlCommand
			Com.CommandText = "SELECT " & CAMPOS & " FROM tarjeta_promocion_plan t WHERE tarjeta_promocion_id=?id"

			Com.Connection = _Conexion
			Com.Parameters.AddWithValue("id", Id)
			Dim Da As New MySqlDataAdapter(Com)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Copies the scalar fields and EstadoFila but not the cached related objects, so the clone
	''' loads its own on first access.
	''' </summary>
	Public Function Clone() As tarjeta_promocion_plan
		Dim tmp As New tarjeta_promocion_plan
		tmp.tarjeta_promocion_id = Me.tarjeta_promocion_id
		tmp.tarjeta_cobro_id = Me.tarjeta_cobro_id
		tmp.sin_percepcion = Me.sin_percepcion
		tmp.predeterminada = Me.predeterminada
		tmp.EstadoFila = Me.EstadoFila

		Return tmp
	End Function


	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim Cmd As New MySqlParameter
		Dim Com As New MySqlCommand
		Using (Com)

			' The connection is opened here when it is closed and is left open afterward, so the
			' caller owns closing it.
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim tran As MySqlTransaction
			' A caller-supplied transaction lets several writes succeed or fail together. Without
			' one, this method owns a private transaction and finishes it itself.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			Com.Transaction = tran
			Com.Connection = _Conexion
			Try
				Com.CommandText = "INSERT INTO tarjeta_promocion_plan " &
									"(tarjeta_promocion_id,tarjeta_cobro_id,sin_percepcion,predeterminada) " &
									 "VALUES (" &
									"?tarjeta_promocion_id,?tarjeta_cobro_id,?sin_percepcion,?predeterminada)"

				' Both ids go in as UInt24 parameters. The declared size of 5 does not limit
				' integer values.
				Com.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
				Com.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5).Value = tarjeta_cobro_id
				Com.Parameters.Add("?sin_percepcion", MySqlDbType.Bit, 1).Value = sin_percepcion
				Com.Parameters.Add("?predeterminada", MySqlDbType.Bit, 1).Value = predeterminada
				Com.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				' Only the message survives the rethrow; the original exception type and stack
				' trace are lost to callers.
				Throw New Exception(ex.Message)
			End Try

			' The object's promotion id is overwritten only when the server reports a positive
			' generated id. The return value is that raw id cast to Integer, not a row count.
			If Com.LastInsertedId > 0 Then Me.tarjeta_promocion_id = CInt(Com.LastInsertedId)
			Return CInt(Com.LastInsertedId)
		End Using
	End Function


	''' <summary>
	''' The row is found by both ids together, and only the two flags are changed. True is returned
	''' even when no row matched, because the affected count is never checked.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim Cmd As New MySqlParameter
		Dim Com As New MySqlCommand
		Using (Com)

			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim tran As MySqlTransaction
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			Com.Transaction = tran
			Com.Connection = _Conexion
			Try

				Com.CommandText = "UPDATE tarjeta_promocion_plan SET " &
								"sin_percepcion=?sin_percepcion,predeterminada=?predeterminada " &
								"WHERE tarjeta_promocion_id=?tarjeta_promocion_id AND tarjeta_cobro_id=?tarjeta_cobro_id"

				Com.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
				Com.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5).Value = tarjeta_cobro_id
				Com.Parameters.Add("?sin_percepcion", MySqlDbType.Bit, 1).Value = sin_percepcion
				Com.Parameters.Add("?predeterminada", MySqlDbType.Bit, 1).Value = predeterminada

				Com.ExecuteNonQuery()
				' When the caller passed a transaction, nothing is committed here, and the change
				' is visible to others only after the caller commits.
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
	''' Inserts the pair, or rewrites only the two flags when the insert hits an existing unique
	''' key. This lets callers save without first checking whether the row exists.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim Cmd As New MySqlParameter
		Dim Com As New MySqlCommand
		Using (Com)

			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim tran As MySqlTransaction
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			Com.Transaction = tran
			Com.Connection = _Conexion
			Try
				' The ON DUPLICATE KEY clause reuses the flag parameters, so each parameter is
				' bound once and serves both the insert and the update branch.
				Com.CommandText = "INSERT INTO tarjeta_promocion_plan " &
									"(tarjeta_promocion_id,tarjeta_cobro_id,sin_percepcion,predeterminada) " &
									 "VALUES (" &
									"?tarjeta_promocion_id,?tarjeta_cobro_id,?sin_percepcion,?predeterminada)" & vbCrLf &
									" ON DUPLICATE KEY UPDATE " &
								"sin_percepcion=?sin_percepcion,predeterminada=?predeterminada"

				Com.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
				Com.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5).Value = tarjeta_cobro_id
				Com.Parameters.Add("?sin_percepcion", MySqlDbType.Bit, 1).Value = sin_percepcion
				Com.Parameters.Add("?predeterminada", MySqlDbType.Bit, 1).Value = predeterminada
				Com.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' The id handling is the same as in Insert: tarjeta_promocion_id changes only when the
			' server reports a positive generated id.
			If Com.LastInsertedId > 0 Then Me.tarjeta_promocion_id = CInt(Com.LastInsertedId)
			Return CInt(Com.LastInsertedId)
		End Using
	End Function

	Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim Cmd As New MySqlParameter
		Dim Com As New MySqlCommand

		Using (Com)

			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim tran As MySqlTransaction
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			Com.Transaction = tran
			Com.Connection = _Conexion

			Try

				' Only this plan row is removed: both ids must match. True is returned even when no
				' row matched.
				Com.CommandText = "DELETE FROM tarjeta_promocion_plan WHERE tarjeta_promocion_id=?tarjeta_promocion_id AND tarjeta_cobro_id=?tarjeta_cobro_id"

				' Only the two key ids are bound here, since the flags play no part in choosing
				' the row.
				Com.Parameters.Add("?tarjeta_promocion_id", MySqlDbType.UInt24, 5).Value = tarjeta_promocion_id
				Com.Parameters.Add("?tarjeta_cobro_id", MySqlDbType.UInt24, 5).Value = tarjeta_cobro_id
				Com.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				' The rollback is skipped for a caller's transaction, leaving the decision to the
				' caller, who still receives the rethrown error.
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			Return True

		End Using
	End Function

End Class

''' <summary>
''' Maps one row of the libro_iva_linea table, which ties a libro_diario entry to a libro_iva record
''' and holds a timestamp, two flags and a user id. The shared Fill functions build a SELECT over
''' CAMPOS, fill a DataTable and pass it to CargarLista, which makes one instance per row through
''' CargarFila. Insert, Update, InsertUpdate and Delete write one instance back, and Update, Delete
''' and FillBylibro_iva_linea find the row by libro_diario_id. Usuario, Libro_diario and Libro_iva
''' are read from their stored ids on first get and then cached. Each write method opens the
''' connection if it is closed, and commits or rolls back only a transaction it started itself.
''' </summary>
Public Class libro_iva_linea
#Region "Atributos"
	''' <summary>
	''' Row key for Update, Delete and FillBylibro_iva_linea, and also the id used to load
	''' Libro_diario; 0 means no row has been read or inserted.
	''' </summary>
	Private _libro_diario_id As Integer
	Public Property libro_diario_id() As Integer
		Get
			Return _libro_diario_id
		End Get
		Set(value As Integer)
			_libro_diario_id = value
		End Set
	End Property

	''' <summary>
	''' Starts at the 1900-01-01 sentinel from the constructor, and CargarFila sets the same value
	''' when the column is NULL.
	''' </summary>
	Private _fechahora As DateTime
	Public Property fechahora() As DateTime
		Get
			Return _fechahora
		End Get
		Set(value As DateTime)
			_fechahora = value
		End Set
	End Property

	Private _conciliado As Boolean
	Public Property conciliado() As Boolean
		Get
			Return _conciliado
		End Get
		Set(value As Boolean)
			_conciliado = value
		End Set
	End Property

	Private _excluir As Boolean
	Public Property excluir() As Boolean
		Get
			Return _excluir
		End Get
		Set(value As Boolean)
			_excluir = value
		End Set
	End Property

	''' <summary>
	''' Id used to load Libro_iva and the join column that FillListByFilter and
	''' FillListByFilterDiario use to filter by empresa and period.
	''' </summary>
	Private _libro_iva_id As Integer
	Public Property libro_iva_id() As Integer
		Get
			Return _libro_iva_id
		End Get
		Set(value As Integer)
			_libro_iva_id = value
		End Set
	End Property

	Private _usuario_id As Integer
	Public Property usuario_id() As Integer
		Get
			Return _usuario_id
		End Get
		Set(value As Integer)
			_usuario_id = value
		End Set
	End Property

	''' <summary>
	''' Row state kept only in memory: no query reads or writes it, the constructor does not set it
	''' (so it starts as the Char default), and only Clone copies it.
	''' </summary>
	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(value As Char)
			_EstadoFila = value
		End Set
	End Property

	Private _Usuario As usuario
	''' <summary>
	''' Loaded on first get and then cached, so a later change to usuario_id is not seen until the
	''' property is set to Nothing again.
	''' </summary>
	Public Property Usuario() As usuario
		Get
			If _Usuario Is Nothing Then
				_Usuario = New usuario
				' With no id, or an id not found in lst_Usuario, the getter returns and keeps an
				' empty usuario rather than Nothing.
				If _usuario_id > 0 Then
					Dim UX As usuario = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
					If UX IsNot Nothing Then
						_Usuario = UX
					End If
				End If
			End If
			Return _Usuario
		End Get
		Set(value As usuario)
			_Usuario = value
		End Set
	End Property

	Private _Libro_diario As libro_diario
	Public Property Libro_diario() As libro_diario
		Get
			' The first get queries through the session connection; the new libro_diario stays
			' unfilled when libro_diario_id is 0 or less, and it is cached either way.
			If _Libro_diario Is Nothing Then
				_Libro_diario = New libro_diario
				If _libro_diario_id > 0 Then
					_Libro_diario.FillBylibro_diario(_libro_diario_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Libro_diario
		End Get
		Set(value As libro_diario)
			_Libro_diario = value
		End Set
	End Property

	Private _Libro_iva As libro_iva
	Public Property Libro_iva() As libro_iva
		Get
			' Same lazy load as Libro_diario: one query on the first get with a positive
			' libro_iva_id, then the cached object is returned.
			If _Libro_iva Is Nothing Then
				_Libro_iva = New libro_iva
				If _libro_iva_id > 0 Then
					_Libro_iva.FillBylibro_iva(_libro_iva_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Libro_iva
		End Get
		Set(value As libro_iva)
			_Libro_iva = value
		End Set
	End Property

	''' <summary>
	''' Each SELECT in the class aliases libro_iva_linea as l for this list, and CargarFila reads
	''' the columns by these same names.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "l.libro_diario_id,l.fechahora,l.conciliado,l.excluir,l.libro_iva_id,l.usuario_id"
		End Get
	End Property
#End Region

#Region "Constructor"
	Public Sub New()

		Me.libro_diario_id = 0
		' The string is converted implicitly to DateTime, and the result acts as the "no date"
		' value.
		Me.fechahora = "1900-01-01 00:00:00"
		Me.conciliado = False
		Me.excluir = False
		Me.libro_iva_id = 0
		Me.usuario_id = 0

	End Sub
#End Region
#Region "Funciones"
	''' <summary>
	''' Reads every row of the table with no filter; an empty table gives an empty list, not
	''' Nothing.
	''' </summary>
	Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand

			Dim _ListaRetorno As New List(Of libro_iva_linea)
			_Command.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l"
			_Command.Connection = _Conexion
			Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
			Dim tDt As New DataTable
			_Adaptador.Fill(tDt)
			CargarLista(tDt, _ListaRetorno)

			Return _ListaRetorno
		End Using
	End Function

	''' <summary>
	''' FillListByLibro_diario and FillListByLibro_iva have the same shape and differ only in the
	''' column they filter on.
	''' </summary>
	Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand

			Dim _ListaRetorno As New List(Of libro_iva_linea)
			_Command.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
			_Command.CommandText += "WHERE usuario_id = ?usuario_id"
			_Command.Parameters.AddWithValue("?usuario_id", usuario_id)
			_Command.Connection = _Conexion
			Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
			Dim tDt As New DataTable
			_Adaptador.Fill(tDt)
			CargarLista(tDt, _ListaRetorno)

			Return _ListaRetorno
		End Using
	End Function

	Shared Function FillListByLibro_diario(ByVal libro_diario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand

			Dim _ListaRetorno As New List(Of libro_iva_linea)
			_Command.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
			_Command.CommandText += "WHERE libro_diario_id = ?libro_diario_id"
			_Command.Parameters.AddWithValue("?libro_diario_id", libro_diario_id)
			_Command.Connection = _Conexion
			Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
			Dim tDt As New DataTable
			_Adaptador.Fill(tDt)
			CargarLista(tDt, _ListaRetorno)

			Return _ListaRetorno
		End Using
	End Function

	Shared Function FillListByLibro_iva(ByVal libro_iva_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand

			Dim _ListaRetorno As New List(Of libro_iva_linea)
			_Command.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
			_Command.CommandText += "WHERE libro_iva_id = ?libro_iva_id"
			_Command.Parameters.AddWithValue("?libro_iva_id", libro_iva_id)
			_Command.Connection = _Conexion
			Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
			Dim tDt As New DataTable
			_Adaptador.Fill(tDt)
			CargarLista(tDt, _ListaRetorno)

			Return _ListaRetorno
		End Using
	End Function

	''' <summary>
	''' Appends to the list it is given and does not clear it, so the caller's list must start
	''' empty.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of libro_iva_linea))
		If Dt.Rows.Count > 0 Then
			For Each _row As DataRow In Dt.Rows
				Dim n As New libro_iva_linea
				CargarFila(_row, n)
				Lista.Add(n)
			Next
		End If
	End Sub

	''' <summary>
	''' Each NULL column falls back to the constructor's default, so a loaded object looks the same
	''' as a new one for missing values.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As libro_iva_linea)
		If Fila("libro_diario_id") IsNot DBNull.Value Then O.libro_diario_id = Fila("libro_diario_id") Else O.libro_diario_id = 0
		' The value is turned into text and parsed again, so the parse follows the current
		' culture's date format.
		If Fila("fechahora") IsNot DBNull.Value Then O.fechahora = DateTime.Parse(Fila("fechahora").ToString) Else O.fechahora = "1900-01-01 00:00:00"
		If Fila("conciliado") IsNot DBNull.Value Then O.conciliado = Fila("conciliado") Else O.conciliado = False
		If Fila("excluir") IsNot DBNull.Value Then O.excluir = Fila("excluir") Else O.excluir = False
		If Fila("libro_iva_id") IsNot DBNull.Value Then O.libro_iva_id = Fila("libro_iva_id") Else O.libro_iva_id = 0
		If Fila("usuario_id") IsNot DBNull.Value Then O.usuario_id = Fila("usuario_id") Else O.usuario_id = 0
	End Sub

	''' <summary>
	''' Loads into the current instance by libro_diario_id; if there is no match, every field keeps
	''' its value.
	''' </summary>
	Sub FillBylibro_iva_linea(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			_Command.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l WHERE libro_diario_id=?id"
			_Command.Connection = _Conexion
			_Command.Parameters.AddWithValue("id", Id)
			Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
			Dim tDt As New DataTable
			_Adaptador.Fill(tDt)
			If tDt.Rows.Count > 0 Then
				' Only the first row is used if the query returns more than one.
				CargarFila(tDt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Copies the stored ids and flags but not the cached Usuario, Libro_diario or Libro_iva
	''' objects, so the copy loads those again on first get.
	''' </summary>
	Function Clone() As libro_iva_linea
		Dim _libro_iva_linea As New libro_iva_linea
		_libro_iva_linea.libro_diario_id = Me.libro_diario_id
		_libro_iva_linea.fechahora = Me.fechahora
		_libro_iva_linea.conciliado = Me.conciliado
		_libro_iva_linea.excluir = Me.excluir
		_libro_iva_linea.libro_iva_id = Me.libro_iva_id
		_libro_iva_linea.usuario_id = Me.usuario_id
		_libro_iva_linea.EstadoFila = Me.EstadoFila
		Return _libro_iva_linea
	End Function

	''' <summary>
	''' Pass _tran to take part in the caller's transaction; the caller then commits it. Without
	''' _tran, a transaction is started and ended here. Returns LastInsertedId as an Integer.
	''' </summary>
	Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			'si la conexión se pasa abierta, no se cierra en esta rutina
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			' Whether a transaction was passed in decides ownership: Commit and Rollback below run
			' only when this method started the transaction.
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If
			_Command.Transaction = _Transaccion
			_Command.Connection = _Conexion
			Try
				_Command.CommandText = "INSERT INTO libro_iva_linea (libro_diario_id,fechahora,conciliado,excluir,libro_iva_id,usuario_id) VALUES (?libro_diario_id,?fechahora,?conciliado,?excluir,?libro_iva_id,?usuario_id)"
				' libro_diario_id is sent explicitly, so the insert fails if a row with that key
				' already exists; use InsertUpdate to overwrite.
				_Command.Parameters.Add("?libro_diario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
				_Command.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.fechahora
				_Command.Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.conciliado
				_Command.Parameters.Add("?excluir", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.excluir
				_Command.Parameters.Add("?libro_iva_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.libro_iva_id
				_Command.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.usuario_id
				_Command.ExecuteNonQuery()
				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				' Only the message is kept; the new exception loses the type of the original, so
				' callers cannot catch specific MySQL errors.
				Throw New Exception(ex.Message)
			End Try
			' Insert sends libro_diario_id itself, so it is replaced only when LastInsertedId is
			' above zero, as in InsertUpdate.
			If _Command.LastInsertedId > 0 Then libro_diario_id = _Command.LastInsertedId
			Return _Command.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Returns True whenever no exception is raised, including when no row has the given
	''' libro_diario_id and nothing changes.
	''' </summary>
	Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			'si la conexión se pasa abierta, no se cierra en esta rutina
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If
			_Command.Transaction = _Transaccion
			_Command.Connection = _Conexion
			Try
				' libro_diario_id appears only in the WHERE clause, so this statement cannot
				' change a row's key.
				_Command.CommandText = "UPDATE libro_iva_linea SET fechahora=?fechahora,conciliado=?conciliado,excluir=?excluir,libro_iva_id=?libro_iva_id,usuario_id=?usuario_id WHERE libro_diario_id=?libro_diario_id"
				_Command.Parameters.Add("?libro_diario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
				_Command.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.fechahora
				_Command.Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.conciliado
				_Command.Parameters.Add("?excluir", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.excluir
				_Command.Parameters.Add("?libro_iva_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.libro_iva_id
				_Command.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.usuario_id
				_Command.ExecuteNonQuery()
				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using
	End Function

	''' <summary>
	''' Inserts the row, or updates the five other columns when the insert hits an existing key;
	''' libro_diario_id itself is never changed by the update branch.
	''' </summary>
	Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
		Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			'si la conexión se pasa abierta, no se cierra en esta rutina
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If
			_Command.Transaction = _Transaccion
			_Command.Connection = _Conexion
			Try
				_Command.CommandText = "INSERT INTO libro_iva_linea (libro_diario_id,fechahora,conciliado,excluir,libro_iva_id,usuario_id) VALUES (?libro_diario_id,?fechahora,?conciliado,?excluir,?libro_iva_id,?usuario_id)" & vbCrLf
				_Command.CommandText += " ON DUPLICATE KEY UPDATE fechahora=?fechahora,conciliado=?conciliado,excluir=?excluir,libro_iva_id=?libro_iva_id,usuario_id=?usuario_id"
				_Command.Parameters.Add("?libro_diario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.libro_diario_id
				_Command.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0).Value = Me.fechahora
				_Command.Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.conciliado
				_Command.Parameters.Add("?excluir", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = Me.excluir
				_Command.Parameters.Add("?libro_iva_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.libro_iva_id
				_Command.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = Me.usuario_id
				_Command.ExecuteNonQuery()
				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' The stored id is replaced only for a positive LastInsertedId, so a zero result
			' leaves the id that was sent.
			If _Command.LastInsertedId > 0 Then libro_diario_id = _Command.LastInsertedId

			Return _Command.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Deletes by the current libro_diario_id and returns True even when no row matched; the
	''' instance's fields stay as they were.
	''' </summary>
	Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim _Param As New MySql.Data.MySqlClient.MySqlParameter
		Dim _Transaccion As MySql.Data.MySqlClient.MySqlTransaction
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			'si la conexión se pasa abierta, no se cierra en esta rutina
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction
			Else
				_Transaccion = _tran
			End If
			_Command.Transaction = _Transaccion
			_Command.Connection = _Conexion
			Try
				_Command.CommandText = "DELETE FROM libro_iva_linea WHERE libro_diario_id=?libro_diario_id"
				_Command.Parameters.Add("?libro_diario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = libro_diario_id
				_Command.ExecuteNonQuery()

				If _tran Is Nothing Then _Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then _Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using
	End Function

	''' <summary>
	''' Filters on the due date of the linked libro_diario entry, day by day, and only for rows
	''' whose libro_iva belongs to the session's Empresa.
	''' </summary>
	<Obsolete("Creo que no se usaría más.. ya que filtra por vencimiento de libro diario, y ahora se va a usar la fecha del período en que se incluye. Usar FillListByFilter")>
	Public Shared Function FillListByFilterDiario(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal desde As DateTime, ByVal hasta As DateTime, Optional ByVal periodo As DateTime = Nothing, Optional ByVal excluidos As Boolean? = Nothing) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			Dim _ListaRetorno As New List(Of libro_iva_linea)
			With _Command
				.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
				.CommandText &= " JOIN libro_iva li ON li.id=l.libro_iva_id" & vbCrLf
				.CommandText &= " JOIN libro_diario ld ON ld.id=l.libro_diario_id " & vbCrLf
				.CommandText &= " WHERE DATE(ld.vencimiento) BETWEEN ?desde AND ?hasta AND li.empresa_id=?empresa_id"
				.Parameters.AddWithValue("?desde", desde.Date)
				.Parameters.AddWithValue("?hasta", hasta.Date)
				.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
				' periodo left out is the DateTime default, so this test skips the month filter;
				' any other value keeps only libro_iva rows with the same year and month.
				If periodo <> Nothing Then
					.CommandText &= " AND YEAR(li.periodo)=YEAR(?periodo) AND MONTH(li.periodo)=MONTH(?periodo)"
					.Parameters.AddWithValue("?periodo", periodo)
				End If
				' excluidos left out (Nothing) applies no filter; True or False keeps only rows
				' whose excluir matches.
				If excluidos IsNot Nothing Then
					.CommandText &= " AND l.excluir=?excluidos"
					.Parameters.AddWithValue("?excluidos", excluidos)
				End If

				.Connection = _Conexion
				Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
				Dim tDt As New DataTable
				_Adaptador.Fill(tDt)
				CargarLista(tDt, _ListaRetorno)
			End With

			Return _ListaRetorno
		End Using
	End Function

	''' <summary>
	''' Filters by the libro_iva period at month level for the session's Empresa; conciliados and
	''' excluidos each add a condition only when they are not Nothing.
	''' </summary>
	Public Shared Function FillListByFilter(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, ByVal desdePer As DateTime, ByVal hastaPer As DateTime, Optional ByVal conciliados As Boolean? = Nothing, Optional ByVal excluidos As Boolean? = Nothing) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand
			Dim _ListaRetorno As New List(Of libro_iva_linea)
			With _Command
				.CommandText = "SELECT " & CAMPOS & " FROM libro_iva_linea l" & vbCrLf
				.CommandText &= " JOIN libro_iva li ON li.id=l.libro_iva_id" & vbCrLf
				.CommandText &= " WHERE li.empresa_id=?empresa_id"
				.Parameters.AddWithValue("?empresa_id", ClsVariablesSesion.Instancia.Empresa.id)
				'filtro periodo
				.CommandText &= " AND (YEAR(li.periodo)*100+MONTH(li.periodo)) BETWEEN (YEAR(?desde)*100+MONTH(?desde)) AND (YEAR(?hasta)*100+MONTH(?hasta))"
				' The SQL turns each date into year*100+month and ignores the day: a month-3
				' period of year Y gives Y*100+3, so from day 31 of month 3 to day 1 of month 5 of
				' Y matches periods in months 3, 4 and 5.
				.Parameters.AddWithValue("?desde", desdePer.Date)
				.Parameters.AddWithValue("?hasta", hastaPer.Date)
				If conciliados IsNot Nothing Then
					.CommandText &= " AND l.conciliado=?conciliados"
					.Parameters.AddWithValue("?conciliados", conciliados)
				End If
				If excluidos IsNot Nothing Then
					.CommandText &= " AND l.excluir=?excluidos"
					.Parameters.AddWithValue("?excluidos", excluidos)
				End If

				.Connection = _Conexion
				Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
				Dim tDt As New DataTable
				_Adaptador.Fill(tDt)
				CargarLista(tDt, _ListaRetorno)
			End With

			Return _ListaRetorno
		End Using
	End Function

	''' <summary>
	''' An empty id list returns an empty list without sending a query.
	''' </summary>
	Shared Function FillListByLibroDiarioIds(ByVal LibroDiarioIDs As List(Of Integer), ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of libro_iva_linea)
		Using _Command As New MySql.Data.MySqlClient.MySqlCommand

			Dim _ListaRetorno As New List(Of libro_iva_linea)
			If LibroDiarioIDs.Count > 0 Then
				With _Command
					Dim ListaIDs As String
					' For ids 5 and 9 the loop builds "5,9,"; the Remove below drops the trailing
					' comma, which leaves "5,9" for the IN clause.
					For Each lID As Integer In LibroDiarioIDs
						ListaIDs &= lID & ","
					Next
					' Safe only because the list has at least one id here: an empty string would
					' make Length - 1 negative and Remove would throw.
					ListaIDs = ListaIDs.Remove(ListaIDs.Length - 1)
					.CommandText = "SELECT " & CAMPOS & vbCrLf
					.CommandText &= " FROM libro_iva_linea l " & vbCrLf
					.CommandText &= " WHERE libro_diario_id IN (" & ListaIDs & ")"
					.Connection = _Conexion
					Dim _Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(_Command)
					Dim tDt As New DataTable
					_Adaptador.Fill(tDt)
					CargarLista(tDt, _ListaRetorno)
				End With
			End If

			Return _ListaRetorno
		End Using
	End Function

#End Region
End Class

' Maps rows of the MySQL nodo table to nodo objects and writes them back. The static FillList
' methods, FillBynodo and FillListByFilter run a SELECT through a data adapter, then CargarLista
' and CargarFila turn each row into an object, replacing NULL columns with 0 or an empty string.
' Insert, Update, InsertUpdate and Delete share one pattern: open the connection if it is closed,
' use the caller's transaction or start their own, and commit or roll back only a transaction they
' started themselves. The related estado_enlace is loaded lazily through the session connection
' the first time it is read.
Imports MySql.Data.MySqlClient
Imports modFunciones


Public Class nodo
	Private _id As Integer
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal Value As Integer)
			_id = Value
		End Set
	End Property

	Private _descripcion As String
	Public Property descripcion() As String
		Get
			Return _descripcion
		End Get
		Set(ByVal Value As String)
			_descripcion = Value
		End Set
	End Property

	Private _punto_id As Integer
	Public Property punto_id() As Integer
		Get
			Return _punto_id
		End Get
		Set(ByVal Value As Integer)
			_punto_id = Value
		End Set
	End Property

	Private _EstadoFila As Char
	''' <summary>
	''' Estado de la Fila para Transacciones en BD: Insert\Update\Delete: I\U\D
	''' </summary>
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal Value As Char)
			_EstadoFila = Value
		End Set
	End Property

	Private _Estado_enlace As estado_enlace

	''' <summary>
	''' On first read this creates an estado_enlace and fills it only when estado_enlace_id is
	''' positive, using the session's connection rather than any connection passed to this object's
	''' methods. The result is cached, so changing estado_enlace_id afterwards does not reload it;
	''' assigning Nothing here makes the next read look it up again.
	''' </summary>
	Public Property Estado_enlace() As estado_enlace
		Get
			If _Estado_enlace Is Nothing Then
				_Estado_enlace = New estado_enlace()
				If _estado_enlace_id > 0 Then
					_Estado_enlace.FillByestado_enlace(_estado_enlace_id, ClsVariablesSesion.Instancia().getConn)
				End If
			End If
			Return _Estado_enlace
		End Get
		Set(ByVal value As estado_enlace)
			_Estado_enlace = value
		End Set

	End Property

	Private _Punto As punto

	''' <summary>
	''' The getter never reads punto_id: it returns the assigned punto or, on first read, a new
	''' empty one that stays cached, and PuntoLat and PuntoLong read from that object.
	''' </summary>
	Public Property Punto() As punto
		Get
			If _Punto Is Nothing Then
				_Punto = New punto()
			End If
			Return _Punto
		End Get
		Set(ByVal value As punto)
			_Punto = value
		End Set

	End Property

	Private _estado_enlace_id As Integer
	Public Property estado_enlace_id() As Integer
		Get
			Return _estado_enlace_id
		End Get
		Set(ByVal Value As Integer)
			_estado_enlace_id = Value
		End Set
	End Property



	Private _lstAcceso As List(Of acceso)

	''' <summary>
	''' Created empty on first read so callers can add to it without a null check; no method in this
	''' class fills or saves it.
	''' </summary>
	Public Property lstAcceso() As List(Of acceso)
		Get
			If _lstAcceso Is Nothing Then
				_lstAcceso = New List(Of acceso)

			End If
			Return _lstAcceso
		End Get
		Set(ByVal value As List(Of acceso))
			_lstAcceso = value
		End Set

	End Property



	''' <summary>
	''' Every column carries the alias n, so any query using this list must alias the table as n,
	''' and the column names must match the ones CargarFila reads.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "n.id,n.descripcion,n.estado_enlace_id,n.punto_id"

		End Get
	End Property

	''' <summary>
	''' descripcion constructor def
	''' </summary>

	Sub New()
		' These defaults match what CargarFila writes for NULL columns, so an id of 0 marks an
		' object with no row yet, which InsertUpdate turns into a NULL key.
		Me.id = 0
		Me.descripcion = ""
		Me.estado_enlace_id = 0
		Me.punto_id = 0
	End Sub

	''' <summary>
	''' Llena objetos de este tipo con los registros de la BD
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>

	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of nodo)

		Using Cmd As New MySqlCommand
			Dim Lista As New List(Of nodo)
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			' No WHERE clause, so every row of nodo is loaded.
			Cmd.CommandText = "SELECT " & CAMPOS & " FROM nodo n"

			Cmd.Connection = _Conexion

			Da = New MySqlDataAdapter(Cmd)
			Dt = New DataTable

			' The data adapter opens a closed connection for the fill and closes it again, and it
			' leaves an already open one open; an empty table gives an empty list, not Nothing.
			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function
	''' <summary>
	''' Llena objetos de este tipo con los registros de la BD
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>

	Public Shared Function FillListByPunto(ByVal punto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nodo)

		Using Cmd As New MySqlCommand
			Dim Lista As New List(Of nodo)
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Cmd.CommandText = "SELECT " & CAMPOS & " FROM nodo n" & vbCrLf
			' The value is bound by name, so adding it before the WHERE text is appended makes no
			' difference; a punto_id with no nodes returns an empty list.
			Cmd.Parameters.AddWithValue("?punto_id", punto_id)
			Cmd.CommandText += " WHERE punto_id = ?punto_id"

			Cmd.Connection = _Conexion

			Da = New MySqlDataAdapter(Cmd)
			Dt = New DataTable

			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function
	''' <summary>
	''' Llena objetos de este tipo con los registros de la BD
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>

	Public Shared Function FillListByEstado_enlace(ByVal estado_enlace_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of nodo)

		Using Cmd As New MySqlCommand
			Dim Lista As New List(Of nodo)
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Cmd.CommandText = "SELECT " & CAMPOS & " FROM nodo n" & vbCrLf
			' Same shape as FillListByPunto, filtering on estado_enlace_id instead.
			Cmd.Parameters.AddWithValue("?estado_enlace_id", estado_enlace_id)
			Cmd.CommandText += " WHERE estado_enlace_id = ?estado_enlace_id"

			Cmd.Connection = _Conexion

			Da = New MySqlDataAdapter(Cmd)
			Dt = New DataTable

			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function


	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of nodo))

		Dim o_enum As IEnumerator
		' With no rows the list is left untouched; otherwise one new nodo per row is appended in
		' table order, after whatever Lista already holds.
		If Dt.Rows.Count > 0 Then
			Try
				o_enum = Dt.Rows.GetEnumerator()

				While o_enum.MoveNext()
					Dim Row As DataRow = o_enum.Current
					Dim O As New nodo

					CargarFila(Row, O)
					Lista.Add(O)
				End While
			Finally
				' TypeOf on Nothing is False, so this test also covers GetEnumerator failing
				' before o_enum was set.
				If TypeOf o_enum Is IDisposable Then
					TryCast(o_enum, IDisposable).Dispose()
				End If
			End Try
		End If


	End Sub
	''' <summary>
	''' Copies the four columns into O, turning DBNull into the constructor defaults; for example a
	''' row (7, NULL, 3, NULL) gives id 7, descripcion "", estado_enlace_id 3, punto_id 0. Cached
	''' Estado_enlace and Punto on O are not reset.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As nodo)

		If Fila("id") IsNot DBNull.Value Then
			O.id = Fila("id")
		Else
			O.id = 0
		End If
		If Fila("descripcion") IsNot DBNull.Value Then
			O.descripcion = Fila("descripcion")
		Else
			O.descripcion = ""
		End If
		If Fila("estado_enlace_id") IsNot DBNull.Value Then
			O.estado_enlace_id = Fila("estado_enlace_id")
		Else
			O.estado_enlace_id = 0
		End If
		If Fila("punto_id") IsNot DBNull.Value Then
			O.punto_id = Fila("punto_id")
		Else
			O.punto_id = 0
		End If
	End Sub

	''' <summary>
	''' Llena este objeto de tipo nodo con los registros
	''' </summary>
	''' <param name="Id">Id a buscar en la BD</param>
	''' <param name="_Conexion">Conexion a utilizar</param>
	Public Sub FillBynodo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Cmd As New MySqlCommand

			Cmd.CommandText = "SELECT " & CAMPOS & " FROM nodo n WHERE id=?id"
			Cmd.Connection = _Conexion
			Cmd.Parameters.AddWithValue("id", Id)
			Dim Da As New MySqlDataAdapter(Cmd)
			Dim Dt As New DataTable

			Da.Fill(Dt)
			' When no row has this id the object keeps its current values, so a fresh object still
			' has id 0 after a miss.
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If

		End Using
	End Sub

	''' <summary>
	''' Crea una copia ligera sin joins de este mismo objeto
	''' </summary>
	Public Function Clone() As nodo
		' Only the scalar columns and EstadoFila are copied; the cached Estado_enlace, Punto and
		' lstAcceso are not shared, so the copy looks up its Estado_enlace again on first read and
		' starts with an empty Punto and list.
		Dim Obj = New nodo()
		Obj.id = id
		Obj.descripcion = descripcion
		Obj.estado_enlace_id = estado_enlace_id
		Obj.punto_id = punto_id
		Obj.EstadoFila = EstadoFila
		Return Obj
	End Function

	''' <summary>
	''' Inserta un nuevo registro en la BD en base a este objeto y retorna el ID del nuevo registro creado.
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>
	''' <param name="_tran">Transacccion asociada</param>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim param As New MySqlParameter
		Using Cmd As New MySqlCommand
			Dim tran As MySqlTransaction

			' A closed connection is opened here and left open afterwards.
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If

			' Without a caller transaction a local one is started and finished inside this method;
			' with one, commit and rollback stay with the caller, so several rows can be written
			' as one unit.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			Cmd.Transaction = tran
			Cmd.Connection = _Conexion

			Try
				' id is not sent, so the database assigns the key, which LastInsertedId reads back
				' below.
				Cmd.CommandText = "INSERT INTO nodo (descripcion,estado_enlace_id,punto_id) VALUES (?descripcion,?estado_enlace_id,?punto_id)"

				Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150).Value = descripcion
				Cmd.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10).Value = estado_enlace_id
				Cmd.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10).Value = punto_id

				Cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				' The caller receives a plain Exception carrying only the message, not the
				' original exception type.
				Throw New Exception(ex.Message)
			End Try
			' LastInsertedId is a Long and is narrowed to Integer both for id and for the return
			' value.
			Me.id = Cmd.LastInsertedId

			Return Cmd.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Actualiza el registro en la BD con los valores de este objeto
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim param As New MySqlParameter
		Using Cmd As New MySqlCommand
			Dim tran As MySqlTransaction

			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If

			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			Cmd.Transaction = tran
			Cmd.Connection = _Conexion

			Try
				Cmd.CommandText = "UPDATE nodo SET descripcion=?descripcion,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id WHERE id=?id"

				Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
				Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150).Value = descripcion
				Cmd.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10).Value = estado_enlace_id
				Cmd.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10).Value = punto_id

				Cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' True only means no exception was raised; an id that matches no row changes nothing
			' and still returns True.
			Return True
		End Using
	End Function

	''' <summary>
	''' Inserta un nuevo registro en la BD en base a este objeto y retorna el ID del nuevo registro creado.
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>
	''' <param name="_tran">Transacccion asociada</param>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim param As New MySqlParameter
		Using Cmd As New MySqlCommand
			Dim tran As MySqlTransaction

			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If

			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			Cmd.Transaction = tran
			Cmd.Connection = _Conexion

			Try
				Cmd.CommandText = "INSERT INTO nodo (id,descripcion,estado_enlace_id,punto_id) VALUES (?id,?descripcion,?estado_enlace_id,?punto_id)" & vbCrLf &
				 " ON DUPLICATE KEY UPDATE descripcion=?descripcion,estado_enlace_id=?estado_enlace_id,punto_id=?punto_id"

				param = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				' An id of 0 is sent as NULL so the database generates the key as in Insert; a
				' non-zero id that already exists takes the ON DUPLICATE KEY UPDATE path, and one
				' that does not exist is inserted with that id.
				If id = 0 Then
					param.Value = DBNull.Value
				Else
					param.Value = id
				End If
				param = Cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
				param.Value = descripcion
				param = Cmd.Parameters.Add("?estado_enlace_id", MySqlDbType.UInt32, 10)
				param.Value = estado_enlace_id
				param = Cmd.Parameters.Add("?punto_id", MySqlDbType.UInt32, 10)
				param.Value = punto_id

				Cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' Only a positive LastInsertedId replaces id, so when the driver reports 0 the id the
			' object already had is returned.
			If Cmd.LastInsertedId > 0 Then Me.id = Cmd.LastInsertedId

			Return Me.id
		End Using
	End Function


	''' <summary>
	''' Elimina un registro de la base de datos, en base al ID de este objeto.
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim param As New MySqlParameter
		Using Cmd As New MySqlCommand
			Dim tran As MySqlTransaction

			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If

			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			Cmd.Transaction = tran
			Cmd.Connection = _Conexion

			Try
				Cmd.CommandText = "DELETE FROM nodo WHERE id=?id"

				Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id

				Cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' As with Update, True is returned whether or not a row with this id existed.
			Return True
		End Using
	End Function
	Public ReadOnly Property PuntoLat() As Decimal
		Get
			Return Punto.latitud
		End Get
	End Property
	Public ReadOnly Property PuntoLong() As Decimal
		Get
			Return Punto.longitud
		End Get
	End Property
	''' <summary>
	''' Reading this goes through the lazy Estado_enlace getter, so the first read can run a query
	''' on the session connection.
	''' </summary>
	Public ReadOnly Property EstadoEnlace() As String
		Get
			Return Estado_enlace.descripcion
		End Get
	End Property

	''' <summary>
	''' descripcion must not be Nothing. An empty string returns every row; otherwise it is wrapped
	''' in % for a substring match, so "sur" becomes LIKE '%sur%'. The column list has no alias
	''' because the table is not aliased here, and its names match what CargarFila reads.
	''' </summary>
	Public Function FillListByFilter(ByRef _Conexion As MySqlConnection, ByVal descripcion As String) As List(Of nodo)

		Using Cmd As New MySqlCommand
			Dim Lista As New List(Of nodo)
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Cmd.CommandText = "SELECT id,descripcion,estado_enlace_id,punto_id FROM nodo"
			If descripcion.Length > 0 Then
				Cmd.CommandText += " WHERE descripcion LIKE ?descripcion "
				Cmd.Parameters.AddWithValue("descripcion", "%" & descripcion & "%")
			End If

			Cmd.Connection = _Conexion

			Da = New MySqlDataAdapter(Cmd)
			Dt = New DataTable

			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function

End Class

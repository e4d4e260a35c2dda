' Maps rows of the encuesta_respuesta MySQL table to objects of this class and writes them back.
' The shared FillList methods run a SELECT over CAMPOS into a DataTable and pass it to
' CargarLista, which builds one object per row through CargarFila. FillByencuesta_respuesta loads
' a single row into the current instance instead. Insert, Update, InsertUpdate and Delete write
' the instance's fields, opening the connection if it is closed and either joining the caller's
' transaction or running and finishing their own. Encuesta, Entidad and Pregunta load the related
' objects on first read through the session connection, using the matching id field.
Imports MySql.Data.MySqlClient

Public Class encuesta_respuesta
	Private _id As Integer
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal value As Integer)
			_id = value
		End Set
	End Property

	Private _fechahora As Date
	Public Property fechahora() As Date
		Get
			Return _fechahora
		End Get
		Set(ByVal value As Date)
			_fechahora = value
		End Set
	End Property

	Private _valor As String
	Public Property valor() As String
		Get
			Return _valor
		End Get
		Set(ByVal value As String)
			_valor = value
		End Set
	End Property

	Private _observacion As String
	Public Property observacion() As String
		Get
			Return _observacion
		End Get
		Set(ByVal value As String)
			_observacion = value
		End Set
	End Property

	Private _entidad_id As Integer
	Public Property entidad_id() As Integer
		Get
			Return _entidad_id
		End Get
		Set(ByVal value As Integer)
			_entidad_id = value
		End Set
	End Property

	Private _pregunta_id As Integer
	Public Property pregunta_id() As Integer
		Get
			Return _pregunta_id
		End Get
		Set(ByVal value As Integer)
			_pregunta_id = value
		End Set
	End Property

	Private _encuesta_id As Integer
	Public Property encuesta_id() As Integer
		Get
			Return _encuesta_id
		End Get
		Set(ByVal value As Integer)
			_encuesta_id = value
		End Set
	End Property

	''' <summary>
	''' The constructor and CargarFila never set this, so it keeps the Char default until a caller
	''' assigns it. Clone copies it, and no database method here reads it.
	''' </summary>
	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal value As Char)
			_EstadoFila = value
		End Set
	End Property

	Private _Encuesta As encuesta
	Public Property Encuesta() As encuesta
		Get
			' The related object is built once and cached. If _encuesta_id is 0 or negative, an
			' empty encuesta is returned without a query. Changing encuesta_id after the first
			' read does not reload it, because the cached object is returned until the setter
			' replaces it.
			If _Encuesta Is Nothing Then
				_Encuesta = New encuesta()
				If _encuesta_id > 0 Then _Encuesta.FillByencuesta(_encuesta_id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Encuesta
		End Get
		Set(ByVal value As encuesta)
			_Encuesta = value
		End Set
	End Property
	Private _Entidad As entidad
	Public Property Entidad() As entidad
		Get
			' Same lazy pattern as Encuesta: a non-positive _entidad_id gives an empty entidad
			' with no query, and a later change to entidad_id does not refresh the cached object.
			If _Entidad Is Nothing Then
				_Entidad = New entidad()
				If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Entidad
		End Get
		Set(ByVal value As entidad)
			_Entidad = value
		End Set
	End Property
	Private _Pregunta As pregunta
	Public Property Pregunta() As pregunta
		Get
			' Same lazy pattern: the pregunta is cached after the first read, and it is only
			' filled from the database when _pregunta_id is above 0.
			If _Pregunta Is Nothing Then
				_Pregunta = New pregunta()
				If _pregunta_id > 0 Then _Pregunta.FillBypregunta(_pregunta_id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Pregunta
		End Get
		Set(ByVal value As pregunta)
			_Pregunta = value
		End Set
	End Property

	''' <summary>
	''' These defaults match the values CargarFila substitutes for NULL columns, so a new object and
	''' a row full of NULLs look the same.
	''' </summary>
	Public Sub New()
		id = 0
		' This is the same placeholder date that CargarFila uses when fechahora is NULL.
		fechahora = CDate("1900-01-01 00:00:00")
		valor = ""
		observacion = ""
		entidad_id = 0
		pregunta_id = 0
		encuesta_id = 0
	End Sub

	''' <summary>
	''' Only the scalar fields are copied. The cached Encuesta, Entidad and Pregunta objects are not
	''' copied, so the clone loads its own on first access.
	''' </summary>
	Public Function Clone() As encuesta_respuesta
		Dim encuesta_respuestaN As New encuesta_respuesta()
		With encuesta_respuestaN
            .id = id
            .fechahora = fechahora
            .valor = valor
            .observacion = observacion
            .entidad_id = entidad_id
            .pregunta_id = pregunta_id
            .encuesta_id = encuesta_id
            .EstadoFila = EstadoFila
        End With
		Return encuesta_respuestaN
	End Function
	''' <summary>
	''' Every column is prefixed with the alias e, so any query that uses this list must alias the
	''' table as e. The DataTable still names the columns without the prefix, and CargarFila reads
	''' them that way.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "e.id,e.fechahora,e.valor,e.observacion,e.entidad_id,e.pregunta_id,e.encuesta_id"
		End Get
	End Property

	''' <summary>
	''' Devuelve Una Lista de objetos encuesta_respuesta
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of encuesta_respuesta)
			With Comm
				' There is no filter, so every row in the table becomes an object. The data
				' adapter opens and closes the connection itself if it is closed.
				.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e"
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable()
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Devuelve Una Lista de objetos encuesta_respuesta
	''' </summary>
	Public Shared Function FillListByEncuesta(ByVal encuesta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of encuesta_respuesta)
			With Comm
				' vbCrLf keeps the WHERE clause apart from the table alias. ?encuesta_id is the
				' connector's named-parameter syntax, bound on the next lines.
				.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e" & vbCrLf
				.CommandText &= "WHERE encuesta_id = ?encuesta_id"

				.Parameters.AddWithValue("?encuesta_id", encuesta_id)
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable()
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Devuelve Una Lista de objetos encuesta_respuesta
	''' </summary>
	Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of encuesta_respuesta)
			With Comm
				.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e" & vbCrLf
				.CommandText &= "WHERE entidad_id = ?entidad_id"

				.Parameters.AddWithValue("?entidad_id", entidad_id)
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable()
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Devuelve Una Lista de objetos encuesta_respuesta
	''' </summary>
	Public Shared Function FillListByPregunta(ByVal pregunta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of encuesta_respuesta)
		Using Comm As New MySqlCommand()
			Dim Lista As New List(Of encuesta_respuesta)
			With Comm
				.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e" & vbCrLf
				.CommandText &= "WHERE pregunta_id = ?pregunta_id"

				.Parameters.AddWithValue("?pregunta_id", pregunta_id)
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable()
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of encuesta_respuesta))
		' An empty result leaves Lista as it was. Rows are appended and the list is never cleared,
		' so a list passed in with items keeps them.
		If Dt.Rows.Count > 0 Then
			For Each Rw As DataRow In Dt.Rows
                Dim Fila As New encuesta_respuesta()
                CargarFila(Rw, Fila)
                Lista.Add(Fila)
            Next
		End If
	End Sub

	''' <summary>
	''' A partir de un DataRow recibido como ByRef carga una Entidad
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As encuesta_respuesta)
		' Each column falls back to the constructor's default when it is NULL. Assigning the
		' Object value straight to the typed property relies on Visual Basic's implicit
		' conversion.
		If Fila("id") IsNot DBNull.Value Then
			O.id = Fila("id")
		Else
			O.id = 0
		End If
		If Fila("fechahora") IsNot DBNull.Value Then
			' The value is turned into text and parsed back, so both steps follow the current
			' culture's date format.
			O.fechahora = Date.Parse(Fila("fechahora").ToString())
		Else
			O.fechahora = CDate("1900-01-01 00:00:00")
		End If
		If Fila("valor") IsNot DBNull.Value Then
			O.valor = Fila("valor")
		Else
			O.valor = ""
		End If
		If Fila("observacion") IsNot DBNull.Value Then
			O.observacion = Fila("observacion")
		Else
			O.observacion = ""
		End If
		If Fila("entidad_id") IsNot DBNull.Value Then
			O.entidad_id = Fila("entidad_id")
		Else
			O.entidad_id = 0
		End If
		If Fila("pregunta_id") IsNot DBNull.Value Then
			O.pregunta_id = Fila("pregunta_id")
		Else
			O.pregunta_id = 0
		End If
		If Fila("encuesta_id") IsNot DBNull.Value Then
			O.encuesta_id = Fila("encuesta_id")
		Else
			O.encuesta_id = 0
		End If
	End Sub

	Public Sub FillByencuesta_respuesta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comm As New MySqlCommand()
			With Comm
				' Loads by primary key into this instance. If no row matches, every field keeps
				' its current value and no error is raised.
				.CommandText = "SELECT " & CAMPOS & " FROM encuesta_respuesta e WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Da As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' Inserta un Nuevo Registro en la base de datos con los valores de los campos de una objeto Entidad
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' Transaction rule shared by all four write methods: when _tran is Nothing, the method
		' begins, commits or rolls back its own transaction. When a transaction is supplied, it is
		' only used, and committing it is left to the caller. A closed connection is opened here
		' and is not closed afterwards.
		Dim Parameter As New MySqlParameter()
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			Comm.Transaction = Tran
			Comm.Connection = _Conexion
			Try
				' id is left out of the column list, so the server assigns it. Comm.LastInsertedId
				' then reports that value.
				Comm.CommandText = "INSERT INTO encuesta_respuesta " &
							"(fechahora,valor,observacion,entidad_id,pregunta_id,encuesta_id) " &
							"VALUES " &
							"(?fechahora,?valor,?observacion,?entidad_id,?pregunta_id,?encuesta_id)"
				Parameter = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				Parameter.Value = fechahora
				Parameter = Comm.Parameters.Add("?valor", MySqlDbType.VarChar, 150)
				Parameter.Value = valor
				' An empty observacion is stored as NULL. CargarFila turns NULL back into "", so
				' "" round-trips, whereas an empty valor is stored as an empty string.
				Parameter = Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If observacion = "" Then
					Parameter.Value = DBNull.Value
				Else
					Parameter.Value = observacion
				End If
				Parameter = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				Parameter.Value = entidad_id
				Parameter = Comm.Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6)
				Parameter.Value = pregunta_id
				Parameter = Comm.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
				Parameter.Value = encuesta_id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					Tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					Tran.Rollback()
				End If
				' Only the message of the original exception survives. Callers cannot catch
				' MySqlException or inspect its error code from here.
				Throw New Exception(ex.Message)
			End Try
            ' This runs only after a successful execute. The generated key is stored into id and
            ' also returned, narrowed from the connector's Long to Integer.
            id = Comm.LastInsertedId
			Return Comm.LastInsertedId
        End Using
	End Function

	''' <summary>
	''' Actualizar un Registro en la base de datos a partir de los valores de los campos de una objeto 
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim Parameter As New MySqlParameter()
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			Comm.Transaction = Tran
			Comm.Connection = _Conexion
			Try
				' The parameters are bound by name, so adding ?id first, ahead of its place in the
				' SQL, makes no difference.
				Comm.CommandText = "UPDATE encuesta_respuesta SET " &
							"fechahora=?fechahora," &
							"valor=?valor," &
							"observacion=?observacion," &
							"entidad_id=?entidad_id," &
							"pregunta_id=?pregunta_id," &
							"encuesta_id=?encuesta_id " &
							"WHERE id=?id"
				Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				Parameter.Value = id
				Parameter = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				Parameter.Value = fechahora
				Parameter = Comm.Parameters.Add("?valor", MySqlDbType.VarChar, 150)
				Parameter.Value = valor
				Parameter = Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If observacion = "" Then
					Parameter.Value = DBNull.Value
				Else
					Parameter.Value = observacion
				End If
				Parameter = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				Parameter.Value = entidad_id
				Parameter = Comm.Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6)
				Parameter.Value = pregunta_id
				Parameter = Comm.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
				Parameter.Value = encuesta_id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					Tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					Tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' True is returned whenever the command runs without an exception, even if no row has
			' this id. The affected-row count is not checked.
			Return True
		End Using

	End Function

	''' <summary>
	''' Insertar o Actualizar un Registro en la base de datos a partir de los valores de los campos de una objeto Entidad
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim Parameter As New MySqlParameter()
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			Comm.Transaction = Tran
			Comm.Connection = _Conexion
			Try
				' With id 0 the ?id parameter becomes NULL and the server generates a new key.
				' With a non-zero id, an existing row with that key is updated in place by ON
				' DUPLICATE KEY UPDATE. Example: id=0 inserts a new row; id=42 rewrites row 42 or
				' inserts it under key 42.
				Comm.CommandText = "INSERT INTO encuesta_respuesta " &
							"(id,fechahora,valor,observacion,entidad_id,pregunta_id,encuesta_id) " &
							"VALUES " &
							"(?id,?fechahora,?valor,?observacion,?entidad_id,?pregunta_id,?encuesta_id)" & vbCrLf &
							" ON DUPLICATE KEY UPDATE " &
							"fechahora=?fechahora," &
							"valor=?valor," &
							"observacion=?observacion," &
							"entidad_id=?entidad_id," &
							"pregunta_id=?pregunta_id," &
							"encuesta_id=?encuesta_id"
				Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If id = 0 Then
					Parameter.Value = DBNull.Value
				Else
					Parameter.Value = id
				End If
				Parameter = Comm.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				Parameter.Value = fechahora
				Parameter = Comm.Parameters.Add("?valor", MySqlDbType.VarChar, 150)
				Parameter.Value = valor
				Parameter = Comm.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If observacion = "" Then
					Parameter.Value = DBNull.Value
				Else
					Parameter.Value = observacion
				End If
				Parameter = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				Parameter.Value = entidad_id
				Parameter = Comm.Parameters.Add("?pregunta_id", MySqlDbType.Int24, 6)
				Parameter.Value = pregunta_id
				Parameter = Comm.Parameters.Add("?encuesta_id", MySqlDbType.UInt24, 5)
				Parameter.Value = encuesta_id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					Tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					Tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' id is overwritten only when the server reports a positive inserted id, so a zero
			' report keeps the existing id. The value returned is whatever was reported, including
			' 0.
			If Comm.LastInsertedId > 0 Then
                id = Comm.LastInsertedId
            End If
			Return Comm.LastInsertedId
        End Using
	End Function

	''' <summary>
	''' Borrar de la base de datos un registro a partir del valor de sus campos Id
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim Parameter As New MySqlParameter()
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			Comm.Transaction = Tran
			Comm.Connection = _Conexion
			Try
				' The row is removed by id only. This instance's fields are left untouched, and
				' the method returns True whenever the command runs without error, however many
				' rows matched.
				Comm.CommandText = "DELETE FROM encuesta_respuesta WHERE id=?id"
				Parameter = Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				Parameter.Value = id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					Tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					Tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using

	End Function

End Class

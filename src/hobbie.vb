' Maps rows of the MySQL hobbie table to hobbie objects. Reads fill instances from DataRows and
' keep the constructor's defaults (an empty nombre and 1900-01-01) for NULL columns. Insert and
' Update are shared and take their values as arguments rather than from an instance, while Delete
' uses the instance's id. All three open a closed connection and either join the caller's
' transaction or run and finish their own.
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports System.Data
Imports modFunciones
Imports modRecursos

Public Class hobbie
#Region "Variables Generales"
	'Campos
	Private _id As Integer = Nothing
	Private _nombre As String = Nothing
	Private _fecha_celebracion As DateTime = Nothing

	''' <summary>
	''' Holds a row-state code as the note describes. No query, write or Clone method in this class
	''' reads or copies it.
	''' </summary>
	Private _EstadoFila As Char = Nothing 'I:Insert, U: Update, D: Delete

#End Region

#Region "Propiedades"
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal value As Integer)
			_id = value
		End Set
	End Property
	Public Property nombre() As String
		Get
			Return _nombre
		End Get
		Set(ByVal value As String)
			_nombre = value
		End Set
	End Property
	Public Property fecha_celebracion() As DateTime
		Get
			Return _fecha_celebracion
		End Get
		Set(ByVal value As DateTime)
			_fecha_celebracion = value
		End Set
	End Property
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal value As Char)
			_EstadoFila = value
		End Set
	End Property
#End Region

#Region "Constructores"
	''' <summary>
	''' These defaults also stand for NULL columns, because the loaders skip NULLs instead of
	''' assigning a value.
	''' </summary>
	Sub New()
		Me.id = Nothing
		Me.nombre = ""
		Me.fecha_celebracion = CDate("1900-01-01 00:00:00")

	End Sub

#End Region

#Region "Metodos Generador"

	''' <summary>
	''' Returns all hobbies sorted by nombre; an empty table gives an empty list.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of hobbie)
		Using Comando As New MySqlCommand
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter
			Dim Lista As New List(Of hobbie)

			Comando.CommandText = "SELECT id,nombre,fecha_celebracion FROM hobbie ORDER BY nombre"

			Comando.Connection = _Conexion
			Da = New MySqlDataAdapter(Comando)
			Dt = New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of hobbie))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New hobbie
				' Only non-NULL columns are assigned. A NULL nombre stays "" and a NULL date stays
				' 1900-01-01 from the constructor.
				If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id")
				If Fila.Item("nombre") IsNot DBNull.Value Then O.nombre = Fila.Item("nombre")
				If Fila.Item("fecha_celebracion") IsNot DBNull.Value Then O.fecha_celebracion = Date.Parse(Fila.Item("fecha_celebracion").ToString)
				Lista.Add(O)
			Next
		End If
	End Sub
	''' <summary>
	''' Loads the row with the given id into this instance. Rows(0) requires the id to exist, so an
	''' unknown id throws rather than leaving the object unchanged.
	''' </summary>
	Public Sub FillByhobbie(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Comando.CommandText = "SELECT id,nombre,fecha_celebracion FROM hobbie WHERE id=?id"

			Comando.Connection = _Conexion
			Comando.Parameters.AddWithValue("id", Id)
			Da = New MySqlDataAdapter(Comando)
			Dt = New DataTable
			Da.Fill(Dt)
			Dim Fila As DataRow = Dt.Rows(0)
			If Fila.Item("id") IsNot DBNull.Value Then Me.id = Fila.Item("id")
			If Fila.Item("nombre") IsNot DBNull.Value Then Me.nombre = Fila.Item("nombre")
			If Fila.Item("fecha_celebracion") IsNot DBNull.Value Then Me.fecha_celebracion = Date.Parse(CStr(Fila.Item("fecha_celebracion")))

		End Using
	End Sub
	''' <summary>
	''' Copies the three stored columns. EstadoFila is not copied and keeps the new object's
	''' default.
	''' </summary>
	Public Function Clone() As hobbie
		Dim Copia As New hobbie
		Copia.id = Me.id
		Copia.nombre = Me.nombre
		Copia.fecha_celebracion = Me.fecha_celebracion

		Return Copia
	End Function
	''' <summary>
	''' Inserts a row from the arguments rather than from an instance and returns the generated key.
	''' No object's id is updated, so the caller must keep the returned value. The date is sent as
	''' given with MySqlDbType.Date, with no mapping of 1900-01-01 to NULL.
	''' </summary>
	Public Shared Function Insert(ByRef _Conexion As MySqlConnection, ByVal nombre As String, ByVal fecha_celebracion As DateTime, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _Parametro As New MySqlParameter
		Dim Transaccion As MySqlTransaction
		Using Comando As New MySqlCommand

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			' Owns a transaction only when _tran is Nothing; otherwise commit and rollback are
			' left to the caller.
			If _tran Is Nothing Then Transaccion = _Conexion.BeginTransaction() Else Transaccion = _tran
			Comando.Transaction = Transaccion
			Comando.Connection = _Conexion
			Try
				Comando.CommandText = "INSERT INTO hobbie (nombre,fecha_celebracion) VALUES (?nombre,?fecha_celebracion)"

				Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 60).Value = nombre
				Comando.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0).Value = fecha_celebracion

				Comando.ExecuteNonQuery()
				If _tran Is Nothing Then Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return Comando.LastInsertedId()
		End Using

	End Function
	''' <summary>
	''' Rewrites nombre and fecha_celebracion of row id from the arguments. Returns True whenever no
	''' exception occurs, even if no row matched.
	''' </summary>
	Public Shared Function Update(ByRef _Conexion As MySqlConnection, ByVal nombre As String, ByVal fecha_celebracion As DateTime, ByVal id As Integer, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _Parametro As New MySqlParameter
		Dim Transaccion As MySqlTransaction
		Using Comando As New MySqlCommand

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then Transaccion = _Conexion.BeginTransaction() Else Transaccion = _tran
			Comando.Transaction = Transaccion
			Comando.Connection = _Conexion
			Try
				Comando.CommandText = "UPDATE hobbie SET nombre=?nombre,fecha_celebracion=?fecha_celebracion WHERE id=?id"
				Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
				Comando.Parameters.Add("?nombre", MySqlDbType.VarChar, 60).Value = nombre
				Comando.Parameters.Add("?fecha_celebracion", MySqlDbType.Date, 0).Value = fecha_celebracion

				Comando.ExecuteNonQuery()
				If _tran Is Nothing Then Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using

	End Function
	''' <summary>
	''' Unlike Insert and Update, this deletes by the instance's own id, so the object must be
	''' loaded or given its id first.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _Parametro As New MySqlParameter
		Dim Transaccion As MySqlTransaction
		Using Comando As New MySqlCommand

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then Transaccion = _Conexion.BeginTransaction() Else Transaccion = _tran
			Comando.Transaction = Transaccion
			Comando.Connection = _Conexion
			Try
				Comando.CommandText = "DELETE FROM hobbie WHERE id=?id"
				Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
				Comando.ExecuteNonQuery()
				If _tran Is Nothing Then Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			Return True
		End Using

	End Function
#End Region

End Class

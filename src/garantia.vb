' Maps rows of the MySQL garantia table to garantia objects and writes them back. Reads build
' their SELECT from CAMPOS and pass each DataRow through CargarFila, which turns NULL columns into
' sentinel values (0, an empty string or 1900-01-01). Writes turn the date, observaciones and
' linea_factura_id sentinels back into NULL parameters. Each write method opens a closed
' connection and either joins the caller's transaction or opens, commits and rolls back its own.
' Factura_linea loads the related invoice line lazily from linea_factura_id.
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports System.Data
Imports modFunciones
Imports modRecursos

Public Class garantia
#Region "Variables Generales"
	'Campos
	Private _id As Integer = Nothing
	Private _nro_garantia As Integer = Nothing
	Private _fechahora As DateTime = Nothing
	Private _fechafin As DateTime = Nothing
	Private _observaciones As String = Nothing
	Private _linea_factura_id As Integer = Nothing

	''' <summary>
	''' Holds a row-state code as the note describes. Within this class only Clone copies it; no
	''' query or write method reads it.
	''' </summary>
	Private _EstadoFila As Char = Nothing 'I:Insert, U: Update, D: Delete

	''' <summary>
	''' Cache for the related invoice line. It stays Nothing until the Factura_linea getter first
	''' runs.
	''' </summary>
	Private _Factura_linea As factura_linea = Nothing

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
	Public Property nro_garantia() As Integer
		Get
			Return _nro_garantia
		End Get
		Set(ByVal value As Integer)
			_nro_garantia = value
		End Set
	End Property
	Public Property fechahora() As DateTime
		Get
			Return _fechahora
		End Get
		Set(ByVal value As DateTime)
			_fechahora = value
		End Set
	End Property
	Public Property fechafin() As DateTime
		Get
			Return _fechafin
		End Get
		Set(ByVal value As DateTime)
			_fechafin = value
		End Set
	End Property
	Public Property observaciones() As String
		Get
			Return _observaciones
		End Get
		Set(ByVal value As String)
			_observaciones = value
		End Set
	End Property
	Public Property linea_factura_id() As Integer
		Get
			Return _linea_factura_id
		End Get
		Set(ByVal value As Integer)
			_linea_factura_id = value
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
	Public Property Factura_linea() As factura_linea
		Get
			' Loads at most once. After the first read the cached object is returned even if
			' linea_factura_id changes later, unless the setter replaces it.
			If IsNothing(_Factura_linea) = True Then
				_Factura_linea = New factura_linea
				If Me.linea_factura_id > 0 Then
					_Factura_linea.FillByfactura_linea(Me.linea_factura_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Factura_linea
		End Get
		Set(ByVal value As factura_linea)
			_Factura_linea = value
		End Set
	End Property
#End Region

	''' <summary>
	''' Column list with the g alias, used by every SELECT in this class. The DataTable columns come
	''' back without the alias, so CargarFila reads them as id, nro_garantia and so on. A column
	''' added here also needs a line in CargarFila and in each write statement.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return String.Concat(
							   "g.id",
							  ",g.nro_garantia",
							  ",g.fechahora",
							  ",g.fechafin",
							  ",g.observaciones",
							  ",g.linea_factura_id"
							  )
		End Get
	End Property
#Region "Constructores"
	''' <summary>
	''' Starts with the same sentinels that the write methods treat as empty: 0 ids, 1900-01-01 for
	''' both dates and an empty observaciones.
	''' </summary>
	Sub New()
		Me.id = Nothing
		Me.nro_garantia = Nothing
		Me.fechahora = CDate("1900-01-01 00:00:00")
		Me.fechafin = CDate("1900-01-01 00:00:00")
		Me.observaciones = ""
		Me.linea_factura_id = Nothing

	End Sub

#End Region

#Region "Metodos Generador"

	''' <summary>
	''' Returns every garantia row as a new list, in the order the server returns them; an empty
	''' table yields an empty list. The connection is not opened here, since MySqlDataAdapter.Fill
	''' opens and closes a closed connection by itself.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of garantia)
		Using Comando As New MySqlCommand
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter
			Dim Lista As New List(Of garantia)

			Comando.CommandText = "SELECT " + CAMPOS + " FROM garantia g"

			Comando.Connection = _Conexion
			Da = New MySqlDataAdapter(Comando)
			Dt = New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function
	''' <summary>
	''' Works like FillList but keeps only the rows of one invoice line. The vbCrLf keeps the
	''' appended WHERE clause apart from the table alias.
	''' </summary>
	Public Shared Function FillListByFactura_linea(ByVal linea_factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of garantia)
		Using Comando As New MySqlCommand
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter
			Dim Lista As New List(Of garantia)

			Comando.CommandText = "SELECT " + CAMPOS + " FROM garantia g" & vbCrLf
			Comando.Parameters.AddWithValue("?linea_factura_id", linea_factura_id)
			Comando.CommandText += "WHERE linea_factura_id = ?linea_factura_id"

			Comando.Connection = _Conexion
			Da = New MySqlDataAdapter(Comando)
			Dt = New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function
	''' <summary>
	''' Appends one new garantia per row to the list passed in, so any items already in it are kept.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of garantia))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New garantia
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	''' <summary>
	''' Copies one row into O and replaces each NULL column with the constructor's sentinel, so a
	''' later write maps it back to NULL. Dates are read through their string form and Date.Parse.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As garantia)
		If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id") Else O.id = Nothing
		If Fila.Item("nro_garantia") IsNot DBNull.Value Then O.nro_garantia = Fila.Item("nro_garantia") Else O.nro_garantia = Nothing
		If Fila.Item("fechahora") IsNot DBNull.Value Then O.fechahora = Date.Parse(Fila.Item("fechahora").ToString) Else O.fechahora = CDate("1900-01-01 00:00:00")
		If Fila.Item("fechafin") IsNot DBNull.Value Then O.fechafin = Date.Parse(Fila.Item("fechafin").ToString) Else O.fechafin = CDate("1900-01-01 00:00:00")
		If Fila.Item("observaciones") IsNot DBNull.Value Then O.observaciones = Fila.Item("observaciones") Else O.observaciones = ""
		If Fila.Item("linea_factura_id") IsNot DBNull.Value Then O.linea_factura_id = Fila.Item("linea_factura_id") Else O.linea_factura_id = Nothing
	End Sub
	''' <summary>
	''' Loads the row with the given id into this instance. If no row matches, the object keeps its
	''' current values.
	''' </summary>
	Public Sub FillBygarantia(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Comando.CommandText = "SELECT " + CAMPOS + " FROM garantia g WHERE id=?id"

			Comando.Connection = _Conexion
			Comando.Parameters.AddWithValue("id", Id)
			Da = New MySqlDataAdapter(Comando)
			Dt = New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				Call CargarFila(Dt.Rows(0), Me)

			End If
		End Using
	End Sub
	''' <summary>
	''' Copies the stored columns and EstadoFila but not the cached Factura_linea, so the copy loads
	''' its own invoice line on first access.
	''' </summary>
	Public Function Clone() As garantia
		Dim Copia As New garantia
		Copia.id = Me.id
		Copia.nro_garantia = Me.nro_garantia
		Copia.fechahora = Me.fechahora
		Copia.fechafin = Me.fechafin
		Copia.observaciones = Me.observaciones
		Copia.linea_factura_id = Me.linea_factura_id

		Copia.EstadoFila = Me.EstadoFila
		Return Copia
	End Function
	''' <summary>
	''' Inserts this object as a new row, stores the generated key in id and also returns it.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _Parametro As New MySqlParameter
		Dim Transaccion As MySqlTransaction
		Using Comando As New MySqlCommand

			' The write methods open a closed connection but leave it open afterwards; Using
			' disposes only the command.
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			' Without a caller transaction, this method owns one and commits or rolls it back
			' itself. When _tran is passed, committing and rolling back stay with the caller.
			If _tran Is Nothing Then Transaccion = _Conexion.BeginTransaction() Else Transaccion = _tran
			Comando.Transaction = Transaccion
			Comando.Connection = _Conexion
			Try
				Comando.CommandText = "INSERT INTO garantia (nro_garantia,fechahora,fechafin,observaciones,linea_factura_id) VALUES (?nro_garantia,?fechahora,?fechafin,?observaciones,?linea_factura_id)"

				_Parametro = Comando.Parameters.Add("?nro_garantia", MySqlDbType.Int32, 11)
				_Parametro.Value = Me.nro_garantia

				_Parametro = Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				' 1900-01-01 marks an empty date and is stored as NULL, which mirrors what
				' CargarFila produces when it reads a NULL.
				If Me.fechahora = CDate("1900-01-01 00:00:00") Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.fechahora
				_Parametro = Comando.Parameters.Add("?fechafin", MySqlDbType.DateTime, 0)
				If Me.fechafin = CDate("1900-01-01 00:00:00") Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.fechafin
				_Parametro = Comando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
				If Me.observaciones = "" Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.observaciones
				_Parametro = Comando.Parameters.Add("?linea_factura_id", MySqlDbType.UInt32, 10)
				' A linea_factura_id of 0 is written as NULL, while 12 is stored as 12.
				' nro_garantia has no such mapping, so 0 is stored as 0.
				If Me.linea_factura_id = Nothing Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.linea_factura_id

				Comando.ExecuteNonQuery()
				If _tran Is Nothing Then Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Transaccion.Rollback()
				' Rethrows as a plain Exception that carries only the original message.
				Throw New Exception(ex.Message)
			End Try

			'Seteo Identity
			Me.id = Comando.LastInsertedId()
			Return Comando.LastInsertedId()
		End Using

	End Function
	''' <summary>
	''' Writes every column of this object to the row whose key equals id. Returns True whenever no
	''' exception occurs, including when no row has that id.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _Parametro As New MySqlParameter
		Dim Transaccion As MySqlTransaction
		Using Comando As New MySqlCommand

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then Transaccion = _Conexion.BeginTransaction() Else Transaccion = _tran
			Comando.Transaction = Transaccion
			Comando.Connection = _Conexion
			Try
				Comando.CommandText = "UPDATE garantia SET nro_garantia=?nro_garantia,fechahora=?fechahora,fechafin=?fechafin,observaciones=?observaciones,linea_factura_id=?linea_factura_id WHERE id=?id"
				_Parametro = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				_Parametro.Value = Me.id

				_Parametro = Comando.Parameters.Add("?nro_garantia", MySqlDbType.Int32, 11)
				_Parametro.Value = Me.nro_garantia

				_Parametro = Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				If Me.fechahora = CDate("1900-01-01 00:00:00") Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.fechahora
				_Parametro = Comando.Parameters.Add("?fechafin", MySqlDbType.DateTime, 0)
				If Me.fechafin = CDate("1900-01-01 00:00:00") Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.fechafin
				_Parametro = Comando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
				If Me.observaciones = "" Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.observaciones
				_Parametro = Comando.Parameters.Add("?linea_factura_id", MySqlDbType.UInt32, 10)
				If Me.linea_factura_id = Nothing Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.linea_factura_id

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
	''' Inserts or updates in one statement. An id of 0 is sent as NULL. When id matches an existing
	''' key, ON DUPLICATE KEY UPDATE rewrites that row instead of failing; for example, id = 15 with
	''' row 15 present overwrites row 15.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _Parametro As New MySqlParameter
		Dim Transaccion As MySqlTransaction
		Using Comando As New MySqlCommand

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then Transaccion = _Conexion.BeginTransaction() Else Transaccion = _tran
			Comando.Transaction = Transaccion
			Comando.Connection = _Conexion
			Try
				Comando.CommandText = "INSERT INTO garantia (id,nro_garantia,fechahora,fechafin,observaciones,linea_factura_id) VALUES (?id,?nro_garantia,?fechahora,?fechafin,?observaciones,?linea_factura_id)" & vbCrLf &
					" ON DUPLICATE KEY UPDATE nro_garantia=?nro_garantia,fechahora=?fechahora,fechafin=?fechafin,observaciones=?observaciones,linea_factura_id=?linea_factura_id"
				_Parametro = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If Me.id = Nothing Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.id
				_Parametro = Comando.Parameters.Add("?nro_garantia", MySqlDbType.Int32, 11)
				_Parametro.Value = Me.nro_garantia

				_Parametro = Comando.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				If Me.fechahora = CDate("1900-01-01 00:00:00") Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.fechahora
				_Parametro = Comando.Parameters.Add("?fechafin", MySqlDbType.DateTime, 0)
				If Me.fechafin = CDate("1900-01-01 00:00:00") Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.fechafin
				_Parametro = Comando.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
				If Me.observaciones = "" Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.observaciones
				_Parametro = Comando.Parameters.Add("?linea_factura_id", MySqlDbType.UInt32, 10)
				If Me.linea_factura_id = Nothing Then _Parametro.Value = DBNull.Value Else : _Parametro.Value = Me.linea_factura_id

				Comando.ExecuteNonQuery()
				If _tran Is Nothing Then Transaccion.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then Transaccion.Rollback()
				Throw New Exception(ex.Message)
			End Try

			' id is replaced only when the driver reports a positive generated key, so a reported
			' 0 leaves the current id untouched.
			If Comando.LastInsertedId > 0 Then Me.id = Comando.LastInsertedId

			Return Comando.LastInsertedId()
		End Using

	End Function

	''' <summary>
	''' Deletes the row matching id and returns True once the statement runs without error, whether
	''' or not such a row existed.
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
				Comando.CommandText = "DELETE FROM garantia WHERE id=?id"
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

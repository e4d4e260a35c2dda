''' <summary>
''' Maps one row of the prepago_vale_linea table to an object and moves it to and from MySQL. Read
''' paths run a SELECT over the CAMPOS columns, fill a DataTable, and pass each row through
''' CargarFila, which swaps nulls for the same defaults the constructor sets. Write methods open the
''' connection if needed and either run inside the caller's transaction or open and finish their
''' own. The parent prepago_vale is loaded lazily through prepago_vale_id.
''' </summary>
Public Class prepago_vale_linea
	Private _id As Int32
	Public Property id() As Int32
		Get
			Return _id
		End Get
		Set(ByVal value As Int32)
			_id = value
		End Set
	End Property
	Private _nro_comprobante As String
	Public Property nro_comprobante() As String
		Get
			Return _nro_comprobante
		End Get
		Set(ByVal value As String)
			_nro_comprobante = value
		End Set
	End Property
	Private _cuota As Int32
	Public Property cuota() As Int32
		Get
			Return _cuota
		End Get
		Set(ByVal value As Int32)
			_cuota = value
		End Set
	End Property
	Private _importe As Decimal
	Public Property importe() As Decimal
		Get
			Return _importe
		End Get
		Set(ByVal value As Decimal)
			_importe = value
		End Set
	End Property
	Private _vencimiento As Date
	Public Property vencimiento() As Date
		Get
			Return _vencimiento
		End Get
		Set(ByVal value As Date)
			_vencimiento = value
		End Set
	End Property
	Private _cobrado As Boolean
	Public Property cobrado() As Boolean
		Get
			Return _cobrado
		End Get
		Set(ByVal value As Boolean)
			_cobrado = value
		End Set
	End Property
	Private _prepago_vale_id As Int32
	Public Property prepago_vale_id() As Int32
		Get
			Return _prepago_vale_id
		End Get
		Set(ByVal value As Int32)
			_prepago_vale_id = value
		End Set
	End Property
	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal value As Char)
			_EstadoFila = value
		End Set
	End Property

	''' <summary>
	''' Cached parent object. It stays Nothing until the getter first runs or the setter assigns it.
	''' </summary>
	Private _Prepago_vale As prepago_vale
	Public Property Prepago_vale() As prepago_vale
		Get
			' The first read always creates an object, so callers never get Nothing. The parent is
			' only queried when prepago_vale_id is above zero; with id 0 the result is a blank
			' prepago_vale. Once cached, it is not reloaded if prepago_vale_id changes later.
			If _Prepago_vale Is Nothing Then
				_Prepago_vale = New prepago_vale()
				If _prepago_vale_id > 0 Then
					_Prepago_vale.FillByprepago_vale(_prepago_vale_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Prepago_vale
		End Get
		Set(ByVal value As prepago_vale)
			_Prepago_vale = value
		End Set
	End Property

	''' <summary>
	''' Every column name carries the alias p, so any query using CAMPOS must alias the table as p.
	''' CargarFila reads exactly these seven columns, so the two lists must stay in step.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "p.id,p.nro_comprobante,p.cuota,p.importe,p.vencimiento,p.cobrado,p.prepago_vale_id"
		End Get
	End Property


	''' <summary>
	''' These defaults match the ones CargarFila uses for null columns, so an unsaved object and a
	''' row full of nulls look alike. EstadoFila is left at its Char default.
	''' </summary>
	Public Sub New()
		_id = 0
		_nro_comprobante = ""
		_cuota = 0
		_importe = 0
		_vencimiento = CDate("1900-01-01 00:00:00")
		_cobrado = False
		_prepago_vale_id = 0
	End Sub
	''' <summary>
	''' Copies every scalar field, including EstadoFila, but not the cached parent object. The copy
	''' reloads the parent from prepago_vale_id the first time it is read.
	''' </summary>
	Public Function Clone() As prepago_vale_linea
		Dim item As New prepago_vale_linea()
		With item
			.id = _id
			.nro_comprobante = _nro_comprobante
			.cuota = _cuota
			.importe = _importe
			.vencimiento = _vencimiento
			.cobrado = _cobrado
			.prepago_vale_id = _prepago_vale_id
			.EstadoFila = _EstadoFila
		End With
		Return item
	End Function
	''' <summary>
	''' Returns every row of the table without a filter. An empty table gives an empty list, never
	''' Nothing.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of prepago_vale_linea)
		Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
				Dim lista As New List(Of prepago_vale_linea)
		comm.CommandText = "SELECT " & CAMPOS & " FROM prepago_vale_linea p"
		comm.Connection = _Conexion
		Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
		Dim Dt As New DataTable
		Da.Fill(Dt)
		CargarLista(Dt, lista)
		Return lista

			End Using

	End Function
	''' <summary>
	''' Returns the lines whose prepago_vale_id equals the argument. The vbCrLf keeps the FROM and
	''' WHERE parts apart in the final text.
	''' </summary>
	Public Shared Function FillListByPrepago_vale(ByVal prepago_vale_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of prepago_vale_linea)
		Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
				Dim lista As New List(Of prepago_vale_linea)
		comm.CommandText = "SELECT " & CAMPOS & " FROM prepago_vale_linea p" & vbCrLf
		comm.CommandText += "WHERE prepago_vale_id = ?prepago_vale_id"
		comm.Parameters.AddWithValue("?prepago_vale_id", prepago_vale_id)
		comm.Connection = _Conexion
		Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
		Dim Dt As New DataTable
		Da.Fill(Dt)
		CargarLista(Dt, lista)
		Return lista

			End Using

	End Function
	''' <summary>
	''' Appends to the list it is given rather than replacing it. The row-count check only skips the
	''' loop, so zero rows leave the list unchanged.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, byRef Lista As List(Of prepago_vale_linea))
		If Dt.Rows.Count > 0 Then
			For Each _Fila As DataRow In Dt.Rows
				Dim O As New prepago_vale_linea()
				CargarFila(_Fila, O)
				Lista.Add(O)
			Next

		End If
	End Sub
	''' <summary>
	''' Each column falls back to a default when it is DBNull: 0, an empty string, False, or the
	''' 1900-01-01 date. For example, a row with cobrado null and importe 150.50 yields cobrado
	''' False and importe 150.50.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As prepago_vale_linea)
		'id
		If Fila("id") IsNot DBNull.Value Then
			O.id = CInt(Fila("id"))
		Else
			O.id = 0
		End If
		'nro_comprobante
		If Fila("nro_comprobante") IsNot DBNull.Value Then
			O.nro_comprobante = CStr(Fila("nro_comprobante"))
		Else
			O.nro_comprobante = ""
		End If
		'cuota
		If Fila("cuota") IsNot DBNull.Value Then
			O.cuota = CInt(Fila("cuota"))
		Else
			O.cuota = 0
		End If
		'importe
		If Fila("importe") IsNot DBNull.Value Then
			O.importe = CDec(Fila("importe"))
		Else
			O.importe = 0
		End If
		'vencimiento
		If Fila("vencimiento") IsNot DBNull.Value Then
			' The date is converted through its text form instead of being cast directly.
			O.vencimiento = Date.Parse(Fila("vencimiento").ToString)
		Else
			O.vencimiento = CDate("1900-01-01 00:00:00")
		End If
		'cobrado
		If Fila("cobrado") IsNot DBNull.Value Then
			O.cobrado = CBool(Fila("cobrado"))
		Else
			O.cobrado = False
		End If
		'prepago_vale_id
		If Fila("prepago_vale_id") IsNot DBNull.Value Then
			O.prepago_vale_id = CInt(Fila("prepago_vale_id"))
		Else
			O.prepago_vale_id = 0
		End If

 
	End Sub
	''' <summary>
	''' Loads one row by id into this instance. If no row matches, the current field values are left
	''' as they were.
	''' </summary>
	Public Sub FillByprepago_vale_linea(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
		Using comm As MySql.Data.MySqlClient.MySqlCommand = New MySql.Data.MySqlClient.MySqlCommand()
		comm.CommandText = "SELECT " & CAMPOS & " FROM prepago_vale_linea p WHERE id=?id"
		comm.Connection = _Conexion
		comm.Parameters.AddWithValue("id", Id)
		Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(comm)
		Dim Dt As New DataTable
		Da.Fill(Dt)
		If Dt.Rows.Count > 0 Then
			CargarFila(Dt.Rows(0), Me)
		End If

			End Using

	End Sub
	''' <summary>
	''' Inserts a new row and returns its generated id. The id column is left out of the INSERT so
	''' the database assigns it.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
		Dim par As New MySql.Data.MySqlClient.MySqlParameter
		Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
			Dim mytran As MySql.Data.MySqlClient.MySqlTransaction
			' Opens a closed connection but never closes it, so the caller keeps ownership of the
			' connection.
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			' With no transaction passed in, the method begins, commits and rolls back its own.
			' With one passed in, committing or rolling back is left entirely to the caller.
			If _tran Is Nothing Then
				mytran = _Conexion.BeginTransaction()
			Else
				mytran = _tran
			End If
			Comm.Transaction = mytran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "INSERT INTO prepago_vale_linea (nro_comprobante,cuota,importe,vencimiento,cobrado,prepago_vale_id) VALUES (?nro_comprobante,?cuota,?importe,?vencimiento,?cobrado,?prepago_vale_id)"

				Comm.Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20).Value = _nro_comprobante
				Comm.Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.Int16, 4).Value = _cuota
				Comm.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = _importe
				Comm.Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = _vencimiento
				Comm.Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = _cobrado
				Comm.Parameters.Add("?prepago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = _prepago_vale_id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					mytran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					mytran.Rollback()
				End If
				' Rethrows a new exception that keeps only the original message. The original
				' exception type and stack trace are lost to the caller.
				Throw New Exception(ex.Message)
			End Try
			' The new key is written back into id as well as returned, so a following Update or
			' Delete on this instance targets the inserted row.
			Me.id = CInt(Comm.LastInsertedId)
			Return CInt(Comm.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' Writes every field to the row whose id equals this instance's id.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim par As New MySql.Data.MySqlClient.MySqlParameter
		Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
			Dim mytran As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				mytran = _Conexion.BeginTransaction()
			Else
				mytran = _tran
			End If
			Comm.Transaction = mytran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "UPDATE prepago_vale_linea SET nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,cobrado=?cobrado,prepago_vale_id=?prepago_vale_id WHERE id=?id"
					Comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = _id
				Comm.Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20).Value = _nro_comprobante
				Comm.Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.Int16, 4).Value = _cuota
				Comm.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9).Value = _importe
				Comm.Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date, 0).Value = _vencimiento
				Comm.Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = _cobrado
				Comm.Parameters.Add("?prepago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = _prepago_vale_id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					mytran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					mytran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' Returns True whenever no exception occurs, even if no row matched the id.
			Return True
		End Using
	End Function

	''' <summary>
	''' Inserts or updates in one statement. When the id already exists, ON DUPLICATE KEY UPDATE
	''' rewrites that row's other columns instead of failing.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
		Dim par As New MySql.Data.MySqlClient.MySqlParameter
		Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
			Dim mytran As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				mytran = _Conexion.BeginTransaction()
			Else
				mytran = _tran
			End If
			Comm.Transaction = mytran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "INSERT INTO prepago_vale_linea (id,nro_comprobante,cuota,importe,vencimiento,cobrado,prepago_vale_id) VALUES (?id,?nro_comprobante,?cuota,?importe,?vencimiento,?cobrado,?prepago_vale_id)" & vbCrLf
 Comm.CommandText += " ON DUPLICATE KEY UPDATE nro_comprobante=?nro_comprobante,cuota=?cuota,importe=?importe,vencimiento=?vencimiento,cobrado=?cobrado,prepago_vale_id=?prepago_vale_id"
				par = Comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
				' An id of 0 is sent as NULL rather than 0, so a new object is inserted as a new
				' row instead of being stored with key 0.
				If _id = 0 Then
					par.Value = DBNull.Value
				Else
					par.Value = _id
				End If
 							par = Comm.Parameters.Add("?nro_comprobante", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20)
				par.Value = _nro_comprobante
				par = Comm.Parameters.Add("?cuota", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
				par.Value = _cuota
				par = Comm.Parameters.Add("?importe", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
				par.Value = _importe
				par = Comm.Parameters.Add("?vencimiento", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
				par.Value = _vencimiento
				par = Comm.Parameters.Add("?cobrado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
				par.Value = _cobrado
				par = Comm.Parameters.Add("?prepago_vale_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
				par.Value = _prepago_vale_id
 			Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					mytran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					mytran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' The id is replaced only when the command reports an inserted id above zero. For
			' example, with _id 0 and a new row given key 57, id becomes 57 and 57 is returned.
			' When no inserted id is reported, the current id is returned unchanged.
			If Comm.LastInsertedId > 0 Then
				id = CInt(Comm.LastInsertedId)
			End If
			Return id
		End Using
	End Function

	''' <summary>
	''' Deletes the row matching this instance's id. The object keeps its id and field values
	''' afterwards.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
		Dim par As New MySql.Data.MySqlClient.MySqlParameter
		Using Comm As New MySql.Data.MySqlClient.MySqlCommand()
			Dim mytran As MySql.Data.MySqlClient.MySqlTransaction
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				mytran = _Conexion.BeginTransaction()
			Else
				mytran = _tran
			End If
			Comm.Transaction = mytran
			Comm.Connection = _Conexion
			Try
				Comm.CommandText = "DELETE FROM prepago_vale_linea WHERE id=?id"
					Comm.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = _id
				Comm.ExecuteNonQuery()
				If _tran Is Nothing Then
					mytran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					mytran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' Returns True whether or not any row was actually removed.
			Return True
		End Using
	End Function

End Class

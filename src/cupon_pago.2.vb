' Maps rows of the MySQL cupon_pago table to objects and writes them back. The static list loaders
' and the instance loader all select the CAMPOS columns and pass each row to CargarFila, which
' turns database NULLs into defaults. Insert, Update, InsertUpdate and Delete each open a closed
' connection. Each runs inside the caller's transaction when one is passed, or else in its own
' transaction, which it commits or rolls back. The Factura, Proceso and Cupon properties load
' their related objects lazily through the session connection, the first time they are read.
Option Strict Off
Imports MySql.Data.MySqlClient

Public Class cupon_pago
	Private _id As Integer
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal value As Integer)
			_id = value
		End Set
	End Property

	Private _fecha_pago As Date
	Public Property fecha_pago() As Date
		Get
			Return _fecha_pago
		End Get
		Set(ByVal value As Date)
			_fecha_pago = value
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

	Private _importe As Decimal
	Public Property importe() As Decimal
		Get
			Return _importe
		End Get
		Set(ByVal value As Decimal)
			_importe = value
		End Set
	End Property

	Private _controlsum As String
	Public Property controlsum() As String
		Get
			Return _controlsum
		End Get
		Set(ByVal value As String)
			_controlsum = value
		End Set
	End Property

	Private _cupon_id As Integer
	Public Property cupon_id() As Integer
		Get
			Return _cupon_id
		End Get
		Set(ByVal value As Integer)
			_cupon_id = value
		End Set
	End Property

	Private _factura_id As Integer
	Public Property factura_id() As Integer
		Get
			Return _factura_id
		End Get
		Set(ByVal value As Integer)
			_factura_id = value
		End Set
	End Property

	Private _proceso_id As Integer
	Public Property proceso_id() As Integer
		Get
			Return _proceso_id
		End Get
		Set(ByVal value As Integer)
			_proceso_id = value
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
	''' Cached related invoice; Nothing until the Factura getter first runs or a caller assigns it.
	''' </summary>
	Private _Factura As factura
	Public Property Factura() As factura
		Get
			' The first read builds an empty factura and fills it only when factura_id is
			' positive. Later reads return the cached object, so changing factura_id afterwards
			' does not reload it unless Nothing is assigned first.
			If _Factura Is Nothing Then
				_Factura = New factura
				If _factura_id > 0 Then
					_Factura.FillByfactura(_factura_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Factura
		End Get
		Set(ByVal value As factura)
			_Factura = value
		End Set
	End Property

	Private _Proceso As proceso
	Public Property Proceso() As proceso
		Get
			' Same lazy pattern as Factura: an empty proceso for proceso_id 0, otherwise loaded
			' once and then cached.
			If _Proceso Is Nothing Then
				_Proceso = New proceso
				If _proceso_id > 0 Then
					_Proceso.FillByproceso(_proceso_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Proceso
		End Get
		Set(ByVal value As proceso)
			_Proceso = value
		End Set
	End Property

	Private _Cupon As cupon
	Public Property Cupon() As cupon
		Get
			' Same lazy pattern for the coupon. vCliente and vCodigo read through this getter, so
			' their first use may query the database.
			If _Cupon Is Nothing Then
				_Cupon = New cupon
				If _cupon_id > 0 Then
					_Cupon.FillBycupon(_cupon_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Cupon
		End Get
		Set(ByVal value As cupon)
			_Cupon = value
		End Set
	End Property
	''' <summary>
	''' Column list with the table alias c, shared by every SELECT here. CargarFila reads the result
	''' columns by their bare names, so a column added here must also be read there.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "c.id," &
			"c.fecha_pago," &
			"c.fechahora," &
			"c.importe," &
			"c.controlsum," &
			"c.cupon_id," &
			"c.factura_id," &
			"c.proceso_id"
		End Get
	End Property

	''' <summary>
	''' Option Strict Off lets the string literals below convert implicitly to Date. The 1900-01-01
	''' value serves as the "no date" default, and the same value is used when a row holds NULL.
	''' EstadoFila keeps its Char default.
	''' </summary>
	Public Sub New()
		id = 0
		fecha_pago = "1900-01-01 00:00:00"
		fechahora = "1900-01-01 00:00:00"
		importe = 0
		controlsum = ""
		cupon_id = 0
		factura_id = 0
		proceso_id = 0
	End Sub

	''' <summary>
	''' Loads every row of the table without a filter. With no rows, it returns an empty list rather
	''' than Nothing.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
		Using Comm As New MySqlCommand
			Dim Lista As New List(Of cupon_pago)
			With Comm
				.CommandText = "SELECT " & CAMPOS &
					" FROM cupon_pago c"
				.Connection = _Conexion
				Dim DaObj As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				DaObj.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	''' <summary>
	''' Returns the payments whose factura_id equals the argument. The value is sent as a bound
	''' parameter, not concatenated into the SQL. Passing 0 does not match rows whose factura_id is
	''' NULL.
	''' </summary>
	Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
		Using Comm As New MySqlCommand
			Dim Lista As New List(Of cupon_pago)
			With Comm
				.CommandText = "SELECT " & CAMPOS &
					" FROM cupon_pago c" & vbNewLine
				.CommandText &= "WHERE factura_id = ?factura_id"
				.Parameters.AddWithValue("?factura_id", factura_id)
				.Connection = _Conexion
				Dim DaObj As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				DaObj.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	''' <summary>
	''' Same as FillListByFactura, filtered on proceso_id.
	''' </summary>
	Public Shared Function FillListByProceso(ByVal proceso_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
		Using Comm As New MySqlCommand
			Dim Lista As New List(Of cupon_pago)
			With Comm
				.CommandText = "SELECT " & CAMPOS &
					" FROM cupon_pago c" & vbNewLine
				.CommandText &= "WHERE proceso_id = ?proceso_id"
				.Parameters.AddWithValue("?proceso_id", proceso_id)
				.Connection = _Conexion
				Dim DaObj As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				DaObj.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	''' <summary>
	''' Same as FillListByFactura, filtered on cupon_id.
	''' </summary>
	Public Shared Function FillListByCupon(ByVal cupon_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of cupon_pago)
		Using Comm As New MySqlCommand
			Dim Lista As New List(Of cupon_pago)
			With Comm
				.CommandText = "SELECT " & CAMPOS &
					" FROM cupon_pago c" & vbNewLine
				.CommandText &= "WHERE cupon_id = ?cupon_id"
				.Parameters.AddWithValue("?cupon_id", cupon_id)
				.Connection = _Conexion
				Dim DaObj As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				DaObj.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function


	''' <summary>
	''' Shared by all the list loaders: it creates a fresh object per row and appends it in the
	''' order the query returned. Lista is filled in place, so the caller's list receives the items.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cupon_pago))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New cupon_pago
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' Copies one row into O field by field. A NULL integer or decimal becomes Nothing, which for
	''' these value types is 0. A NULL date becomes the 1900-01-01 default, and a NULL controlsum
	''' becomes an empty string. The related-object caches are not touched here.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cupon_pago)
		If Fila.Item("id") IsNot DBNull.Value Then
			O.id = Fila.Item("id")
		Else
			O.id = Nothing
		End If
		If Fila.Item("fecha_pago") IsNot DBNull.Value Then
			' The date goes through its text form and Date.Parse, so the round trip depends on the
			' current culture's date format.
			O.fecha_pago = Date.Parse(Fila.Item("fecha_pago").ToString)
		Else
			O.fecha_pago = "1900-01-01 00:00:00"
		End If
		If Fila.Item("fechahora") IsNot DBNull.Value Then
			O.fechahora = Date.Parse(Fila.Item("fechahora").ToString)
		Else
			O.fechahora = "1900-01-01 00:00:00"
		End If
		If Fila.Item("importe") IsNot DBNull.Value Then
			O.importe = Fila.Item("importe")
		Else
			O.importe = Nothing
		End If
		If Fila.Item("controlsum") IsNot DBNull.Value Then
			O.controlsum = Fila.Item("controlsum")
		Else
			O.controlsum = ""
		End If
		If Fila.Item("cupon_id") IsNot DBNull.Value Then
			O.cupon_id = Fila.Item("cupon_id")
		Else
			O.cupon_id = Nothing
		End If
		If Fila.Item("factura_id") IsNot DBNull.Value Then
			O.factura_id = Fila.Item("factura_id")
		Else
			O.factura_id = Nothing
		End If
		If Fila.Item("proceso_id") IsNot DBNull.Value Then
			O.proceso_id = Fila.Item("proceso_id")
		Else
			O.proceso_id = Nothing
		End If

	End Sub

	''' <summary>
	''' Fills this instance from the row with the given id. If no row matches, every field keeps its
	''' previous value and no error is raised.
	''' </summary>
	Public Sub FillBycupon_pago(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comm As New MySqlCommand
			With Comm
				.CommandText = "SELECT " & CAMPOS &
					" FROM cupon_pago c WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim DaObj As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				DaObj.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows.Item(0), Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' Copies the scalar fields and EstadoFila but not the cached Factura, Proceso or Cupon. The
	''' copy loads its own related objects lazily on first access.
	''' </summary>
	Public Function Clone() As cupon_pago
		Dim O As New cupon_pago
		With O
			.id = id
			.fecha_pago = fecha_pago
			.fechahora = fechahora
			.importe = importe
			.controlsum = controlsum
			.cupon_id = cupon_id
			.factura_id = factura_id
			.proceso_id = proceso_id
			.EstadoFila = EstadoFila
		End With
		Return O
	End Function
	''' <summary>
	''' Inserts a new row, letting the database assign id, then stores LastInsertedId in id and
	''' returns it. When _tran is Nothing the method commits or rolls back its own transaction. With
	''' a caller's transaction, committing or rolling back is left to the caller.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim P As New MySqlParameter
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand

		If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
		If _tran Is Nothing Then
			Tran = _Conexion.BeginTransaction
		Else
			Tran = _tran
		End If
		With Comm
			.Transaction = Tran
			.Connection = _Conexion
			Try
				.CommandText = "INSERT INTO cupon_pago (fecha_pago,fechahora,importe,controlsum,cupon_id,factura_id,proceso_id)" &
					" VALUES (?fecha_pago,?fechahora,?importe,?controlsum,?cupon_id,?factura_id,?proceso_id)"
				P = .Parameters.Add("?fecha_pago", MySqlDbType.Date, 0)
				P.Value = fecha_pago
				P = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				P.Value = fechahora
				P = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				P.Value = importe
				P = .Parameters.Add("?controlsum", MySqlDbType.String, 60)
				P.Value = controlsum
				P = .Parameters.Add("?cupon_id", MySqlDbType.Int32, 10)
				P.Value = cupon_id
				P = .Parameters.Add("?factura_id", MySqlDbType.Int32, 10)
				' Nothing compared with an Integer means 0, so a factura_id of 0 is stored as
				' NULL. The same mapping applies to proceso_id below. cupon_id has no such mapping
				' and is written as 0.
				If factura_id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = factura_id
				End If
				P = .Parameters.Add("?proceso_id", MySqlDbType.Int32, 10)
				If proceso_id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = proceso_id
				End If
				.ExecuteNonQuery()
				If _tran Is Nothing Then
					Tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					Tran.Rollback()
				End If
				' The rethrown exception carries only the original message, not its type or inner
				' exception.
				Throw New Exception(ex.Message)
			End Try
			Me.id = .LastInsertedId
			Return .LastInsertedId

		End With
		End Using
	End Function

	''' <summary>
	''' Writes every column except cupon_id to the row matching id. The ?cupon_id parameter is bound
	''' but does not appear in the SET list, so the stored cupon_id stays as it was. The method
	''' returns True whenever no exception occurs, even if no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim P As New MySqlParameter
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
		If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
		If _tran Is Nothing Then
			Tran = _Conexion.BeginTransaction
		Else
			Tran = _tran
		End If
		With Comm
			.Transaction = Tran
			.Connection = _Conexion
			Try
				.CommandText = "UPDATE cupon_pago SET " &
					"fecha_pago=?fecha_pago," &
					"fechahora=?fechahora," &
					"importe=?importe," &
					"controlsum=?controlsum," &
					"factura_id=?factura_id," &
					"proceso_id=?proceso_id" &
					" WHERE id=?id"
				P = .Parameters.Add("?id", MySqlDbType.Int32, 10)
				P.Value = id
				P = .Parameters.Add("?fecha_pago", MySqlDbType.Date, 0)
				P.Value = fecha_pago
				P = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				P.Value = fechahora
				P = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				P.Value = importe
				P = .Parameters.Add("?controlsum", MySqlDbType.String, 60)
				P.Value = controlsum
				P = .Parameters.Add("?cupon_id", MySqlDbType.Int32, 10)
				P.Value = cupon_id
				P = .Parameters.Add("?factura_id", MySqlDbType.Int32, 10)
				If factura_id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = factura_id
				End If
				P = .Parameters.Add("?proceso_id", MySqlDbType.Int32, 10)
				If proceso_id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = proceso_id
				End If
				.ExecuteNonQuery()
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
		End With
		End Using
	End Function


	''' <summary>
	''' Inserts, or updates when the key already exists. An id of 0 is sent as NULL, so the database
	''' assigns a new key. A positive id that already exists turns the statement into an update of
	''' that row, with cupon_id left unchanged.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim P As New MySqlParameter
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
		If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
		If _tran Is Nothing Then
			Tran = _Conexion.BeginTransaction
		Else
			Tran = _tran
		End If
		With Comm
			.Transaction = Tran
			.Connection = _Conexion
			Try
				.CommandText = "INSERT INTO cupon_pago (id,fecha_pago,fechahora,importe,controlsum,cupon_id,factura_id,proceso_id)" &
					" VALUES (?id,?fecha_pago,?fechahora,?importe,?controlsum,?cupon_id,?factura_id,?proceso_id)" & vbNewLine &
					" ON DUPLICATE KEY UPDATE " &
					"fecha_pago=?fecha_pago," &
					"fechahora=?fechahora," &
					"importe=?importe," &
					"controlsum=?controlsum," &
					"factura_id=?factura_id," &
					"proceso_id=?proceso_id"
				P = .Parameters.Add("?id", MySqlDbType.Int32, 10)
				If id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = id
				End If
				P = .Parameters.Add("?fecha_pago", MySqlDbType.Date, 0)
				P.Value = fecha_pago
				P = .Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
				P.Value = fechahora
				P = .Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				P.Value = importe
				P = .Parameters.Add("?controlsum", MySqlDbType.String, 60)
				P.Value = controlsum
				P = .Parameters.Add("?cupon_id", MySqlDbType.Int32, 10)
				P.Value = cupon_id
				P = .Parameters.Add("?factura_id", MySqlDbType.Int32, 10)
				If factura_id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = factura_id
				End If
				P = .Parameters.Add("?proceso_id", MySqlDbType.Int32, 10)
				If proceso_id = Nothing Then
					P.Value = DBNull.Value
				Else
					P.Value = proceso_id
				End If
				.ExecuteNonQuery()
				If _tran Is Nothing Then
					Tran.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					Tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' id is overwritten only when the driver reports a positive LastInsertedId. Otherwise
			' the current id is kept, but the raw LastInsertedId is still returned.
			If .LastInsertedId > 0 Then
				Me.id = .LastInsertedId
			End If
			Return .LastInsertedId
		End With
		End Using
	End Function

	''' <summary>
	''' Removes the row whose key equals the current id, using the same own-or-caller transaction
	''' handling as Insert. It returns True whenever no exception occurs.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim P As New MySqlParameter
		Dim Tran As MySqlTransaction
		Using Comm As New MySqlCommand
		If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
		If _tran Is Nothing Then
			Tran = _Conexion.BeginTransaction
		Else
			Tran = _tran
		End If
		With Comm
			.Transaction = Tran
			.Connection = _Conexion
			Try
				.CommandText = "DELETE FROM cupon_pago WHERE id=?id"
				P = .Parameters.Add("?id", MySqlDbType.Int32, 10)
				P.Value = id
				P = .Parameters.Add("?cupon_id", MySqlDbType.Int32, 10)
				P.Value = cupon_id
				.ExecuteNonQuery()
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
		End With
		End Using
	End Function

	''' <summary>
	''' Walks from the coupon to its contract and then to its client. The first read can trigger a
	''' lazy database load through Cupon.
	''' </summary>
	Public ReadOnly Property vCliente() As String
		Get
			Return Cupon.Contrato.Cliente.vAyN
		End Get
	End Property

	Public ReadOnly Property vCodigo() As String
		Get
			Return Cupon.codigo
		End Get
	End Property

	''' <summary>
	''' Uses no instance state, so it can be called on any instance. "PENDIENTES" in any letter case
	''' selects payments without an invoice; any other value selects invoiced ones. A Nothing value
	''' for mostrar throws when ToUpper is called.
	''' </summary>
	Public Function FillListByFilter(ByRef _Conexion As MySqlConnection, ByVal desde As Date, ByVal hasta As Date, ByVal mostrar As String) As List(Of cupon_pago)
		Using Comm As New MySqlCommand
			Dim Lista As New List(Of cupon_pago)
			With Comm
				.CommandText = "SELECT " & CAMPOS & " FROM cupon_pago c "
				If mostrar.ToUpper = "PENDIENTES" Then
					.CommandText &= "WHERE ISNULL(c.factura_id) "
				Else
					.CommandText &= "WHERE NOT ISNULL(c.factura_id) "
				End If
				' Both bounds compare the date part of fecha_pago and are inclusive. Only desde is
				' reduced to its date part before binding; hasta is sent as given.
				.CommandText &= "AND DATE(c.fecha_pago) >= ?desde "
				.Parameters.AddWithValue("?desde", desde.Date)
				.CommandText &= "AND DATE(c.fecha_pago) <= ?hasta "
				.Parameters.AddWithValue("?hasta", hasta)
				.Connection = _Conexion
				Dim DaObj As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable
				DaObj.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

End Class

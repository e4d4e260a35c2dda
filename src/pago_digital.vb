' Maps rows of the pago_digital table to objects and writes them back with MySQL commands. The
' read methods select the CAMPOS columns into a DataTable, and CargarFila turns database NULLs
' into the same defaults the constructor sets: 0, empty string and 1900-01-01. The write methods
' turn those defaults back into NULL for every column except pago_id and cuenta_digital_id.
' Insert, Update, InsertUpdate and Delete open a closed connection, then either join the caller's
' transaction or start, commit and roll back their own. Cuenta_digital and Pago load their related
' records lazily, on first read, through the session connection.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class pago_digital
	Public Property pago_id As Integer
	Public Property cuenta_digital_id As Integer
	Public Property nro_cupon As String
	Public Property cheksum As String
	Public Property fecha_pago As DateTime
	Public Property importe_bruto As Decimal
	Public Property importe_comision As Decimal
	Private _json As String
	''' <summary>
	''' Nothing here reads this row state except Clone, which copies it, and no query loads or saves
	''' it.
	''' </summary>
	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal _Nvalor As Char)
			_EstadoFila = _Nvalor
		End Set
	End Property
	'Clases Hijas
	Public Property json As String
		Get
			Return _json
		End Get
		Set(value As String)
			_json = value
		End Set
	End Property
	Private _Cuenta_digital As cuenta_digital
	Public Property Cuenta_digital() As cuenta_digital
		Get
			' The related record is loaded only once. The first read creates an empty
			' cuenta_digital and fills it only when cuenta_digital_id is positive. Changing
			' cuenta_digital_id later does not reload it unless the property is first set to
			' Nothing.
			If _Cuenta_digital Is Nothing Then
				_Cuenta_digital = New cuenta_digital
				If _cuenta_digital_id > 0 Then
					_Cuenta_digital.FillBycuenta_digital(_cuenta_digital_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Cuenta_digital
		End Get
		Set(ByVal _Nvalor As cuenta_digital)
			_Cuenta_digital = _Nvalor
		End Set
	End Property
	Private _Pago As pago
	Public Property Pago() As pago
		Get
			' Works the same way as Cuenta_digital. A pago_id of 0 or less yields an empty,
			' unfilled pago, and later changes to pago_id are ignored until the property is set to
			' Nothing.
			If _Pago Is Nothing Then
				_Pago = New pago
				If _pago_id > 0 Then
					_Pago.FillBypago(_pago_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Pago
		End Get
		Set(ByVal _Nvalor As pago)
			_Pago = _Nvalor
		End Set
	End Property
	''' <summary>
	''' Every column is prefixed with the alias p, so each query that uses this list must alias
	''' pago_digital as p. CargarFila reads the columns by name, so their order does not matter.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "p.pago_id,p.cuenta_digital_id,p.nro_cupon,p.cheksum,p.fecha_pago,p.importe_bruto,p.importe_comision,p.json"
		End Get
	End Property
	''' <summary>
	''' These defaults act as "no value" markers. CargarFila sets them for NULL columns, and the
	''' write methods send them as NULL.
	''' </summary>
	Public Sub New()
		pago_id = 0
		cuenta_digital_id = 0
		nro_cupon = ""
		cheksum = ""
		fecha_pago = CDate("1900-01-01 00:00:00")
		importe_bruto = 0
		importe_comision = 0
		json = ""
	End Sub
	''' <summary>
	''' Copies only the column values and EstadoFila. The cached Cuenta_digital, the cached Pago and
	''' vRegistrado are not copied, so the clone reloads the related records when first read and
	''' starts with vRegistrado False.
	''' </summary>
	Public Function Clone() As pago_digital
		Dim rec As New pago_digital
		rec.pago_id = Me.pago_id
		rec.cuenta_digital_id = Me.cuenta_digital_id
		rec.nro_cupon = Me.nro_cupon
		rec.cheksum = Me.cheksum
		rec.fecha_pago = Me.fecha_pago
		rec.importe_bruto = Me.importe_bruto
		rec.importe_comision = Me.importe_comision
		rec.json = Me.json
		rec.EstadoFila = Me.EstadoFila
		Return rec
	End Function
	''' <summary>
	''' Loads every row with no filter. DataAdapter.Fill opens a closed connection itself and closes
	''' it again afterwards.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
		Using cmd As New MySqlCommand
			Dim lst As List(Of pago_digital) = New List(Of pago_digital)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p"
			cmd.Connection = _Conexion
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			CargarLista(Dt, lst)
			Return lst
		End Using
	End Function
	''' <summary>
	''' Returns an empty list when no row has this cuenta_digital_id.
	''' </summary>
	Public Shared Function FillListByCuenta_digital(ByVal cuenta_digital_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
		Using cmd As New MySqlCommand
			Dim lst As List(Of pago_digital) = New List(Of pago_digital)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p" + vbCrLf
			cmd.CommandText += "WHERE cuenta_digital_id = ?cuenta_digital_id"
			cmd.Parameters.AddWithValue("?cuenta_digital_id", cuenta_digital_id)
			cmd.Connection = _Conexion
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			CargarLista(Dt, lst)
			Return lst
		End Using
	End Function
	''' <summary>
	''' Returns every row for the payment, possibly one per digital account, or an empty list when
	''' none match.
	''' </summary>
	Public Shared Function FillListByPago(ByVal pago_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
		Using cmd As New MySqlCommand
			Dim lst As List(Of pago_digital) = New List(Of pago_digital)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p" + vbCrLf
			cmd.CommandText += "WHERE pago_id = ?pago_id"
			cmd.Parameters.AddWithValue("?pago_id", pago_id)
			cmd.Connection = _Conexion
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			CargarLista(Dt, lst)
			Return lst
		End Using
	End Function
	''' <summary>
	''' Appends to Lista and never clears it. The Count check only skips the loop when the table is
	''' empty.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of pago_digital))
		If Dt.Rows.Count > 0 Then
			For Each oRow As DataRow In Dt.Rows
				Dim o As New pago_digital
				CargarFila(oRow, o)
				Lista.Add(o)
			Next
		End If
	End Sub
	''' <summary>
	''' Each column is checked for DBNull before it is assigned, and a NULL maps to the constructor
	''' default. For example, a NULL importe_bruto loads as 0, and Insert or Update later sends it
	''' as NULL again.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As pago_digital)
		If Fila("pago_id") IsNot DBNull.Value Then
			O.pago_id = Fila("pago_id")
		Else
			O.pago_id = 0
		End If
		If Fila("cuenta_digital_id") IsNot DBNull.Value Then
			O.cuenta_digital_id = Fila("cuenta_digital_id")
		Else
			O.cuenta_digital_id = 0
		End If
		If Fila("nro_cupon") IsNot DBNull.Value Then
			O.nro_cupon = Fila("nro_cupon")
		Else
			O.nro_cupon = ""
		End If
		If Fila("cheksum") IsNot DBNull.Value Then
			O.cheksum = Fila("cheksum")
		Else
			O.cheksum = ""
		End If
		If Fila("fecha_pago") IsNot DBNull.Value Then
			' The value is converted through its text form, so that text must parse as a date
			' under the current culture.
			O.fecha_pago = Date.Parse(Fila("fecha_pago").ToString)
		Else
			O.fecha_pago = CDate("1900-01-01 00:00:00")
		End If
		If Fila("importe_bruto") IsNot DBNull.Value Then
			O.importe_bruto = Fila("importe_bruto")
		Else
			O.importe_bruto = 0
		End If
		If Fila("importe_comision") IsNot DBNull.Value Then
			O.importe_comision = Fila("importe_comision")
		Else
			O.importe_comision = 0
		End If
		If Fila("json") IsNot DBNull.Value Then
			O.json = Fila("json")
		Else
			O.json = ""
		End If
	End Sub

	''' <summary>
	''' Fills the current object from the first matching row. When nothing matches, the object keeps
	''' its previous values.
	''' </summary>
	Public Sub FillPagoDigitalByPagoID(ByVal PagoId As Integer, ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p WHERE pago_id=?pago_id LIMIT 1"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("pago_id", PagoId)
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Runs the same filter as FillListByPago and uses no instance state.
	''' </summary>
	Public Function FillListByPagoID(ByVal PagoId As Integer, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
		Using cmd As New MySqlCommand
			Dim lst As List(Of pago_digital) = New List(Of pago_digital)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p WHERE pago_id=?pago_id "
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("pago_id", PagoId)
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarLista(Dt, lst)
			End If
			Return lst
		End Using
	End Function

	''' <summary>
	''' Loads by the pair pago_id plus cuenta_digital_id, the same pair that Update and Delete match
	''' on.
	''' </summary>
	Public Sub FillBypago_digital(ByVal PagoId As Integer, ByVal CuentaDigitalID As Integer, ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p WHERE pago_id=?pago_id AND cuenta_digital_id=?cuenta_digital_id LIMIT 1"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("pago_id", PagoId)
			cmd.Parameters.AddWithValue("cuenta_digital_id", CuentaDigitalID)
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using
	End Sub

	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Using cmd As New MySqlCommand
			Dim P As New MySqlParameter
			Dim t As MySqlTransaction

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			' With a caller transaction, commit and rollback are left to the caller. Otherwise
			' this method owns a new transaction and ends it itself.
			If _tran Is Nothing Then t = _Conexion.BeginTransaction() Else t = _tran
			cmd.Transaction = t
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO pago_digital (pago_id,cuenta_digital_id,nro_cupon,cheksum,fecha_pago,importe_bruto,importe_comision,json) VALUES (?pago_id,?cuenta_digital_id,?nro_cupon,?cheksum,?fecha_pago,?importe_bruto,?importe_comision,?json)"
				' Both key columns are sent as they are, even when they are 0.
				P = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : P.Value = pago_id
				P = cmd.Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt32, 10) : P.Value = cuenta_digital_id
				P = cmd.Parameters.Add("?nro_cupon", MySqlDbType.VarChar, 30) : If nro_cupon = "" Then P.Value = DBNull.Value Else P.Value = nro_cupon
				P = cmd.Parameters.Add("?cheksum", MySqlDbType.VarChar, 250) : If cheksum = "" Then P.Value = DBNull.Value Else P.Value = cheksum
				' The 1900-01-01 marker, for example the constructor's default, is stored as NULL.
				P = cmd.Parameters.Add("?fecha_pago", MySqlDbType.Date, 0) : If fecha_pago = CDate("1900-01-01 00:00:00") Then P.Value = DBNull.Value Else P.Value = fecha_pago
				' A zero amount is stored as NULL, the same as an amount never set.
				P = cmd.Parameters.Add("?importe_bruto", MySqlDbType.Decimal, 12) : If importe_bruto = 0 Then P.Value = DBNull.Value Else P.Value = importe_bruto
				P = cmd.Parameters.Add("?importe_comision", MySqlDbType.Decimal, 12) : If importe_comision = 0 Then P.Value = DBNull.Value Else P.Value = importe_comision
				P = cmd.Parameters.Add("?json", MySqlDbType.VarChar, 6000) : If json = "" Then P.Value = DBNull.Value Else P.Value = json
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then t.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then t.Rollback()
				' Callers get a plain Exception that carries only the original message text.
				Throw New Exception(ex.Message)
			End Try
			' LastInsertedId is read after the transaction has ended. CInt throws an
			' OverflowException if the id exceeds Int32.MaxValue.
			Insert = CInt(cmd.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' Changes every non-key column of the row with this pago_id and cuenta_digital_id. The key
	''' pair itself cannot be changed here. The method returns True whenever no exception occurs,
	''' even if no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Using cmd As New MySqlCommand
			Dim P As New MySqlParameter
			Dim t As MySqlTransaction

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then t = _Conexion.BeginTransaction() Else t = _tran
			cmd.Transaction = t
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "UPDATE pago_digital SET nro_cupon=?nro_cupon,cheksum=?cheksum,fecha_pago=?fecha_pago,importe_bruto=?importe_bruto,importe_comision=?importe_comision, json=?json WHERE pago_id=?pago_id AND cuenta_digital_id=?cuenta_digital_id"
				P = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : P.Value = pago_id
				P = cmd.Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt32, 10) : P.Value = cuenta_digital_id
				P = cmd.Parameters.Add("?nro_cupon", MySqlDbType.VarChar, 30) : If nro_cupon = "" Then P.Value = DBNull.Value Else P.Value = nro_cupon
				P = cmd.Parameters.Add("?cheksum", MySqlDbType.VarChar, 250) : If cheksum = "" Then P.Value = DBNull.Value Else P.Value = cheksum
				P = cmd.Parameters.Add("?fecha_pago", MySqlDbType.Date, 0) : If fecha_pago = CDate("1900-01-01 00:00:00") Then P.Value = DBNull.Value Else P.Value = fecha_pago
				P = cmd.Parameters.Add("?importe_bruto", MySqlDbType.Decimal, 12) : If importe_bruto = 0 Then P.Value = DBNull.Value Else P.Value = importe_bruto
				P = cmd.Parameters.Add("?importe_comision", MySqlDbType.Decimal, 12) : If importe_comision = 0 Then P.Value = DBNull.Value Else P.Value = importe_comision
				P = cmd.Parameters.Add("?json", MySqlDbType.VarChar, 6000) : If json = "" Then P.Value = DBNull.Value Else P.Value = json
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then t.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then t.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Update = True
		End Using
	End Function
	''' <summary>
	''' Inserts the row, or updates the existing row when the insert hits a duplicate key. The json
	''' column is not part of this statement, so an update keeps the stored json and a new row gets
	''' the column's default.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Using cmd As New MySqlCommand
			Dim P As New MySqlParameter
			Dim t As MySqlTransaction

			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then t = _Conexion.BeginTransaction() Else t = _tran
			cmd.Transaction = t
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "INSERT INTO pago_digital (pago_id,cuenta_digital_id,nro_cupon,cheksum,fecha_pago,importe_bruto,importe_comision) VALUES (?pago_id,?cuenta_digital_id,?nro_cupon,?cheksum,?fecha_pago,?importe_bruto,?importe_comision)" + vbCrLf +
					" ON DUPLICATE KEY UPDATE nro_cupon=?nro_cupon,cheksum=?cheksum,fecha_pago=?fecha_pago,importe_bruto=?importe_bruto,importe_comision=?importe_comision"
				P = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : P.Value = pago_id
				P = cmd.Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt32, 10) : P.Value = cuenta_digital_id
				P = cmd.Parameters.Add("?nro_cupon", MySqlDbType.VarChar, 30) : If nro_cupon = "" Then P.Value = DBNull.Value Else P.Value = nro_cupon
				P = cmd.Parameters.Add("?cheksum", MySqlDbType.VarChar, 250) : If cheksum = "" Then P.Value = DBNull.Value Else P.Value = cheksum
				P = cmd.Parameters.Add("?fecha_pago", MySqlDbType.Date, 0) : If fecha_pago = CDate("1900-01-01 00:00:00") Then P.Value = DBNull.Value Else P.Value = fecha_pago
				P = cmd.Parameters.Add("?importe_bruto", MySqlDbType.Decimal, 12) : If importe_bruto = 0 Then P.Value = DBNull.Value Else P.Value = importe_bruto
				P = cmd.Parameters.Add("?importe_comision", MySqlDbType.Decimal, 12) : If importe_comision = 0 Then P.Value = DBNull.Value Else P.Value = importe_comision
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then t.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then t.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' pago_id is replaced only when the server reports a positive id. Otherwise it keeps
			' the value that was sent, while the return value carries the server's figure.
			If cmd.LastInsertedId > 0 Then pago_id = CInt(cmd.LastInsertedId)
			InsertUpdate = CInt(cmd.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' Deletes by the pago_id and cuenta_digital_id pair and returns True even when no row matched.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Using cmd As New MySqlCommand
			Dim t As MySqlTransaction

			Dim P As New MySqlParameter
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If _tran Is Nothing Then t = _Conexion.BeginTransaction() Else t = _tran
			cmd.Transaction = t
			cmd.Connection = _Conexion
			Try
				cmd.CommandText = "DELETE FROM pago_digital WHERE pago_id=?pago_id AND cuenta_digital_id=?cuenta_digital_id"
				P = cmd.Parameters.Add("?pago_id", MySqlDbType.UInt32, 10) : P.Value = pago_id
				P = cmd.Parameters.Add("?cuenta_digital_id", MySqlDbType.UInt32, 10) : P.Value = cuenta_digital_id
				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then t.Commit()
			Catch ex As Exception
				If _tran Is Nothing Then t.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Delete = True
		End Using
	End Function
	''' <summary>
	''' Net amount after commission. For example, importe_bruto 1000.00 with importe_comision 35.50
	''' gives 964.50.
	''' </summary>
	Public ReadOnly Property vTotal() As Decimal
		Get
			Dim _total As Decimal
			_total = importe_bruto - importe_comision
			Return _total
		End Get
	End Property
	''' <summary>
	''' Reading this can trigger the lazy database load behind Pago on the session connection.
	''' </summary>
	Public ReadOnly Property vNombreCliente As String
		Get
			Return Pago.Factura.Entidad.vAyN
		End Get
	End Property
	''' <summary>
	''' Held in memory only. No query here loads or saves it, and Clone does not copy it.
	''' </summary>
	Private _registrado As Boolean
	Public Property vRegistrado As Boolean
		Get
			Return _registrado
		End Get
		Set(value As Boolean)
			_registrado = value
		End Set
	End Property
	''' <summary>
	''' Can trigger the lazy load of Cuenta_digital. When cuenta_digital_id is 0, this returns
	''' numero_cuenta from an empty, unfilled cuenta_digital.
	''' </summary>
	Public ReadOnly Property vCuentaDigital As String
		Get
			Return Cuenta_digital.numero_cuenta
		End Get
	End Property

	''' <summary>
	''' Finds a payment by coupon number and by account number, joining on cuenta_digital.id. With
	''' no LIMIT, when several rows match, the first row returned fills the object. When none match,
	''' the object keeps its previous values.
	''' </summary>
	Public Sub fillPagoDigitalByNroCupon(ByVal cupon As String, ByVal cuenta As String, ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p INNER JOIN cuenta_digital cd ON cd.id = p.cuenta_digital_id WHERE cd.numero_cuenta = ?cuenta AND p.nro_cupon=?cupon"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("?cupon", cupon)
			cmd.Parameters.AddWithValue("?cuenta", cuenta)
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Matches the coupon number across all digital accounts, so the list can hold rows from
	''' different accounts.
	''' </summary>
	Public Shared Function FillListByNroCupon(ByVal nro_cupon As String, ByRef _Conexion As MySqlConnection) As List(Of pago_digital)
		Using cmd As New MySqlCommand
			Dim lst As List(Of pago_digital) = New List(Of pago_digital)
			cmd.CommandText = "SELECT " + CAMPOS + " FROM pago_digital p" + vbCrLf
			cmd.CommandText += "WHERE p.nro_cupon = ?nro_cupon"
			cmd.Parameters.AddWithValue("?nro_cupon", nro_cupon)
			cmd.Connection = _Conexion
			Dim da As New MySqlDataAdapter(cmd)
			Dim Dt As New DataTable
			da.Fill(Dt)
			CargarLista(Dt, lst)
			Return lst
		End Using
	End Function
End Class

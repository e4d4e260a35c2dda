' Maps rows of the ecom_alta MySQL table to ecom_alta objects and back, and adds helpers that
' shape values for ECOM debit registrations. The shared Fill methods run a SELECT over the CAMPOS
' column list, fill a DataTable and hand it to CargarLista, which builds one object per row
' through CargarFila; FillByecom_alta loads a single row into the current instance the same way.
' Insert and Update bind the instance's properties through CargarParametros, where zero foreign
' ids, some empty texts and empty dates become NULL, and CargarFila turns those NULLs back into
' the constructor's defaults. The estado column moves between the ESTADO_ constants, and
' RegistrarResultado writes the outcome of a send attempt.
Option Explicit On
Option Infer Off
Imports MySql.Data.MySqlClient
Public Class ecom_alta
	Private _id As Integer
	''' <summary>
	''' Zero in this field and in _proceso_id, _entidad_id and _usuario_id is sent to the database
	''' as NULL by CargarParametros, and a NULL read back becomes zero again.
	''' </summary>
	Private _factura_id As Integer
	Private _proceso_id As Integer
	Private _entidad_id As Integer
	Private _dni As Integer
	Private _tipo_doc As Integer
	Private _jurisdiccion As String
	Private _nya As String
	Private _concepto As String
	Private _proveedor As String
	Private _comprobante As String
	Private _descripcion As String
	''' <summary>
	''' The amount is kept split: _entero holds the whole units and _deci a two-character string of
	''' hundredths, as produced by PartirImporte and recombined by v_ImporteCuota.
	''' </summary>
	Private _entero As Integer
	Private _deci As String
	Private _nro_cuotas As Integer
	''' <summary>
	''' An unset date is Nothing, which is Date.MinValue in Visual Basic; CargarParametros writes it
	''' as NULL.
	''' </summary>
	Private _vencimiento As Date
	Private _estado As String
	Private _respuesta As String
	''' <summary>
	''' Incremented by one on every RegistrarResultado call, before the database update runs.
	''' </summary>
	Private _intentos As Integer
	Private _fechahora As Date
	Private _usuario_id As Integer

	''' <summary>
	''' Not in CAMPOS or in the insert and update parameters, so it lives only in memory; within
	''' this class only Clone copies it.
	''' </summary>
	Private _EstadoFila As Char

	''' <summary>
	''' These texts are stored verbatim in the estado column, whose parameter is sized 15; EN
	''' ARCHIVO contains a space, so comparisons must match it exactly.
	''' </summary>
	Public Const ESTADO_PENDIENTE As String = "PENDIENTE"
	Public Const ESTADO_ENVIADA As String = "ENVIADA"
	Public Const ESTADO_ERROR As String = "ERROR"
	Public Const ESTADO_REBOTADA As String = "REBOTADA"
	Public Const ESTADO_MANUAL As String = "MANUAL"
	Public Const ESTADO_EN_ARCHIVO As String = "EN ARCHIVO"

	Public Property id As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property
	Public Property factura_id As Integer
		Get
			Return _factura_id
		End Get
		Set(value As Integer)
			_factura_id = value
		End Set
	End Property
	Public Property proceso_id As Integer
		Get
			Return _proceso_id
		End Get
		Set(value As Integer)
			_proceso_id = value
		End Set
	End Property
	Public Property entidad_id As Integer
		Get
			Return _entidad_id
		End Get
		Set(value As Integer)
			_entidad_id = value
		End Set
	End Property
	Public Property dni As Integer
		Get
			Return _dni
		End Get
		Set(value As Integer)
			_dni = value
		End Set
	End Property
	Public Property tipo_doc As Integer
		Get
			Return _tipo_doc
		End Get
		Set(value As Integer)
			_tipo_doc = value
		End Set
	End Property
	Public Property jurisdiccion As String
		Get
			Return _jurisdiccion
		End Get
		Set(value As String)
			_jurisdiccion = value
		End Set
	End Property
	Public Property nya As String
		Get
			Return _nya
		End Get
		Set(value As String)
			_nya = value
		End Set
	End Property
	Public Property concepto As String
		Get
			Return _concepto
		End Get
		Set(value As String)
			_concepto = value
		End Set
	End Property
	Public Property proveedor As String
		Get
			Return _proveedor
		End Get
		Set(value As String)
			_proveedor = value
		End Set
	End Property
	Public Property comprobante As String
		Get
			Return _comprobante
		End Get
		Set(value As String)
			_comprobante = value
		End Set
	End Property
	Public Property descripcion As String
		Get
			Return _descripcion
		End Get
		Set(value As String)
			_descripcion = value
		End Set
	End Property
	Public Property entero As Integer
		Get
			Return _entero
		End Get
		Set(value As Integer)
			_entero = value
		End Set
	End Property
	Public Property deci As String
		Get
			Return _deci
		End Get
		Set(value As String)
			_deci = value
		End Set
	End Property
	Public Property nro_cuotas As Integer
		Get
			Return _nro_cuotas
		End Get
		Set(value As Integer)
			_nro_cuotas = value
		End Set
	End Property
	Public Property vencimiento As Date
		Get
			Return _vencimiento
		End Get
		Set(value As Date)
			_vencimiento = value
		End Set
	End Property
	Public Property estado As String
		Get
			Return _estado
		End Get
		Set(value As String)
			_estado = value
		End Set
	End Property
	Public Property respuesta As String
		Get
			Return _respuesta
		End Get
		Set(value As String)
			_respuesta = value
		End Set
	End Property
	Public Property intentos As Integer
		Get
			Return _intentos
		End Get
		Set(value As Integer)
			_intentos = value
		End Set
	End Property
	Public Property fechahora As Date
		Get
			Return _fechahora
		End Get
		Set(value As Date)
			_fechahora = value
		End Set
	End Property
	Public Property usuario_id As Integer
		Get
			Return _usuario_id
		End Get
		Set(value As Integer)
			_usuario_id = value
		End Set
	End Property

	Public Property EstadoFila As Char
		Get
			Return _EstadoFila
		End Get
		Set(value As Char)
			_EstadoFila = value
		End Set
	End Property

	Public Shared ReadOnly Property CAMPOS As String
		Get
			' Every column carries the alias e, so any query using this list must name the table
			' as e; the DataTable columns come back without the prefix, which is what CargarFila
			' looks up.
			Return "e.id,e.factura_id,e.proceso_id,e.entidad_id,e.dni,e.tipo_doc,e.jurisdiccion,e.nya,e.concepto,e.proveedor,e.comprobante,e.descripcion,e.entero,e.deci,e.nro_cuotas,e.vencimiento,e.estado,e.respuesta,e.intentos,e.fechahora,e.usuario_id"
		End Get
	End Property

	Public Sub New()
		'Valores por defecto acorde a las columnas de la tabla
		Id = 0
		factura_id = 0
		proceso_id = 0                          'INDEX 
		entidad_id = 0                          'INDEX 
		dni = 0                                 'INDEX 
		tipo_doc = 3
		jurisdiccion = ""
		nya = ""
		concepto = ""
		proveedor = ""
		comprobante = ""
		descripcion = ""
		entero = 0
		deci = "00"
		nro_cuotas = 1
		' Nothing for a Date is Date.MinValue, and CargarParametros treats that value as no date.
		vencimiento = Nothing
		estado = modEntities.ecom_alta.ESTADO_PENDIENTE
		respuesta = ""
		intentos = 0
		fechahora = Nothing                     'INDEX 
		usuario_id = 0

	End Sub

	Public Function Clone() As ecom_alta
		' A field-by-field copy; the string fields are immutable, so changing a property on the
		' copy never changes the source.
		Dim ctmp As New ecom_alta
		ctmp.Id = Id
		ctmp.factura_id = factura_id
		ctmp.proceso_id = proceso_id
		ctmp.entidad_id = entidad_id
		ctmp.dni = dni
		ctmp.tipo_doc = tipo_doc
		ctmp.jurisdiccion = jurisdiccion
		ctmp.nya = nya
		ctmp.concepto = concepto
		ctmp.proveedor = proveedor
		ctmp.comprobante = comprobante
		ctmp.descripcion = descripcion
		ctmp.entero = entero
		ctmp.deci = deci
		ctmp.nro_cuotas = nro_cuotas
		ctmp.vencimiento = vencimiento
		ctmp.estado = estado
		ctmp.respuesta = respuesta
		ctmp.intentos = intentos
		ctmp.fechahora = fechahora
		ctmp.usuario_id = usuario_id
		ctmp.EstadoFila = EstadoFila

		Return ctmp
	End Function
	''' <summary>
	'''Carga lista con todos los registros de ecom_alta
	''' </summary>
	''' <remarks></remarks>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ecom_alta)
		' Reads every row without a filter or ORDER BY; the data adapter opens and closes the
		' connection itself when it is passed in closed.
		Using Cmd As New MySqlCommand
			Dim _Tabla As New DataTable
			Dim Lista As New List(Of ecom_alta)
			Cmd.CommandText = ("SELECT " & modEntities.ecom_alta.CAMPOS & " FROM ecom_alta e")
			Cmd.Connection = _Conexion
			Dim adapter As New MySqlDataAdapter(Cmd)
			adapter.Fill(_Tabla)
			CargarLista(_Tabla, Lista)
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ecom_alta)
		Using Cmd As New MySqlCommand
			Dim _Tabla As New DataTable
			Dim Lista As New List(Of ecom_alta)
			Cmd.CommandText = ("SELECT " & modEntities.ecom_alta.CAMPOS & " FROM ecom_alta e" & vbCrLf)
			' The filter value is bound as a parameter; no ORDER BY is given, so row order is
			' whatever the server returns.
			Cmd.CommandText += "WHERE e.factura_id = ?factura_id" 
			Cmd.Parameters.AddWithValue("?factura_id", factura_id)
			Cmd.Connection = _Conexion
			Dim adapter As New MySqlDataAdapter(Cmd)
			adapter.Fill(_Tabla)
			CargarLista(_Tabla, Lista)
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByEstado(ByVal estado As String, ByRef _Conexion As MySqlConnection) As List(Of ecom_alta)
		Using Cmd As New MySqlCommand
			Dim _Tabla As New DataTable
			Dim Lista As New List(Of ecom_alta)
			Cmd.CommandText = ("SELECT " & modEntities.ecom_alta.CAMPOS & " FROM ecom_alta e" & vbCrLf)
			' Rows are sorted by dni and then id, so the records of one person come out together
			' in creation order.
			Cmd.CommandText += "WHERE e.estado = ?estado ORDER BY e.dni, e.id"
			Cmd.Parameters.AddWithValue("?estado", estado)
			Cmd.Connection = _Conexion
			Dim adapter As New MySqlDataAdapter(Cmd)
			adapter.Fill(_Tabla)
			CargarLista(_Tabla, Lista)
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ecom_alta))
		' Rows are appended in the order the query returned them, so sorted queries keep their
		' sort in the list.
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New ecom_alta
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ecom_alta)
		' Each column is guarded against DBNull before conversion, and every NULL gets the same
		' default the constructor uses, for example a NULL tipo_doc becomes 3 and a NULL deci
		' becomes "00".
		If Fila.Item("id") IsNot DBNull.Value Then
			O.Id = CInt(Fila.Item("id"))
		Else
			O.Id = 0
		End If
		If Fila.Item("factura_id") IsNot DBNull.Value Then
			O.factura_id = CInt(Fila.Item("factura_id"))
		Else
			O.factura_id = 0
		End If
		If Fila.Item("proceso_id") IsNot DBNull.Value Then
			O.proceso_id = CInt(Fila.Item("proceso_id"))
		Else
			O.proceso_id = 0
		End If
		If Fila.Item("entidad_id") IsNot DBNull.Value Then
			O.entidad_id = CInt(Fila.Item("entidad_id"))
		Else
			O.entidad_id = 0
		End If
		If Fila.Item("dni") IsNot DBNull.Value Then
			O.dni = CInt(Fila.Item("dni"))
		Else
			O.dni = 0
		End If
		If Fila.Item("tipo_doc") IsNot DBNull.Value Then
			O.tipo_doc = CInt(Fila.Item("tipo_doc"))
		Else
			O.tipo_doc = 3
		End If
		If Fila.Item("jurisdiccion") IsNot DBNull.Value Then
			O.jurisdiccion = CStr(Fila.Item("jurisdiccion"))
		Else
			O.jurisdiccion = ""
		End If
		If Fila.Item("nya") IsNot DBNull.Value Then
			O.nya = CStr(Fila.Item("nya"))
		Else
			O.nya = ""
		End If
		If Fila.Item("concepto") IsNot DBNull.Value Then
			O.concepto = CStr(Fila.Item("concepto"))
		Else
			O.concepto = ""
		End If
		If Fila.Item("proveedor") IsNot DBNull.Value Then
			O.proveedor = CStr(Fila.Item("proveedor"))
		Else
			O.proveedor = ""
		End If
		If Fila.Item("comprobante") IsNot DBNull.Value Then
			O.comprobante = CStr(Fila.Item("comprobante"))
		Else
			O.comprobante = ""
		End If
		If Fila.Item("descripcion") IsNot DBNull.Value Then
			O.descripcion = CStr(Fila.Item("descripcion"))
		Else
			O.descripcion = ""
		End If
		If Fila.Item("entero") IsNot DBNull.Value Then
			O.entero = CInt(Fila.Item("entero"))
		Else
			O.entero = 0
		End If
		If Fila.Item("deci") IsNot DBNull.Value Then
			O.deci = CStr(Fila.Item("deci"))
		Else
			O.deci = "00"
		End If
		If Fila.Item("nro_cuotas") IsNot DBNull.Value Then
			O.nro_cuotas = CInt(Fila.Item("nro_cuotas"))
		Else
			O.nro_cuotas = 1
		End If
		If Fila.Item("vencimiento") IsNot DBNull.Value Then
			' CDate takes the value as the connector returned it; NULL falls back to Nothing so
			' CargarParametros will write NULL again.
			O.vencimiento = CDate(Fila.Item("vencimiento"))
		Else
			O.vencimiento = Nothing
		End If
		If Fila.Item("estado") IsNot DBNull.Value Then
			O.estado = CStr(Fila.Item("estado"))
		Else
			O.estado = modEntities.ecom_alta.ESTADO_PENDIENTE
		End If
		If Fila.Item("respuesta") IsNot DBNull.Value Then
			O.respuesta = CStr(Fila.Item("respuesta"))
		Else
			O.respuesta = ""
		End If
		If Fila.Item("intentos") IsNot DBNull.Value Then
			O.intentos = CInt(Fila.Item("intentos"))
		Else
			O.intentos = 0
		End If
		If Fila.Item("fechahora") IsNot DBNull.Value Then
			O.fechahora = CDate(Fila.Item("fechahora"))
		Else
			O.fechahora = Nothing
		End If
		If Fila.Item("usuario_id") IsNot DBNull.Value Then
			O.usuario_id = CInt(Fila.Item("usuario_id"))
		Else
			O.usuario_id = 0
		End If
	End Sub
	Public Sub FillByecom_alta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Cmd As New MySqlCommand
			Dim _Tabla As New DataTable
			' When no row has this id the instance keeps all its current values, so callers cannot
			' tell a miss from a hit by the object alone; checking id afterwards only helps if it
			' was reset first.
			Cmd.CommandText = ("SELECT " & modEntities.ecom_alta.CAMPOS & " FROM " & "ecom_alta" & " e WHERE e.id=?id LIMIT 1")
			Cmd.Connection = _Conexion
			Cmd.Parameters.AddWithValue("?id", Id)
			Dim adapter As New MySqlDataAdapter(Cmd)
			adapter.Fill(_Tabla)
			If _Tabla.Rows.Count > 0 Then
				Dim Fila As DataRow = _Tabla.Rows(0)
				CargarFila(Fila, Me)
			End If
		End Using
	End Sub
	Private Sub CargarParametros(ByRef cmd As MySqlCommand)
		Dim p As MySqlParameter
		' Zero means no reference, so these id columns receive NULL instead of 0.
		p = cmd.Parameters.Add("?factura_id", MySqlDbType.UInt32, 10)
		If factura_id = 0 Then
			p.Value = DBNull.Value
		Else
			p.Value = factura_id
		End If
		p = cmd.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10) 'INDEX 
		If proceso_id = 0 Then
			p.Value = DBNull.Value
		Else
			p.Value = proceso_id
		End If
		p = cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10) 'INDEX 
		If entidad_id = 0 Then
			p.Value = DBNull.Value
		Else
			p.Value = entidad_id
		End If
		p = cmd.Parameters.Add("?dni", MySqlDbType.UInt32, 10) 'INDEX 
		' Unlike the ids above, dni is sent as given, so zero is stored as 0 and not NULL.
		p.Value = dni
		p = cmd.Parameters.Add("?tipo_doc", MySqlDbType.UByte, 3)
		p.Value = tipo_doc
		p = cmd.Parameters.Add("?jurisdiccion", MySqlDbType.VarChar, 10)
		p.Value = jurisdiccion
		p = cmd.Parameters.Add("?nya", MySqlDbType.VarChar, 100)
		' An empty name is written as NULL; CargarFila reads NULL back as an empty string, so the
		' round trip keeps the value.
		If nya = "" Then
			p.Value = DBNull.Value
		Else
			p.Value = nya
		End If
		p = cmd.Parameters.Add("?concepto", MySqlDbType.VarChar, 3)
		p.Value = concepto
		p = cmd.Parameters.Add("?proveedor", MySqlDbType.VarChar, 5)
		p.Value = proveedor
		p = cmd.Parameters.Add("?comprobante", MySqlDbType.VarChar, 8)
		p.Value = comprobante
		p = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 100)
		p.Value = descripcion
		p = cmd.Parameters.Add("?entero", MySqlDbType.UInt32, 10)
		p.Value = entero
		p = cmd.Parameters.Add("?deci", MySqlDbType.VarChar, 2)
		p.Value = deci
		p = cmd.Parameters.Add("?nro_cuotas", MySqlDbType.UInt16, 5)
		p.Value = nro_cuotas
		p = cmd.Parameters.Add("?vencimiento", MySqlDbType.Date)
		' Comparing with Nothing checks for Date.MinValue; that value is written as NULL instead
		' of as a date.
		If vencimiento = Nothing Then
			p.Value = DBNull.Value
		Else
			p.Value = vencimiento
		End If
		p = cmd.Parameters.Add("?estado", MySqlDbType.VarChar, 15)
		p.Value = estado
		p = cmd.Parameters.Add("?respuesta", MySqlDbType.VarChar, 1000)
		' An empty response is stored as NULL here, while RegistrarResultado binds it as an empty
		' string; both read back as an empty string.
		If respuesta = "" Then
			p.Value = DBNull.Value
		Else
			p.Value = respuesta
		End If
		p = cmd.Parameters.Add("?intentos", MySqlDbType.UInt16, 5)
		p.Value = intentos
		p = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime) 'INDEX 
		If fechahora = Nothing Then
			p.Value = DBNull.Value
		Else
			p.Value = fechahora
		End If
		p = cmd.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
		If usuario_id = 0 Then
			p.Value = DBNull.Value
		Else
			p.Value = usuario_id
		End If
	End Sub
	''' <summary>
	''' Uses the caller's transaction when one is passed and leaves its commit or rollback to the
	''' caller; otherwise opens its own, commits it on success and rolls it back on error. The
	''' connection is opened if closed and left open afterwards.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Using CMM As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim TRA As MySqlTransaction
			' A passed transaction is assumed to belong to _Conexion, since the command is bound
			' to both.
			If _tran Is Nothing Then
				TRA = _Conexion.BeginTransaction
			Else
				TRA = _tran
			End If

			CMM.Transaction = TRA
			CMM.Connection = _Conexion
			Try
				' id is not in the column list; the server assigns it and the value is read back
				' after execution.
				CMM.CommandText = "INSERT INTO ecom_alta (factura_id,proceso_id,entidad_id,dni,tipo_doc,jurisdiccion,nya,concepto,proveedor,comprobante,descripcion,entero,deci,nro_cuotas,vencimiento,estado,respuesta,intentos,fechahora,usuario_id)
 VALUES (?factura_id,?proceso_id,?entidad_id,?dni,?tipo_doc,?jurisdiccion,?nya,?concepto,?proveedor,?comprobante,?descripcion,?entero,?deci,?nro_cuotas,?vencimiento,?estado,?respuesta,?intentos,?fechahora,?usuario_id)"
				CargarParametros(CMM)
				CMM.ExecuteNonQuery()
				If _tran Is Nothing Then
					TRA.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					TRA.Rollback()
				End If
				' The original exception is replaced by a plain Exception carrying only its
				' message, so callers can catch Exception and read the text but not the original
				' type.
				Throw New Exception(ex.Message)
			End Try
			' The new key is stored on the instance, so a following Update or Delete on the same
			' object targets the inserted row.
			id = CInt(CMM.LastInsertedId)
			Return CInt(CMM.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' Overwrites every column from the current properties, so the object should be fully loaded
	''' first; a partly filled object writes its defaults, and zero ids or empty dates become NULL.
	''' Transaction handling follows Insert.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Using CMM As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim TRA As MySqlTransaction
			If _tran Is Nothing Then
				TRA = _Conexion.BeginTransaction
			Else
				TRA = _tran
			End If

			CMM.Transaction = TRA
			CMM.Connection = _Conexion
			Try
				CMM.CommandText = "UPDATE ecom_alta SET factura_id=?factura_id,proceso_id=?proceso_id,entidad_id=?entidad_id,dni=?dni,tipo_doc=?tipo_doc,jurisdiccion=?jurisdiccion,nya=?nya,concepto=?concepto,proveedor=?proveedor,comprobante=?comprobante,descripcion=?descripcion,entero=?entero,deci=?deci,nro_cuotas=?nro_cuotas,vencimiento=?vencimiento,estado=?estado,respuesta=?respuesta,intentos=?intentos,fechahora=?fechahora,usuario_id=?usuario_id
 WHERE id=?id"
				CargarParametros(CMM)
				' The id parameter is added after CargarParametros because only the WHERE clause
				' uses it.
				CMM.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
				CMM.ExecuteNonQuery()
				If _tran Is Nothing Then
					TRA.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					TRA.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' True only means the statement ran without an exception; the affected row count is
			' not read, so an id with no row also returns True.
			Return True
		End Using
	End Function
	''' <summary>
	''' Removes the row whose key equals the instance's id; the object itself keeps its values, and
	''' the transaction handling follows Insert.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Using CMM As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			Dim TRA As MySqlTransaction
			If _tran Is Nothing Then
				TRA = _Conexion.BeginTransaction
			Else
				TRA = _tran
			End If

			CMM.Transaction = TRA
			CMM.Connection = _Conexion
			Try
				CMM.CommandText = "DELETE FROM ecom_alta WHERE id=?id"
				CMM.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
				CMM.ExecuteNonQuery()
				If _tran Is Nothing Then
					TRA.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					TRA.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function

#Region "Logica"
	''' <summary>
	''' Importe completo de la cuota (entero + decimales)
	''' </summary>
	Public ReadOnly Property v_ImporteCuota As Decimal
		Get
			' Integer.TryParse leaves dec at zero when deci is not numeric. With entero 150 and
			' deci "75" the result is 150 + 75/100 = 150.75; deci "7" gives 150.07, and deci "x"
			' gives 150.00.
			Dim dec As Integer = 0
			Integer.TryParse(deci, dec)
			Return CDec(entero) + (CDec(dec) / 100D)
		End Get
	End Property

	''' <summary>
	''' Importe total de todas las cuotas
	''' </summary>
	Public ReadOnly Property v_ImporteTotal As Decimal
		Get
			' Multiplies one installment by the count, for example 150.75 × 3 = 452.25; a
			' nro_cuotas of zero gives zero.
			Return v_ImporteCuota * CDec(nro_cuotas)
		End Get
	End Property

	Public ReadOnly Property v_TipoDoc As String
		Get
			' Codes 1 to 3 map to short names and any other code is shown as its number, so 0
			' becomes "0".
			Select Case tipo_doc
				Case 1 : Return "LE"
				Case 2 : Return "LC"
				Case 3 : Return "DNI"
				Case Else : Return tipo_doc.ToString()
			End Select
		End Get
	End Property

	Public ReadOnly Property v_Documento As String
		Get
			' Joins the short name and the number with a space, for example tipo_doc 3 and dni
			' 12345678 give "DNI 12345678".
			Return v_TipoDoc & " " & CStr(dni)
		End Get
	End Property

	''' <summary>
	''' Resume si el registro es candidato a enviarse a ECOM
	''' </summary>
	Public ReadOnly Property v_EsEnviable As Boolean
		Get
			' EN ARCHIVO is not in this list, although FillListAEnviar includes it by default, so
			' a record can be listed for sending while this property is False.
			Return estado = ESTADO_PENDIENTE OrElse estado = ESTADO_ERROR OrElse estado = ESTADO_REBOTADA
		End Get
	End Property

	''' <summary>
	''' Convierte el tipo de documento al formato ECOM:
	''' 1 = LE (libreta de enrolamiento), 2 = LC (libreta cívica), 3 = DNI.
	''' </summary>
	Public Shared Function TipoDocEcom(ByVal tipoDocumento As String) As Integer
		' Null becomes an empty string, the text is upper-cased and everything except letters is
		' dropped before matching, so "l.c." becomes "LC" and returns 2 and "D N I" returns 3.
		' Accented letters are kept, so an accented spelling of a long name does not match its
		' unaccented case and returns 0.
		Dim t As String = UCase(If(tipoDocumento, ""))
		t = New String(t.Where(Function(c) Char.IsLetter(c)).ToArray())
		Select Case t
			Case "LC", "LIBRETACIVICA" : Return 2
			Case "LE", "LIBRETADEENROLAMIENTO", "LIBRETAENROLAMIENTO" : Return 1
			Case "DNI", "DOCUMENTONACIONALDEIDENTIDAD" : Return 3
			Case Else : Return 0    ' no soportado por ECOM
		End Select
	End Function

	''' <summary>
	''' Limpia la jurisdicción dejando sólo los dígitos y quitando ceros a la izquierda.
	''' </summary>
	Public Shared Function JurisdiccionEcom(ByVal valor As String) As String
		' Keeps only digits and then strips leading zeros, so "AR-0042" becomes "42", "000"
		' becomes an empty string, and null becomes an empty string.
		Dim j As String = If(valor, "")
		Dim soloDigitos As String = New String(j.Where(Function(c) Char.IsDigit(c)).ToArray())
		Return soloDigitos.TrimStart("0"c)
	End Function

	''' <summary>
	''' El fin de mes al que apunta la fecha `AAAAMM`. Si la fecha está vacía
	''' se devuelve sin cambios.
	''' </summary>
	Public Shared Function VencimientoEcom(ByVal fecha As Date) As Date
		' Date.MinValue passes through unchanged; any other date keeps its year and month and
		' moves to that month's last day from Date.DaysInMonth, so a day in a 30-day month becomes
		' day 30 and February gives 28 or 29.
		If fecha = Nothing Then Return fecha
		Return New Date(fecha.Year, fecha.Month, Date.DaysInMonth(fecha.Year, fecha.Month))
	End Function

	''' <summary>
	''' Descompone un importe en la parte entera y la parte decimal como
	''' 2 dígitos de 0-99 para la cadena `EEEEEEEEEEDD`.
	''' </summary>
	Public Shared Sub PartirImporte(ByVal importe As Decimal, ByRef entero As Integer, ByRef deci As String)
		' Rounds to two decimals first, using Math.Round's default to-even mode, then takes the
		' integer part and formats the remaining hundredths with two digits. 1234.567 gives 1234
		' and "57", and 0.5 gives 0 and "50". A negative amount gives a negative entero and a
		' negative hundredths string, such as -1 and "-25" for -1.25, and an amount beyond the
		' Integer range makes CInt throw.
		Dim imp As Decimal = Math.Round(importe, 2)
		entero = CInt(Math.Truncate(imp))
		deci = CInt(Math.Round((imp - Math.Truncate(imp)) * 100D)).ToString("00")
	End Sub

	''' <summary>
	''' Indica si ya existe en la base un registro con la misma combinación
	''' DNI / Comprobante / Proveedor. Se utiliza para evitar duplicar el alta
	''' de un débito automático.
	''' </summary>
	Public Shared Function Existe(ByVal dni As Integer, ByVal comprobante As String,
								  ByVal proveedor As String, ByRef _Conexion As MySqlConnection,
								  Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		' ExecuteScalar needs _Conexion to be open already, since this method does not open it;
		' passing the same transaction as a pending Insert lets the count see rows that
		' transaction has not committed.
		Using Cmd As New MySqlCommand
			Cmd.CommandText = "SELECT COUNT(1) FROM ecom_alta " &
									   "WHERE dni=?dni AND comprobante=?comprobante " &
									   "AND proveedor=?proveedor"
			Cmd.Connection = _Conexion
			If _tran IsNot Nothing Then Cmd.Transaction = _tran
			Cmd.Parameters.AddWithValue("?dni", dni)
			Cmd.Parameters.AddWithValue("?comprobante", comprobante)
			Cmd.Parameters.AddWithValue("?proveedor", proveedor)
			Return CInt(Cmd.ExecuteScalar()) > 0
		End Using
	End Function

	''' <summary>
	''' Devuelve los IDs de las facturas no anuladas que poseen al menos una cuota
	''' con vencimiento dentro del rango indicado y que todavía no fueron
	''' informadas a ECOM.
	''' </summary>
	Public Shared Function IdsFacturasSinInformar(ByVal desde As Date, ByVal hasta As Date,
												  ByRef _Conexion As MySqlConnection) As List(Of Integer)
		' DISTINCT is needed because the joins return one row per matching installment, and the
		' LEFT JOIN with ea.id IS NULL keeps only invoices that have no ecom_alta row at all.
		' BETWEEN includes both bounds.
		Dim lista As New List(Of Integer)
		Dim Tabla As DataTable
		Using Cmd As New MySqlCommand
			Cmd.CommandText = "SELECT DISTINCT f.id FROM factura f" & vbCrLf &
							  "JOIN pago p ON p.factura_id = f.id" & vbCrLf &
							  "JOIN pago_ctacte pc ON pc.pago_id = p.id" & vbCrLf &
							  "LEFT JOIN ecom_alta ea ON ea.factura_id = f.id" & vbCrLf &
							  "WHERE COALESCE(f.anulado,0) = 0" & vbCrLf &
							  "AND f.tipo_factura IN ('VENTA','ORDEN BENEFICIO')" & vbCrLf &
							  "AND pc.cuotas > 0" & vbCrLf &
							  "AND pc.vencimiento BETWEEN ?desde AND ?hasta" & vbCrLf &
							  "AND ea.id IS NULL" & vbCrLf &
							  "ORDER BY f.id"
			Cmd.Parameters.AddWithValue("?desde", desde)
			Cmd.Parameters.AddWithValue("?hasta", hasta)
			Cmd.Connection = _Conexion
			Dim adapter As New MySqlDataAdapter(Cmd)
			Tabla = New DataTable
			adapter.Fill(Tabla)
			For Each Fila As DataRow In Tabla.Rows
				lista.Add(CInt(Fila.Item("id")))
			Next
		End Using
		Return lista
	End Function

	''' <summary>
	''' Registros dados de alta en la base listos para informar al banco ECOM.
	''' Por defecto toma los que están en estado PENDIENTE, ERROR, REBOTADA o
	''' EN ARCHIVO. Si <paramref name="soloConError"/> es True se toman
	''' exclusivamente los que presentaron error.
	''' </summary>
	Public Shared Function FillListAEnviar(ByRef _Conexion As MySqlConnection,
										   Optional desde As Date = Nothing,
										   Optional hasta As Date = Nothing,
										   Optional jurisdiccion As String = "",
										   Optional soloConError As Boolean = False,
										   Optional incluirEnviadas As Boolean = False) As List(Of ecom_alta)
		Using Cmd As New MySqlCommand
			Dim _Tabla As New DataTable
			Dim Lista As New List(Of ecom_alta)
			' The base filter is chosen first: incluirEnviadas takes precedence over soloConError
			' and drops the estado filter entirely, soloConError keeps ERROR and REBOTADA, and the
			' default list adds PENDIENTE and EN ARCHIVO to those two.
			Cmd.CommandText = "SELECT " & CAMPOS & " FROM ecom_alta e" & vbCrLf
			If incluirEnviadas Then
				' WHERE 1=1 lets the optional filters below always start with AND, whichever
				' branch ran.
				Cmd.CommandText += "WHERE 1=1" & vbCrLf
			ElseIf soloConError Then
				' The state values are concatenated from the class constants and not bound as
				' parameters.
				Cmd.CommandText += "WHERE e.estado IN ('" & ESTADO_ERROR & "','" & ESTADO_REBOTADA & "')" & vbCrLf
			Else
				Cmd.CommandText += "WHERE e.estado IN ('" & ESTADO_PENDIENTE & "','" & ESTADO_ERROR &
								   "','" & ESTADO_REBOTADA & "','" & ESTADO_EN_ARCHIVO & "')" & vbCrLf
			End If
			' A date equal to Nothing, which is the default, means that bound is not applied; both
			' bounds are inclusive.
			If desde <> Nothing Then
				Cmd.CommandText += "AND e.vencimiento >= ?desde" & vbCrLf
				Cmd.Parameters.AddWithValue("?desde", desde)
			End If
			If hasta <> Nothing Then
				Cmd.CommandText += "AND e.vencimiento <= ?hasta" & vbCrLf
				Cmd.Parameters.AddWithValue("?hasta", hasta)
			End If
			' The text is compared exactly as given, so it must already be in the stored form,
			' such as the one produced by JurisdiccionEcom.
			If jurisdiccion <> "" Then
				Cmd.CommandText += "AND e.jurisdiccion = ?jurisdiccion" & vbCrLf
				Cmd.Parameters.AddWithValue("?jurisdiccion", jurisdiccion)
			End If
			Cmd.CommandText += "ORDER BY e.dni, e.id"
			Cmd.Connection = _Conexion
			Dim adapter As New MySqlDataAdapter(Cmd)
			adapter.Fill(_Tabla)
			CargarLista(_Tabla, Lista)
			Return Lista
		End Using
	End Function

	''' <summary>
	''' Registra el resultado del envío: actualiza estado, respuesta, intentos
	''' y fecha/hora del último intento.
	''' </summary>
	Public Sub RegistrarResultado(ByVal nuevoEstado As String, ByVal mensaje As String,
								  ByRef _Conexion As MySqlConnection,
								  Optional ByRef _tran As MySqlTransaction = Nothing)
		' The in-memory fields change before any database call, so if either command throws, the
		' object already carries the new estado and the incremented intentos while the row does
		' not.
		estado = nuevoEstado
		respuesta = If(mensaje, "")
		' Cut to 1000 characters, the size used for respuesta in CargarParametros.
		If respuesta.Length > 1000 Then respuesta = respuesta.Substring(0, 1000)
		intentos += 1
		' The timestamp comes from the database server's clock, not the local machine's; the
		' connection must already be open because neither command opens it.
		Using Cmd As New MySqlCommand("SELECT NOW()", _Conexion)
			If _tran IsNot Nothing Then Cmd.Transaction = _tran
			fechahora = CDate(Cmd.ExecuteScalar())
		End Using
		Using Cmd As New MySqlCommand
			Cmd.Connection = _Conexion
			If _tran IsNot Nothing Then Cmd.Transaction = _tran
			' Only these four columns and the id are touched, so the rest of the row keeps its
			' stored values even if the object's other properties were changed.
			Cmd.CommandText = "UPDATE ecom_alta SET estado=?estado, respuesta=?respuesta, " &
							  "intentos=?intentos, fechahora=?fechahora WHERE id=?id"
			Cmd.Parameters.AddWithValue("?estado", estado)
			Cmd.Parameters.AddWithValue("?respuesta", respuesta)
			Cmd.Parameters.AddWithValue("?intentos", intentos)
			Cmd.Parameters.AddWithValue("?fechahora", fechahora)
			Cmd.Parameters.AddWithValue("?id", id)
			Cmd.ExecuteNonQuery()
		End Using
	End Sub


#End Region
End Class

' Maps rows of the MySQL table entidad_cuenta to objects holding an account's descripcion, tipo,
' banco, cbu, cuit and owning entidad_id, and writes them back. Read methods select the CAMPOS
' columns into a DataTable, then pass the rows through CargarLista and CargarFila, which turn NULL
' columns into 0 or "". Insert, Update, InsertUpdate and Delete share one pattern: open the
' connection if it is closed, then use the caller's transaction or start, commit and roll back
' their own. The related entidad and pago_prov_cuenta list load lazily through the session
' connection the first time they are read. The read-only v_ properties cut the cbu string at fixed
' positions when it is exactly 22 characters long, and return "" otherwise.
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class entidad_cuenta
	Public Property id As Integer
	Public Property descripcion As String
	Public Property tipo As String
	Public Property banco As String
	Public Property cbu As String
	Public Property cuit As String
	Public Property entidad_id As Integer
	''' <summary>
	''' No load or save method here reads or writes this field; only Clone copies it.
	''' </summary>
	Public Property EstadoFila As Char
	Private _Entidad As entidad
	''' <summary>
	''' Loads lazily and caches on first get. If entidad_id is 0 at that moment, an empty entidad is
	''' cached. A later change to entidad_id does not reload it unless Nothing is assigned first.
	''' </summary>
	Public Property Entidad As entidad
		Get
			If IsNothing(_Entidad) Then
				_Entidad = New entidad
				If _entidad_id > 0 Then _Entidad.FillByEntidad(_entidad_id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Entidad
		End Get
		Set(ByVal value As entidad)
			_Entidad = value
		End Set
	End Property
	Private _lstPagoProvCuenta As List(Of pago_prov_cuenta)
	''' <summary>
	''' Keyed on id and cached like Entidad. An unsaved object with id 0 caches an empty list, and
	''' that list stays cached even after Insert assigns an id.
	''' </summary>
	Public Property lstPagoProvCuenta As List(Of pago_prov_cuenta)
		Get
			If IsNothing(_lstPagoProvCuenta) Then
				_lstPagoProvCuenta = New List(Of pago_prov_cuenta)
				If Me.id > 0 Then _lstPagoProvCuenta = pago_prov_cuenta.FillListByEntidad_cuenta(Me.id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _lstPagoProvCuenta
		End Get
		Set(ByVal value As List(Of pago_prov_cuenta))
			_lstPagoProvCuenta = value
		End Set
	End Property
	''' <summary>
	''' cbu starts as "" so that the v_ properties, which read cbu.Length, do not fail on a new
	''' object.
	''' </summary>
	Public Sub New()
	  Me.id = 0
		Me.descripcion = ""
		Me.tipo = ""
		Me.banco = ""
		Me.cbu = ""
		Me.cuit = ""
		Me.entidad_id = 0
	End Sub
	''' <summary>
	''' Copies only the scalar fields. The cached Entidad and payment list are not carried over, so
	''' the clone loads them again on demand.
	''' </summary>
	Public Function Clone() As entidad_cuenta
		Clone = New entidad_cuenta
		Clone.id = Me.id
		Clone.descripcion = Me.descripcion
		Clone.tipo = Me.tipo
		Clone.banco = Me.banco
		Clone.cbu = Me.cbu
		Clone.cuit = Me.cuit
		Clone.entidad_id = Me.entidad_id
		Clone.EstadoFila = Me.EstadoFila

	End Function
	''' <summary>
	''' Every SELECT in the class uses the alias e. CargarFila reads columns by name, so their order
	''' here does not matter.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "e.id,e.descripcion,e.tipo,e.banco,e.cbu,e.cuit,e.entidad_id"
		End Get
	End Property
	''' <summary>
	''' Returns every row of the table with no filter.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of entidad_cuenta)

		Using _Comando As New MySqlCommand
			Dim _Lista As New List(Of entidad_cuenta)
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e"
			_Comando.Connection = _Conexion
			Dim _Adaptador As New MySqlDataAdapter(_Comando)
			Dim _Tabla As New DataTable
			_Adaptador.Fill(_Tabla)
			CargarLista(_Tabla, _Lista)
			Return _Lista

		End Using

	End Function
	Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of entidad_cuenta)

		Using _Comando As New MySqlCommand
			Dim _Lista As New List(Of entidad_cuenta)
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e" & vbCrLf
			_Comando.CommandText &= "WHERE entidad_id = ?entidad_id"
			_Comando.Parameters.AddWithValue("?entidad_id", entidad_id)
			_Comando.Connection = _Conexion
			Dim _Adaptador As New MySqlDataAdapter(_Comando)
			Dim _Tabla As New DataTable
			_Adaptador.Fill(_Tabla)
			CargarLista(_Tabla, _Lista)
			Return _Lista

		End Using

	End Function
	''' <summary>
	''' Appends to the list it is given rather than replacing it. An empty table leaves the list
	''' unchanged.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of entidad_cuenta))

		If Dt.Rows.Count > 0 Then
			For Each _Fila As DataRow In Dt.Rows
				Dim O As New entidad_cuenta
				CargarFila(_Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' Each NULL column becomes 0 or "", so loaded objects never hold Nothing strings. EstadoFila
	''' is left untouched.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad_cuenta)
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
		If Fila("tipo") IsNot DBNull.Value Then
			O.tipo = Fila("tipo")
		Else
			O.tipo = ""
		End If
		If Fila("banco") IsNot DBNull.Value Then
			O.banco = Fila("banco")
		Else
			O.banco = ""
		End If
		If Fila("cbu") IsNot DBNull.Value Then
			O.cbu = Fila("cbu")
		Else
			O.cbu = ""
		End If
		If Fila("cuit") IsNot DBNull.Value Then
			O.cuit = Fila("cuit")
		Else
			O.cuit = ""
		End If
		If Fila("entidad_id") IsNot DBNull.Value Then
			O.entidad_id = Fila("entidad_id")
		Else
			O.entidad_id = 0
		End If
	End Sub
	''' <summary>
	''' Loads into this instance. When no row matches, the fields keep whatever values they already
	''' had.
	''' </summary>
	Public Sub FillByentidad_cuenta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using _Comando As New MySqlCommand
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e WHERE id=?id"
			_Comando.Connection = _Conexion
			_Comando.Parameters.AddWithValue("id", Id)
			Dim _Adaptador As New MySqlDataAdapter(_Comando)
			Dim _Tabla As New DataTable
			_Adaptador.Fill(_Tabla)
			If _Tabla.Rows.Count > 0 Then
				CargarFila(_Tabla.Rows(0), Me)
			End If
		End Using
	End Sub
	''' <summary>
	''' When _tran is passed, the caller owns commit and rollback. Otherwise a transaction is
	''' started and committed or rolled back here. Any failure is rethrown as a plain Exception that
	''' carries only the message, so the original exception type is lost. The id is not sent, and
	''' afterwards it is taken from the key generated for this INSERT.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _MyField As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			' A connection opened here is left open afterwards.
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction() Else _Transaccion = _tran
			_Comando.Transaction = _Transaccion
			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "INSERT INTO entidad_cuenta (descripcion,tipo,banco,cbu,cuit,entidad_id) VALUES (?descripcion,?tipo,?banco,?cbu,?cuit,?entidad_id)"
				_Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60).Value = Me.descripcion
				_Comando.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = Me.tipo
				_Comando.Parameters.Add("?banco", MySqlDbType.VarChar, 60).Value = Me.banco
				_Comando.Parameters.Add("?cbu", MySqlDbType.VarChar, 30).Value = Me.cbu
				_Comando.Parameters.Add("?cuit", MySqlDbType.VarChar, 13).Value = Me.cuit
				_Comando.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = Me.entidad_id
				_Comando.ExecuteNonQuery()
				If IsNothing(_tran) Then
					_Transaccion.Commit()
				End If

			Catch ex As Exception
				If IsNothing(_tran) Then
					_Transaccion.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' Runs only after a successful ExecuteNonQuery, because every failure path rethrows
			' first.
			Me.id = _Comando.LastInsertedId
			Return _Comando.LastInsertedId
		End Using
	End Function
	''' <summary>
	''' Returns True whenever no exception is raised, even if no row has this id (for example, when
	''' id is 0).
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _MyField As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction() Else _Transaccion = _tran
			_Comando.Transaction = _Transaccion
			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "UPDATE entidad_cuenta SET descripcion=?descripcion,tipo=?tipo,banco=?banco,cbu=?cbu,cuit=?cuit,entidad_id=?entidad_id WHERE id=?id"
				_Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
				_Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60).Value = Me.descripcion
				_Comando.Parameters.Add("?tipo", MySqlDbType.Enum, 0).Value = Me.tipo
				_Comando.Parameters.Add("?banco", MySqlDbType.VarChar, 60).Value = Me.banco
				_Comando.Parameters.Add("?cbu", MySqlDbType.VarChar, 30).Value = Me.cbu
				_Comando.Parameters.Add("?cuit", MySqlDbType.VarChar, 13).Value = Me.cuit
				_Comando.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10).Value = Me.entidad_id
				_Comando.ExecuteNonQuery()
				If IsNothing(_tran) Then
					_Transaccion.Commit()
				End If

			Catch ex As Exception
				If IsNothing(_tran) Then
					_Transaccion.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
	''' <summary>
	''' When id is 0, NULL is sent in its place, so the row is inserted with the key the database
	''' assigns. When id is non-zero, a row with that key is updated, or else inserted with that id.
	''' Transactions and errors are handled as in Insert.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _MyField As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction() Else _Transaccion = _tran
			_Comando.Transaction = _Transaccion
			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "INSERT INTO entidad_cuenta (id,descripcion,tipo,banco,cbu,cuit,entidad_id) VALUES (?id,?descripcion,?tipo,?banco,?cbu,?cuit,?entidad_id)" & vbCrLf &
				" ON DUPLICATE KEY UPDATE descripcion=?descripcion,tipo=?tipo,banco=?banco,cbu=?cbu,cuit=?cuit,entidad_id=?entidad_id"
				_MyField = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If Me.id = 0 Then
					_MyField.Value = DBNull.Value
				Else
					_MyField.Value = Me.id
				End If
				_MyField = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
				_MyField.Value = Me.descripcion
				_MyField = _Comando.Parameters.Add("?tipo", MySqlDbType.Enum, 0)
				_MyField.Value = Me.tipo
				_MyField = _Comando.Parameters.Add("?banco", MySqlDbType.VarChar, 60)
				_MyField.Value = Me.banco
				_MyField = _Comando.Parameters.Add("?cbu", MySqlDbType.VarChar, 30)
				_MyField.Value = Me.cbu
				_MyField = _Comando.Parameters.Add("?cuit", MySqlDbType.VarChar, 13)
				_MyField.Value = Me.cuit
				_MyField = _Comando.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
				_MyField.Value = Me.entidad_id
				_Comando.ExecuteNonQuery()
				If IsNothing(_tran) Then
					_Transaccion.Commit()
				End If

			Catch ex As Exception
				If IsNothing(_tran) Then
					_Transaccion.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			' id is overwritten only when the driver reports a positive new key. Otherwise the
			' existing id is kept. Example: updating the existing row with id 15 returns 15.
			If _Comando.LastInsertedId > 0 Then Me.id = _Comando.LastInsertedId
			Return Me.id
		End Using
	End Function
	''' <summary>
	''' Returns True even when no row matched this id.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _MyField As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
			If IsNothing(_tran) Then _Transaccion = _Conexion.BeginTransaction() Else _Transaccion = _tran
			_Comando.Transaction = _Transaccion
			_Comando.Connection = _Conexion
			Try
				_Comando.CommandText = "DELETE FROM entidad_cuenta WHERE id=?id"
				_Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = Me.id
				_Comando.ExecuteNonQuery()
				If IsNothing(_tran) Then
					_Transaccion.Commit()
				End If

			Catch ex As Exception
				If IsNothing(_tran) Then
					_Transaccion.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
	Public ReadOnly Property v_banco_cbu As String
		Get
			Return Me.banco & " " & Me.cbu
		End Get
	End Property
	''' <summary>
	''' Uses v_cbuCuenta, so a cbu that is not 22 characters leaves the text ending in a space.
	''' </summary>
	Public ReadOnly Property v_descripcion_banco_cuenta As String
		Get
			Return Me.descripcion & " " & Me.banco & " " & Me.v_cbuCuenta
		End Get
	End Property
	''' <summary>
	''' Worked through with cbu "0123456789012345678901": this property returns "012", v_cbuSucursal
	''' returns "3456", and v_cbuVerificadorBloque1 returns "7".
	''' </summary>
	Public ReadOnly Property v_cbuBanco As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(0, 3)
			Else
				Return ""
			End If
		End Get
	End Property
	Public ReadOnly Property v_cbuSucursal As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(3, 4)
			Else
				Return ""
			End If
		End Get
	End Property
	Public ReadOnly Property v_cbuVerificadorBloque1 As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(7, 1)
			Else
				Return ""
			End If
		End Get
	End Property
	''' <summary>
	''' Takes indexes 8 through 20, which leaves out the final character. With the sample cbu it
	''' returns "8901234567890".
	''' </summary>
	Public ReadOnly Property v_cbuCuenta As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(8, 13)
			Else
				Return ""
			End If
		End Get
	End Property
	''' <summary>
	''' The last 10 characters of v_cbuCuenta, at indexes 11 through 20. With the sample cbu it
	''' returns "1234567890". FillByNroCuenta compares against these same positions.
	''' </summary>
	Public ReadOnly Property v_cbuCuentaNro As String
		Get
			If Me.cbu.Length = 22 Then
				Return Right(Me.v_cbuCuenta, 10)
			Else
				Return ""
			End If
		End Get
	End Property
	''' <summary>
	''' Joins the character at index 8, the last three characters of v_cbuSucursal, and the result
	''' of CerosAIzq on v_cbuCuentaNro with length 11. With the sample cbu this is "8", then "456",
	''' then that result.
	''' </summary>
	Public ReadOnly Property v_cbuNroCuentaMacro As String
		Get
			If Me.cbu.Length = 22 Then
				Dim _TipoCuenta As String = Me.cbu.Substring(8, 1)
				Dim _Sucursal As String = Right(Me.v_cbuSucursal, 3)
				Dim _NroCuenta As String = FuncUtiles.CerosAIzq(Me.v_cbuCuentaNro, 11, "0", True)
				Return _TipoCuenta & _Sucursal & _NroCuenta
			Else
				Return ""
			End If
		End Get
	End Property
	''' <summary>
	''' Builds a 26-character string by inserting "0", "000" and "00" between pieces of cbu. Indexes
	''' 17 and 21 are not used. With the sample cbu the result is "00123456700089000123456890".
	''' </summary>
	Public ReadOnly Property v_cbuGalicia As String
		Get
			If Me.cbu.Length = 22 Then
				Dim _cbuGalicia As String = Me.cbu.Substring(0, 3)
				Dim _sucursal As String = Me.cbu.Substring(3, 4)
				Dim _verificador As String = Me.cbu.Substring(7, 1)
				Dim _tipoCuenta As String = Me.cbu.Substring(8, 1)
				Dim _monedaCuenta As String = Me.cbu.Substring(9, 1)
				Dim _nroCta As String = Me.cbu.Substring(10, 7)
				Dim _ver1 As String = Me.cbu.Substring(18, 1)
				Dim _ver2 As String = Me.cbu.Substring(19, 1)
				Dim _ver3 As String = Me.cbu.Substring(20, 1)
				Return "0" & _cbuGalicia & _sucursal & _verificador & "000" & _tipoCuenta & _monedaCuenta & "00" & _nroCta & _ver1 & _ver2 & _ver3
			Else
				Return ""
			End If
		End Get
	End Property
	Public ReadOnly Property v_cbuTipoCuenta As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(8, 1)
			Else
				Return ""
			End If
		End Get
	End Property
	Public ReadOnly Property v_cbuMonedaCuenta As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(9, 1)
			Else
				Return ""
			End If
		End Get
	End Property
	''' <summary>
	''' Indexes 10 through 16. This matches _nroCta in v_cbuGalicia.
	''' </summary>
	Public ReadOnly Property v_cbuFolioCuenta As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(10, 7)
			Else
				Return ""
			End If
		End Get
	End Property
	''' <summary>
	''' Yields 8 characters, or "" when cbu is not 22 characters long, because each part returns ""
	''' in that case.
	''' </summary>
	Public ReadOnly Property v_cbuBloque1 As String
		Get
			Return Me.v_cbuBanco & Me.v_cbuSucursal & Me.v_cbuVerificadorBloque1
		End Get
	End Property
	''' <summary>
	''' Indexes 8 through 21. It begins with v_cbuCuenta and ends with v_cbuVerificadorBloque2.
	''' </summary>
	Public ReadOnly Property v_cbuBloque2 As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(8, 14)
			Else
				Return ""
			End If
		End Get
	End Property
	Public ReadOnly Property v_cbuVerificadorBloque2 As String
		Get
			If Me.cbu.Length = 22 Then
				Return Me.cbu.Substring(21, 1)
			Else
				Return ""
			End If
		End Get
	End Property

	''' <summary>
	''' An empty id list returns an empty list without running a query.
	''' </summary>
	Public Shared Function FillListByEntidadIds(ByVal EntidadIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of entidad_cuenta)

		Using _Comando As New MySqlCommand

			Dim _Lista As New List(Of entidad_cuenta)

			If EntidadIds.Count > 0 Then

				Dim _listItems As String

				' _listItems starts as Nothing, which & treats as "". The ids are Integers, so
				' only numeric text enters the IN clause. Example: [3, 7] builds "3,7," and is
				' trimmed to "3,7". Duplicate ids do not duplicate rows.
				For Each _item In EntidadIds
					_listItems &= _item & ","
				Next
				_listItems = _listItems.Remove(_listItems.Length - 1)

				With _Comando
					.CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e" & vbCrLf & " where entidad_id IN (" & _listItems & ")"
					.Connection = _Conexion
					Dim _Adaptador As New MySqlDataAdapter(_Comando)
					Dim _Tabla As New DataTable
					_Adaptador.Fill(_Tabla)
					CargarLista(_Tabla, _Lista)
				End With
			End If

			Return _Lista

		End Using


	End Function
	''' <summary>
	''' Uses the session connection instead of one passed in. MySQL SUBSTR is 1-based, so position
	''' 12 with length 10 covers the same characters as v_cbuCuentaNro. When several rows match,
	''' only the first is loaded; when none match, the fields stay unchanged.
	''' </summary>
	Public Sub FillByNroCuenta(ByVal NroCuenta As String)
		Using _Comando As New MySqlCommand
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e WHERE SUBSTR(cbu,12,10)=?NroCuenta"
			_Comando.Connection = ClsVariablesSesion.Instancia.getConn
			_Comando.Parameters.AddWithValue("NroCuenta", NroCuenta)
			Dim _Adaptador As New MySqlDataAdapter(_Comando)
			Dim _Tabla As New DataTable
			_Adaptador.Fill(_Tabla)
			If _Tabla.Rows.Count > 0 Then
				CargarFila(_Tabla.Rows(0), Me)
			End If
		End Using
	End Sub
	''' <summary>
	''' Returns Nothing when no row has this cbu, and the first row when several do.
	''' </summary>
	Public Shared Function FillByCBU(ByVal CBU As String) As entidad_cuenta

		Using _Comando As New MySqlCommand

			Dim _Lista As New List(Of entidad_cuenta)

			_Comando.CommandText = "SELECT " & CAMPOS & " FROM entidad_cuenta e WHERE cbu=?CBU"
			With _Comando
				.Parameters.AddWithValue("CBU", CBU)
				.Connection = ClsVariablesSesion.Instancia.getConn

				Dim _Adaptador As New MySqlDataAdapter(_Comando)
				Dim _Tabla As New DataTable

				_Adaptador.Fill(_Tabla)
				CargarLista(_Tabla, _Lista)
			End With
			Return _Lista.FirstOrDefault()
		End Using
	End Function
End Class

' Loads rows of the ingreso_tipo MySQL table into objects and writes them back. Each read runs a
' SELECT into a DataTable and passes its rows through CargarLista and CargarFila, which turn
' DBNull into 0 or "". Each write opens the connection when needed, then either runs in its own
' transaction or joins the one passed in, in which case the caller commits or rolls back. Cuenta
' and CentroCosto turn the stored ids into objects from the lists in ClsEnumerados.Instancia and
' keep the result.
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class ingreso_tipo
	Public Property id As Integer
	Public Property descripcion As String
	Public Property pertenece As String

	Public Property cuenta_id As Integer
	Public Property centro_costo_id As Integer

	Public Property EstadoFila As Char

	''' <summary>
	''' This getter never returns Nothing. A cuenta_id of 0 or less gives a new empty cuenta, and
	''' that empty cuenta is cached too. Setting Nothing makes the next read resolve the account
	''' again.
	''' </summary>
	Public Property Cuenta As cuenta
		Get
			If _Cuenta Is Nothing Then
				_Cuenta = New cuenta
				If _cuenta_id > 0 Then
					' With no cached account of this id the empty one stays. The result stays cached
					' until Cuenta is set, so a later change to cuenta_id is not reflected.
					_Cuenta = If((From c In ClsEnumerados.Instancia.Cuentas Where c.id = cuenta_id).FirstOrDefault, _Cuenta)
				End If
			End If
			Return _Cuenta
		End Get
		Set(ByVal value As cuenta)
			_Cuenta = value
		End Set
	End Property
	Dim _Cuenta As cuenta


	''' <summary>
	''' The match is on entidad_id, not on an id field. As with Cuenta, the fallback empty
	''' centro_costo is cached, so a later change to centro_costo_id is not picked up until the
	''' property is set.
	''' </summary>
	Public Property CentroCosto As centro_costo
		Get
			If _CentroCosto Is Nothing Then
				_CentroCosto = New centro_costo
				If centro_costo_id > 0 Then
					Dim oCC = ClsEnumerados.Instancia.lstCentroCostos.Find(Function(x) x.entidad_id = centro_costo_id)
					If oCC IsNot Nothing Then
						_CentroCosto = oCC
					End If
				End If
			End If
			Return _CentroCosto
		End Get
		Set(ByVal value As centro_costo)
			_CentroCosto = value
		End Set
	End Property
	Dim _CentroCosto As centro_costo
#Region "Listas"
	''' <summary>
	''' This property is never Nothing when read. The first read creates an empty list so callers
	''' can Add at once, and after Nothing is assigned the next read creates a fresh list.
	''' </summary>
	Public Property lstTarjetaLiquidacionAcreditacion As List(Of tarjeta_liquidacion_acreditacion)
		Get
			If _lstTarjetaLiquidacionAcreditacion Is Nothing Then
				_lstTarjetaLiquidacionAcreditacion = New List(Of tarjeta_liquidacion_acreditacion)
			End If
			Return _lstTarjetaLiquidacionAcreditacion
		End Get
		Set(value As List(Of tarjeta_liquidacion_acreditacion))
			_lstTarjetaLiquidacionAcreditacion = value
		End Set
	End Property
	Dim _lstTarjetaLiquidacionAcreditacion As List(Of tarjeta_liquidacion_acreditacion)

#End Region

#Region "Inicializaciones"

	''' <summary>
	''' Every column carries the alias i, so each SELECT built from this string must alias the table
	''' as i. CargarFila reads these same five names, so adding a column means changing both places.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return "i.id,i.descripcion,i.pertenece,i.cuenta_id,i.centro_costo_id"
		End Get
	End Property

	Public Sub New()
		id = 0
		descripcion = ""
		pertenece = ""
		cuenta_id = 0
		centro_costo_id = 0
	End Sub

	''' <summary>
	''' Only the scalar fields are copied. The cached Cuenta, CentroCosto and list stay behind, so
	''' the clone resolves its own on first read.
	''' </summary>
	Public Function Clone() As ingreso_tipo
		Dim _Clon As New ingreso_tipo
		_Clon.id = id
		_Clon.descripcion = descripcion
		_Clon.pertenece = pertenece
		_Clon.cuenta_id = cuenta_id
		_Clon.centro_costo_id = centro_costo_id
		_Clon.EstadoFila = EstadoFila

		Return _Clon
	End Function

	''' <summary>
	''' This returns every row in no set order, or an empty list when the table is empty.
	''' MySqlDataAdapter.Fill opens a closed connection and closes it again afterwards.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ingreso_tipo)
		Using _Comando As New MySqlCommand
			Dim Lista As New List(Of ingreso_tipo)
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM ingreso_tipo i"
			_Comando.Connection = _Conexion
			Dim _Adaptador As New MySqlDataAdapter(_Comando)
			Dim _Tabla As New DataTable
			_Adaptador.Fill(_Tabla)
			CargarLista(_Tabla, Lista)
			Return Lista
		End Using
	End Function
	''' <summary>
	''' devuelve todos los tipos de una cuenta dada
	''' </summary>
	Public Shared Function FillListByCuenta(ByVal cuenta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of ingreso_tipo)
		Using _Comando As New MySqlCommand
			Dim Lista As New List(Of ingreso_tipo)
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM ingreso_tipo i" & vbCrLf
			_Comando.CommandText += "WHERE cuenta_id = ?cuenta_id"
			' The id travels as a bound parameter, not as text joined into the SQL.
			_Comando.Parameters.AddWithValue("?cuenta_id", cuenta_id)
			_Comando.Connection = _Conexion
			Dim _Adaptador As New MySqlDataAdapter(_Comando)
			Dim _Tabla As New DataTable
			_Adaptador.Fill(_Tabla)
			CargarLista(_Tabla, Lista)
			Return Lista
		End Using
	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ingreso_tipo))
		If Dt.Rows.Count > 0 Then
			For Each _Fila As DataRow In Dt.Rows
				Dim _O As New ingreso_tipo
				CargarFila(_Fila, _O)
				Lista.Add(_O)
			Next
		End If
	End Sub

	''' <summary>
	''' Nulls become the same values the constructor sets. A NULL pertenece or centro_costo_id
	''' therefore reads back as "" or 0, and Insert, Update and InsertUpdate write those values as
	''' NULL again.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ingreso_tipo)
		If Not Fila("id") Is DBNull.Value Then
			' The conversion from the column value to Integer is implicit.
			O.id = Fila("id")
		Else
			O.id = 0
		End If
		If Not Fila("descripcion") Is DBNull.Value Then
			O.descripcion = Fila("descripcion")
		Else
			O.descripcion = ""
		End If
		If Not Fila("pertenece") Is DBNull.Value Then
			O.pertenece = Fila("pertenece")
		Else
			O.pertenece = ""
		End If

		If Not Fila("cuenta_id") Is DBNull.Value Then
			O.cuenta_id = Fila("cuenta_id")
		Else
			O.cuenta_id = 0
		End If

		If Not Fila("centro_costo_id") Is DBNull.Value Then
			O.centro_costo_id = Fila("centro_costo_id")
		Else
			O.centro_costo_id = 0
		End If
	End Sub

	''' <summary>
	''' The row is loaded into this same instance. If no row has the given id, every field keeps its
	''' current value, so a caller cannot tell a miss from a hit without checking id.
	''' </summary>
	Public Sub FillByingreso_tipo(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using _Comando As New MySqlCommand
			_Comando.CommandText = "SELECT " & CAMPOS & " FROM ingreso_tipo i WHERE id=?id"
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

#End Region

#Region "Save"
	''' <summary>
	''' Insertar
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' The INSERT leaves out id so the database assigns it. On success that id is stored in
		' Me.id and returned.
		Dim _Entidad As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			Try
				If _Conexion.State <> ConnectionState.Open Then
					_Conexion.Open()
				End If
				' When a transaction is passed in, this method neither commits nor rolls back, and
				' the caller stays responsible for ending it.
				If IsNothing(_tran) Then
					_Transaccion = _Conexion.BeginTransaction()
				Else
					_Transaccion = _tran
				End If
				_Comando.Transaction = _Transaccion
				_Comando.Connection = _Conexion

				Try
					_Comando.CommandText = "INSERT INTO ingreso_tipo (descripcion,pertenece,cuenta_id,centro_costo_id) VALUES (?descripcion,?pertenece,?cuenta_id,?centro_costo_id)"

					_Entidad = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
					_Entidad.Value = descripcion


					' An empty pertenece is sent as NULL.
					_Entidad = _Comando.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
					If pertenece = "" Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = pertenece
					End If

					' cuenta_id is written as is, even when it is 0, while centro_costo_id is
					' turned into NULL when it is 0.
					_Entidad = _Comando.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
					_Entidad.Value = cuenta_id


					_Entidad = _Comando.Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
					If centro_costo_id = 0 Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = centro_costo_id
					End If


					_Comando.ExecuteNonQuery()
					If _tran Is Nothing Then
						_Transaccion.Commit()
					End If

				Catch ex As System.Exception
					If _tran Is Nothing Then
						_Transaccion.Rollback()
					End If
					' Only the message survives. The original exception type, inner exception and
					' stack trace are dropped, so callers can catch nothing more specific than
					' System.Exception.
					Throw New System.Exception(ex.Message)
				End Try
				' LastInsertedId is a Long, and it is narrowed to Integer here and in the return
				' value.
				Me.id = _Comando.LastInsertedId
				Return _Comando.LastInsertedId
			Finally
			End Try
		End Using
	End Function
	''' <summary>
	''' Actualizar
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		' The row is matched by the current id. If no row has that id, nothing changes and the
		' result is still True, so True only means no exception was raised.
		Dim _Entidad As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			Try
				If _Conexion.State <> ConnectionState.Open Then
					_Conexion.Open()
				End If
				If IsNothing(_tran) Then
					_Transaccion = _Conexion.BeginTransaction()
				Else
					_Transaccion = _tran
				End If
				_Comando.Transaction = _Transaccion
				_Comando.Connection = _Conexion

				Try
					_Comando.CommandText = "UPDATE ingreso_tipo SET descripcion=?descripcion,pertenece=?pertenece,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id WHERE id=?id"

					_Entidad = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
					_Entidad.Value = id

					_Entidad = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
					_Entidad.Value = descripcion


					_Entidad = _Comando.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
					If pertenece = "" Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = pertenece
					End If

					_Entidad = _Comando.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
					_Entidad.Value = cuenta_id


					_Entidad = _Comando.Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
					If centro_costo_id = 0 Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = centro_costo_id
					End If

					_Comando.ExecuteNonQuery()
					If _tran Is Nothing Then
						_Transaccion.Commit()
					End If

				Catch ex As System.Exception
					If _tran Is Nothing Then
						_Transaccion.Rollback()
					End If
					Throw New System.Exception(ex.Message)
				End Try

				Return True
			Finally
			End Try
		End Using
	End Function
	''' <summary>
	''' Insertar o Actualizar por PK
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' An id of 0 is sent as NULL, so the database assigns a new key and a row is inserted. A
		' nonzero id that already exists hits ON DUPLICATE KEY and updates that row instead. For
		' example, id 0 with descripcion "X" inserts a new row, while id 5 overwrites row 5 or
		' creates it.
		Dim _Entidad As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			Try
				If _Conexion.State <> ConnectionState.Open Then
					_Conexion.Open()
				End If
				If IsNothing(_tran) Then
					_Transaccion = _Conexion.BeginTransaction()
				Else
					_Transaccion = _tran
				End If
				_Comando.Transaction = _Transaccion
				_Comando.Connection = _Conexion

				Try
					_Comando.CommandText = "INSERT INTO ingreso_tipo (id,descripcion,pertenece,cuenta_id,centro_costo_id) VALUES (?id,?descripcion,?pertenece,?cuenta_id,?centro_costo_id)" & vbCrLf &
						" ON DUPLICATE KEY UPDATE descripcion=?descripcion,pertenece=?pertenece,cuenta_id=?cuenta_id,centro_costo_id=?centro_costo_id"

					_Entidad = _Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
					If id = 0 Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = id
					End If

					_Entidad = _Comando.Parameters.Add("?descripcion", MySqlDbType.VarChar, 60)
					_Entidad.Value = descripcion


					_Entidad = _Comando.Parameters.Add("?pertenece", MySqlDbType.Enum, 0)
					If pertenece = "" Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = pertenece
					End If

					_Entidad = _Comando.Parameters.Add("?cuenta_id", MySqlDbType.UInt32, 10)
					_Entidad.Value = cuenta_id


					_Entidad = _Comando.Parameters.Add("?centro_costo_id", MySqlDbType.Int32, 10)
					If centro_costo_id = 0 Then
						_Entidad.Value = System.DBNull.Value
					Else
						_Entidad.Value = centro_costo_id
					End If

					_Comando.ExecuteNonQuery()
					If _tran Is Nothing Then
						_Transaccion.Commit()
					End If

				Catch ex As System.Exception
					If _tran Is Nothing Then
						_Transaccion.Rollback()
					End If
					Throw New System.Exception(ex.Message)
				End Try

				' The guard keeps the current id whenever the driver reports 0. The method returns
				' the reported value, not id, so callers should read id after the call.
				If _Comando.LastInsertedId > 0 Then
					id = _Comando.LastInsertedId
				End If
				Return _Comando.LastInsertedId
			Finally
			End Try
		End Using
	End Function
	''' <summary>
	''' Eliminar
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		' The delete goes by id alone, and True comes back even when no row matched.
		Dim _Entidad As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Using _Comando As New MySqlCommand
			Try
				If _Conexion.State <> ConnectionState.Open Then
					_Conexion.Open()
				End If
				If IsNothing(_tran) Then
					_Transaccion = _Conexion.BeginTransaction()
				Else
					_Transaccion = _tran
				End If
				_Comando.Transaction = _Transaccion
				_Comando.Connection = _Conexion

				Try
					_Comando.CommandText = "DELETE FROM ingreso_tipo WHERE id=?id"
					_Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
					_Comando.ExecuteNonQuery()
					If _tran Is Nothing Then
						_Transaccion.Commit()
					End If

				Catch ex As System.Exception
					If _tran Is Nothing Then
						_Transaccion.Rollback()
					End If
					Throw New System.Exception(ex.Message)
				End Try

				Return True
			Finally
			End Try
		End Using
	End Function

#End Region

#Region "Funciones públicas"
	''' <summary>
	''' Cuenta never returns Nothing, so an unknown cuenta_id yields the description of an empty
	''' cuenta instead of a null reference.
	''' </summary>
	Public ReadOnly Property Cuenta_Descripcion As String
		Get
			Return Cuenta.descripcion
		End Get
	End Property

	''' <summary>
	''' This reads the nombre of the resolved or empty centro_costo, following the same fallback as
	''' CentroCosto.
	''' </summary>
	Public ReadOnly Property vCentroCosto As String
		Get
			Return CentroCosto.nombre
		End Get
	End Property

#End Region


End Class

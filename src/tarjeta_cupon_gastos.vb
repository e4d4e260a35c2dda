' Maps rows of the tarjeta_cupon_gastos MySQL table to objects and writes them back. The FillList
' functions and FillBytarjeta_cupon_gastos run a SELECT over the CAMPOS column list and pass each
' row through CargarLista and CargarFila, which turn database NULLs into 0 or an empty string.
' Insert, Update, InsertUpdate and Delete open the connection if needed, then either join a
' caller's transaction or start, commit and roll back their own. An empty formula is stored as
' NULL, matching how reads map NULL back to an empty string.
Imports MySql.Data.MySqlClient
Partial Public Class tarjeta_cupon_gastos

	Private _id As Int32
	Private _importe As Decimal
	Private _formula As String
	Private _pago_tarjeta_id As Int32
	Private _tarjeta_percepcion_id As Int32
	''' <summary>
	''' Defaults match what CargarFila assigns for NULL columns, so a new object and one read from a
	''' row full of NULLs look the same.
	''' </summary>
	Public Sub New()

		id = 0
		importe = 0.0
		formula = ""
		pago_tarjeta_id = 0
		tarjeta_percepcion_id = 0
	End Sub

	''' <summary>
	''' If the connection is closed, the data adapter opens it for Fill and closes it again; the
	''' caller keeps ownership of the connection.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)

		Using _Command As New MySqlCommand()

			Dim _List As New List(Of tarjeta_cupon_gastos)
			_Command.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cupon_gastos t"
			_Command.Connection = _Conexion
			Dim _Da As New MySqlDataAdapter(_Command)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _List)
			Return _List
		End Using
	End Function

    ''' <summary>
    ''' Builds one numbered placeholder per id, so for ids 7 and 9 the clause reads IN
    ''' (?pago_tarjeta_id0,?pago_tarjeta_id1) with 7 and 9 bound as parameters. For an empty list no
    ''' query runs and the function returns Nothing rather than an empty list.
    ''' </summary>
    Public Shared Function FillListByPagoTarjetaIds(ByVal PagoTarjetaIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)
        If PagoTarjetaIds.Count > 0 Then
            Using _Command As New MySqlCommand()
                Dim _List As New List(Of tarjeta_cupon_gastos)
                Dim IdsString As String = ""
                Dim Indice As Integer = 0
                For Each PagoTarjetaId As Integer In PagoTarjetaIds
                    IdsString += "?pago_tarjeta_id" & Indice & ","
                    _Command.Parameters.AddWithValue("?pago_tarjeta_id" & Indice, PagoTarjetaId)
                    Indice += 1
                Next
                'quito la ultima coma
                IdsString = IdsString.Remove(IdsString.Length - 1)
                _Command.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cupon_gastos t" & vbCrLf
                _Command.CommandText += "WHERE pago_tarjeta_id IN (" & IdsString & ")"
                _Command.Connection = _Conexion
                Dim _Da As New MySqlDataAdapter(_Command)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                CargarLista(_Dt, _List)
                Return _List
            End Using
        End If
    End Function
    ''' <summary>
    ''' Same flow as FillList, narrowed to one payment id; an id with no matching rows gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function FillListByPagoTarjeta(ByVal pago_tarjeta_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)

		Using _Command As New MySqlCommand()

			Dim _List As New List(Of tarjeta_cupon_gastos)
			_Command.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cupon_gastos t" & vbCrLf
			_Command.CommandText += "WHERE pago_tarjeta_id = ?pago_tarjeta_id"
			_Command.Parameters.AddWithValue("?pago_tarjeta_id", pago_tarjeta_id)
			_Command.Connection = _Conexion
			Dim _Da As New MySqlDataAdapter(_Command)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _List)
			Return _List
		End Using
	End Function
	''' <summary>
	''' Same flow as FillListByPagoTarjeta, filtered on the perception id instead.
	''' </summary>
	Public Shared Function FillListByTarjeta_Percepcion(ByVal tarjeta_percepcion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_cupon_gastos)

		Using _Command As New MySqlCommand()

			Dim _List As New List(Of tarjeta_cupon_gastos)
			_Command.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cupon_gastos t" & vbCrLf
			_Command.CommandText += "WHERE tarjeta_percepcion_id = ?tarjeta_percepcion_id"
			_Command.Parameters.AddWithValue("?tarjeta_percepcion_id", tarjeta_percepcion_id)
			_Command.Connection = _Conexion
			Dim _Da As New MySqlDataAdapter(_Command)
			Dim _Dt As New DataTable
			_Da.Fill(_Dt)
			CargarLista(_Dt, _List)
			Return _List
		End Using
	End Function


	''' <summary>
	''' Appends to the list it receives, so rows are added after any items already in it; an empty
	''' table leaves the list unchanged.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_cupon_gastos))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New tarjeta_cupon_gastos()
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' Each column is checked against DBNull before the cast, because CType on DBNull would throw;
	''' NULL ids become 0 and a NULL formula becomes an empty string. Columns are read by name, so
	''' the query must select all five names listed in CAMPOS.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_cupon_gastos)
		If Fila.Item("id") IsNot DBNull.Value Then
			O.id = CType((Fila.Item("id")), Int32)
		Else
			O.id = 0
		End If
		If Fila.Item("importe") IsNot DBNull.Value Then
			O.importe = CType((Fila.Item("importe")), Decimal)
		Else
			O.importe = 0.0
		End If
		If Fila.Item("formula") IsNot DBNull.Value Then
			O.formula = CType((Fila.Item("formula")), String)
		Else
			O.formula = ""
		End If
		If Fila.Item("pago_tarjeta_id") IsNot DBNull.Value Then
			O.pago_tarjeta_id = CType((Fila.Item("pago_tarjeta_id")), Int32)
		Else
			O.pago_tarjeta_id = 0
		End If
		If Fila.Item("tarjeta_percepcion_id") IsNot DBNull.Value Then
			O.tarjeta_percepcion_id = CType((Fila.Item("tarjeta_percepcion_id")), Int32)
		Else
			O.tarjeta_percepcion_id = 0
		End If
	End Sub
	''' <summary>
	''' Loads into this instance; when no row has the id, every property keeps its current value.
	''' </summary>
	Public Sub FillBytarjeta_cupon_gastos(Id As Int32, ByRef _Conexion As MySqlConnection)

		Using _Command As New MySqlCommand()
			_Command.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_cupon_gastos t WHERE id=?id"
			_Command.Connection = _Conexion
			_Command.Parameters.AddWithValue("id", Id)
			Dim _Da As New MySqlDataAdapter(_Command)
			Dim dt As New DataTable
			_Da.Fill(dt)
			If dt.Rows.Count > 0 Then
				Dim Fila As DataRow = dt.Rows(0)
				CargarFila(Fila, Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Copies the five column values plus EstadoFila into a new object; the cached Pago_Tarjeta and
	''' Tarjeta_Percepcion are not copied, so the clone loads them again on first read.
	''' </summary>
	Public Function Clone() As tarjeta_cupon_gastos
		Dim tarjeta_cupon_gastosClon As New tarjeta_cupon_gastos
		tarjeta_cupon_gastosClon.id = id
		tarjeta_cupon_gastosClon.importe = importe
		tarjeta_cupon_gastosClon.formula = formula
		tarjeta_cupon_gastosClon.pago_tarjeta_id = pago_tarjeta_id
		tarjeta_cupon_gastosClon.tarjeta_percepcion_id = tarjeta_percepcion_id
		tarjeta_cupon_gastosClon.EstadoFila = EstadoFila

		Return tarjeta_cupon_gastosClon
	End Function
	''' <summary>
	''' Lets the database assign the id, then stores the generated key in id and returns it. With
	''' _tran supplied, the command joins that transaction and commit or rollback is left to the
	''' caller; otherwise this method commits on success and rolls back on failure. Any error is
	''' rethrown as a plain Exception carrying only the original message.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim ldParam As New MySqlParameter
        Dim _Transaction As MySqlTransaction
        Dim _Command As New MySqlCommand()
        Try
            ' The connection is opened if needed but never closed here, so it stays open for the
            ' caller.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                _Transaction = _Conexion.BeginTransaction
            Else
                _Transaction = _tran
            End If
            _Command.Transaction = _Transaction
            _Command.Connection = _Conexion
            Try
                _Command.CommandText = "INSERT INTO tarjeta_cupon_gastos (importe,formula,pago_tarjeta_id,tarjeta_percepcion_id) VALUES (?importe,?formula,?pago_tarjeta_id,?tarjeta_percepcion_id)"
				ldParam = _Command.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				ldParam.Value = importe
				ldParam = _Command.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
				' An empty formula is written as NULL; CargarFila reads NULL back as an empty
				' string, so the value round-trips.
				If formula = "" Then
					ldParam.Value = DBNull.Value
				Else
					ldParam.Value = formula
				End If
				ldParam = _Command.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
				ldParam.Value = pago_tarjeta_id
				ldParam = _Command.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
				ldParam.Value = tarjeta_percepcion_id
				_Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _Transaction.Commit()
                End If
            Catch Ex As Exception
                If _tran Is Nothing Then
                    _Transaction.Rollback()
                End If
                Throw New Exception(Ex.Message)
            End Try
            ' id is updated so that a following Update or Delete on this object targets the new
            ' row.
            id = _Command.LastInsertedId
			Return _Command.LastInsertedId

		Finally
			If _Command IsNot Nothing Then _Command.Dispose()
		End Try
	End Function
	''' <summary>
	''' Writes all four value columns to the row whose key equals id and returns True whenever no
	''' exception is raised, even if no row matched. Transaction handling matches Insert.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

		Dim ldParam As New MySqlParameter
		Dim _Transaction As MySqlTransaction
		Dim _Command As New MySqlCommand()
		Try
			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				_Transaction = _Conexion.BeginTransaction
			Else
				_Transaction = _tran
			End If
			_Command.Transaction = _Transaction
			_Command.Connection = _Conexion
			Try
				_Command.CommandText = "UPDATE tarjeta_cupon_gastos SET importe=?importe,formula=?formula,pago_tarjeta_id=?pago_tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id WHERE id=?id"
				ldParam = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				ldParam.Value = id
				ldParam = _Command.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				ldParam.Value = importe
				ldParam = _Command.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
				If formula = "" Then
					ldParam.Value = DBNull.Value
				Else
					ldParam.Value = formula
				End If
				ldParam = _Command.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
				ldParam.Value = pago_tarjeta_id
				ldParam = _Command.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
				ldParam.Value = tarjeta_percepcion_id
				_Command.ExecuteNonQuery()
				If _tran Is Nothing Then
					_Transaction.Commit()
				End If
			Catch Ex As Exception
				If _tran Is Nothing Then
					_Transaction.Rollback()
				End If
				Throw New Exception(Ex.Message)
			End Try
			Return True

		Finally
			If _Command IsNot Nothing Then _Command.Dispose()
		End Try
	End Function
	''' <summary>
	''' Upsert in one statement: an id of 0 is sent as NULL so the database assigns a new key, while
	''' an id that collides with an existing key takes the ON DUPLICATE KEY UPDATE path and rewrites
	''' the other four columns.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
		Dim ldParam As New MySqlParameter
		Dim _Transaction As MySqlTransaction
		Dim _Command As New MySqlCommand()
		Try
			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				_Transaction = _Conexion.BeginTransaction
			Else
				_Transaction = _tran
			End If
			_Command.Transaction = _Transaction
			_Command.Connection = _Conexion
			Try
				_Command.CommandText = "INSERT INTO tarjeta_cupon_gastos (id,importe,formula,pago_tarjeta_id,tarjeta_percepcion_id) VALUES (?id,?importe,?formula,?pago_tarjeta_id,?tarjeta_percepcion_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE importe=?importe,formula=?formula,pago_tarjeta_id=?pago_tarjeta_id,tarjeta_percepcion_id=?tarjeta_percepcion_id"
				ldParam = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If id = 0 Then
					ldParam.Value = DBNull.Value
				Else
					ldParam.Value = id
				End If
				ldParam = _Command.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				ldParam.Value = importe
				ldParam = _Command.Parameters.Add("?formula", MySqlDbType.VarChar, 250)
				If formula = "" Then
					ldParam.Value = DBNull.Value
				Else
					ldParam.Value = formula
				End If
				ldParam = _Command.Parameters.Add("?pago_tarjeta_id", MySqlDbType.UInt32, 10)
				ldParam.Value = pago_tarjeta_id
				ldParam = _Command.Parameters.Add("?tarjeta_percepcion_id", MySqlDbType.UInt24, 5)
				ldParam.Value = tarjeta_percepcion_id
				_Command.ExecuteNonQuery()
				If _tran Is Nothing Then
					_Transaction.Commit()
				End If
			Catch Ex As Exception
				If _tran Is Nothing Then
					_Transaction.Rollback()
				End If
				Throw New Exception(Ex.Message)
			End Try
			' id changes only when LastInsertedId is positive, so an existing id is kept when no
			' new key is reported; the raw LastInsertedId is returned either way.
			If _Command.LastInsertedId > 0 Then
				id = _Command.LastInsertedId
			End If
			Return _Command.LastInsertedId

		Finally
			If _Command IsNot Nothing Then _Command.Dispose()
		End Try
	End Function

	''' <summary>
	''' Removes the row keyed by id and returns True when no exception is raised, whether or not a
	''' row existed; the object itself keeps its values. Transaction handling matches Insert.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim lparam As New MySqlParameter
		Dim _Transaction As MySqlTransaction
		Dim _Command As New MySqlCommand()
		Try
			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				_Transaction = _Conexion.BeginTransaction
			Else
				_Transaction = _tran
			End If
			_Command.Transaction = _Transaction
			_Command.Connection = _Conexion
			Try
				_Command.CommandText = "DELETE FROM tarjeta_cupon_gastos WHERE id=?id"
				_Command.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
				_Command.ExecuteNonQuery()
				If _tran Is Nothing Then
					_Transaction.Commit()
				End If
			Catch Ex As Exception
				If _tran Is Nothing Then
					_Transaction.Rollback()
				End If
				Throw New Exception(Ex.Message)
			End Try
			Return True
		Finally
			If _Command IsNot Nothing Then _Command.Dispose()
		End Try
	End Function
	''' <summary>
	''' Every SELECT here uses this list with the alias t, and CargarFila reads these exact names,
	''' so adding a column means updating both.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "t.id,t.importe,t.formula,t.pago_tarjeta_id,t.tarjeta_percepcion_id"
		End Get
	End Property

	Public Property id() As Int32
		Get
			Return _id
		End Get
		Set(ByVal _val As Int32)
			_id = _val
		End Set
	End Property
	Public Property importe() As Decimal
		Get
			Return _importe
		End Get
		Set(ByVal _val As Decimal)
			_importe = _val
		End Set
	End Property
	Public Property formula() As String
		Get
			Return _formula
		End Get
		Set(ByVal _val As String)
			_formula = _val
		End Set
	End Property
	Public Property pago_tarjeta_id() As Int32
		Get
			Return _pago_tarjeta_id
		End Get
		Set(ByVal _val As Int32)
			_pago_tarjeta_id = _val
		End Set
	End Property

	Public Property tarjeta_percepcion_id() As Int32
		Get
			Return _tarjeta_percepcion_id
		End Get
		Set(ByVal _val As Int32)
			_tarjeta_percepcion_id = _val
		End Set
	End Property

End Class

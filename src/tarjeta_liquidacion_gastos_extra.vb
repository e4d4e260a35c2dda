' Maps rows of the tarjeta_liquidacion_gastos_extra table to objects and writes them back with
' MySQL commands. The shared Fill functions run a SELECT built from CAMPOS into a DataTable, and
' CargarLista and CargarFila turn each row into an object, reading NULL columns as 0. Insert,
' Update, InsertUpdate and Delete follow one pattern: open the connection if needed, join the
' caller's transaction or else start, commit and roll back their own, and send zero-valued fields
' as NULL. Gasto_tipo, Tarjeta_liquidacion and Impuesto are looked up from the id fields on first
' read and then cached.
Imports MySql.Data.MySqlClient

Public Class tarjeta_liquidacion_gastos_extra


    Public Property id As Integer
    Public Property importe As Decimal
    Public Property tarjeta_liquidacion_id As Integer
    Public Property gasto_tipo_id As Integer
    Public Property impuesto_id As Integer
	''' <summary>
	''' No query reads or writes this field; Clone is the only method here that copies it, and the
	''' constructor leaves it at the default Char.
	''' </summary>
	Public Property EstadoFila As Char


    Private _Gasto_tipo As gasto_tipo
    Public Property Gasto_tipo() As gasto_tipo
        Get
            ' The looked-up value is cached, so changing gasto_tipo_id afterwards has no effect on
            ' this property until it is set to Nothing through the setter.
            If _Gasto_tipo Is Nothing Then
                _Gasto_tipo = New gasto_tipo
                ' With id 0 an empty gasto_tipo is returned. So is it with an id
                ' missing from lst_Gasto_tipoTodos.
                If _gasto_tipo_id > 0 Then
                    _Gasto_tipo = If(ClsEnumerados.Instancia.lst_Gasto_tipoTodos.FirstOrDefault(Function(gt) gt.id = gasto_tipo_id), _Gasto_tipo)
                End If
            End If
            Return _Gasto_tipo
        End Get
        Set(value As gasto_tipo)
            _Gasto_tipo = value
        End Set
    End Property


    Private _Tarjeta_liquidacion As tarjeta_liquidacion
    Public Property Tarjeta_liquidacion() As tarjeta_liquidacion
        Get
            ' Cached like Gasto_tipo, and with the same rule: a later change to
            ' tarjeta_liquidacion_id is not seen until the property is set to Nothing.
            If _Tarjeta_liquidacion Is Nothing Then
                _Tarjeta_liquidacion = New tarjeta_liquidacion
                If _tarjeta_liquidacion_id > 0 Then
                    ' The record is loaded through the session connection, not through any
                    ' connection passed to this class. With id 0 no query runs, and a blank
                    ' tarjeta_liquidacion is returned.
                    _Tarjeta_liquidacion.FillBytarjeta_liquidacion(_tarjeta_liquidacion_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Tarjeta_liquidacion
        End Get
        Set(value As tarjeta_liquidacion)
            _Tarjeta_liquidacion = value
        End Set
    End Property

    Private _impuesto As impuesto
    Public Property Impuesto() As impuesto
        Get
            ' With no entry in lst_impuesto for impuesto_id, 0 included, an empty impuesto is
            ' returned.
            If _impuesto Is Nothing Then
                ' Unlike Gasto_tipo, there is no id > 0 guard here, so the list lookup runs even
                ' when impuesto_id is 0.
                _impuesto = New impuesto
                _impuesto = If(ClsEnumerados.Instancia.lst_impuesto.FirstOrDefault(Function(i) i.id = impuesto_id), _impuesto)
            End If
            Return _impuesto
        End Get
        Set(value As impuesto)
            _impuesto = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias t, so each SELECT must name the table as "t". CargarFila
    ''' reads the result columns by these same names, so the two lists must change together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.importe,t.tarjeta_liquidacion_id,t.gasto_tipo_id,t.impuesto_id"
        End Get
    End Property

    ''' <summary>
    ''' Zero means "unset" across the class: Insert and the other write methods send zero ids and
    ''' amounts as NULL, and the lazy properties skip or fail their lookups.
    ''' </summary>
    Sub New()
		Me.id = 0
        Me.importe = 0
        Me.tarjeta_liquidacion_id = 0
        Me.gasto_tipo_id = 0
        Me.impuesto_id = 0
    End Sub

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)()
            ' There is no WHERE clause, so every row of the table is loaded.
            Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_liquidacion_gastos_extra t"
            Comm.Connection = _Conexion
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByGasto_tipo(gasto_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        Using Comm As New MySqlCommand
			Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)()
			Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_liquidacion_gastos_extra t" & vbNewLine _
			+ "WHERE gasto_tipo_id = ?gasto_tipo_id"
            ' The id is bound as a parameter, so it never becomes part of the SQL text.
            Comm.Parameters.AddWithValue("?gasto_tipo_id", gasto_tipo_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
        End Using
    End Function

    Public Shared Function FillListByTarjeta_liquidacion(tarjeta_liquidacion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
        Using Comm As New MySqlCommand
			Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)()
			Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_liquidacion_gastos_extra t" & vbNewLine _
			+ "WHERE tarjeta_liquidacion_id = ?tarjeta_liquidacion_id"
            Comm.Parameters.AddWithValue("?tarjeta_liquidacion_id", tarjeta_liquidacion_id)
			Comm.Connection = _Conexion
			Dim Da As New MySqlDataAdapter(Comm)
			Dim Dt As New DataTable()
			Da.Fill(Dt)
			CargarLista(Dt, Lista)
			Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of tarjeta_liquidacion_gastos_extra))
        ' Lista is filled in place, and the caller's list is what gets returned. An empty result
        ' adds nothing and leaves it empty.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New tarjeta_liquidacion_gastos_extra
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' CType on a DBNull value would throw, so each column is checked first. For example, a row
    ''' whose impuesto_id is NULL produces impuesto_id 0, and the Impuesto property then looks up id
    ''' 0 and gets an empty impuesto.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As tarjeta_liquidacion_gastos_extra)
        If Fila("id") IsNot DBNull.Value Then O.id = CType(Fila("id"), Integer) Else O.id = 0
        If Fila("importe") IsNot DBNull.Value Then O.importe = CType(Fila("importe"), Decimal) Else O.importe = 0
        If Fila("tarjeta_liquidacion_id") IsNot DBNull.Value Then O.tarjeta_liquidacion_id = CType(Fila("tarjeta_liquidacion_id"), Integer) Else O.tarjeta_liquidacion_id = 0
        If Fila("gasto_tipo_id") IsNot DBNull.Value Then O.gasto_tipo_id = CType(Fila("gasto_tipo_id"), Integer) Else O.gasto_tipo_id = 0
        If Fila("impuesto_id") IsNot DBNull.Value Then O.impuesto_id = CType(Fila("impuesto_id"), Integer) Else O.impuesto_id = 0
    End Sub

    Public Sub FillBytarjeta_liquidacion_gastos_extra(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_liquidacion_gastos_extra t WHERE id=?id"
            Comm.Connection = _Conexion
            Comm.Parameters.AddWithValue("id", Id)
            Dim Da As New MySqlDataAdapter(Comm)
            Dim Dt As New DataTable()
            Da.Fill(Dt)
            ' When no row matches, nothing is assigned, and Me keeps whatever values it already
            ' had.
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

	Public Function Clone() As tarjeta_liquidacion_gastos_extra
		Dim res As New tarjeta_liquidacion_gastos_extra()
		res.id = Me.id
		res.importe = Me.importe
		res.tarjeta_liquidacion_id = Me.tarjeta_liquidacion_id
		res.gasto_tipo_id = Me.gasto_tipo_id
		res.impuesto_id = Me.impuesto_id
		res.EstadoFila = Me.EstadoFila
		Return res
	End Function

    ''' <summary>
    ''' When the caller passes _tran, the caller decides on commit and rollback. When it does not,
    ''' the method starts, commits or rolls back its own transaction. The return value is the new
    ''' row's id.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _myPrm As New MySqlParameter
        Dim _localTrans As MySqlTransaction
        Using _Comm As New MySqlCommand
            ' The connection is opened first because BeginTransaction needs an open connection.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _localTrans = _Conexion.BeginTransaction()
            Else
                _localTrans = _tran
            End If
            _Comm.Transaction = _localTrans
            _Comm.Connection = _Conexion
            Try
                _Comm.CommandText = "INSERT INTO tarjeta_liquidacion_gastos_extra (importe,tarjeta_liquidacion_id,gasto_tipo_id,impuesto_id) VALUES (?importe,?tarjeta_liquidacion_id,?gasto_tipo_id,?impuesto_id)"
				_myPrm = _Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				' A zero importe is written as NULL. CargarFila reads NULL back as 0, so 0
				' survives a save and reload.
				If importe = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = importe
				_myPrm = _Comm.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
				' This foreign key is always sent as it stands, even when it is 0, unlike the
				' other ids.
				_myPrm.Value = tarjeta_liquidacion_id
				_myPrm = _Comm.Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
				If gasto_tipo_id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = gasto_tipo_id
				_myPrm = _Comm.Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
				If impuesto_id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = impuesto_id
				_Comm.ExecuteNonQuery()
                If _tran Is Nothing Then _localTrans.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _localTrans.Rollback()
                ' Only the message carries over, so callers receive a plain Exception whatever the
                ' original exception type was.
                Throw New Exception(e.Message)
            End Try
            ' LastInsertedId is a Long. It is narrowed to Integer for the id field, while the full
            ' Long is returned, which the Integer return type then converts again.
            Me.id = CType(_Comm.LastInsertedId, Integer)
            Return _Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Every column of the row with this id is rewritten from the object's current fields. True is
    ''' returned whenever no exception occurs, even if no row matched id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _myPrm As New MySqlParameter
        Dim _localTrans As MySqlTransaction
        Using _Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _localTrans = _Conexion.BeginTransaction()
            Else
                _localTrans = _tran
            End If
            _Comm.Transaction = _localTrans
            _Comm.Connection = _Conexion
            Try
                _Comm.CommandText = "UPDATE tarjeta_liquidacion_gastos_extra SET importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id WHERE id=?id"
                _myPrm = _Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				_myPrm.Value = id
				_myPrm = _Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				If importe = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = importe
				_myPrm = _Comm.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
				_myPrm.Value = tarjeta_liquidacion_id
				_myPrm = _Comm.Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
				If gasto_tipo_id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = gasto_tipo_id
				_myPrm = _Comm.Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
				If impuesto_id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = impuesto_id
				_Comm.ExecuteNonQuery()
                If _tran Is Nothing Then _localTrans.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _localTrans.Rollback()
                Throw New Exception(e.Message)
            End Try
            Return True
        End Using
    End Function


    ''' <summary>
    ''' Upserts the row: new when id is unknown, overwritten when the key already exists. The return
    ''' value is LastInsertedId as reported for the statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim _myPrm As New MySqlParameter
        Dim _localTrans As MySqlTransaction
        Using _Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _localTrans = _Conexion.BeginTransaction()
            Else
                _localTrans = _tran
            End If
            _Comm.Transaction = _localTrans
            _Comm.Connection = _Conexion
            Try
                _Comm.CommandText = "INSERT INTO tarjeta_liquidacion_gastos_extra (id,importe,tarjeta_liquidacion_id,gasto_tipo_id,impuesto_id) VALUES (?id,?importe,?tarjeta_liquidacion_id,?gasto_tipo_id,?impuesto_id)" & vbNewLine _
				 + " ON DUPLICATE KEY UPDATE importe=?importe,tarjeta_liquidacion_id=?tarjeta_liquidacion_id,gasto_tipo_id=?gasto_tipo_id,impuesto_id=?impuesto_id"
                _myPrm = _Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				' An id of 0 is sent as NULL. This lets the server assign the key the same way
				' Insert relies on, instead of writing a row with id 0.
				If id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = id
				_myPrm = _Comm.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
				If importe = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = importe
				_myPrm = _Comm.Parameters.Add("?tarjeta_liquidacion_id", MySqlDbType.UInt32, 10)
				_myPrm.Value = tarjeta_liquidacion_id
				_myPrm = _Comm.Parameters.Add("?gasto_tipo_id", MySqlDbType.UInt32, 10)
				If gasto_tipo_id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = gasto_tipo_id
				_myPrm = _Comm.Parameters.Add("?impuesto_id", MySqlDbType.UInt24, 5)
				If impuesto_id = 0 Then _myPrm.Value = DBNull.Value Else _myPrm.Value = impuesto_id
				_Comm.ExecuteNonQuery()
                If _tran Is Nothing Then _localTrans.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _localTrans.Rollback()
                Throw New Exception(e.Message)
            End Try
            ' id is replaced only when LastInsertedId is positive. A result of 0 leaves the
            ' object's existing id untouched.
            If _Comm.LastInsertedId > 0 Then
                id = CType(_Comm.LastInsertedId, Integer)
            End If
            Return _Comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id alone, with the same transaction handling as Insert. True is returned even
    ''' when no row had that id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim _myPrm As New MySqlParameter
        Dim _localTrans As MySqlTransaction
        Using _Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                _localTrans = _Conexion.BeginTransaction()
            Else
                _localTrans = _tran
            End If
            _Comm.Transaction = _localTrans
            _Comm.Connection = _Conexion
            Try
                _Comm.CommandText = "DELETE FROM tarjeta_liquidacion_gastos_extra WHERE id=?id"
                _Comm.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                _Comm.ExecuteNonQuery()
                If _tran Is Nothing Then _localTrans.Commit()
            Catch e As Exception
                If _tran Is Nothing Then _localTrans.Rollback()
                Throw New Exception(e.Message)
            End Try
            Return True
        End Using
    End Function


	Public Shared Function FillListByTarjetaLiquidacionIds(TarjetaLiquidacionIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of tarjeta_liquidacion_gastos_extra)
		' An empty list returns Nothing rather than an empty list, so callers must check for
		' Nothing. The guard also keeps r.Remove below from running on an empty string, which
		' would throw.
		If TarjetaLiquidacionIds.Count > 0 Then
			Using Comm As New MySqlCommand
				Dim Lista As New List(Of tarjeta_liquidacion_gastos_extra)()
				Dim r As String = ""
				For Each Id As Integer In TarjetaLiquidacionIds
					' The ids are Integers turned into text and written straight into the IN list.
					' For example, {3, 7} builds "3,7," here.
					r += CType(Id, String) + ","
				Next
				' Strips the trailing comma, so "3,7," becomes "3,7" and the query reads "IN
				' (3,7)".
				r = r.Remove(r.Length - 1)
				Comm.CommandText = "SELECT " + CAMPOS + " FROM tarjeta_liquidacion_gastos_extra t" & vbNewLine _
				 + "WHERE tarjeta_liquidacion_id IN (" + r + ")"
				Comm.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comm)
				Dim Dt As New DataTable()
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
				Return Lista
			End Using
		End If
		' Reached only when the id list is empty.
		Return Nothing
	End Function

End Class

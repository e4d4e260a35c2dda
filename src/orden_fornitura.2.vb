' Maps the orden_fornitura table, one row per item on an order that carries an optional promotion
' discount, to objects of this class, and loads, inserts, updates, upserts and deletes those rows
' over MySQL. Shared FillList functions run a SELECT of CAMPOS into a DataTable, then CargarLista
' and CargarFila turn each row into an instance and map NULL columns to 0. The write methods share
' one transaction pattern: they open the connection if it is closed and commit or roll back only a
' transaction they began themselves. Lazy properties resolve the related order, item and promotion
' line from the stored ids, and the display properties build totals and captions from them.
Imports MySql.Data.MySqlClient
Public Class orden_fornitura
    Property id As Integer
	Property bonificacion As Decimal
	Property fornitura_id As Integer
	Property orden_id As Integer
	Property promocion_linea_id As Integer
	''' <summary>
	''' Neither loaded from nor written to the database; Clone is the only method here that copies
	''' it, so callers set and read it to track the row's edit state.
	''' </summary>
	Property EstadoFila As Char

    ''' <summary>
    ''' Returns an empty string when the promotion line resolves to the placeholder with id 0.
    ''' Otherwise it builds "description: discount". For example, with descripcion "Verano", tipo
    ''' PORCENTAJE, descuento 10 and bonificacion 5 it gives "Verano (10.00%): " followed by 5
    ''' formatted as currency in the current culture.
    ''' </summary>
    Public ReadOnly Property vPromocionImp As String
        Get
            Dim vDesc As String = ""
            With PromocionLinea
                If .id > 0 Then
                    vDesc = .descripcion
                    ' Only percentage promotions show the rate; any other tipo shows just the
                    ' description and the amount.
                    If .tipo = "PORCENTAJE" Then
                        vDesc = vDesc + " (" + String.Format("{0:N2}", .descuento) + "%)"
                    End If
                    vDesc += ": " + String.Format("{0:c}", Me.bonificacion)
                End If
            End With

            Return vDesc
        End Get
    End Property

    Public ReadOnly Property v_ProdCodBar As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_ProdDescripcion As String
        Get
            ' The Fornitura getter itself never yields Nothing, so this branch only applies after
            ' the setter was given Nothing.
            If Fornitura IsNot Nothing Then
                Return Fornitura.descripcion
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The price is read live from the resolved item, not stored on the row, so it follows the
    ''' item's current precio and is 0 when the item is missing.
    ''' </summary>
    Public ReadOnly Property precio_pactado As Decimal
        Get
            If Fornitura IsNot Nothing Then
                Return Fornitura.precio
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Line total after discount, for example a precio of 100 with a bonificacion of 15 gives 85;
    ''' the result goes negative if the discount exceeds the price.
    ''' </summary>
    Public ReadOnly Property vSubTotal As Decimal
        Get
            Return precio_pactado - bonificacion
        End Get
    End Property


    ''' <summary>
    ''' Loads every row whose orden_id is in the list with one IN query. An empty list returns an
    ''' empty list without touching the database. The ids are Integers, so the text joined into the
    ''' SQL can only hold digits, minus signs and commas.
    ''' </summary>
    Shared Function FillListByOrdenIds(OrdenIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            If OrdenIDs.Count > 0 Then
                With cmd
                    Dim where As String = ""
                    For Each id As Integer In OrdenIDs
                        where += id & ","
                    Next
                    ' Drops the trailing comma: ids 3 and 7 build "3,7," and become "3,7", which
                    ' gives IN (3,7).
                    where = where.Remove(where.Length - 1)
                    .CommandText = "SELECT " & CAMPOS & " FROM orden_fornitura o
 WHERE orden_id IN (" & where & ")"
                    .Connection = _Conexion
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, Lista)
                End With
            End If
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Column list shared by every SELECT here; CargarFila reads these same column names, so they
    ''' must change together.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "o.id,o.bonificacion,o.fornitura_id,o.orden_id,o.promocion_linea_id"
        End Get
    End Property
    ''' <summary>
    ''' Zero is the "no row / no reference" value for every id; the write methods and the lazy
    ''' lookups rely on it.
    ''' </summary>
    Public Sub New()
		id = 0
		bonificacion = 0
		fornitura_id = 0
		orden_id = 0
		promocion_linea_id = 0
    End Sub

	''' <summary>
	''' Reads the whole table with no filter.
	''' </summary>
	Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM orden_fornitura o"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

''' <summary>
''' The first CommandText ends with a line break, so the appended WHERE clause is separated from the
''' table alias.
''' </summary>
Shared Function FillListByOrden(ByVal orden_id AS Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM orden_fornitura o
"
				.CommandText +="WHERE orden_id = ?orden_id"
                .Parameters.AddWithValue("?orden_id",orden_id )
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Shared Function FillListByFornitura(ByVal fornitura_id AS Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_fornitura)
        Using cmd As New MySqlCommand()
            Dim Lista As New List(Of orden_fornitura)
            With cmd
				.CommandText = "SELECT " & CAMPOS & " FROM orden_fornitura o
"
				.CommandText +="WHERE fornitura_id = ?fornitura_id"
                .Parameters.AddWithValue("?fornitura_id",fornitura_id )
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list the caller passes in, in DataTable row order, one new instance per row;
    ''' an empty table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden_fornitura))
        If Dt.Rows.Count > 0 Then
            For Each Dr As DataRow In Dt.Rows
                Dim O As New orden_fornitura()
                CargarFila(Dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every column is checked for DBNull before conversion, and NULL becomes 0, which matches how
    ''' the write methods store a promocion_linea_id of 0 as NULL.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden_fornitura)
		If Fila("id") IsNot DBNull.Value Then
			O.id = CInt(Fila("id"))
		Else
			O.id = 0
		End If

		If Fila("bonificacion") IsNot DBNull.Value Then
			O.bonificacion = CDec(Fila("bonificacion"))
		Else
			O.bonificacion = 0
		End If

		If Fila("fornitura_id") IsNot DBNull.Value Then
			O.fornitura_id = CInt(Fila("fornitura_id"))
		Else
			O.fornitura_id = 0
		End If

		If Fila("orden_id") IsNot DBNull.Value Then
			O.orden_id = CInt(Fila("orden_id"))
		Else
			O.orden_id = 0
		End If

		If Fila("promocion_linea_id") IsNot DBNull.Value Then
			O.promocion_linea_id = CInt(Fila("promocion_linea_id"))
		Else
			O.promocion_linea_id = 0
		End If

    End Sub


    ''' <summary>
    ''' Fills this instance in place rather than returning a new one; if no row has that id, the
    ''' object keeps its current values.
    ''' </summary>
    Sub FillByorden_fornitura(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM orden_fornitura o WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Copies only the persisted fields and EstadoFila; the cached Orden, Fornitura and
    ''' PromocionLinea objects are not carried over and resolve again lazily on the copy.
    ''' </summary>
    Shadows Function Clone() As orden_fornitura
        Dim O As New orden_fornitura()
        With O
			.id=id
			.bonificacion=bonificacion
			.fornitura_id=fornitura_id
			.orden_id=orden_id
			.promocion_linea_id=promocion_linea_id
			.EstadoFila=EstadoFila
        End With
        Return O
    End Function

	''' <summary>
	''' Inserts the row without an id so the database assigns one, then stores that id in Me.id and
	''' returns it. When _tran is given, the caller owns commit and rollback; otherwise this method
	''' begins and finishes its own transaction.
	''' </summary>
	Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            Try
				' The connection is opened if it is closed but never closed here, so the caller
				' keeps ownership of its lifetime.
				If _Conexion.State = ConnectionState.Closed Then
					_Conexion.Open()
				End If
				If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try

					cmd.CommandText = "INSERT INTO orden_fornitura (bonificacion,fornitura_id,orden_id,promocion_linea_id)" & _
 " VALUES (?bonificacion,?fornitura_id,?orden_id,?promocion_linea_id)"

					parameter = cmd.Parameters.Add("?bonificacion", MySqlDbType.Decimal,10)
					parameter.Value = Me.bonificacion

					parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32,10)
					parameter.Value = Me.fornitura_id

					parameter = cmd.Parameters.Add("?orden_id", MySqlDbType.UInt32,10)
					parameter.Value = Me.orden_id

					parameter = cmd.Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32,10)
					' A promocion_linea_id of 0 means no promotion and is written as NULL rather
					' than as a zero reference.
					If Me.promocion_linea_id =0 Then
						parameter.Value =System.DBNull.Value
					Else
						parameter.Value = Me.promocion_linea_id
					End If

                    cmd.ExecuteNonQuery()
                    ' Commits only a transaction this method began; with a caller-supplied
                    ' transaction the insert stays pending until the caller commits.
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If

                Catch ex As Exception
                    ' Rollback also applies only to a self-started transaction. The error is
                    ' rethrown as a new Exception that carries only the original message.
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try
				' LastInsertedId is read after the commit, from the command that ran the INSERT.
				Me.id=CInt(cmd.LastInsertedId)
                Return CInt(cmd.LastInsertedId)

            Finally
            End Try
        End Using
    End Function

	''' <summary>
	''' Updates every column of the row matching Me.id. It returns True whenever the statement runs
	''' without error, even when no row matched.
	''' </summary>
	Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            Try
				If _Conexion.State = ConnectionState.Closed Then
					_Conexion.Open()
				End If
				If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try

				cmd.CommandText = "UPDATE orden_fornitura SET bonificacion=?bonificacion,fornitura_id=?fornitura_id,orden_id=?orden_id,promocion_linea_id=?promocion_linea_id WHERE id=?id"

					' Parameters are added by name, so their order does not need to match the
					' placeholders in the SQL.
					parameter = cmd.Parameters.Add("?id", MySqlDbType.Int24,6)
					parameter.Value = Me.id

					parameter = cmd.Parameters.Add("?bonificacion", MySqlDbType.Decimal,10)
					parameter.Value = Me.bonificacion

					parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32,10)
					parameter.Value = Me.fornitura_id

					parameter = cmd.Parameters.Add("?orden_id", MySqlDbType.UInt32,10)
					parameter.Value = Me.orden_id

					parameter = cmd.Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32,10)
					If Me.promocion_linea_id =0 Then
						parameter.Value =System.DBNull.Value
					Else
						parameter.Value = Me.promocion_linea_id
					End If

                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try
                Return True

            Finally
            End Try
        End Using
    End Function

	''' <summary>
	''' Upserts: with id 0 the id is sent as NULL so the database assigns one, and with a nonzero id
	''' an existing row of that key is overwritten. The transaction and connection handling is the
	''' same as in Insert.
	''' </summary>
	Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            Try
				If _Conexion.State = ConnectionState.Closed Then
					_Conexion.Open()
				End If
				If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try

					cmd.CommandText = "INSERT INTO orden_fornitura (id,bonificacion,fornitura_id,orden_id,promocion_linea_id)" & _
 " VALUES (?id,?bonificacion,?fornitura_id,?orden_id,?promocion_linea_id)
 ON DUPLICATE KEY UPDATE bonificacion=?bonificacion,fornitura_id=?fornitura_id,orden_id=?orden_id,promocion_linea_id=?promocion_linea_id"

					parameter = cmd.Parameters.Add("?id", MySqlDbType.Int24,6)
					' Sending NULL rather than 0 for a new row lets the database generate the key.
					If Me.id =0 Then
						parameter.Value =System.DBNull.Value
					Else
						parameter.Value = Me.id
					End If

					parameter = cmd.Parameters.Add("?bonificacion", MySqlDbType.Decimal,10)
					parameter.Value = Me.bonificacion

					parameter = cmd.Parameters.Add("?fornitura_id", MySqlDbType.UInt32,10)
					parameter.Value = Me.fornitura_id

					parameter = cmd.Parameters.Add("?orden_id", MySqlDbType.UInt32,10)
					parameter.Value = Me.orden_id

					parameter = cmd.Parameters.Add("?promocion_linea_id", MySqlDbType.UInt32,10)
					If Me.promocion_linea_id =0 Then
						parameter.Value =System.DBNull.Value
					Else
						parameter.Value = Me.promocion_linea_id
					End If

                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)

                End Try
                ' Me.id is replaced only when the command reports a positive inserted id;
                ' otherwise the current id stays, though the raw value is still returned.
                If cmd.LastInsertedId > 0 Then
                    Me.id = CInt(cmd.LastInsertedId)
                End If
                Return CInt(cmd.LastInsertedId)

            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes by Me.id alone. It returns True whenever no exception occurs, including when no row
    ''' had that id, and the in-memory object keeps its values.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter()
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand()
            Try
				If _Conexion.State = ConnectionState.Closed Then
					_Conexion.Open()
				End If
				If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If
                cmd.Transaction = tran
                cmd.Connection = _Conexion
                Try

                    cmd.CommandText = "DELETE FROM orden_fornitura WHERE id=?id"
					parameter = cmd.Parameters.Add("?id", MySqlDbType.Int24,6)
					parameter.Value = Me.id


                    cmd.ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tran.Commit()
                    End If

                Catch ex As Exception
                    If _tran Is Nothing Then
                        tran.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True

            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Cached related order; it is created on first read and reused after that.
    ''' </summary>
    Private _Orden As orden
    Public Property Orden As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                ' Fetches the order through the session connection only when orden_id is set. With
                ' id 0 the getter returns an empty orden, and because that object is cached, a
                ' later change to orden_id does not refresh it.
                If _orden_id > 0 Then
                    _Orden.FillByorden(_orden_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Orden
        End Get
        Set(value As orden)
            _Orden = value
        End Set
    End Property

    ''' <summary>
    ''' Cached related item; the getter never returns Nothing, because it falls back to an empty
    ''' fornitura.
    ''' </summary>
    Private _Fornitura As fornitura
    Public Property Fornitura As fornitura
        Get
            If _Fornitura Is Nothing Then
                _Fornitura = New fornitura
                If _fornitura_id > 0 Then
                    ' The item is looked up in the in-memory list held by ClsEnumerados.Instancia,
                    ' not in the database. If the id is not found, the empty placeholder stays
                    ' cached and is returned from then on.
                    Dim vFornitura As fornitura = ClsEnumerados.Instancia.lstFornituras.Find(Function(x) x.id = _fornitura_id)
                    If vFornitura IsNot Nothing Then
                        _Fornitura = vFornitura
                    End If
                End If
            End If
            Return _Fornitura
        End Get
        Set(value As fornitura)
            _Fornitura = value
        End Set
    End Property

    ''' <summary>
    ''' Cached promotion line, resolved the same way as Fornitura; vPromocionImp relies on the
    ''' placeholder's id being 0 to show no text.
    ''' </summary>
    Private _PromocionLinea As promocion_linea
    Public Property PromocionLinea As promocion_linea
        Get
            If _PromocionLinea Is Nothing Then
                _PromocionLinea = New promocion_linea
                If _promocion_linea_id > 0 Then
                    ' Same in-memory lookup against lstPromocionLinea; a match replaces the
                    ' placeholder, and the result stays cached even if promocion_linea_id changes
                    ' afterwards.
                    Dim vPromocionLinea As promocion_linea = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x) x.id = promocion_linea_id)
                    If vPromocionLinea IsNot Nothing Then
                        _PromocionLinea = vPromocionLinea
                    End If
                End If
            End If
            Return _PromocionLinea
        End Get
        Set(value As promocion_linea)
            _PromocionLinea = value
        End Set
    End Property
End Class

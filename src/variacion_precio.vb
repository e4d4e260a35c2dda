''' <summary>
''' Maps one row of the variacion_precio table to an object and back, using MySQL commands on a
''' connection the caller supplies. The shared methods FillList and FillListByProducto_stk run a
''' SELECT built from CAMPOS and turn each returned row into an object through CargarLista and
''' CargarFila. FillByvariacion_precio loads a single row into the current instance. Insert, Update,
''' InsertUpdate and Delete write the instance's own fields; each joins the caller's transaction if
''' one is given, and otherwise opens, commits or rolls back a transaction of its own. Producto_stk
''' loads the related stock product lazily on first read.
''' </summary>
Public Class variacion_precio
	Private _id As Integer
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(ByVal value As Integer)
			_id = value
		End Set
	End Property
	Private _tipo As String
	Public Property tipo() As String
		Get
			Return _tipo
		End Get
		Set(ByVal value As String)
			_tipo = value
		End Set
	End Property
	Private _valor As Decimal
	Public Property valor() As Decimal
		Get
			Return _valor
		End Get
		Set(ByVal value As Decimal)
			_valor = value
		End Set
	End Property
	Private _precio_ant As Decimal
	Public Property precio_ant() As Decimal
		Get
			Return _precio_ant
		End Get
		Set(ByVal value As Decimal)
			_precio_ant = value
		End Set
	End Property
	Private _prodcuto_stk_id As Integer
	Public Property prodcuto_stk_id() As Integer
		Get
			Return _prodcuto_stk_id
		End Get
		Set(ByVal value As Integer)
			_prodcuto_stk_id = value
		End Set
	End Property

    ''' <summary>
    ''' Row-state marker carried only in memory: New leaves it at the Char default, Clone copies it,
    ''' and none of the SQL methods here read or write it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Producto_stk As producto_stk
    ''' <summary>
    ''' Lazy accessor: the first Get builds the producto_stk and caches it, so later changes to
    ''' prodcuto_stk_id do not reload it unless a new value is assigned through the setter.
    ''' </summary>
    Public Property Producto_stk As producto_stk
        Get
            If _Producto_stk Is Nothing Then
                _Producto_stk = New producto_stk
                ' With an id of 0 or less the Get returns an empty producto_stk without querying;
                ' otherwise it fills it through the session connection from
                ' ClsVariablesSesion.Instancia.getConn.
                If _prodcuto_stk_id > 0 Then _Producto_stk.FillByproducto_stk(_prodcuto_stk_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto_stk
        End Get
        Set(value As producto_stk)
            _Producto_stk = value
        End Set
    End Property


    ''' <summary>
    ''' Column list shared by every SELECT here, qualified with the alias v that each query gives
    ''' the table; CargarFila reads only five of these six columns, and costo_ant is never copied
    ''' into the object.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "v.id,v.tipo,v.valor,v.costo_ant,v.precio_ant,v.prodcuto_stk_id"
        End Get
    End Property

    ''' <summary>
    ''' Starts every field at a neutral value (0 or an empty string), the same defaults CargarFila
    ''' uses for NULL columns; EstadoFila and the cached product are left unset.
    ''' </summary>
    Public Sub New()
		id = 0
            tipo = ""
            valor = 0
            precio_ant = 0
            prodcuto_stk_id = 0
	End Sub
    ''' <summary>
    ''' Copies the scalar fields and EstadoFila but not the cached Producto_stk, so the clone loads
    ''' its own product on first access.
    ''' </summary>
    Public Function Clone() As variacion_precio
        Dim O As New variacion_precio
        With O
            .id = id
			.tipo = tipo
			.valor = valor
			.precio_ant = precio_ant
			.prodcuto_stk_id = prodcuto_stk_id
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Returns one object per row of the whole table; an empty table gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of variacion_precio)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of variacion_precio)
            With Cmd
                .CommandText = "SELECT " + CAMPOS + " FROM variacion_precio v"

                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim DT As New DataTable
                ' DataAdapter.Fill opens a closed connection itself and closes it again
                ' afterwards, so the caller need not open it first.
                Da.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Same flow as FillList with a parameterised filter on prodcuto_stk_id; an id with no matching
    ''' rows returns an empty list.
    ''' </summary>
    Public Shared Function FillListByProducto_stk(ByVal prodcuto_stk_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of variacion_precio)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of variacion_precio)
            With Cmd
                .CommandText = "SELECT " + CAMPOS + " FROM variacion_precio v" & vbCrLf
                .CommandText += "WHERE prodcuto_stk_id = ?prodcuto_stk_id"
                .Parameters.AddWithValue("?prodcuto_stk_id", prodcuto_stk_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                CargarLista(DT, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Appends to the list it is given instead of replacing it, building a fresh object for each
    ''' row so that no instance is shared between rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of variacion_precio))
        If (Dt.Rows.Count > 0) Then
            For Each rows As DataRow In Dt.Rows
                Dim oT As New variacion_precio
                CargarFila(rows, oT)
                Lista.Add(oT)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column that comes back as DBNull is replaced by 0 or an empty string, so a NULL valor
    ''' reads as 0 and cannot be told apart from a stored zero.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As variacion_precio)

		With O
            If Fila("id") IsNot DBNull.Value Then .id = CInt(Fila("id")) Else .id = 0
                If Fila("tipo") IsNot DBNull.Value Then .tipo = CStr(Fila("tipo")) Else .tipo = ""
                If Fila("valor") IsNot DBNull.Value Then .valor = CDec(Fila("valor")) Else .valor = 0
                If Fila("precio_ant") IsNot DBNull.Value Then .precio_ant = CDec(Fila("precio_ant")) Else .precio_ant = 0
                If Fila("prodcuto_stk_id") IsNot DBNull.Value Then .prodcuto_stk_id = CInt(Fila("prodcuto_stk_id")) Else .prodcuto_stk_id = 0
		End With
	End Sub

    ''' <summary>
    ''' Overwrites this instance's fields from the row whose id matches; if no row matches, the
    ''' object is left exactly as it was.
    ''' </summary>
    Public Sub FillByvariacion_precio(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " + CAMPOS + " FROM variacion_precio v WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim oRow As DataRow = Dt.Rows(0)
                    CargarFila(oRow, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes all five columns, including the current id, and returns the id the driver reports for
    ''' the insert, storing it back into Me.id as well.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim ParamID As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' Opens the connection only when it is not already open; a transaction cannot be
            ' started on a closed connection.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' When the caller passes a transaction, this method neither commits nor rolls back,
            ' and the caller decides the outcome of the whole batch.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            With Cmd
                .Connection = _Conexion

                Try
                    .CommandText = "INSERT INTO variacion_precio (id,tipo,valor,precio_ant,prodcuto_stk_id) VALUES (?id,?tipo,?valor,?precio_ant,?prodcuto_stk_id)"
                    ParamID = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                    ParamID.Value = id
                    ParamID = .Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                    ParamID.Value = tipo
                    ParamID = .Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                    ParamID.Value = valor
                    ParamID = .Parameters.Add("?precio_ant", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                    ParamID.Value = precio_ant
                    ParamID = .Parameters.Add("?prodcuto_stk_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    ParamID.Value = prodcuto_stk_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    ' Rethrows as a plain Exception that keeps only the message, so callers cannot
                    ' catch the driver's specific exception type here.
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit from the same command, so a successful insert always
                ' updates Me.id before returning.
                Me.id = CInt(.LastInsertedId)

                Return CInt(.LastInsertedId)
            End With
        End Using
		
	End Function
	
    ''' <summary>
    ''' Updates every column of the row matching id. It returns True whenever the statement runs
    ''' without error, even if no row had that id, because the affected-row count from
    ''' ExecuteNonQuery is ignored.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim ParamID As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            With Cmd
                .Connection = _Conexion

                Try
                    .CommandText = "UPDATE variacion_precio SET tipo=?tipo,valor=?valor,precio_ant=?precio_ant,prodcuto_stk_id=?prodcuto_stk_id WHERE id=?id"
                    ParamID = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                    ParamID.Value = id
                    ParamID = .Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                    ParamID.Value = tipo
                    ParamID = .Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                    ParamID.Value = valor
                    ParamID = .Parameters.Add("?precio_ant", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                    ParamID.Value = precio_ant
                    ParamID = .Parameters.Add("?prodcuto_stk_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    ParamID.Value = prodcuto_stk_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
		
	End Function
	
    ''' <summary>
    ''' Upsert: inserts the row, or, when id already exists as a key, updates the other four columns
    ''' in place. It uses the same transaction handling as Insert and Update.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer

        Dim ParamID As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction

        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            With Cmd
                .Connection = _Conexion

                Try
                    .CommandText = "INSERT INTO variacion_precio (id,tipo,valor,precio_ant,prodcuto_stk_id) VALUES (?id,?tipo,?valor,?precio_ant,?prodcuto_stk_id)" & vbCrLf
                    .CommandText &= " ON DUPLICATE KEY UPDATE tipo=?tipo,valor=?valor,precio_ant=?precio_ant,prodcuto_stk_id=?prodcuto_stk_id"
                    ParamID = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                    ParamID.Value = id
                    ParamID = .Parameters.Add("?tipo", MySql.Data.MySqlClient.MySqlDbType.Enum, 0)
                    ParamID.Value = tipo
                    ParamID = .Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                    ParamID.Value = valor
                    ParamID = .Parameters.Add("?precio_ant", MySql.Data.MySqlClient.MySqlDbType.Decimal, 9)
                    ParamID.Value = precio_ant
                    ParamID = .Parameters.Add("?prodcuto_stk_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    ParamID.Value = prodcuto_stk_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Me.id is replaced only when the driver reports a positive id; when it reports 0,
                ' the object keeps its current id, yet 0 is still what the method returns.
                If .LastInsertedId > 0 Then
                    Me.id = CInt(.LastInsertedId)
                End If
                Return CInt(.LastInsertedId)
            End With
        End Using
		
	End Function
	
    ''' <summary>
    ''' Deletes by the current id and returns True once the statement succeeds, whether or not a row
    ''' was removed; the object's fields are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean

        Dim ParamID As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Cmd.Transaction = Tran
            With Cmd
                .Connection = _Conexion

                Try
                    .CommandText = "DELETE FROM variacion_precio WHERE id=?id"
                    ParamID = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                    ParamID.Value = id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
		
	End Function
	
End Class

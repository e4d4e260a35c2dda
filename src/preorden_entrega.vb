' Maps one row of the MySQL table preorden_entrega to an object and moves it between the object
' and the database. Reads go through CAMPOS and the shared CargarFila, which turn each NULL column
' into a sentinel: an empty string, zero, or 1900-01-01 00:00:00. Writes in Insert, Update and
' InsertUpdate turn most of those sentinels back into NULL, so the two directions must be changed
' together. Each write method opens the connection if it is closed. It then joins the caller's
' transaction, or runs in one of its own that it commits or rolls back. The related usuario and
' the line list live in lazily created fields, and none of the SQL here reads or writes them.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class preorden_entrega
	''' <summary>
	''''preorden_entrega.id
	''' </summary>
	Public Property id As Integer
	''' <summary>
	''''preorden_entrega.fechahora
	''' </summary>
	Public Property fechahora As DateTime
	''' <summary>
	''''preorden_entrega.nro_orden
	''' </summary>
	Public Property nro_orden As String
	''' <summary>
	''''preorden_entrega.nro_factura
	''' </summary>
	Public Property nro_factura As String
	''' <summary>
	''''preorden_entrega.retira_orden
	''' </summary>
	Public Property retira_orden As DateTime
	''' <summary>
	''''preorden_entrega.observacion
	''' </summary>
	Public Property observacion As String
	''' <summary>
	''''preorden_entrega.fecha_entrega
	''' </summary>
	Public Property fecha_entrega As DateTime
	''' <summary>
	''''preorden_entrega.horario
	''' </summary>
	Public Property horario As String
	''' <summary>
	''''preorden_entrega.log_cambios
	''' </summary>
	Public Property log_cambios As String
	''' <summary>
	''''preorden_entrega.entidad_id
	''' </summary>
	Public Property entidad_id As Integer
	''' <summary>
	''''preorden_entrega.cliente_sucursal_id
	''' </summary>
	Public Property cliente_sucursal_id As Integer
    ''' <summary>
    '''''preorden_entrega.baja
    ''' </summary>
    Public Property baja As Boolean
    ''' <summary>
    '''''preorden_entrega.usuario_id
    ''' </summary>
    Public Property usuario_id As Integer

    ''' <summary>
    ''' Row-state marker. Apart from its own property, only Clone touches it, so its values are set
    ''' and interpreted by callers.
    ''' </summary>
    Private _EstadoFila As Char
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal value As Char)
			_EstadoFila = value
		End Set
	End Property

    Private _Usuario As usuario
    Public Property Usuario() As usuario
        Get
            ' A cached value is not refreshed when usuario_id changes later. Assign Nothing
            ' through the setter to force a new lookup.
            If (_Usuario Is Nothing) Then
                _Usuario = New usuario()
                ' The lookup runs only when usuario_id is above zero; otherwise a blank usuario is
                ' cached and returned from then on.
                If (_usuario_id > 0) Then
                    ' _usuario_id is the hidden backing field of the usuario_id auto-property.
                    ' List.Find returns Nothing when no user in the shared list has that id, which
                    ' leaves the field empty, so the next get builds a blank usuario and searches
                    ' again.
                    _Usuario = modEntities.ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_id)
                End If
            End If
            Return _Usuario
        End Get
        Set(ByVal value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _lstPreordenEntregaLinea As List(Of preorden_entrega_linea)
	Public Property lstPreordenEntregaLinea() As List(Of preorden_entrega_linea)
		Get
			' The list is created empty on first read, so callers can add to it without a null
			' check. No method here loads or saves these lines, and Clone does not copy the list.
			If _lstPreordenEntregaLinea Is Nothing Then
				_lstPreordenEntregaLinea = New List(Of preorden_entrega_linea)()
			End If
			Return _lstPreordenEntregaLinea
		End Get
		Set(ByVal value As List(Of preorden_entrega_linea))
			_lstPreordenEntregaLinea = value
		End Set
	End Property



	''' <summary>
	''' Campos del Select
	''' </summary>
	Public Shared ReadOnly Property CAMPOS As String
		Get
			' The p alias matches the FROM preorden_entrega p in both SELECTs. CargarFila reads
			' these columns by name, so any column added here must also be read there and written
			' in Insert, Update, InsertUpdate and Clone.
			Return "p.id,p.fechahora,p.nro_orden,p.nro_factura,p.retira_orden,p.observacion,p.fecha_entrega,p.horario,p.log_cambios,p.entidad_id,p.cliente_sucursal_id,p.baja,p.usuario_id"
		End Get
	End Property

	Public Sub New()
		id = 0
		' 1900-01-01 00:00:00 is the "no date" sentinel, converted implicitly from the string.
		' CargarFila writes it for NULL date columns, and the write methods send NULL for
		' retira_orden and fecha_entrega while they still hold it.
		fechahora = "1900-01-01 00:00:00"
		nro_orden = ""
		nro_factura = ""
		retira_orden = "1900-01-01 00:00:00"
		observacion = ""
		fecha_entrega = "1900-01-01 00:00:00"
		horario = ""
		log_cambios = ""
		entidad_id = 0
		cliente_sucursal_id = 0
        baja = False
        usuario_id = 0
    End Sub

	''' <summary>
	''' esta función crea un duplicado del objeto
	''' </summary>
	Public Function Clone() As preorden_entrega
		' Copies the column values and EstadoFila only. The cached Usuario and the line list are
		' left out, so the copy rebuilds Usuario from usuario_id on first read and starts with an
		' empty line list.
		Dim _New As New preorden_entrega
		_New.id = Me.id
		_New.fechahora = Me.fechahora
		_New.nro_orden = Me.nro_orden
		_New.nro_factura = Me.nro_factura
		_New.retira_orden = Me.retira_orden
		_New.observacion = Me.observacion
		_New.fecha_entrega = Me.fecha_entrega
		_New.horario = Me.horario
		_New.log_cambios = Me.log_cambios
		_New.entidad_id = Me.entidad_id
		_New.cliente_sucursal_id = Me.cliente_sucursal_id
        _New.baja = Me.baja
        _New.usuario_id = Me.usuario_id
        _New.EstadoFila = Me.EstadoFila
        Return _New
	End Function

	''' <summary>
	''' Reads every row of the table with no WHERE clause, so rows with baja set are included.
	''' MySqlDataAdapter.Fill opens a closed connection and closes it again afterwards, so the
	''' connection does not have to be open beforehand.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of preorden_entrega)

		Using Com As MySqlCommand = New MySqlCommand()
			Dim ListaObj As New List(Of preorden_entrega)
            Dim sql As String
            sql = "SELECT " & CAMPOS & " FROM preorden_entrega p"
            Com.CommandText = sql
			Com.Connection = _Conexion
			Dim Da = New MySqlDataAdapter(Com)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			CargarLista(Dt, ListaObj)
			Return ListaObj
		End Using

	End Function

	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of preorden_entrega))
		' Rows are appended to whatever Lista already holds, in the order the server returns them,
		' since no ORDER BY is given. An empty result leaves Lista unchanged.
		If Dt.Rows.Count > 0 Then
			Dim Fila As DataRow
			For Each Fila In Dt.Rows
				Dim OTabla As New preorden_entrega
                CargarFila(Fila, OTabla)
                Lista.Add(OTabla)
			Next
		End If
	End Sub

	''' <summary>
	''' Each column is checked for DBNull and then given the same sentinel the constructor uses. A
	''' field read from a NULL column therefore looks exactly like a field on a new object.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As preorden_entrega)
		If Fila.Item("id") IsNot DBNull.Value Then
			O.id = CType(Fila.Item("id"), Integer)
		Else
			O.id = 0
		End If

		If Fila.Item("fechahora") IsNot DBNull.Value Then
			' Dates pass through text. The column value is turned into a string and parsed back
			' with DateTime.Parse, and both steps use the current culture.
			O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString)
		Else
			O.fechahora = "1900-01-01 00:00:00"
		End If

		If Fila.Item("nro_orden") IsNot DBNull.Value Then
			O.nro_orden = CType(Fila.Item("nro_orden"), String)
		Else
			O.nro_orden = ""
		End If

		If Fila.Item("nro_factura") IsNot DBNull.Value Then
			O.nro_factura = CType(Fila.Item("nro_factura"), String)
		Else
			O.nro_factura = ""
		End If

		If Fila.Item("retira_orden") IsNot DBNull.Value Then
			O.retira_orden = DateTime.Parse(Fila.Item("retira_orden").ToString)
		Else
			O.retira_orden = "1900-01-01 00:00:00"
		End If

		If Fila.Item("observacion") IsNot DBNull.Value Then
			O.observacion = CType(Fila.Item("observacion"), String)
		Else
			O.observacion = ""
		End If

		If Fila.Item("fecha_entrega") IsNot DBNull.Value Then
			O.fecha_entrega = DateTime.Parse(Fila.Item("fecha_entrega").ToString)
		Else
			O.fecha_entrega = "1900-01-01 00:00:00"
		End If

		If Fila.Item("horario") IsNot DBNull.Value Then
			O.horario = CType(Fila.Item("horario"), String)
		Else
			O.horario = ""
		End If

		If Fila.Item("log_cambios") IsNot DBNull.Value Then
			O.log_cambios = CType(Fila.Item("log_cambios"), String)
		Else
			O.log_cambios = ""
		End If

		If Fila.Item("entidad_id") IsNot DBNull.Value Then
			' CType to Integer accepts any numeric column value that fits in an Integer. A larger
			' value throws an OverflowException.
			O.entidad_id = CType(Fila.Item("entidad_id"), Integer)
		Else
			O.entidad_id = 0
		End If

		If Fila.Item("cliente_sucursal_id") IsNot DBNull.Value Then
			O.cliente_sucursal_id = CType(Fila.Item("cliente_sucursal_id"), Integer)
		Else
			O.cliente_sucursal_id = 0
		End If

        If Fila.Item("baja") IsNot DBNull.Value Then
            ' CType to Boolean also accepts numeric values, turning any nonzero value into True.
            O.baja = CType(Fila.Item("baja"), Boolean)
        Else
            O.baja = False
        End If

        If Fila.Item("usuario_id") IsNot DBNull.Value Then
            O.usuario_id = CType(Fila.Item("usuario_id"), Integer)
        Else
            O.usuario_id = 0
        End If

    End Sub

	''' <summary>
	''' Carga un objeto preorden_entrega según su Primary Key
	''' </summary>
	Public Sub FillBypreorden_entrega(Id As Integer, ByRef _Conexion As MySqlConnection)

		' Loads into Me instead of returning a new object. When no row has the given id, Me is
		' left untouched, so a fresh object still has id 0 afterwards.
		Using Com As MySqlCommand = New MySqlCommand()
			Com.CommandText = "SELECT " & CAMPOS & " FROM preorden_entrega p WHERE id=?id"
			Com.Connection = _Conexion
			Com.Parameters.AddWithValue("id", Id)
			Dim Da = New MySqlDataAdapter(Com)
			Dim Dt As New DataTable
			Da.Fill(Dt)
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If
		End Using

	End Sub

	''' <summary>
	''' INSERT
	''' </summary>
	''' <returns>ID GENERADO</returns>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' id is not sent, so the database supplies the key. After the command succeeds, the
		' generated value is stored in id and also returned.
		Dim ComParameter As New MySqlParameter
        Dim Com As MySqlCommand = New MySqlCommand()
        Try
            ' The connection is opened if needed and left open on return. Closing it is up to the
            ' caller.
            If (_Conexion.State <> ConnectionState.Open) Then _Conexion.Open()
            Dim _myTrans As MySqlTransaction
            ' Without a caller transaction, the method starts its own, commits it, and rolls it
            ' back on error. With one, it only enlists the command and leaves commit or rollback
            ' to the caller.
            If _tran Is Nothing Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Com.Transaction = _myTrans
            Com.Connection = _Conexion
            Try
                Com.CommandText = "INSERT INTO preorden_entrega (fechahora,nro_orden,nro_factura,retira_orden,observacion,fecha_entrega,horario,log_cambios,entidad_id,cliente_sucursal_id,baja,usuario_id) VALUES (?fechahora,?nro_orden,?nro_factura,?retira_orden,?observacion,?fecha_entrega,?horario,?log_cambios,?entidad_id,?cliente_sucursal_id,?baja,?usuario_id)"
                ' fechahora, entidad_id and baja are always sent as their values, so an unset
                ' fechahora is stored as 1900-01-01 and an entidad_id of 0 as zero. Every other
                ' column maps its sentinel to NULL.
                ComParameter = Com.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                ComParameter.Value = fechahora
                ComParameter = Com.Parameters.Add("?nro_orden", MySqlDbType.VarChar, 20)
                ' Example: a new object with only fechahora set and entidad_id = 5 inserts NULL
                ' for nro_orden, nro_factura, retira_orden, observacion, fecha_entrega, horario,
                ' log_cambios, cliente_sucursal_id and usuario_id.
                If nro_orden = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = nro_orden
                End If
                ComParameter = Com.Parameters.Add("?nro_factura", MySqlDbType.VarChar, 20)
                If nro_factura = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = nro_factura
                End If
                ComParameter = Com.Parameters.Add("?retira_orden", MySqlDbType.DateTime, 0)
                ' Only a value equal to the constructor's sentinel becomes NULL. Any other time on
                ' 1900-01-01 is stored as given.
                If retira_orden = "1900-01-01 00:00:00" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = retira_orden
                End If
                ComParameter = Com.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If observacion = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = observacion
                End If
                ' Unlike fechahora and retira_orden, which are bound as DateTime, this parameter
                ' is typed Date.
                ComParameter = Com.Parameters.Add("?fecha_entrega", MySqlDbType.Date, 0)
                If fecha_entrega = "1900-01-01 00:00:00" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = fecha_entrega
                End If
                ComParameter = Com.Parameters.Add("?horario", MySqlDbType.VarChar, 80)
                If horario = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = horario
                End If
                ComParameter = Com.Parameters.Add("?log_cambios", MySqlDbType.VarChar, 250)
                If log_cambios = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = log_cambios
                End If
                ComParameter = Com.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ComParameter.Value = entidad_id
                ComParameter = Com.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                ' A zero cliente_sucursal_id or usuario_id means "none" and is stored as NULL,
                ' unlike entidad_id just above.
                If cliente_sucursal_id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = cliente_sucursal_id
                End If
                ComParameter = Com.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                ComParameter.Value = baja
                ComParameter = Com.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If usuario_id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = usuario_id
                End If
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then _myTrans.Commit()
            Catch Ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                ' Rethrowing as a new Exception keeps only the message. The original exception
                ' type, inner exception and stack trace are not carried over.
                Throw New Exception(Ex.Message)
            End Try
            ' LastInsertedId is a Long. Assigning it to the Integer id and using it as the return
            ' value converts implicitly, and that conversion throws if the value exceeds
            ' Integer.MaxValue.
            id = Com.LastInsertedId
            Return Com.LastInsertedId
        Finally
            ' The command is disposed on success and failure alike, while the connection stays
            ' open.
            If Com IsNot Nothing Then Com.Dispose()
        End Try
    End Function

	''' <summary>
	''' UPDATE
	''' </summary>
	''' <returns>TRUE/FALSE</returns>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		' Overwrites every column of the row whose key equals id, using the same sentinel-to-NULL
		' rules as Insert.
		Dim ComParameter As New MySqlParameter
        Dim Com As MySqlCommand = New MySqlCommand()
        Try
            If (_Conexion.State <> ConnectionState.Open) Then _Conexion.Open()
            Dim _myTrans As MySqlTransaction
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Com.Transaction = _myTrans
            Com.Connection = _Conexion
            Try
                Com.CommandText = "UPDATE preorden_entrega SET fechahora=?fechahora,nro_orden=?nro_orden,nro_factura=?nro_factura,retira_orden=?retira_orden,observacion=?observacion,fecha_entrega=?fecha_entrega,horario=?horario,log_cambios=?log_cambios,entidad_id=?entidad_id,cliente_sucursal_id=?cliente_sucursal_id,baja=?baja,usuario_id=?usuario_id WHERE id=?id"
                ' id is bound only for the WHERE clause, so the key itself is never changed.
                ComParameter = Com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ComParameter.Value = id
                ComParameter = Com.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                ComParameter.Value = fechahora
                ComParameter = Com.Parameters.Add("?nro_orden", MySqlDbType.VarChar, 20)
                If nro_orden = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = nro_orden
                End If
                ComParameter = Com.Parameters.Add("?nro_factura", MySqlDbType.VarChar, 20)
                If nro_factura = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = nro_factura
                End If
                ComParameter = Com.Parameters.Add("?retira_orden", MySqlDbType.DateTime, 0)
                If retira_orden = "1900-01-01 00:00:00" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = retira_orden
                End If
                ComParameter = Com.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If observacion = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = observacion
                End If
                ComParameter = Com.Parameters.Add("?fecha_entrega", MySqlDbType.Date, 0)
                If fecha_entrega = "1900-01-01 00:00:00" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = fecha_entrega
                End If
                ComParameter = Com.Parameters.Add("?horario", MySqlDbType.VarChar, 80)
                If horario = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = horario
                End If
                ComParameter = Com.Parameters.Add("?log_cambios", MySqlDbType.VarChar, 250)
                If log_cambios = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = log_cambios
                End If
                ComParameter = Com.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ComParameter.Value = entidad_id
                ComParameter = Com.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = cliente_sucursal_id
                End If
                ComParameter = Com.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                ComParameter.Value = baja
                ComParameter = Com.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If usuario_id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = usuario_id
                End If
                ' The affected-row count from ExecuteNonQuery is ignored.
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then
                    _myTrans.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurs, even if no row has this id. Failures
            ' arrive as exceptions, never as False.
            Return True
        Finally
            If Com IsNot Nothing Then Com.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' INSERT or UPDATE
    ''' </summary>
    ''' <returns>ID GENERADO (INSERT) 0 (UPDATE)</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' Upsert on the key. With id 0 the key is sent as NULL and a new row is inserted, leaving
		' the key to the server as Insert does. With an id that already exists, the ON DUPLICATE
		' KEY UPDATE branch overwrites every other column instead.
		Dim ComParameter As New MySqlParameter
        Dim Com As MySqlCommand = New MySqlCommand()
        Try
            If (_Conexion.State <> ConnectionState.Open) Then _Conexion.Open()
            Dim _myTrans As MySqlTransaction
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Com.Transaction = _myTrans
            Com.Connection = _Conexion
            Try
                ' The UPDATE branch reuses the named parameters of the VALUES list, so each value
                ' is bound once and used in both places.
                Com.CommandText = "INSERT INTO preorden_entrega (id,fechahora,nro_orden,nro_factura,retira_orden,observacion,fecha_entrega,horario,log_cambios,entidad_id,cliente_sucursal_id,baja,usuario_id) VALUES (?id,?fechahora,?nro_orden,?nro_factura,?retira_orden,?observacion,?fecha_entrega,?horario,?log_cambios,?entidad_id,?cliente_sucursal_id,?baja,?usuario_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fechahora=?fechahora,nro_orden=?nro_orden,nro_factura=?nro_factura,retira_orden=?retira_orden,observacion=?observacion,fecha_entrega=?fecha_entrega,horario=?horario,log_cambios=?log_cambios,entidad_id=?entidad_id,cliente_sucursal_id=?cliente_sucursal_id,baja=?baja,usuario_id=?usuario_id"
                ' The zero-to-NULL mapping for id is what separates a new row from an existing
                ' one. Any nonzero id is sent as is and may create a row with that key.
                ComParameter = Com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = id
                End If
                ComParameter = Com.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                ComParameter.Value = fechahora
                ComParameter = Com.Parameters.Add("?nro_orden", MySqlDbType.VarChar, 20)
                If nro_orden = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = nro_orden
                End If
                ComParameter = Com.Parameters.Add("?nro_factura", MySqlDbType.VarChar, 20)
                If nro_factura = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = nro_factura
                End If
                ComParameter = Com.Parameters.Add("?retira_orden", MySqlDbType.DateTime, 0)
                If retira_orden = "1900-01-01 00:00:00" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = retira_orden
                End If
                ComParameter = Com.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If observacion = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = observacion
                End If
                ComParameter = Com.Parameters.Add("?fecha_entrega", MySqlDbType.Date, 0)
                If fecha_entrega = "1900-01-01 00:00:00" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = fecha_entrega
                End If
                ComParameter = Com.Parameters.Add("?horario", MySqlDbType.VarChar, 80)
                If horario = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = horario
                End If
                ComParameter = Com.Parameters.Add("?log_cambios", MySqlDbType.VarChar, 250)
                If log_cambios = "" Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = log_cambios
                End If
                ComParameter = Com.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                ComParameter.Value = entidad_id
                ComParameter = Com.Parameters.Add("?cliente_sucursal_id", MySqlDbType.UInt32, 10)
                If cliente_sucursal_id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = cliente_sucursal_id
                End If
                ComParameter = Com.Parameters.Add("?baja", MySqlDbType.Bit, 1)
                ComParameter.Value = baja
                ComParameter = Com.Parameters.Add("?usuario_id", MySqlDbType.UInt32, 10)
                If usuario_id = 0 Then
                    ComParameter.Value = DBNull.Value
                Else
                    ComParameter.Value = usuario_id
                End If
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then _myTrans.Commit()
            Catch Ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                Throw New Exception(Ex.Message)
            End Try
            ' The guard replaces id only when LastInsertedId is positive, so a reported 0 leaves
            ' the current id in place. The raw value is still returned, so callers who need the
            ' key in both cases should read id rather than the return value.
            If (Com.LastInsertedId > 0) Then
                id = Com.LastInsertedId
            End If
            Return Com.LastInsertedId
        Finally
            If Com IsNot Nothing Then Com.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un registro a partir de su Primary Key
    ''' </summary>
    ''' <returns>TRUE/FALSE</returns>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Removes the row physically by id; it does not set baja. Transaction handling is the same
        ' own-or-caller scheme as Insert.
        Dim ComParameter As New MySqlParameter
        Dim Com As MySqlCommand = New MySqlCommand()
        Try
            If (_Conexion.State <> ConnectionState.Open) Then _Conexion.Open()
            Dim _myTrans As MySqlTransaction
            If (_tran Is Nothing) Then
                _myTrans = _Conexion.BeginTransaction
            Else
                _myTrans = _tran
            End If
            Com.Transaction = _myTrans
            Com.Connection = _Conexion
            Try
                Com.CommandText = "DELETE FROM preorden_entrega WHERE id=?id"
                ' Only the key is bound, so the other fields of this object have no effect on what
                ' is deleted.
                Com.Parameters.Add("?id", MySqlDbType.UInt32, 10).Value = id
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then _myTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _myTrans.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' True means only that no exception occurred, whether or not a row with this id
            ' existed.
            Return True
        Finally
            If Com IsNot Nothing Then Com.Dispose()
        End Try
    End Function
End Class

' Maps rows of the MySQL table bienes_uso to objects and writes them back. Each column value lives
' in a private field that two layers of properties expose: underscored ones that touch the field
' directly, and plain-named ones that forward to them. The three Fill methods run a SELECT on the
' CAMPOS columns into a DataTable, then CargarLista and CargarFila copy it into objects. Proceso,
' Rubro and lstBienUsoMejora load related data on first read through the session connection.
' Insert, Update, InsertUpdate and Delete share one transaction pattern, and the 1900-01-01 date
' set by New marks an unset date.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports modFunciones
Public Class bien_uso
    ''' <summary>
    ''' Primary key. It stays 0 until a load sets it or Insert or InsertUpdate stores the generated
    ''' value.
    ''' </summary>
    Private __id As Integer
    ''' <summary>
    ''' Holds the id of another bienes_uso row; lstBienUsoMejora finds a row's children by matching
    ''' this column against the parent's id.
    ''' </summary>
    Private __bien_uso_mejora_id As Integer
    ''' <summary>
    ''' Defaults to 1900-01-01 from New. Unlike fechabaja, that value is written to the database as
    ''' is, not as NULL.
    ''' </summary>
    Private __fechaalta As Date
    Private __nro_serie As String
    Private __descripcion As String
    Private __valor_nuevo As Decimal
    Private __vida_util As Integer
    Private __amortizacion As Decimal
    ''' <summary>
    ''' Defaults to 1900-01-01. The write methods turn that exact value into NULL, and a NULL read
    ''' back leaves the default, so an unset date survives a round trip.
    ''' </summary>
    Private __fechabaja As Date
    Private __rubro_id As Integer
    Private __proceso_id As Integer
    Private __EstadoFila As Char
    ''' <summary>
    ''' Cache for the Proceso property; Nothing means it has not been loaded yet.
    ''' </summary>
    Private __Proceso As proceso ' uno a uno 
    Private __Rubro As rubro ' uno a uno 
    ''' <summary>
    ''' Cache for lstBienUsoMejora; Nothing means the next read runs the query.
    ''' </summary>
    Private __lstBienUsoMejora As List(Of bien_uso)
    ''' <summary>
    ''' The underscored properties read and write the fields with no lazy loading. The plain-named
    ''' properties further down forward to these, so both names reach the same storage.
    ''' </summary>
    Public Property _id() As Integer
		Get
			Return Me.__id
		End Get
		Set(ByVal value As Integer)
			Me.__id = value
		End Set
	End Property
    Public Property _bien_uso_mejora_id() As Integer
        Get
            Return Me.__bien_uso_mejora_id
        End Get
        Set(ByVal value As Integer)
            Me.__bien_uso_mejora_id = value
        End Set
    End Property
	Public Property _fechaalta() As Date
		Get
			Return Me.__fechaalta
		End Get
		Set(ByVal value As Date)
			Me.__fechaalta = value
		End Set
	End Property
    Public Property _nro_serie() As String
        Get
            Return Me.__nro_serie
        End Get
        Set(ByVal value As String)
            Me.__nro_serie = value
        End Set
    End Property
    Public Property _descripcion() As String
        Get
            Return Me.__descripcion
        End Get
        Set(ByVal value As String)
            Me.__descripcion = value
        End Set
    End Property
    Public Property _valor_nuevo() As Decimal
        Get
            Return Me.__valor_nuevo
        End Get
        Set(ByVal value As Decimal)
            Me.__valor_nuevo = value
        End Set
    End Property
    Public Property _vida_util() As Integer
        Get
            Return Me.__vida_util
        End Get
        Set(ByVal value As Integer)
            Me.__vida_util = value
        End Set
    End Property
    Public Property _amortizacion() As Decimal
        Get
            Return Me.__amortizacion
        End Get
        Set(ByVal value As Decimal)
            Me.__amortizacion = value
        End Set
    End Property
    Public Property _fechabaja() As Date
        Get
            Return Me.__fechabaja
        End Get
        Set(ByVal value As Date)
            Me.__fechabaja = value
        End Set
    End Property
    Public Property _rubro_id() As Integer
        Get
            Return Me.__rubro_id
        End Get
        Set(ByVal value As Integer)
            Me.__rubro_id = value
        End Set
    End Property
    Public Property _proceso_id() As Integer
        Get
            Return Me.__proceso_id
        End Get
        Set(ByVal value As Integer)
            Me.__proceso_id = value
        End Set
    End Property
    Public Property _EstadoFila() As Char
        Get
            Return Me.__EstadoFila
        End Get
        Set(ByVal value As Char)
            Me.__EstadoFila = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the cached object as it is, so it can be Nothing; the Proceso property below loads
    ''' it on demand instead.
    ''' </summary>
    Public Property _Proceso() As proceso
        Get
            Return Me.__Proceso
        End Get
        Set(ByVal value As proceso)
            Me.__Proceso = value
        End Set
    End Property
    Public Property _Rubro() As rubro
        Get
            Return Me.__Rubro
        End Get
        Set(ByVal value As rubro)
            Me.__Rubro = value
        End Set
    End Property
    Public Property _lstBienUsoMejora() As List(Of bien_uso)
        Get
            Return Me.__lstBienUsoMejora
        End Get
        Set(ByVal value As List(Of bien_uso))
            Me.__lstBienUsoMejora = value
        End Set
    End Property
	''' <summary>
	''' On the first read, when the cache is Nothing, this creates a proceso and fills it from
	''' __proceso_id through the session connection. Later reads return the cached object even if
	''' proceso_id has changed since, so assign Nothing to force a reload.
	''' </summary>
	Property Proceso() As proceso
		Get
			If __Proceso Is Nothing Then
				__Proceso = New proceso()
				With ClsVariablesSesion.Instancia
					__Proceso.FillByproceso(Me.__proceso_id, .getConn)
				End With
			End If
			Return __Proceso
		End Get
		Set(ByVal value As proceso)
			__Proceso = value
		End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Proceso, keyed by __rubro_id. A change to rubro_id after the first read
    ''' is not reflected until the cache is set to Nothing.
    ''' </summary>
    Property Rubro() As rubro
        Get
            If __Rubro Is Nothing Then
                __Rubro = New rubro()
                With ClsVariablesSesion.Instancia
                    __Rubro.FillByrubro(Me.__rubro_id, .getConn)
                End With
            End If
            Return __Rubro
        End Get
        Set(ByVal value As rubro)
            __Rubro = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on the first read with the rows whose bien_uso_mejora_id equals this object's
    ''' id, then cached. Setting it to Nothing forces a new query.
    ''' </summary>
    Property lstBienUsoMejora() As List(Of bien_uso)
        Get
            If __lstBienUsoMejora Is Nothing Then
                __lstBienUsoMejora = New List(Of bien_uso)()
                With ClsVariablesSesion.Instancia
                    ' The list created on the line above is replaced at once by the query result.
                    ' For an object not yet saved, id is 0, so this returns the rows whose
                    ' bien_uso_mejora_id is 0.
                    __lstBienUsoMejora = FillListByBienesUsoMejora(id, .getConn)
                End With
            End If
            Return __lstBienUsoMejora
        End Get
        Set(ByVal value As List(Of bien_uso))
            __lstBienUsoMejora = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias b, but the result columns arrive named without it. CargarFila
    ''' reads each one by that bare name, so any column added here must also be read there, and any
    ''' column removed would make CargarFila fail.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "b.id,b.bien_uso_mejora_id,b.fechaalta,b.nro_serie,b.descripcion,b.valor_nuevo,b.vida_util,b.amortizacion,b.fechabaja,b.rubro_id,b.proceso_id"
        End Get
    End Property

    ''' <summary>
    ''' Forwards to _id. The properties from here on behave the same way for their own columns.
    ''' </summary>
    Property id As Integer
		Get
			Return _id
		End Get
		Set
			_id = Value
		End Set
	End Property
	Property bien_uso_mejora_id As Integer
        Get
            Return _bien_uso_mejora_id
        End Get
        Set
            _bien_uso_mejora_id = Value
        End Set
    End Property
	Property fechaalta As Date
		Get
			Return _fechaalta
		End Get
		Set
			_fechaalta = Value
		End Set
	End Property
	Property nro_serie As String
		Get
			Return _nro_serie
		End Get
		Set
			_nro_serie = Value
		End Set
	End Property
	Property descripcion As String
		Get
			Return _descripcion
		End Get
		Set
			_descripcion = Value
		End Set
	End Property
	Property valor_nuevo As Decimal
		Get
			Return _valor_nuevo
		End Get
		Set
			_valor_nuevo = Value
		End Set
	End Property
	Property vida_util As Integer
		Get
			Return _vida_util
		End Get
		Set
			_vida_util = Value
		End Set
	End Property
	Property amortizacion As Decimal
		Get
			Return _amortizacion
		End Get
		Set
			_amortizacion = Value
		End Set
	End Property
	Property fechabaja As Date
		Get
			Return _fechabaja
		End Get
		Set
			_fechabaja = Value
		End Set
	End Property
	Property rubro_id As Integer
		Get
			Return _rubro_id
		End Get
		Set
			_rubro_id = Value
		End Set
	End Property
	Property proceso_id As Integer
		Get
			Return _proceso_id
		End Get
		Set
			_proceso_id = Value
		End Set
	End Property
	Property EstadoFila As Char
		Get
			Return _EstadoFila
		End Get
		Set
			_EstadoFila = Value
		End Set
	End Property

	''' <summary>
	''' Sets every column to a known default. The date strings are converted to Date implicitly, and
	''' Insert, Update and InsertUpdate compare fechabaja against the same string to decide when to
	''' send NULL.
	''' </summary>
	Public Sub New()
		id = 0
		bien_uso_mejora_id = 0
		fechaalta = "1900-01-01 00:00:00"
		nro_serie = ""
		descripcion = ""
		valor_nuevo = 0D
		vida_util = 0
		amortizacion = 0D
		fechabaja = "1900-01-01 00:00:00"
		rubro_id = 0
		proceso_id = 0
	End Sub
	''' <summary>
	''' Obtiene un listado de todos los Byn_uso
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of bien_uso)
		' Returns every row of the table with no filter. An empty table gives an empty list, not
		' Nothing.
		Using cmd As New MySqlCommand
			Dim lst As New List(Of bien_uso)
			With cmd
				.CommandText = "SELECT " + CAMPOS + " FROM bienes_uso b "
				.Connection = _Conexion
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				CargarLista(dt, lst)
			End With
			Return lst
		End Using
	End Function
	'' <summary>
	'' carga la lista con todos los datos en la tabla
	'' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of bien_uso))
		' Rows are appended, so any entries already in Lista stay ahead of the new ones.
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim o As New bien_uso()
				CargarFila(Fila, o)
				Lista.Add(o)
			Next
		End If
	End Sub
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As bien_uso)
		' A column that is NULL is skipped, so the target keeps its value from New, or its current
		' value when loading into Me. The assignments from Object rely on implicit conversion.
		If Fila("id") IsNot DBNull.Value Then O.id = Fila("id")
        If Fila("bien_uso_mejora_id") IsNot DBNull.Value Then O.bien_uso_mejora_id = Fila("bien_uso_mejora_id")
        ' Both dates are parsed from their text form with DateTime.Parse under the current
        ' culture. fechabaja passes the Object straight to Parse and relies on implicit conversion
        ' to String.
        If Fila("fechaalta") IsNot DBNull.Value Then O.fechaalta = DateTime.Parse(Fila("fechaalta").ToString)
		If Fila("nro_serie") IsNot DBNull.Value Then O.nro_serie = Fila("nro_serie")
		If Fila("descripcion") IsNot DBNull.Value Then O.descripcion = Fila("descripcion")
		If Fila("valor_nuevo") IsNot DBNull.Value Then O.valor_nuevo = Fila("valor_nuevo")
		If Fila("vida_util") IsNot DBNull.Value Then O.vida_util = Fila("vida_util")
		If Fila("amortizacion") IsNot DBNull.Value Then O.amortizacion = Fila("amortizacion")
		If Fila("fechabaja") IsNot DBNull.Value Then O.fechabaja = DateTime.Parse(Fila("fechabaja"))
		If Fila("rubro_id") IsNot DBNull.Value Then O.rubro_id = Fila("rubro_id")
		If Fila("proceso_id") IsNot DBNull.Value Then O.proceso_id = Fila("proceso_id")
	End Sub
	''' <summary>
	''' Carga una fila a la clase
	''' </summary>
	Public Sub FillBybienes_uso(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			With cmd
				' Loads a single row into this object. If no row matches, nothing changes and no
				' error is raised.
				.CommandText = "SELECT " + CAMPOS + " FROM bienes_uso b WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim da As New MySqlDataAdapter(cmd)
				Dim dt As New DataTable
				da.Fill(dt)
				If dt.Rows.Count > 0 Then
					Dim Fila As DataRow = dt.Rows(0)
					' Because the target is Me, columns that are NULL in the row keep whatever
					' this object already held rather than the defaults from New.
					CargarFila(Fila, Me)
				End If
			End With
		End Using
	End Sub
	''' <summary>
	''' Retorna una copia de este objeto
	''' </summary>
	''' <returns>Un Nuevo objeto bien_uso con los mismos valores que este</returns>
	Public Function Clone() As bien_uso
		' Copies only the column values. The cached Proceso, Rubro and child list are not shared,
		' so the copy loads its own on first read. EstadoFila is not copied and keeps its default.
		Dim o As New bien_uso()
		With o
			.id = id
            .bien_uso_mejora_id = bien_uso_mejora_id
            .fechaalta = fechaalta
			.nro_serie = nro_serie
			.descripcion = descripcion
			.valor_nuevo = valor_nuevo
			.vida_util = vida_util
			.amortizacion = amortizacion
			.fechabaja = fechabaja
			.rubro_id = rubro_id
			.proceso_id = proceso_id
		End With
		Return o
	End Function

   
    ''' <summary>
    ''' Returns the rows whose bien_uso_mejora_id equals the argument, or an empty list if there are
    ''' none. lstBienUsoMejora calls this with the owner's id.
    ''' </summary>
    Public Shared Function FillListByBienesUsoMejora(ByVal bien_uso_mejora_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of bien_uso)
        Using cmd As New MySqlCommand()
            Dim lst As New List(Of bien_uso)()
            With cmd
                .CommandText = "SELECT " + CAMPOS + " FROM bienes_uso b " + vbCrLf
                .CommandText &= "WHERE bien_uso_mejora_id = ?bien_uso_mejora_id"
                .Parameters.AddWithValue("?bien_uso_mejora_id", bien_uso_mejora_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable()
                da.Fill(dt)
                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function


	''' <summary>
	''' Inserta un nuevo bien_uso en la Base de Datos
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _MySqlParameter As New MySqlParameter
		Dim _MySqlTransaction As MySqlTransaction

		' If the connection is closed it is opened here and left open afterwards. When no
		' transaction is passed in, this method starts one and owns it, so only then does it
		' commit or roll back.
		Using _MySqlCommand As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If (_tran Is Nothing) Then
				_MySqlTransaction = _Conexion.BeginTransaction()
			Else
				_MySqlTransaction = _tran
			End If
			_MySqlCommand.Transaction = _MySqlTransaction
			_MySqlCommand.Connection = _Conexion

			Try
				_MySqlCommand.CommandText = "INSERT INTO bienes_uso (bien_uso_mejora_id,fechaalta,nro_serie,descripcion,valor_nuevo,vida_util,amortizacion,fechabaja,rubro_id,proceso_id) VALUES (?bien_uso_mejora_id,?fechaalta,?nro_serie,?descripcion,?valor_nuevo,?vida_util,?amortizacion,?fechabaja,?rubro_id,?proceso_id)"
                ' id is left out of the column list so the database assigns it; LastInsertedId
                ' below reads it back. Each parameter gets an explicit type and size.
                _MySqlParameter = _MySqlCommand.Parameters.Add("?bien_uso_mejora_id", MySqlDbType.UInt32, 10)
                _MySqlParameter.Value = Me.bien_uso_mejora_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?fechaalta", MySqlDbType.DateTime, 0)
				_MySqlParameter.Value = Me.fechaalta
				_MySqlParameter = _MySqlCommand.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 20)
				_MySqlParameter.Value = Me.nro_serie
				_MySqlParameter = _MySqlCommand.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
				' An empty descripcion is stored as NULL. On reload, CargarFila skips the NULL and
				' the default "" remains, so "" round-trips unchanged.
				If Me.descripcion = "" Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.descripcion
				End If
				_MySqlParameter = _MySqlCommand.Parameters.Add("?valor_nuevo", MySqlDbType.Decimal, 9)
				_MySqlParameter.Value = Me.valor_nuevo
				_MySqlParameter = _MySqlCommand.Parameters.Add("?vida_util", MySqlDbType.Int32, 4)
				_MySqlParameter.Value = Me.vida_util
				_MySqlParameter = _MySqlCommand.Parameters.Add("?amortizacion", MySqlDbType.Decimal, 9)
				_MySqlParameter.Value = Me.amortizacion
				' Sent as MySqlDbType.Date, while fechaalta is sent as DateTime. Only the date
				' part of fechabaja is written.
				_MySqlParameter = _MySqlCommand.Parameters.Add("?fechabaja", MySqlDbType.Date, 0)
				' The Date is compared with the string after implicit conversion. A fechabaja
				' still at the constructor default therefore goes in as NULL.
				If Me.fechabaja = "1900-01-01 00:00:00" Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.fechabaja
				End If
				_MySqlParameter = _MySqlCommand.Parameters.Add("?rubro_id", MySqlDbType.UInt32, 5)
				_MySqlParameter.Value = Me.rubro_id
				_MySqlParameter = _MySqlCommand.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
				_MySqlParameter.Value = Me.proceso_id

				_MySqlCommand.ExecuteNonQuery()
				' With a caller's transaction nothing is committed here; the caller must commit,
				' and the row stays invisible to other connections until then.
				If (_tran Is Nothing) Then
					_MySqlTransaction.Commit()
				End If
			Catch ex As Exception
				'en el caso de que exista la transaccion, se deja el deshacer(rollback para el que la creo)
				If (_tran Is Nothing) Then
					_MySqlTransaction.Rollback()
				End If
				' The caller receives a plain Exception that carries only the original message,
				' not the original exception type.
				Throw New Exception(ex.Message)
			End Try

			'en el caso de que tenga PK, y sea requerido obtenerla, para nuevos registros
			id = _MySqlCommand.LastInsertedId
			Return _MySqlCommand.LastInsertedId
		End Using
	End Function
	''' <summary>
	''' Actualiza un(a) bien_uso en la base de datos
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _MySqlParameter As New MySqlParameter
		Dim _MySqlTransaction As MySqlTransaction

		Using _MySqlCommand As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If (_tran Is Nothing) Then
				_MySqlTransaction = _Conexion.BeginTransaction()
			Else
				_MySqlTransaction = _tran
			End If
			_MySqlCommand.Transaction = _MySqlTransaction
			_MySqlCommand.Connection = _Conexion

			Try
				_MySqlCommand.CommandText = "UPDATE bienes_uso SET bien_uso_mejora_id=?bien_uso_mejora_id,fechaalta=?fechaalta,nro_serie=?nro_serie,descripcion=?descripcion,valor_nuevo=?valor_nuevo,vida_util=?vida_util,amortizacion=?amortizacion,fechabaja=?fechabaja,rubro_id=?rubro_id,proceso_id=?proceso_id WHERE id=?id"
				' Parameters are matched by name, so adding ?id first does not need to follow its
				' position in the SQL text.
				_MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				_MySqlParameter.Value = Me.id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?bien_uso_mejora_id", MySqlDbType.UInt32, 10)
                _MySqlParameter.Value = Me.bien_uso_mejora_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?fechaalta", MySqlDbType.DateTime, 0)
				_MySqlParameter.Value = Me.fechaalta
				_MySqlParameter = _MySqlCommand.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 20)
				_MySqlParameter.Value = Me.nro_serie
				_MySqlParameter = _MySqlCommand.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
				If Me.descripcion = "" Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.descripcion
				End If
				_MySqlParameter = _MySqlCommand.Parameters.Add("?valor_nuevo", MySqlDbType.Decimal, 9)
				_MySqlParameter.Value = Me.valor_nuevo
				_MySqlParameter = _MySqlCommand.Parameters.Add("?vida_util", MySqlDbType.Int32, 4)
				_MySqlParameter.Value = Me.vida_util
				_MySqlParameter = _MySqlCommand.Parameters.Add("?amortizacion", MySqlDbType.Decimal, 9)
				_MySqlParameter.Value = Me.amortizacion
				_MySqlParameter = _MySqlCommand.Parameters.Add("?fechabaja", MySqlDbType.Date, 0)
				If Me.fechabaja = "1900-01-01 00:00:00" Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.fechabaja
				End If
				_MySqlParameter = _MySqlCommand.Parameters.Add("?rubro_id", MySqlDbType.UInt32, 5)
				_MySqlParameter.Value = Me.rubro_id
				_MySqlParameter = _MySqlCommand.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
				_MySqlParameter.Value = Me.proceso_id

				_MySqlCommand.ExecuteNonQuery()
				If (_tran Is Nothing) Then
					_MySqlTransaction.Commit()
				End If
			Catch ex As Exception
				'en el caso de que exista la transaccion, se deja el deshacer(rollback para el que la creo)
				If (_tran Is Nothing) Then
					_MySqlTransaction.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
	''' <summary>
	''' Inserta o actualiza un bien_uso en la Base de Datos
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _MySqlParameter As New MySqlParameter
		Dim _MySqlTransaction As MySqlTransaction
		Using _MySqlCommand As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If (_tran Is Nothing) Then
				_MySqlTransaction = _Conexion.BeginTransaction()
			Else
				_MySqlTransaction = _tran
			End If
			_MySqlCommand.Transaction = _MySqlTransaction
			_MySqlCommand.Connection = _Conexion
			Try
				' Each ?name appears twice in the text, in VALUES and in the UPDATE part, and the
				' single parameter added below fills both places.
				_MySqlCommand.CommandText = "INSERT INTO bienes_uso (id,bien_uso_mejora_id,fechaalta,nro_serie,descripcion,valor_nuevo,vida_util,amortizacion,fechabaja,rubro_id,proceso_id) VALUES (?id,?bien_uso_mejora_id,?fechaalta,?nro_serie,?descripcion,?valor_nuevo,?vida_util,?amortizacion,?fechabaja,?rubro_id,?proceso_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE bien_uso_mejora_id=?bien_uso_mejora_id,fechaalta=?fechaalta,nro_serie=?nro_serie,descripcion=?descripcion,valor_nuevo=?valor_nuevo,vida_util=?vida_util,amortizacion=?amortizacion,fechabaja=?fechabaja,rubro_id=?rubro_id,proceso_id=?proceso_id"
				_MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If Me.id = 0 Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.id
				End If
                _MySqlParameter = _MySqlCommand.Parameters.Add("?bien_uso_mejora_id", MySqlDbType.UInt32, 10)
                _MySqlParameter.Value = Me.bien_uso_mejora_id
                _MySqlParameter = _MySqlCommand.Parameters.Add("?fechaalta", MySqlDbType.DateTime, 0)
				_MySqlParameter.Value = Me.fechaalta
				_MySqlParameter = _MySqlCommand.Parameters.Add("?nro_serie", MySqlDbType.VarChar, 20)
				_MySqlParameter.Value = Me.nro_serie
				_MySqlParameter = _MySqlCommand.Parameters.Add("?descripcion", MySqlDbType.VarChar, 150)
				If Me.descripcion = "" Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.descripcion
				End If
				_MySqlParameter = _MySqlCommand.Parameters.Add("?valor_nuevo", MySqlDbType.Decimal, 9)
				_MySqlParameter.Value = Me.valor_nuevo
				_MySqlParameter = _MySqlCommand.Parameters.Add("?vida_util", MySqlDbType.Int32, 4)
				_MySqlParameter.Value = Me.vida_util
				_MySqlParameter = _MySqlCommand.Parameters.Add("?amortizacion", MySqlDbType.Decimal, 9)
				_MySqlParameter.Value = Me.amortizacion
				_MySqlParameter = _MySqlCommand.Parameters.Add("?fechabaja", MySqlDbType.Date, 0)
				If Me.fechabaja = "1900-01-01 00:00:00" Then
					_MySqlParameter.Value = DBNull.Value
				Else
					_MySqlParameter.Value = Me.fechabaja
				End If
				_MySqlParameter = _MySqlCommand.Parameters.Add("?rubro_id", MySqlDbType.UInt32, 5)
				_MySqlParameter.Value = Me.rubro_id
				_MySqlParameter = _MySqlCommand.Parameters.Add("?proceso_id", MySqlDbType.UInt32, 10)
				_MySqlParameter.Value = Me.proceso_id
				_MySqlCommand.ExecuteNonQuery()
				If (_tran Is Nothing) Then
					_MySqlTransaction.Commit()
				End If
			Catch ex As Exception
				'en el caso de que exista la transaccion, se deja el deshacer(rollback para el que la creo)
				If (_tran Is Nothing) Then
					_MySqlTransaction.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			'en el caso de que tenga PK, y sea requerido obtenerla, para nuevos registros
			If _MySqlCommand.LastInsertedId <> 0 Then
				id = _MySqlCommand.LastInsertedId
			End If
			Return _MySqlCommand.LastInsertedId
		End Using
	End Function
	''' <summary>
	''' Deletes the row with this object's id inside the same owned-or-borrowed transaction. It
	''' returns True even if no row matched, and the object's fields, id included, are left as they
	''' were.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _MySqlParameter As New MySqlParameter
		Dim _MySqlTransaction As MySqlTransaction

		Using _MySqlCommand As New MySqlCommand
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If (_tran Is Nothing) Then
				_MySqlTransaction = _Conexion.BeginTransaction()
			Else
				_MySqlTransaction = _tran
			End If
			_MySqlCommand.Transaction = _MySqlTransaction
			_MySqlCommand.Connection = _Conexion

			Try
				_MySqlCommand.CommandText = "DELETE FROM bienes_uso WHERE id=?id"
				_MySqlParameter = _MySqlCommand.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				_MySqlParameter.Value = Me.id

				_MySqlCommand.ExecuteNonQuery()
				If (_tran Is Nothing) Then
					_MySqlTransaction.Commit()
				End If
			Catch ex As Exception
				'en el caso de que exista la transaccion, se deja el deshacer(rollback para el que la creo)
				If (_tran Is Nothing) Then
					_MySqlTransaction.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function


End Class

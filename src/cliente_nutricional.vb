' Maps rows of the MySQL table cliente_nutricional to objects that carry height, weight and
' free-text diet and diagnosis fields, and offers shared helpers that compute a body-mass index
' and turn it into a text category. Reads build a SELECT from CAMPOS, fill a DataTable through a
' MySqlDataAdapter and hand each row to CargarFila, which turns NULL columns into 0 or an empty
' string. The four write methods follow one pattern: open the connection if it is closed, run
' inside the caller's transaction or one of their own, send 0 and empty strings as NULL, and
' commit or roll back only a transaction they began. cliente_nutricional_id is the only row key in
' every query, and the Cliente property lazily loads a related cliente using that same number
' through the session connection. getIMC and getDiagnosticoNutricional touch no database, and the
' result of the first can be passed to the second.
#Region "Imports"
Imports MySql.Data.MySqlClient
Imports modFunciones
#End Region

Public Class cliente_nutricional

#Region "Propiedades"
	''' <summary>
	''' Zero means the object has not been loaded from or saved to a row; the Cliente getter treats
	''' a value above zero as its cue to query, and every write binds this value as the row key.
	''' </summary>
	Private _cliente_nutricional_id As Integer
	Public Property cliente_nutricional_id() As Integer
		Get
			Return _cliente_nutricional_id
		End Get
		Set(ByVal value As Integer)
			_cliente_nutricional_id = value
		End Set
	End Property

	''' <summary>
	''' Zero stands for no value: CargarFila turns a NULL column into 0 and the write methods turn 0
	''' back into NULL, so a height of exactly 0 can never be stored.
	''' </summary>
	Private _estatura As Decimal
	Public Property estatura() As Decimal
		Get
			Return _estatura
		End Get
		Set(ByVal value As Decimal)
			_estatura = value
		End Set
	End Property

	''' <summary>
	''' Same zero-as-NULL convention as estatura.
	''' </summary>
	Private _peso As Decimal
	Public Property peso() As Decimal
		Get
			Return _peso
		End Get
		Set(ByVal value As Decimal)
			_peso = value
		End Set
	End Property

	''' <summary>
	''' An empty string stands for NULL here and in every other String field: CargarFila reads NULL
	''' as "" and the write methods send "" as NULL, so once saved an empty value and a missing one
	''' cannot be told apart.
	''' </summary>
	Private _diagnostico_nutricional As String
	Public Property diagnostico_nutricional() As String
		Get
			Return _diagnostico_nutricional
		End Get
		Set(ByVal value As String)
			_diagnostico_nutricional = value
		End Set
	End Property

	Private _diagnostico_medico As String
	Public Property diagnostico_medico() As String
		Get
			Return _diagnostico_medico
		End Get
		Set(ByVal value As String)
			_diagnostico_medico = value
		End Set
	End Property

	Private _medico_tratante As String
	Public Property medico_tratante() As String
		Get
			Return _medico_tratante
		End Get
		Set(ByVal value As String)
			_medico_tratante = value
		End Set
	End Property

	Private _tipo_dieta As String
	Public Property tipo_dieta() As String
		Get
			Return _tipo_dieta
		End Get
		Set(ByVal value As String)
			_tipo_dieta = value
		End Set
	End Property

	Private _intolerancias_alimentarias As String
	Public Property intolerancias_alimentarias() As String
		Get
			Return _intolerancias_alimentarias
		End Get
		Set(ByVal value As String)
			_intolerancias_alimentarias = value
		End Set
	End Property

	Private _alimentos_restringidos As String
	Public Property alimentos_restringidos() As String
		Get
			Return _alimentos_restringidos
		End Get
		Set(ByVal value As String)
			_alimentos_restringidos = value
		End Set
	End Property

	Private _experiencia_dietas As String
	Public Property experiencia_dietas() As String
		Get
			Return _experiencia_dietas
		End Get
		Set(ByVal value As String)
			_experiencia_dietas = value
		End Set
	End Property

	Private _ingesta_alimentos_actual As String
	Public Property ingesta_alimentos_actual() As String
		Get
			Return _ingesta_alimentos_actual
		End Get
		Set(ByVal value As String)
			_ingesta_alimentos_actual = value
		End Set
	End Property

	Private _observaciones As String
	Public Property observaciones() As String
		Get
			Return _observaciones
		End Get
		Set(ByVal value As String)
			_observaciones = value
		End Set
	End Property

	''' <summary>
	''' Only Clone copies this value; no shown query reads or writes it, and the constructor leaves
	''' it at the default Char.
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

	''' <summary>
	''' Cache for the related cliente, filled on the first read of Cliente or set directly by the
	''' caller.
	''' </summary>
	Private _Cliente As cliente
	Public Property Cliente() As cliente
		Get
			' Lazy load: the first read creates the object, and it is filled from the database
			' only when this record already has an id above zero; with id 0 the caller gets an
			' empty cliente. Later reads return the cached instance even if the id changes
			' afterwards.
			If _Cliente Is Nothing Then
				_Cliente = New cliente
				If Me._cliente_nutricional_id > 0 Then
					' The key passed is this record's own cliente_nutricional_id, so the related
					' cliente is looked up by the same number.
					_Cliente.FillBycliente(Me._cliente_nutricional_id, _
					ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Cliente
		End Get
		Set(ByVal value As cliente)
			_Cliente = value
		End Set
	End Property


#End Region
	''' <summary>
	''' Column list shared by every SELECT in the class, qualified with the alias c that each FROM
	''' clause declares. CargarFila reads these columns by name, so a column added here must also be
	''' mapped there, and a column renamed here breaks the matching Fila.Item lookup.
	''' </summary>
	Shared ReadOnly Property CAMPOS() As String
		Get
			Return "c.cliente_nutricional_id,c.estatura,c.peso,c.diagnostico_nutricional,c.diagnostico_medico,c.medico_tratante,c.tipo_dieta,c.intolerancias_alimentarias,c.alimentos_restringidos,c.experiencia_dietas,c.ingesta_alimentos_actual,c.observaciones"
		End Get
	End Property

#Region "Construtores"
	''' <summary>
	''' Constructor de la Clase
	''' </summary>
	Public Sub New()
		' Every field starts at the sentinel that the write methods convert to NULL, so a new
		' object saved without changes stores NULL in all data columns.
		Me.cliente_nutricional_id = 0
		Me.estatura = 0
		Me.peso = 0
		Me.diagnostico_nutricional = ""
		Me.diagnostico_medico = ""
		Me.medico_tratante = ""
		Me.tipo_dieta = ""
		Me.intolerancias_alimentarias = ""
		Me.alimentos_restringidos = ""
		Me.experiencia_dietas = ""
		Me.ingesta_alimentos_actual = ""
		Me.observaciones = ""
	End Sub
#End Region

#Region "Metodos Generador"
	''' <summary>
	''' Field-by-field copy that leaves out the cached Cliente, so the clone loads its own on first
	''' access. Strings are immutable, so sharing their references between the two objects is
	''' harmless.
	''' </summary>
	Public Overloads Function Clone() As cliente_nutricional
		Dim _clone As New cliente_nutricional

		_clone.cliente_nutricional_id = Me.cliente_nutricional_id
		_clone.estatura = Me.estatura
		_clone.peso = Me.peso
		_clone.diagnostico_nutricional = Me.diagnostico_nutricional
		_clone.diagnostico_medico = Me.diagnostico_medico
		_clone.medico_tratante = Me.medico_tratante
		_clone.tipo_dieta = Me.tipo_dieta
		_clone.intolerancias_alimentarias = Me.intolerancias_alimentarias
		_clone.alimentos_restringidos = Me.alimentos_restringidos
		_clone.experiencia_dietas = Me.experiencia_dietas
		_clone.ingesta_alimentos_actual = Me.ingesta_alimentos_actual
		_clone.observaciones = Me.observaciones

		_clone.EstadoFila = Me.EstadoFila

		Return _clone
	End Function

	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of cliente_nutricional)
		Using cmd As New MySqlCommand
			Dim lista As New List(Of cliente_nutricional)
			' No WHERE clause, so every row of the table is returned, in whatever order the server
			' yields them.
			cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_nutricional c"
			cmd.Connection = _Conexion
			Dim dta As New MySqlDataAdapter(cmd)
			Dim dt As New DataTable
			' The adapter opens the connection itself if it is closed and closes it again
			' afterwards, so the caller does not need to open it first.
			dta.Fill(dt)
			CargarLista(dt, lista)
			Return lista
		End Using
	End Function

	''' <summary>
	''' Filters on cliente_nutricional_id, the same key used by FillBycliente_nutricional, but
	''' returns the matches as a list; an unknown id yields an empty list rather than Nothing.
	''' </summary>
	Public Shared Function FillListByCliente(ByVal cliente_nutricional_id As Integer, _
	ByRef _Conexion As MySqlConnection) As List(Of cliente_nutricional)
		Using cmd As New MySqlCommand
			Dim lista As New List(Of cliente_nutricional)
			' The line break keeps the WHERE clause apart from the table alias when the two
			' strings are joined.
			cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_nutricional c" + vbCrLf
			cmd.CommandText += "WHERE cliente_nutricional_id = ?cliente_nutricional_id"
			' The id travels as a parameter value and is never concatenated into the SQL text.
			cmd.Parameters.AddWithValue("?cliente_nutricional_id", cliente_nutricional_id)
			cmd.Connection = _Conexion
			Dim dta As New MySqlDataAdapter(cmd)
			Dim dt As New DataTable
			dta.Fill(dt)
			CargarLista(dt, lista)
			Return lista
		End Using
	End Function

	''' <summary>
	''' Appends to the list the caller passes instead of creating one, so items already in it are
	''' kept; an empty table leaves it untouched.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of cliente_nutricional))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New cliente_nutricional
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' Copies one DataRow into an existing object and overwrites every mapped field, turning each
	''' NULL column into 0 or "" so the String fields never hold Nothing. Values are assigned from
	''' Object through Visual Basic's implicit conversion, which throws if a column holds something
	''' not convertible to the field's type. The cached Cliente and EstadoFila keep the values they
	''' already had.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As cliente_nutricional)

		If Fila.Item("cliente_nutricional_id") IsNot DBNull.Value Then
			O.cliente_nutricional_id = Fila.Item("cliente_nutricional_id")
		Else
			O.cliente_nutricional_id = 0
		End If

		If Fila.Item("estatura") IsNot DBNull.Value Then
			O.estatura = Fila.Item("estatura")
		Else
			O.estatura = 0
		End If

		If Fila.Item("peso") IsNot DBNull.Value Then
			O.peso = Fila.Item("peso")
		Else
			O.peso = 0
		End If

		If Fila.Item("diagnostico_nutricional") IsNot DBNull.Value Then
			O.diagnostico_nutricional = Fila.Item("diagnostico_nutricional")
		Else
			O.diagnostico_nutricional = ""
		End If

		If Fila.Item("diagnostico_medico") IsNot DBNull.Value Then
			O.diagnostico_medico = Fila.Item("diagnostico_medico")
		Else
			O.diagnostico_medico = ""
		End If

		If Fila.Item("medico_tratante") IsNot DBNull.Value Then
			O.medico_tratante = Fila.Item("medico_tratante")
		Else
			O.medico_tratante = ""
		End If

		If Fila.Item("tipo_dieta") IsNot DBNull.Value Then
			O.tipo_dieta = Fila.Item("tipo_dieta")
		Else
			O.tipo_dieta = ""
		End If

		If Fila.Item("intolerancias_alimentarias") IsNot DBNull.Value Then
			O.intolerancias_alimentarias = Fila.Item("intolerancias_alimentarias")
		Else
			O.intolerancias_alimentarias = ""
		End If

		If Fila.Item("alimentos_restringidos") IsNot DBNull.Value Then
			O.alimentos_restringidos = Fila.Item("alimentos_restringidos")
		Else
			O.alimentos_restringidos = ""
		End If

		If Fila.Item("experiencia_dietas") IsNot DBNull.Value Then
			O.experiencia_dietas = Fila.Item("experiencia_dietas")
		Else
			O.experiencia_dietas = ""
		End If

		If Fila.Item("ingesta_alimentos_actual") IsNot DBNull.Value Then
			O.ingesta_alimentos_actual = Fila.Item("ingesta_alimentos_actual")
		Else
			O.ingesta_alimentos_actual = ""
		End If

		If Fila.Item("observaciones") IsNot DBNull.Value Then
			O.observaciones = Fila.Item("observaciones")
		Else
			O.observaciones = ""
		End If

	End Sub
#End Region

#Region "Metodos Individuales"
	Public Sub FillBycliente_nutricional(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using cmd As New MySqlCommand
			' Loads a single record into this instance. When no row matches, the object keeps its
			' current values, so a caller starting from a new object can spot a miss by the id
			' still being 0.
			cmd.CommandText = "SELECT " & CAMPOS & " FROM cliente_nutricional c WHERE cliente_nutricional_id=?cliente_nutricional_id"
			cmd.Connection = _Conexion
			cmd.Parameters.AddWithValue("cliente_nutricional_id", Id)
			Dim dta As New MySqlDataAdapter(cmd)
			Dim dt As New DataTable
			dta.Fill(dt)
			' Only the first row is used if the query returns more than one.
			If dt.Rows.Count > 0 Then
				CargarFila(dt.Rows(0), Me)
			End If
		End Using
	End Sub

	''' <summary>
	''' Inserts this object as a new row, stores the id the server reports through LastInsertedId in
	''' cliente_nutricional_id, and returns that same id.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _resultados As Integer = 0
		Dim Parametro As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
			' Only a Closed connection is opened here, and the method does not close it again, so
			' it stays open for the caller.
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			' With no transaction supplied, the method owns one and commits or rolls it back
			' itself. With a caller's transaction it only runs the command inside it and leaves
			' commit and rollback to the caller, so several writes can succeed or fail together.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If
			cmd.Transaction = tran
			cmd.Connection = _Conexion

			Try
				cmd.CommandText = "INSERT INTO cliente_nutricional (cliente_nutricional_id," & _
				"estatura,peso,diagnostico_nutricional,diagnostico_medico,medico_tratante,tipo_dieta,intolerancias_alimentarias," & _
				"alimentos_restringidos,experiencia_dietas,ingesta_alimentos_actual,observaciones) VALUES " & _
				"(?cliente_nutricional_id,?estatura,?peso,?diagnostico_nutricional,?diagnostico_medico,?medico_tratante,?tipo_dieta," & _
				"?intolerancias_alimentarias,?alimentos_restringidos,?experiencia_dietas,?ingesta_alimentos_actual,?observaciones)"

				' The id is bound as it is, including 0; unlike the data columns it is never
				' turned into NULL.
				Parametro = cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)

				Parametro.Value = Me.cliente_nutricional_id

				Parametro = cmd.Parameters.Add("?estatura", MySqlDbType.Decimal, 3)
				' Sentinel check: a height of 0 is written as NULL, matching the way CargarFila
				' reads NULL back as 0. Every column below follows the same pattern, with "" as
				' the sentinel for strings.
				If Me.estatura = 0 Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.estatura
				End If

				Parametro = cmd.Parameters.Add("?peso", MySqlDbType.Decimal, 5)
				If Me.peso = 0 Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.peso
				End If

				Parametro = cmd.Parameters.Add("?diagnostico_nutricional", MySqlDbType.VarChar, 150)
				If Me.diagnostico_nutricional = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.diagnostico_nutricional
				End If

				Parametro = cmd.Parameters.Add("?diagnostico_medico", MySqlDbType.VarChar, 250)
				If Me.diagnostico_medico = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.diagnostico_medico
				End If

				Parametro = cmd.Parameters.Add("?medico_tratante", MySqlDbType.VarChar, 200)
				If Me.medico_tratante = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.medico_tratante
				End If

				Parametro = cmd.Parameters.Add("?tipo_dieta", MySqlDbType.VarChar, 250)
				If Me.tipo_dieta = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.tipo_dieta
				End If

				Parametro = cmd.Parameters.Add("?intolerancias_alimentarias", MySqlDbType.VarChar, 250)
				If Me.intolerancias_alimentarias = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.intolerancias_alimentarias
				End If

				Parametro = cmd.Parameters.Add("?alimentos_restringidos", MySqlDbType.VarChar, 250)
				If Me.alimentos_restringidos = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.alimentos_restringidos
				End If

				Parametro = cmd.Parameters.Add("?experiencia_dietas", MySqlDbType.VarChar, 200)
				If Me.experiencia_dietas = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.experiencia_dietas
				End If

				Parametro = cmd.Parameters.Add("?ingesta_alimentos_actual", MySqlDbType.Enum, 0)
				If Me.ingesta_alimentos_actual = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.ingesta_alimentos_actual
				End If

				Parametro = cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
				If Me.observaciones = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.observaciones
				End If

				cmd.ExecuteNonQuery()
				If _tran Is Nothing Then
					tran.Commit()
				End If
			Catch ex As Exception
				' Rollback is issued only on the method's own transaction; a caller's transaction
				' is left for the caller to undo.
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				' Rethrowing as a new Exception keeps only the message, so callers lose the
				' original exception type, such as MySqlException, along with its stack trace.
				Throw New Exception(ex.Message)
			End Try
			' Reached only after a successful execute, because any failure has already been
			' rethrown above.
			Me.cliente_nutricional_id = cmd.LastInsertedId
			Return cmd.LastInsertedId
		End Using
	End Function

	''' <summary>
	''' Rewrites every data column of the row whose key equals cliente_nutricional_id, using the
	''' same 0 and "" to NULL mapping as Insert.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _resultados As Integer = 0
		Dim Parametro As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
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
				cmd.CommandText = "UPDATE cliente_nutricional SET " & _
				"estatura=?estatura,peso=?peso,diagnostico_nutricional=?diagnostico_nutricional,diagnostico_medico=?diagnostico_medico,medico_tratante=?medico_tratante,tipo_dieta=?tipo_dieta,intolerancias_alimentarias=?intolerancias_alimentarias,alimentos_restringidos=?alimentos_restringidos,experiencia_dietas=?experiencia_dietas,ingesta_alimentos_actual=?ingesta_alimentos_actual,observaciones=?observaciones WHERE cliente_nutricional_id=?cliente_nutricional_id"

				' The key parameter is added first although it appears last in the SQL; parameters
				' are matched by name, so their order here does not matter.
				Parametro = cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)
				Parametro.Value = Me.cliente_nutricional_id
				Parametro = cmd.Parameters.Add("?estatura", MySqlDbType.Decimal, 3)
				If Me.estatura = 0 Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.estatura
				End If

				Parametro = cmd.Parameters.Add("?peso", MySqlDbType.Decimal, 5)
				If Me.peso = 0 Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.peso
				End If

				Parametro = cmd.Parameters.Add("?diagnostico_nutricional", MySqlDbType.VarChar, 150)
				If Me.diagnostico_nutricional = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.diagnostico_nutricional
				End If

				Parametro = cmd.Parameters.Add("?diagnostico_medico", MySqlDbType.VarChar, 250)
				If Me.diagnostico_medico = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.diagnostico_medico
				End If

				Parametro = cmd.Parameters.Add("?medico_tratante", MySqlDbType.VarChar, 200)
				If Me.medico_tratante = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.medico_tratante
				End If

				Parametro = cmd.Parameters.Add("?tipo_dieta", MySqlDbType.VarChar, 250)
				If Me.tipo_dieta = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.tipo_dieta
				End If

				Parametro = cmd.Parameters.Add("?intolerancias_alimentarias", MySqlDbType.VarChar, 250)
				If Me.intolerancias_alimentarias = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.intolerancias_alimentarias
				End If

				Parametro = cmd.Parameters.Add("?alimentos_restringidos", MySqlDbType.VarChar, 250)
				If Me.alimentos_restringidos = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.alimentos_restringidos
				End If

				Parametro = cmd.Parameters.Add("?experiencia_dietas", MySqlDbType.VarChar, 200)
				If Me.experiencia_dietas = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.experiencia_dietas
				End If

				Parametro = cmd.Parameters.Add("?ingesta_alimentos_actual", MySqlDbType.Enum, 0)
				If Me.ingesta_alimentos_actual = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.ingesta_alimentos_actual
				End If

				Parametro = cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
				If Me.observaciones = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.observaciones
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
			' True is returned whenever no exception occurs, even if no row had the given id,
			' because the affected-row count from ExecuteNonQuery is not checked.
			Return True
		End Using
	End Function

	''' <summary>
	''' Insert or update in one statement: when the insert collides with an existing key, the ON
	''' DUPLICATE KEY UPDATE branch rewrites the data columns of that row instead of failing.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim _resultados As Integer = 0
		Dim Parametro As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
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
				' Each parameter name appears twice, once in VALUES and once in the UPDATE list,
				' and is bound once below, so both uses get the same value.
				cmd.CommandText = "INSERT INTO cliente_nutricional (cliente_nutricional_id,estatura,peso,diagnostico_nutricional,diagnostico_medico,medico_tratante,tipo_dieta,intolerancias_alimentarias,alimentos_restringidos,experiencia_dietas,ingesta_alimentos_actual,observaciones) VALUES (?cliente_nutricional_id,?estatura,?peso,?diagnostico_nutricional,?diagnostico_medico,?medico_tratante,?tipo_dieta,?intolerancias_alimentarias,?alimentos_restringidos,?experiencia_dietas,?ingesta_alimentos_actual,?observaciones)" & vbCrLf & _
				" ON DUPLICATE KEY UPDATE estatura=?estatura,peso=?peso,diagnostico_nutricional=?diagnostico_nutricional,diagnostico_medico=?diagnostico_medico,medico_tratante=?medico_tratante,tipo_dieta=?tipo_dieta,intolerancias_alimentarias=?intolerancias_alimentarias,alimentos_restringidos=?alimentos_restringidos,experiencia_dietas=?experiencia_dietas,ingesta_alimentos_actual=?ingesta_alimentos_actual,observaciones=?observaciones"

				Parametro = cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10)
				Parametro.Value = Me.cliente_nutricional_id
				Parametro = cmd.Parameters.Add("?estatura", MySqlDbType.Decimal, 3)
				If Me.estatura = 0 Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.estatura
				End If

				Parametro = cmd.Parameters.Add("?peso", MySqlDbType.Decimal, 5)
				If Me.peso = 0 Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.peso
				End If

				Parametro = cmd.Parameters.Add("?diagnostico_nutricional", MySqlDbType.VarChar, 150)
				If Me.diagnostico_nutricional = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.diagnostico_nutricional
				End If

				Parametro = cmd.Parameters.Add("?diagnostico_medico", MySqlDbType.VarChar, 250)
				If Me.diagnostico_medico = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.diagnostico_medico
				End If

				Parametro = cmd.Parameters.Add("?medico_tratante", MySqlDbType.VarChar, 200)
				If Me.medico_tratante = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.medico_tratante
				End If

				Parametro = cmd.Parameters.Add("?tipo_dieta", MySqlDbType.VarChar, 250)
				If Me.tipo_dieta = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.tipo_dieta
				End If

				Parametro = cmd.Parameters.Add("?intolerancias_alimentarias", MySqlDbType.VarChar, 250)
				If Me.intolerancias_alimentarias = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.intolerancias_alimentarias
				End If

				Parametro = cmd.Parameters.Add("?alimentos_restringidos", MySqlDbType.VarChar, 250)
				If Me.alimentos_restringidos = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.alimentos_restringidos
				End If

				Parametro = cmd.Parameters.Add("?experiencia_dietas", MySqlDbType.VarChar, 200)
				If Me.experiencia_dietas = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.experiencia_dietas
				End If

				Parametro = cmd.Parameters.Add("?ingesta_alimentos_actual", MySqlDbType.Enum, 0)
				If Me.ingesta_alimentos_actual = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.ingesta_alimentos_actual
				End If

				Parametro = cmd.Parameters.Add("?observaciones", MySqlDbType.VarChar, 250)
				If Me.observaciones = "" Then
					Parametro.Value = DBNull.Value
				Else
					Parametro.Value = Me.observaciones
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
			' The id is replaced only when the server reports a positive LastInsertedId; otherwise
			' the object keeps and returns the id it already had. Example: for an object with id
			' 7, if the server reports 0, the method returns 7 unchanged.
			If cmd.LastInsertedId > 0 Then
				Me.cliente_nutricional_id = cmd.LastInsertedId
			End If
			Return cliente_nutricional_id
		End Using
	End Function

	''' <summary>
	''' Removes the row that matches this object's id. The object's fields are left intact, so the
	''' same object can be inserted again afterwards.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim _resultados As Integer = 0
		Dim Parametro As New MySqlParameter
		Dim tran As MySqlTransaction
		Using cmd As New MySqlCommand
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
				cmd.CommandText = "DELETE FROM cliente_nutricional " & _
				"WHERE cliente_nutricional_id=?cliente_nutricional_id"
				cmd.Parameters.Add("?cliente_nutricional_id", MySqlDbType.UInt32, 10).Value = Me.cliente_nutricional_id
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
			' Returns True even when no row matched, because the affected-row count is not
			' inspected.
			Return True
		End Using
	End Function

	''' <summary>
	''' Metodo que permite obtener el IMC
	''' </summary>
	''' <param name="pesoKg">Es el Peso en kg</param>
	''' <param name="estaturaMetros">Es la estatura en metros</param>
	''' <returns>Retorna el IMC</returns>
	''' <remarks>Es la tabla del IMC</remarks>
	Public Shared Function getIMC(ByVal pesoKg As Decimal, _
	ByVal estaturaMetros As Decimal) As Decimal
		' Returns 0 when the height is 0, avoiding a division by zero; getDiagnosticoNutricional
		' maps that 0 to an empty string.
		Dim _result As Decimal = 0
		If estaturaMetros <> 0 Then
			' Weight divided by the square of the height, rounded to two decimals. Example: 70 and
			' 1.75 give 1.75 * 1.75 = 3.0625, then 70 / 3.0625 = 22.857..., which rounds to 22.86.
			' Math.Round on Decimal rounds midpoints to the even digit by default, so 22.855
			' becomes 22.86 and 22.845 becomes 22.84.
			_result = Math.Round(pesoKg / (estaturaMetros * estaturaMetros), 2)
		End If
		Return _result
	End Function

	''' <summary>
	''' Nos devuelve el diagnostico nutricional
	''' </summary>
	''' <param name="IMC">Es el IMC</param>
	''' <returns>Devuelve el Diagnostico de la IMC, obtiene en mayuscula</returns>
	''' <remarks>La tabla dependiendo de la edad cambia, malnutrición, desnutrición, obesidad mórbida
	''' DEBE Ingresar un IMC valido para poder clasificar</remarks>
	Public Shared Function getDiagnosticoNutricional(ByVal IMC As Decimal) As String
		Dim _result As String = ""
		' Cases are tested from top to bottom and the first match wins, so each Is < bound acts as
		' a half-open band: 20 falls in PESO NORMAL, 25 in SOBRE PESO, 40 in OBESIDAD MÓRBIDA.
		' Example: 22.86 from getIMC fails Is <= 0 and Is < 20, then matches Is < 25 and gives
		' PESO NORMAL. Zero and negative values give an empty string.
		Select Case IMC
			Case Is <= 0 : _result = ""
			Case Is < 20 : _result = "BAJO PESO"
			Case Is < 25 : _result = "PESO NORMAL"
			Case Is < 30 : _result = "SOBRE PESO"
			Case Is < 35 : _result = "OBESIDAD NIVEL I"
			Case Is < 40 : _result = "OBESIDAD NIVEL II"
			Case Is >= 40 : _result = "OBESIDAD MÓRBIDA"
			Case Else : _result = ""
		End Select
		Return _result
	End Function

#End Region
End Class

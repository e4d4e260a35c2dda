' Reads and writes the producto_stk_datos table, which holds MAC, version and serial number text
' looked up by producto_stk_id. Fill methods run a SELECT through a data adapter and turn rows
' into objects through CargarLista and CargarFila, mapping NULL to 0 or an empty string.
' InsertUpdate writes the object back, sending empty strings as NULL, so a save followed by a load
' gives the same values. The related producto_stk is loaded lazily over the session connection on
' first read.
Imports MySql.Data.MySqlClient
Imports modFunciones


Public Class producto_stk_datos
	Private _producto_stk_id As Integer
	Public Property producto_stk_id() As Integer
		Get
			Return _producto_stk_id
		End Get
		Set(ByVal Value As Integer)
			_producto_stk_id = Value
		End Set
	End Property

	Private _mac As String
	Public Property mac() As String
		Get
			Return _mac
		End Get
		Set(ByVal Value As String)
			_mac = Value
		End Set
	End Property

	Private _version As String
	Public Property version() As String
		Get
			Return _version
		End Get
		Set(ByVal Value As String)
			_version = Value
		End Set
	End Property

	Private _numeroserie As String
	Public Property numeroserie() As String
		Get
			Return _numeroserie
		End Get
		Set(ByVal Value As String)
			_numeroserie = Value
		End Set
	End Property

	Private _EstadoFila As Char
	''' <summary>
	''' Estado de la Fila para Transacciones en BD: Insert\Update\Delete: I\U\D
	''' </summary>
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal Value As Char)
			_EstadoFila = Value
		End Set
	End Property

	Private _Producto_stk As producto_stk

	''' <summary>
	''' Created on first read and filled from producto_stk_id only when that id is positive, using
	''' the session connection; the result is cached, so a later change to producto_stk_id is not
	''' reflected until Nothing is assigned here.
	''' </summary>
	Public Property Producto_stk() As producto_stk
		Get
			If _Producto_stk Is Nothing Then
				_Producto_stk = New producto_stk()
				If _producto_stk_id > 0 Then
					_Producto_stk.FillByproducto_stk(_producto_stk_id, ClsVariablesSesion.Instancia().getConn)
				End If
			End If
			Return _Producto_stk
		End Get
		Set(ByVal value As producto_stk)
			_Producto_stk = value
		End Set

	End Property


	''' <summary>
	''' Every column carries the alias p, so queries using this list must alias the table as p.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "p.producto_stk_id,p.mac,p.version,p.numeroserie"

		End Get
	End Property

	''' <summary>
	''' Constructor def
	''' </summary>

	Sub New()
		' InsertUpdate writes producto_stk_id exactly as set, so it must be assigned before
		' saving; 0 is not turned into NULL or a generated key.
		Me.producto_stk_id = 0
		Me.mac = ""
		Me.version = ""
		Me.numeroserie = ""
	End Sub

	''' <summary>
	''' Llena objetos de este tipo con los registros de la BD
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>

	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto_stk_datos)

		Using Cmd As New MySqlCommand
			Dim Lista As New List(Of producto_stk_datos)
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Cmd.CommandText = "SELECT " & CAMPOS & " FROM producto_stk_datos p"

			Cmd.Connection = _Conexion

			Da = New MySqlDataAdapter(Cmd)
			Dt = New DataTable

			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function
	''' <summary>
	''' Llena objetos de este tipo con los registros de la BD
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>

	Public Shared Function FillListByProducto_stk(ByVal producto_stk_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of producto_stk_datos)

		Using Cmd As New MySqlCommand
			Dim Lista As New List(Of producto_stk_datos)
			Dim Dt As DataTable
			Dim Da As MySqlDataAdapter

			Cmd.CommandText = "SELECT " & CAMPOS & " FROM producto_stk_datos p " & vbCrLf
			' Bound by name, so the parameter can be added before the WHERE text; an id with no
			' rows returns an empty list.
			Cmd.Parameters.AddWithValue("?producto_stk_id", producto_stk_id)
			Cmd.CommandText += "WHERE producto_stk_id = ?producto_stk_id"

			Cmd.Connection = _Conexion

			Da = New MySqlDataAdapter(Cmd)
			Dt = New DataTable

			Da.Fill(Dt)
			CargarLista(Dt, Lista)

			Return Lista
		End Using
	End Function


	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stk_datos))

		Dim o_enum As IEnumerator
		If Dt.Rows.Count > 0 Then
			Try
				o_enum = Dt.Rows.GetEnumerator()

				While o_enum.MoveNext()
					Dim Row As DataRow = o_enum.Current
					Dim O As New producto_stk_datos
					' CargarFila is an instance method but writes only to its O argument, so
					' calling it on the new object fills that object; FillByproducto_stk_datos
					' passes Me the same way.
					O.CargarFila(Row, O)
					Lista.Add(O)
				End While
			Finally
				' TypeOf on Nothing is False, so an enumerator that was never assigned is skipped.
				If TypeOf o_enum Is IDisposable Then
					TryCast(o_enum, IDisposable).Dispose()
				End If
			End Try
		End If


	End Sub
	''' <summary>
	''' Each DBNull becomes the constructor default, for example a row (12, NULL, '1.0', NULL) gives
	''' producto_stk_id 12, mac "", version "1.0", numeroserie "".
	''' </summary>
	Private Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_stk_datos)

		If Fila("producto_stk_id") IsNot DBNull.Value Then
			O.producto_stk_id = Fila("producto_stk_id")
		Else
			O.producto_stk_id = 0
		End If
		If Fila("mac") IsNot DBNull.Value Then
			O.mac = Fila("mac")
		Else
			O.mac = ""
		End If
		If Fila("version") IsNot DBNull.Value Then
			O.version = Fila("version")
		Else
			O.version = ""
		End If
		If Fila("numeroserie") IsNot DBNull.Value Then
			O.numeroserie = Fila("numeroserie")
		Else
			O.numeroserie = ""
		End If
	End Sub

	''' <summary>
	''' Llena este objeto de tipo producto_stk_datos con los registros
	''' </summary>
	''' <param name="Id">Id a buscar en la BD</param>
	''' <param name="_Conexion">Conexion a utilizar</param>
	Public Sub FillByproducto_stk_datos(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Cmd As New MySqlCommand

			Cmd.CommandText = "SELECT " & CAMPOS & " FROM producto_stk_datos p WHERE producto_stk_id=?producto_stk_id"
			Cmd.Connection = _Conexion
			Cmd.Parameters.AddWithValue("producto_stk_id", Id)
			Dim Da As New MySqlDataAdapter(Cmd)
			Dim Dt As New DataTable

			Da.Fill(Dt)
			' If no row matches, this object keeps its current values.
			If Dt.Rows.Count > 0 Then
				CargarFila(Dt.Rows(0), Me)
			End If

		End Using
	End Sub

	''' <summary>
	''' Crea una copia ligera sin joins de este mismo objeto
	''' </summary>
	Public Function Clone() As producto_stk_datos
		' The cached Producto_stk is not copied, so the clone loads its own on first read.
		Dim Obj = New producto_stk_datos()
		Obj.producto_stk_id = producto_stk_id
		Obj.mac = mac
		Obj.version = version
		Obj.numeroserie = numeroserie
		Obj.EstadoFila = EstadoFila
		Return Obj
	End Function


	''' <summary>
	''' Inserta un nuevo registro en la BD en base a este objeto y retorna el ID del nuevo registro creado.
	''' </summary>
	''' <param name="_Conexion">Conexion con la BD</param>
	''' <param name="_tran">Transacccion asociada</param>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim param As New MySqlParameter
		Using Cmd As New MySqlCommand
			Dim tran As MySqlTransaction

			' A closed connection is opened here and left open afterwards.
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If

			' A local transaction is started only when none is passed, and only that one is
			' committed or rolled back here.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			Cmd.Transaction = tran
			Cmd.Connection = _Conexion

			Try
				' The item's row is inserted, or updated when it is already there.
				Cmd.CommandText = "INSERT INTO producto_stk_datos (producto_stk_id,mac,version,numeroserie) VALUES (?producto_stk_id,?mac,?version,?numeroserie)" &
					" ON DUPLICATE KEY UPDATE mac=?mac,version=?version,numeroserie=?numeroserie"

				param = Cmd.Parameters.Add("?producto_stk_id", MySqlDbType.UInt32, 10)
				param.Value = producto_stk_id
				param = Cmd.Parameters.Add("?mac", MySqlDbType.VarChar, 100)
				' In Visual Basic a Nothing string also equals "", so both go to the database as
				' NULL, and CargarFila turns NULL back into "".
				If mac = "" Then
					param.Value = DBNull.Value
				Else
					param.Value = mac
				End If
				param = Cmd.Parameters.Add("?version", MySqlDbType.VarChar, 100)
				If version = "" Then
					param.Value = DBNull.Value
				Else
					param.Value = version
				End If
				param = Cmd.Parameters.Add("?numeroserie", MySqlDbType.VarChar, 100)
				If numeroserie = "" Then
					param.Value = DBNull.Value
				Else
					param.Value = numeroserie
				End If

				Cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				' Only the exception message reaches the caller, as a plain Exception; a
				' caller-supplied transaction is left for the caller to roll back.
				Throw New Exception(ex.Message)
			End Try
			' The key is returned as set, never read back from the database, since the insert
			' supplies it.
			Return producto_stk_id
		End Using
	End Function
End Class

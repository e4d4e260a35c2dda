' Maps rows of the producto_modelo table, which pair a producto_id with a modelo_id, by handing
' column lists, row loading and every write to dbTABLAS, keyed on the table name. The shared Fill
' methods run a SELECT on the session connection from ClsVariablesSesion. CargarLista and
' CargarFila then turn each DataTable row into an object. Producto and Modelo resolve their
' related records on first read and cache them.
Imports MySql.Data.MySqlClient

Public Class producto_modelo
	Public ReadOnly Property v_ModeloDescripcion() As String
		Get
			' Reads through the Modelo property, so a modelo_id with no match gives the fields of
			' a new, empty modelo.
			Return Modelo.descripcion
		End Get
	End Property
	Public ReadOnly Property v_ModeloNombre() As String
		Get
			Return Modelo.nombre
		End Get
	End Property
	Public Property producto_id() As Integer
		Get
			Return _producto_id
		End Get
		Set(ByVal value As Integer)
			_producto_id = value
		End Set
	End Property
	Public Property modelo_id() As Integer
		Get
			Return _modelo_id
		End Get
		Set(ByVal value As Integer)
			_modelo_id = value
		End Set
	End Property
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal value As Char)
			_EstadoFila = value
		End Set
	End Property
	Private _producto_id As Integer
	Private _modelo_id As Integer
	Private _EstadoFila As Char
	' Relations
	'**********************FK

	Private _Producto As producto

	Public Property Producto() As producto
		Get
			' Cached on first read. With producto_id 0 or less it stays an empty producto and no
			' query runs.
			If (_Producto Is Nothing) Then
				_Producto = New producto()
				If (producto_id > 0) Then
					_Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _Producto
		End Get
		Set(ByVal value As producto)
			_Producto = value
		End Set
	End Property

	Private _Modelo As modelo

	Public Property Modelo() As modelo
		Get
			If (_Modelo Is Nothing) Then
				_Modelo = New modelo()
				If (modelo_id > 0) Then
					' Searched in the cached list, not the database. Find returns Nothing on no
					' match, which leaves the empty modelo in place.
					Dim m = ClsEnumerados.Instancia.lstModelo.Find(Function(x) x.id = modelo_id)
					If Not m Is Nothing Then
						_Modelo = m
					End If
				End If
			End If
			Return _Modelo
		End Get
		Set(ByVal value As modelo)
			_Modelo = value
		End Set
	End Property


	'**********************FKC
	'**********************Propiedades Comunes
	Private Shared ReadOnly Property tabla() As String
		Get
			Return "producto_modelo"
		End Get
	End Property
	Private Shared ReadOnly Property prefijo() As String
		Get
			' Takes the first letter of the table name, so "producto_modelo" gives the alias "p"
			' used after FROM.
			Return tabla.Substring(0, 1)
		End Get
	End Property

	Private Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
		Get
			Return dbTABLAS.lstColumnas(tabla)
		End Get
	End Property
	Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
		Get
			Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
		End Get
	End Property
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return dbTABLAS.CAMPOS(tabla)
		End Get
	End Property
	Public Sub New()
		dbTABLAS.Nuevo(Me, tabla)
	End Sub

	''' <summary>
	''' dbTABLAS copies the fields into a freshly constructed instance.
	''' </summary>
	Public Function Clone() As producto_modelo
		Dim mClase As New producto_modelo()
		dbTABLAS.Clone(Me, tabla, mClase)
		Return mClase
	End Function
	''' <summary>
	''' A limit of 0 or less adds no LIMIT clause. A limit of 50 appends " LIMIT 50" after the line
	''' break that ends the SELECT text.
	''' </summary>
	Public Shared Function FillList(Optional limit As Integer = 0) As List(Of producto_modelo)
		Using _Command = New MySqlCommand()
			Dim objLista = New List(Of producto_modelo)()
			With _Command
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
				If (limit > 0) Then
					.CommandText += " LIMIT " & limit
				End If

				.Connection = ClsVariablesSesion.Instancia.getConn

				Dim _Dp = New MySqlDataAdapter(_Command)
				Dim _Dt = New DataTable()
				_Dp.Fill(_Dt)
				CargarLista(_Dt, objLista)
			End With

			Return objLista
		End Using
	End Function
	''' <summary>
	''' Uses the session connection, not a passed one. No match gives an empty list.
	''' </summary>
	Public Shared Function FillListByProducto(producto_id As Int32) As List(Of producto_modelo)
		Using _Command = New MySqlCommand()
			Dim objLista = New List(Of producto_modelo)()
			With _Command
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
				.CommandText += "WHERE producto_id = ?producto_id"
				.Parameters.AddWithValue("?producto_id", producto_id)
				.Connection = ClsVariablesSesion.Instancia.getConn

				Dim _Dp = New MySqlDataAdapter(_Command)
				Dim _Dt = New DataTable()
				_Dp.Fill(_Dt)
				CargarLista(_Dt, objLista)
			End With

			Return objLista
		End Using
	End Function
	''' <summary>
	''' Same pattern as FillListByProducto, filtered by a parameter on modelo_id.
	''' </summary>
	Public Shared Function FillListByModelo(modelo_id As Int32) As List(Of producto_modelo)
		Using _Command = New MySqlCommand()
			Dim objLista = New List(Of producto_modelo)()
			With _Command
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
				.CommandText += "WHERE modelo_id = ?modelo_id"
				.Parameters.AddWithValue("?modelo_id", modelo_id)
				.Connection = ClsVariablesSesion.Instancia.getConn

				Dim _Dp = New MySqlDataAdapter(_Command)
				Dim _Dt = New DataTable()
				_Dp.Fill(_Dt)
				CargarLista(_Dt, objLista)
			End With

			Return objLista
		End Using
	End Function

	''' <summary>
	''' Appends to the list passed in. An empty table leaves it unchanged.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_modelo))
		If (Dt.Rows.Count > 0) Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New producto_modelo()
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As producto_modelo)
		dbTABLAS.CargarFila(O, tabla, Fila)
	End Sub

	''' <summary>
	''' Finds the row by the object's current producto_id and modelo_id, which must be set first.
	''' When no row matches, the object is left unchanged.
	''' </summary>
	Public Sub FillByproducto_modelo(Id As Integer)
		Using _Command = New MySqlCommand()
			With _Command
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
"
				.CommandText += "WHERE producto_id=?producto_id AND modelo_id=?modelo_id"

				.Connection = ClsVariablesSesion.Instancia.getConn
				.Parameters.AddWithValue("?producto_id", producto_id)
				.Parameters.AddWithValue("?modelo_id", modelo_id)

				Dim _Dp = New MySqlDataAdapter(_Command)
				Dim _Dt = New DataTable()
				_Dp.Fill(_Dt)
				If (_Dt.Rows.Count() > 0) Then
					CargarFila(_Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub
	''' <summary>
	''' Unlike the reads, which always use the session connection, the writes take an explicit
	''' connection and an optional transaction. dbTABLAS carries out all four.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Return dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
	End Function
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
	End Function
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Return dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
	End Function
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
	End Function
End Class

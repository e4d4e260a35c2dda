' Maps rows of the carrito_estado table to objects and back through MySQL. Every read selects the
' shared column list CAMPOS from the table under the alias given by prefijo, fills a DataTable,
' and passes each row to CargarFila, which leaves the field copying to dbTABLAS. Writes likewise
' pass the object and the table name to dbTABLAS. Two queries keep only each cart's newest state
' row and filter it by the effect of its state type. The cart and the state type behind the
' foreign keys are loaded on first read and cached in private fields.
Imports MySql.Data.MySqlClient
Imports modEntities.ClsVariablesSesion
Imports System.Linq

Public Class carrito_estado

	Private Shared ReadOnly Property tabla As String
		Get
			Return "carrito_estado"
		End Get
	End Property
	''' <summary>
	''' Takes the first letter of the table name, so the alias is c. The joins in the two state
	''' queries refer to c.id and c.carrito_id and depend on this alias.
	''' </summary>
	Private Shared ReadOnly Property prefijo As String
		Get
			Return tabla.Substring(0, 1)
		End Get
	End Property
	Private Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
		Get
			Return dbTABLAS.lstColumnas(tabla)
		End Get
	End Property
	Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
		Get
			Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
		End Get
	End Property

	Public Shared ReadOnly Property CAMPOS As String
		Get
			Return dbTABLAS.CAMPOS(tabla)
		End Get
	End Property

	Public Property id As Integer
	Public Property fechahora As Date
	Public Property estado_datos As String
	Public Property carrito_id As Integer
	Public Property carrito_estado_tipo_id As Integer
	Public Property ml_pago_id As String
	Public Property EstadoFila As Char

	Public Sub New()
		' Lets dbTABLAS set up the new object for this table. CargarLista creates every row object
		' through this constructor before filling it.
		dbTABLAS.Nuevo(Me, tabla)
	End Sub
	Function Clone() As carrito_estado
		Dim NewObj As New carrito_estado
		dbTABLAS.Clone(Me, tabla, NewObj)
		Return NewObj
	End Function


	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of carrito_estado)
		Using Comando As New MySqlCommand
			Dim Result As New List(Of carrito_estado)

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine

				.Connection = _Conexion
				Dim Dt As New DataTable
				Dim Da As New MySqlDataAdapter(Comando)

				Da.Fill(Dt)
				CargarLista(Dt, Result)
			End With

			Return Result
		End Using
	End Function

	''' <summary>
	''' The carrito_id parameter shadows the property of the same name. The query therefore filters
	''' by the argument, and this instance's fields are neither read nor changed.
	''' </summary>
	Public Function FillListByCarrito(ByVal carrito_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of carrito_estado)
		Using Comando As New MySqlCommand
			Dim Result As New List(Of carrito_estado)

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine

				.CommandText &= "WHERE carrito_id = ?carrito_id"
				.Parameters.AddWithValue("?carrito_id", carrito_id)
				.Connection = _Conexion
				Dim Dt As New DataTable
				Dim Da As New MySqlDataAdapter(Comando)

				Da.Fill(Dt)
				CargarLista(Dt, Result)
			End With

			Return Result
		End Using
	End Function

	''' <summary>
	''' Appends to the list it is given instead of replacing it. An empty table leaves the list as
	''' it was.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of carrito_estado))
		If Dt.Rows.Count > 0 Then
			For Each oRow As DataRow In Dt.Rows
				Dim O As New carrito_estado()
				CargarFila(oRow, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As carrito_estado)
		dbTABLAS.CargarFila(O, tabla, Fila)
	End Sub
	Public Sub FillBycarrito_estado(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			With Comando
				' Builds the WHERE clause from the primary columns as name=?name, joined by
				' commas. Only ?id is added as a parameter, so the query relies on the clause
				' coming out as id=?id.
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & " WHERE " & String.Join(",", misColumnas(True).Select(Function(x) x & "=?" & x).ToArray)
				.Connection = _Conexion
				.Parameters.AddWithValue("?id", id)
				Dim Dt As New DataTable
				Dim Da As New MySqlDataAdapter(Comando)

				Da.Fill(Dt)

				' If no row matches, the object keeps the values it already had.
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)

				End If
			End With
		End Using
	End Sub

	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' Stores the key returned by dbTABLAS in id, so the object carries its new key after the
		' call.
		id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
		Return id
	End Function
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
	End Function
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim result As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
		' A result of zero or less leaves id unchanged, so the caller gets back the id the object
		' already had.
		If result > 0 Then id = result
		Return id
	End Function
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
	End Function

	Public Shared Function FillListByEstadoPagado(ByRef _Conexion As MySqlConnection) As List(Of carrito_estado)
		Using Comando As New MySqlCommand
			Dim Result As New List(Of carrito_estado)

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
				.CommandText &= "JOIN carrito_estado_tipo cet on cet.id = c.carrito_estado_tipo_id" & vbNewLine
				' The subquery takes MAX(ce.id) for each cart, and the join on ceu.id = c.id keeps
				' only that newest state row. For example, take a cart with row 10, whose type has
				' efecto PAGADO, and row 12, whose type does not. Row 12 is kept, and the WHERE
				' then drops it, so the cart is not listed.
				.CommandText &= "JOIN (SELECT MAX(ce.carrito_estado_tipo_id) AS carrito_estado_tipo_id, MAX(ce.id) AS id " & vbNewLine
				.CommandText &= "FROM carrito_estado ce GROUP BY ce.carrito_id) " & vbNewLine
				.CommandText &= "ceu ON ceu.id = c.id" & vbNewLine

				.CommandText &= "WHERE cet.efecto = 'PAGADO'" & vbNewLine
				.CommandText &= "GROUP BY c.carrito_id"
				.Connection = _Conexion
				Dim Dt As New DataTable
				Dim Da As New MySqlDataAdapter(Comando)

				Da.Fill(Dt)
				CargarLista(Dt, Result)
			End With

			Return Result
		End Using
	End Function
	Public Shared Function FillListByEstadoFacturado(ByRef _Conexion As MySqlConnection) As List(Of carrito_estado)
		Using Comando As New MySqlCommand
			Dim Result As New List(Of carrito_estado)

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbNewLine
				.CommandText &= "JOIN carrito_estado_tipo cet on cet.id = c.carrito_estado_tipo_id" & vbNewLine
				' Uses the same newest-row-per-cart selection as FillListByEstadoPagado, filtered
				' on the FACTURADO effect instead.
				.CommandText &= "JOIN (SELECT MAX(ce.carrito_estado_tipo_id) AS carrito_estado_tipo_id, MAX(ce.id) AS id " & vbNewLine
				.CommandText &= "FROM carrito_estado ce GROUP BY ce.carrito_id) " & vbNewLine
				.CommandText &= "ceu ON ceu.id = c.id" & vbNewLine

				.CommandText &= "WHERE cet.efecto = 'FACTURADO'" & vbNewLine
				.CommandText &= "GROUP BY c.carrito_id"
				.Connection = _Conexion
				Dim Dt As New DataTable
				Dim Da As New MySqlDataAdapter(Comando)

				Da.Fill(Dt)
				CargarLista(Dt, Result)
			End With

			Return Result
		End Using
	End Function

#Region "CAMPOS INSTANCIADOS"
	Private _Carrito As carrito

	Public Property Carrito As carrito
		Get
			' The cart is built once and cached, even when carrito_id is not positive and the cart
			' stays empty. Changing carrito_id afterwards does not reload it. It is filled through
			' the session's connection, not one given by the caller.
			If IsNothing(_Carrito) Then
				_Carrito = New carrito
				If carrito_id > 0 Then _Carrito.FillBycarrito(carrito_id, ClsVariablesSesion.Instancia.getConn)
			End If
			Return _Carrito
		End Get
		Set(value As carrito)
			' Replaces the cached cart, so the getter returns this value without querying the
			' database.
			_Carrito = value
		End Set
	End Property

	Private _Carrito_Estado_Tipo As carrito_estado_tipo

	Public Property Carrito_Estado_Tipo As carrito_estado_tipo
		Get
			If IsNothing(_Carrito_Estado_Tipo) Then
				_Carrito_Estado_Tipo = New carrito_estado_tipo
				' An id not in the cached type list leaves the empty type. The result is cached like
				' the cart.
				If carrito_estado_tipo_id > 0 Then _Carrito_Estado_Tipo = If((From ce As carrito_estado_tipo In ClsEnumerados.Instancia.lst_CarritoEstadoTipo Where ce.id = Me.carrito_estado_tipo_id Select ce).FirstOrDefault, _Carrito_Estado_Tipo)
			End If
			Return _Carrito_Estado_Tipo
		End Get
		Set(value As carrito_estado_tipo)
			' Replaces the cached type, so the getter skips the lookup in the type list.
			_Carrito_Estado_Tipo = value
		End Set
	End Property



#End Region
End Class

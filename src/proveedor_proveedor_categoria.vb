' Maps rows of the proveedor_proveedor_categoria link table, each pairing a provider id with a
' category id, onto objects that also carry the joined proveedor_categoria columns. Every Fill
' method builds a SELECT from CAMPOS, tabla and prefijo with an inner JOIN on the category, fills
' a DataTable through MySqlDataAdapter, and hands rows to CargarLista or CargarFila, which load
' them through dbTABLAS. Insert, Update, InsertUpdate and Delete pass the whole object to
' dbTABLAS, while DeleteByProveedor runs its own DELETE. The related provider and category
' objects, and the category path text, are resolved from lists cached in ClsEnumerados.Instancia
' rather than from the database.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports modFunciones.Funciones
Imports modRecursos.LCRecursos
Imports Newtonsoft.Json
''' <summary>
''' Inherits proveedor_categoria, so CargarFila and Clone can also load and copy the joined category
''' columns into the same object.
''' </summary>
Public Class proveedor_proveedor_categoria
	Inherits proveedor_categoria
	''' <summary>
	''' Built with a reference to this object, and every getAdicional, setAdicional and hasAdicional
	''' overload below simply forwards to it.
	''' </summary>
	Private _adicional As New adicional(Me)
	Private _proveedor_id As Integer
	Private _proveedor_categoria_id As Integer
	Private _adicionales As String
	Private _EstadoFila As Char
	Private _Proveedor_categoria As proveedor_categoria
	Private _Proveedor As proveedor


	Public ReadOnly Property v_CategoriaArbol As String
		Get
			' Uses the lazily resolved Proveedor_categoria, so an unknown or zero category id
			' yields the text of an empty category.
			Return ArmarStringCat(Proveedor_categoria)
		End Get
	End Property
	''' <summary>
	''' Walks up padre_id links through the cached category list, with the root first. Example:
	''' category B whose parent is A, where A has padre_id 0, gives "A " &amp; " - " &amp; "B", that
	''' is "A  - B" with two spaces. First throws if a parent id is not in the cached list.
	''' </summary>
	Private Function ArmarStringCat(ProvCat As proveedor_categoria) As String
		If ProvCat.padre_id = 0 Then
			Return ProvCat.categoria & " "
		End If
		Return ArmarStringCat(ClsEnumerados.Instancia.Proveedor_Categorias.Where(Function(r) ProvCat.padre_id = r.id).First) & " - " & ProvCat.categoria

	End Function

	Public Function getAdicional(ByVal nombreAdicional As String) As String
		Return _adicional.getAdicional(nombreAdicional)
	End Function
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As String)
		_adicional.setAdicional(nombreAdicional, valor)
	End Sub
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valor As Decimal)
		_adicional.setAdicional(nombreAdicional, valor)
	End Sub
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As Decimal())
		_adicional.setAdicional(nombreAdicional, valores)
	End Sub
	Public Sub setAdicional(ByVal nombreAdicional As String, ByVal valores As String())
		_adicional.setAdicional(nombreAdicional, valores)
	End Sub
	Public Function hasAdicional(ByVal nombreAdicional As String, ByVal unValor As String) As Boolean
		Return _adicional.hasAdicional(nombreAdicional, unValor)
	End Function

	''' <summary>
	''' Filters on the category id and copies only the first returned row into this object. With no
	''' rows, this object is left unchanged.
	''' </summary>
	Public Sub FillByproveedor_proveedor_categoriaByCatId(ByVal CategoriaId As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			With Comando
				.CommandText = "SELECT " & CAMPOS &
															 " FROM " & tabla & " " & prefijo & "
 JOIN proveedor_categoria pc on pc.id=p.proveedor_categoria_id
 WHERE pc.id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", CategoriaId)
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim dtTabla = New DataTable()
				Adaptador.Fill(dtTabla)
				If dtTabla.Rows.Count > 0 Then
					CargarFila(dtTabla.Rows(0), Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' Opens the connection if it is closed. Without a caller transaction it begins, commits and
	''' rolls back its own. With one, commit and rollback are left to the caller. Any error is
	''' rethrown as a plain Exception that keeps only the message.
	''' </summary>
	Public Shared Function DeleteByProveedor(ByVal IdProveedor As Integer, ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim comando As New MySqlCommand
		Dim eTable As New MySqlParameter

		If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
		Dim tran As MySqlTransaction
		If _tran Is Nothing Then
			tran = _Conexion.BeginTransaction()
		Else
			tran = _tran
		End If
		comando.Transaction = tran
		comando.Connection = _Conexion

		Try
			comando.CommandText = "DELETE FROM " & _
												  "proveedor_proveedor_categoria " & _
												  "WHERE proveedor_id=?IdProveedor"
			' Binds the provider id as a MySQL UInt24 parameter of size 5.
			comando.Parameters.Add("?IdProveedor", MySqlDbType.UInt24, 5).Value = IdProveedor
			comando.ExecuteNonQuery()
			If _tran Is Nothing Then tran.Commit()
		Catch ex As Exception
			If _tran Is Nothing Then tran.Rollback()
			Throw New Exception(ex.Message)
		End Try
		Return CInt(comando.LastInsertedId)
	End Function
	''' <summary>
	''' An empty id list returns an empty list without querying. Otherwise the ids are joined into
	''' the IN clause as text, for example 3 and 7 give "3,7".
	''' </summary>
	Public Shared Function FillListByProveedorIds(ByVal ProveedorIDs As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of proveedor_proveedor_categoria)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of proveedor_proveedor_categoria)

			If ProveedorIDs.Count > 0 Then
				Dim sqlIN As String = ""
				With Comando
					For Each item In ProveedorIDs
						sqlIN = sqlIN & item & ","
					Next
					' Drops the trailing comma left by the loop.
					sqlIN = sqlIN.Remove(sqlIN.Length - 1)
					.CommandText = "SELECT " & CAMPOS &
														 " FROM " & tabla & " " & prefijo & "
 JOIN proveedor_categoria pc on pc.id=p.proveedor_categoria_id
 WHERE proveedor_id IN (" & sqlIN & ")"
					.Connection = _Conexion
					Dim Adaptador As New MySqlDataAdapter(Comando)
					Dim dtTabla = New DataTable()
					Adaptador.Fill(dtTabla)
					CargarLista(dtTabla, Lista)
				End With
			End If
			Return Lista
		End Using
	End Function

#Region "CampoPersonalizados"
#End Region

	Public Property proveedor_id() As Integer
		Get
			Return _proveedor_id
		End Get
		Set(ByVal value As Integer)
			_proveedor_id = value
		End Set
	End Property

	Public Property proveedor_categoria_id() As Integer
		Get
			Return _proveedor_categoria_id
		End Get
		Set(ByVal value As Integer)
			_proveedor_categoria_id = value
		End Set
	End Property

	Public Property adicionales As String
		Get
			Return _adicionales
		End Get
		Set(ByVal value As String)
			_adicionales = value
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

	Public Property Proveedor_categoria() As proveedor_categoria
		Get
			If _Proveedor_categoria Is Nothing Then
				_Proveedor_categoria = New proveedor_categoria
				If _proveedor_categoria_id > 0 Then
					' Cached on first read and not refreshed when proveedor_categoria_id changes
					' later. An id of 0 or less, or one missing from the cached list,
					' keeps an empty category.
					_Proveedor_categoria = If(ClsEnumerados.Instancia.Proveedor_Categorias.FirstOrDefault(Function(p) p.id = proveedor_categoria_id), _Proveedor_categoria)
				End If
			End If
			Return _Proveedor_categoria
		End Get
		Set(ByVal value As proveedor_categoria)
			_Proveedor_categoria = value
		End Set
	End Property
	''' <summary>
	''' Resolved on first read from lst_Proveedor and then kept. An id of 0 or less, or one not
	''' found in the list, leaves a new empty proveedor.
	''' </summary>
	Public Property Proveedor() As proveedor
		Get
			If _Proveedor Is Nothing Then
				_Proveedor = New proveedor
				If _proveedor_id > 0 Then
					Dim prov = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
					If prov IsNot Nothing Then _Proveedor = prov
				End If
			End If
			Return _Proveedor
		End Get
		Set(ByVal value As proveedor)
			_Proveedor = value
		End Set
	End Property

	Private Shared ReadOnly Property tabla As String
		Get
			Return "proveedor_proveedor_categoria"
		End Get
	End Property
	Protected Shared ReadOnly Property prefijo() As String
		Get
			Return dbTABLAS.prefijo(tabla)
		End Get
	End Property
	Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
		Get
			Return dbTABLAS.lstColumnas(tabla)
		End Get
	End Property
	Protected Shared ReadOnly Property misColumnas(Optional ByVal esPrimary As Boolean? = Nothing, Optional ByVal esAutoIncrement As Boolean? = Nothing) As List(Of String)
		Get
			Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
		End Get
	End Property
	''' <summary>
	''' Appends the category table's column list, with its "p." references rewritten to the "pc"
	''' alias that every JOIN in this class uses.
	''' </summary>
	Protected Shared ReadOnly Property CAMPOS() As String
		Get
			Return dbTABLAS.CAMPOS(tabla) & "," & dbTABLAS.CAMPOS("proveedor_categoria").Replace("p.", "pc.")
		End Get
	End Property
	Sub New()
		dbTABLAS.Nuevo(Me, tabla)
	End Sub
	''' <summary>
	''' Because the JOIN is an inner join, link rows whose category row does not exist are left out
	''' of the result.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of proveedor_proveedor_categoria)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of proveedor_proveedor_categoria)
			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 JOIN proveedor_categoria pc on pc.id=p.proveedor_categoria_id
"
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim dtTabla = New DataTable()
				Adaptador.Fill(dtTabla)
				CargarLista(dtTabla, Lista)
			End With
			Return Lista
		End Using
	End Function

	Public Shared Function FillListByProveedor_categoria(ByVal proveedor_categoria_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of proveedor_proveedor_categoria)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of proveedor_proveedor_categoria)

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 JOIN proveedor_categoria pc on pc.id=p.proveedor_categoria_id
"
				' The base query ends with a line break, so the WHERE clause can be appended
				' directly.
				.CommandText += "WHERE proveedor_categoria_id = ?proveedor_categoria_id"
				.Parameters.AddWithValue("?proveedor_categoria_id", proveedor_categoria_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim dtTabla = New DataTable()
				Adaptador.Fill(dtTabla)
				CargarLista(dtTabla, Lista)
			End With
			Return Lista
		End Using
	End Function


	Public Shared Function FillListByProveedor(ByVal proveedor_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of proveedor_proveedor_categoria)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of proveedor_proveedor_categoria)

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 JOIN proveedor_categoria pc on pc.id=p.proveedor_categoria_id
"
				.CommandText += "WHERE proveedor_id = ?proveedor_id"
				.Parameters.AddWithValue("?proveedor_id", proveedor_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim dtTabla = New DataTable()
				Adaptador.Fill(dtTabla)
				CargarLista(dtTabla, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Creates one new object per row, so the list grows in the order the rows came back. An empty
	''' table adds nothing.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of proveedor_proveedor_categoria))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New proveedor_proveedor_categoria
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' Loads this table's columns first and then the joined category columns into the same object.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As proveedor_proveedor_categoria)
		dbTABLAS.CargarFila(O, tabla, Fila)
		dbTABLAS.CargarFila(O, "proveedor_categoria", Fila)
	End Sub


	''' <summary>
	''' The Id argument is matched against proveedor_id, not against a row key. Only the first row
	''' is loaded, so for a provider with several categories the row chosen depends on the
	''' database's return order, since there is no ORDER BY.
	''' </summary>
	Public Sub FillByproveedor_proveedor_categoria(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand

			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & "
 JOIN proveedor_categoria pc on pc.id=p.proveedor_categoria_id
 WHERE proveedor_id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim dtTabla = New DataTable()
				Adaptador.Fill(dtTabla)
				If dtTabla.Rows.Count > 0 Then
					CargarFila(dtTabla.Rows(0), Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' Copies both this table's and the category's column values into a fresh instance through
	''' dbTABLAS.Clone.
	''' </summary>
	Public Function Clone() As proveedor_proveedor_categoria
		Dim Nuevo As New proveedor_proveedor_categoria

		dbTABLAS.Clone(Me, tabla, Nuevo)
		dbTABLAS.Clone(Me, "proveedor_categoria", Nuevo)

		Return Nuevo
	End Function

	''' <summary>
	''' Returns the category id this object holds, not a value produced by dbTABLAS.Insert.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
		Return proveedor_categoria_id
	End Function

	''' <summary>
	''' Returns whatever dbTABLAS.Update reports for this table.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
	End Function

	''' <summary>
	''' Like Insert, returns the stored category id after dbTABLAS.InsertUpdate runs.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
		Return proveedor_categoria_id
	End Function

	''' <summary>
	''' Returns whatever dbTABLAS.Delete reports for this table.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
	End Function

End Class

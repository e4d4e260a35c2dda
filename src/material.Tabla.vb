' Holds one row of the material table, with lazily created related lists and a cached currency.
' Every database step is delegated to dbTABLAS and keyed by the table name: the column lists, the
' alias after the table name, initialization, row loading, cloning and the writes. The SELECT text
' is built from CAMPOS, tabla and prefijo, so the readers depend on dbTABLAS describing the
' table's columns. lst_MaterialUtilidad may query the database on its first read through the
' session connection.
Imports MySql.Data.MySqlClient

Partial Public Class material
	#Region " Atributos "
	#Region " Auto-generado "
	Private _id As Integer
	Private _material As String
	Private _tipo As String
	Private _moneda_id As Integer
	Private _codifica As Boolean
	Private _adicionales As String
	Private _EstadoFila As Char
	Private _moneda As moneda
	''' <summary>
	''' The getters create these related lists empty on first read; nothing in this class fills
	''' lst_CostoMaterial or lst_Material.
	''' </summary>
	Private _lst_CostoMaterial As List(Of costo_material)
	Private _lst_Material As List(Of material)
	Private _lst_MaterialUtilidad As List(Of material_utilidad)
	#End Region
	#End Region
	#Region " Propiedades "
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id=value
		End Set
	End Property
	Public Property material() As String 
		Get
			Return _material
		End Get
		Set(value As String)
			_material=value
		End Set
	End Property
	Public Property tipo() As String 
		Get
			Return _tipo
		End Get
		Set(value As String)
			_tipo=value
		End Set
	End Property
	Public Property moneda_id() As Integer 
		Get
			Return _moneda_id
		End Get
		Set(value As Integer)
			_moneda_id=value
		End Set
	End Property
	Public Property Codifica() As Boolean 
		Get
			Return _codifica
		End Get
		Set(value As Boolean)
			_codifica=value
		End Set
	End Property
	Public Property adicionales() As String 
		Get
			Return _adicionales
		End Get
		Set(value As String)
			_adicionales=value
		End Set
	End Property
	Public Property EstadoFila() As Char 
		Get
			Return _EstadoFila
		End Get
		Set(value As Char)
			_EstadoFila=value
		End Set
	End Property
	''' <summary>
	''' Resolved once and cached, so a later change to moneda_id does not refresh it. With
	''' moneda_id 0 or less or an id missing from lst_Moneda an empty
	''' moneda is cached.
	''' </summary>
	Public Property Moneda() As moneda 
		Get
			If _moneda Is Nothing Then
				_moneda = New moneda 
				If moneda_id > 0 Then
					_moneda = If(ClsEnumerados.Instancia.lst_Moneda.FirstOrDefault(Function(m) m.id = moneda_id), _moneda)
				End If
			End If
			Return _moneda
		End Get
		Set(value As moneda) 
			_moneda=value
		End Set
	End Property
	Public Property lst_CostoMaterial() As List(Of costo_material) 
		Get
			If _lst_CostoMaterial Is Nothing Then
				_lst_CostoMaterial = New List(Of costo_material)
			End If
			Return _lst_CostoMaterial
		End Get
		Set(value As List(Of costo_material)) 
			_lst_CostoMaterial=value
		End Set
	End Property
	Public Property lst_Material() As List(Of material) 
		Get
			If _lst_Material Is Nothing Then
				_lst_Material = New List(Of material)
			End If
			Return _lst_Material
		End Get
		Set(value As List(Of material)) 
			_lst_Material=value
		End Set
	End Property
	Public Property lst_MaterialUtilidad() As List(Of material_utilidad) 
		Get
			If _lst_MaterialUtilidad Is Nothing Then
				_lst_MaterialUtilidad = New List(Of material_utilidad)
			' The list is loaded from the database once, and only if id is positive at the first
			' read. An object read before Insert assigns its id keeps the empty list it cached,
			' unless the setter replaces it.
			If id > 0 Then
				_lst_MaterialUtilidad = material_utilidad.FillListByMaterial(id, ClsVariablesSesion.Instancia.getConn)
			End If
			End If
			Return _lst_MaterialUtilidad
		End Get
		Set(value As List(Of material_utilidad)) 
			_lst_MaterialUtilidad=value
		End Set
	End Property
	#End Region
	#Region " Overrides "
	#End Region
	#Region " Metodos Generador "
	''' <summary>
	''' This single key is passed to every dbTABLAS call, so changing it changes the metadata that
	''' all members use.
	''' </summary>
	Private Shared ReadOnly Property tabla() As String
		Get
			Return "material"
		End Get
	End Property
	''' <summary>
	''' It is placed right after the table name in each FROM clause, so it acts as the table alias
	''' for the generated column list.
	''' </summary>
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
			Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement, True)
		End Get
	End Property
	Protected Shared ReadOnly Property CAMPOS() As String
		Get
			Return dbTABLAS.CAMPOS(tabla)
		End Get
	End Property

       ''' <summary>
       ''' nuevo
       ''' </summary>
	Public Sub New()
		' Default field values come from dbTABLAS for this table, not from initializers in this
		' class.
		dbTABLAS.Nuevo(Me, tabla)
	End Sub
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of material)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of material)
			With Comando
				' Reads the whole table with no filter; an empty result gives an empty list.
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByMoneda(ByVal moneda_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of material)
		Using Comando As New MySqlCommand
			Dim Lista As New List(Of material)
			With Comando
				' vbCrLf separates the FROM clause from the WHERE text appended next, so the two
				' strings do not run together.
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
				.CommandText &= "WHERE moneda_id = ?moneda_id"
				.Parameters.AddWithValue("?moneda_id", moneda_id)
				.Connection = _Conexion
				Dim Da As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of material))
		Dim row As DataRow
		If Dt.Rows.Count > 0 Then
			For Each row In Dt.Rows
				Dim O As New material
				CargarFila(row, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As material)
		dbTABLAS.CargarFila(O, tabla, Fila)
	End Sub
	''' <summary>
	''' Replaces this object's fields from the matching row. With no match it keeps its current
	''' values, along with any cached Moneda and lists.
	''' </summary>
	Public Sub FillBymaterial(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			With Comando
				.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Da As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub
	Public Function Clone() As material
		Dim _Clone As New material
		' dbTABLAS decides which values are copied for this table.
		dbTABLAS.Clone(Me, tabla, _Clone)
		Return _Clone
	End Function
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		' id is always overwritten with the value dbTABLAS returns, so the object takes the
		' generated key.
		id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
		Return id
	End Function
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
	End Function
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim nuevoId As Integer = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
		' A result of 0 or less leaves id unchanged. Example: an existing material with id 12
		' stays 12 if 0 comes back, while a new one with id 0 takes a returned 40.
		If nuevoId > 0 Then
			id = nuevoId
		End If
		Return id
	End Function
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
	End Function
	#End Region

End Class

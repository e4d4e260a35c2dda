' Maps one row of the inventario_diferencia table to an object that records a stock difference
' found during an inventory, tied either to a product row (inventario_deposito_producto) or to a
' whole deposit of an inventory. Shared queries build SQL from the column list and prefix that
' dbTABLAS provides, run it on the caller's MySQL connection, and turn every returned row into a
' new instance through CargarLista and CargarFila. Insert, Update, InsertUpdate and Delete hand
' the instance to dbTABLAS. Related records are loaded lazily on first read, from in-memory lists
' in ClsEnumerados or from the database through the session connection in ClsVariablesSesion. The
' read-only v* properties build on those cached objects to produce display text.
Imports modFunciones
Imports MySql.Data.MySqlClient

Public Class inventario_diferencia
#Region "Campos"
	Private _id As Integer
	Private _fechahora As Date
	Private _situacion As String
	Private _solucion As String
	Private _notificacion_diferencia As Date
	Private _notificacion_coordinador As Date
	Private _inventario_deposito_producto_id As Integer
	''' <summary>
	''' Together with _dep_deposito_id this forms the two-part key passed to
	''' FillByinventario_deposito, and a deposit-level difference is recognised by this pair rather
	''' than by _inventario_deposito_producto_id.
	''' </summary>
	Private _dep_inventario_id As Integer
	Private _dep_deposito_id As Integer
	Private _usuario_correccion_id As Integer
	Private _usuario_diferencia_id As Integer
	Private _usuario_coordinador_id As Integer
	Private _error_stock_id As Integer
	Private _EstadoFila As Char
	Private _Error_stock As error_stock
	Private _InventarioDepositoProducto As inventario_deposito_producto
	Private _InventarioDeposito As inventario_deposito
	Private _Deposito As deposito
	Private _Producto As producto
	Private _UsuarioCorreccion As usuario
	Private _UsuarioDiferencia As usuario
	Private _UsuarioCoordinador As usuario

	Public Property id As Integer
		Get
			Return _id
		End Get
		Set(ByVal Value As Integer)
			_id = Value
		End Set
	End Property

	Public Property fechahora As Date
		Get
			Return _fechahora
		End Get
		Set(ByVal Value As Date)
			_fechahora = Value
		End Set
	End Property

	Public Property situacion As String
		Get
			Return _situacion
		End Get
		Set(ByVal Value As String)
			_situacion = Value
		End Set
	End Property

	Public Property solucion As String
		Get
			Return _solucion
		End Get
		Set(ByVal Value As String)
			_solucion = Value
		End Set
	End Property

	Public Property notificacion_diferencia As Date
		Get
			Return _notificacion_diferencia
		End Get
		Set(ByVal Value As Date)
			_notificacion_diferencia = Value
		End Set
	End Property

	Public Property notificacion_coordinador As Date
		Get
			Return _notificacion_coordinador
		End Get
		Set(ByVal Value As Date)
			_notificacion_coordinador = Value
		End Set
	End Property

	Public Property inventario_deposito_producto_id As Integer
		Get
			Return _inventario_deposito_producto_id
		End Get
		Set(ByVal Value As Integer)
			_inventario_deposito_producto_id = Value
		End Set
	End Property

	Public Property dep_inventario_id As Integer
		Get
			Return _dep_inventario_id
		End Get
		Set(ByVal Value As Integer)
			_dep_inventario_id = Value
		End Set
	End Property

	Public Property dep_deposito_id As Integer
		Get
			Return _dep_deposito_id
		End Get
		Set(ByVal Value As Integer)
			_dep_deposito_id = Value
		End Set
	End Property

	Public Property usuario_correccion_id As Integer
		Get
			Return _usuario_correccion_id
		End Get
		Set(ByVal Value As Integer)
			_usuario_correccion_id = Value
		End Set
	End Property

	Public Property usuario_diferencia_id As Integer
		Get
			Return _usuario_diferencia_id
		End Get
		Set(ByVal Value As Integer)
			_usuario_diferencia_id = Value
		End Set
	End Property

	Public Property usuario_coordinador_id As Integer
		Get
			Return _usuario_coordinador_id
		End Get
		Set(ByVal Value As Integer)
			_usuario_coordinador_id = Value
		End Set
	End Property

	Public Property error_stock_id As Integer
		Get
			Return _error_stock_id
		End Get
		Set(ByVal Value As Integer)
			_error_stock_id = Value
		End Set
	End Property

	Public Property EstadoFila As Char
		Get
			Return _EstadoFila
		End Get
		Set(ByVal Value As Char)
			_EstadoFila = Value
		End Set
	End Property

	''' <summary>
	''' Lazily resolved from the ClsEnumerados list, not the database. The first read caches an
	''' empty error_stock when the id is 0 or not in the list, and later changes to error_stock_id
	''' are not reflected until the property is set again.
	''' </summary>
	Public Property Error_stock As error_stock
		Get
			If _Error_stock Is Nothing Then
				_Error_stock = New error_stock
				If _error_stock_id > 0 Then
					' A linear Find over the shared list, so this runs once per instance only
					' because the result is cached in _Error_stock.
					Dim ent = ClsEnumerados.Instancia.lst_error_stock.Find(Function(x) x.id = _error_stock_id)
					If ent IsNot Nothing Then
						_Error_stock = ent
					End If
				End If
			End If
			Return _Error_stock
		End Get
		Set(ByVal Value As error_stock)
			_Error_stock = Value
		End Set
	End Property
	''' <summary>
	''' Loaded from the database on first read with the session connection, not the caller's
	''' connection or transaction. With an id of 0 an empty object is cached and no query runs.
	''' </summary>
	Public Property InventarioDepositoProducto As inventario_deposito_producto
		Get
			If _InventarioDepositoProducto Is Nothing Then
				_InventarioDepositoProducto = New inventario_deposito_producto
				If Me.inventario_deposito_producto_id > 0 Then
					_InventarioDepositoProducto.FillByinventario_deposito_producto(Me.inventario_deposito_producto_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _InventarioDepositoProducto
		End Get
		Set(ByVal Value As inventario_deposito_producto)
			_InventarioDepositoProducto = Value
		End Set
	End Property
	Public Property InventarioDeposito As inventario_deposito
		Get
			If _InventarioDeposito Is Nothing Then
				_InventarioDeposito = New inventario_deposito
				' Both parts of the composite key must be positive; if either is 0 the empty
				' inventario_deposito is kept and cached.
				If Me.dep_inventario_id > 0 And Me.dep_deposito_id > 0 Then
					_InventarioDeposito.FillByinventario_deposito(Me.dep_inventario_id, Me.dep_deposito_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _InventarioDeposito
		End Get
		Set(ByVal Value As inventario_deposito)
			_InventarioDeposito = Value
		End Set
	End Property
	''' <summary>
	''' Same lookup pattern as Error_stock: the user comes from the in-memory user list and an empty
	''' usuario stands in when the id is 0 or unknown.
	''' </summary>
	Public Property UsuarioCorreccion As usuario
		Get
			If _UsuarioCorreccion Is Nothing Then
				_UsuarioCorreccion = New usuario
				If _usuario_correccion_id > 0 Then
					Dim usu = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_correccion_id)
					If usu IsNot Nothing Then
						_UsuarioCorreccion = usu
					End If
				End If
			End If
			Return _UsuarioCorreccion
		End Get
		Set(ByVal Value As usuario)
			_UsuarioCorreccion = Value
		End Set
	End Property
	Public Property UsuarioDiferencia As usuario
		Get
			If _UsuarioDiferencia Is Nothing Then
				_UsuarioDiferencia = New usuario
				If _usuario_diferencia_id > 0 Then
					Dim usu = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = _usuario_diferencia_id)
					If usu IsNot Nothing Then
						_UsuarioDiferencia = usu
					End If
				End If
			End If
			Return _UsuarioDiferencia
		End Get
		Set(ByVal Value As usuario)
			_UsuarioDiferencia = Value
		End Set
	End Property
	''' <summary>
	''' Unlike the other two user properties, this one queries the database through FillByUsuario
	''' with the session connection instead of searching the ClsEnumerados list.
	''' </summary>
	Public Property UsuarioCoordinador As usuario
		Get
			If _UsuarioCoordinador Is Nothing Then
				_UsuarioCoordinador = New usuario
				If Me.usuario_coordinador_id > 0 Then
					_UsuarioCoordinador.FillByUsuario(Me.usuario_coordinador_id, ClsVariablesSesion.Instancia.getConn)
				End If
			End If
			Return _UsuarioCoordinador
		End Get
		Set(ByVal Value As usuario)
			_UsuarioCoordinador = Value
		End Set
	End Property

#End Region

#Region "Declaración de Tabla"


	''' <summary>
	''' Every shared helper below passes this name to dbTABLAS, which supplies the prefix, the
	''' column metadata and the SELECT field list for the table.
	''' </summary>
	Private Shared ReadOnly Property tabla As String
		Get
			Return "inventario_diferencia"
		End Get
	End Property

	Protected Shared ReadOnly Property prefijo As String
		Get
			Return dbTABLAS.prefijo(tabla)
		End Get
	End Property

	Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
		Get
			Return dbTABLAS.lstColumnas(tabla)
		End Get
	End Property

	''' <summary>
	''' Both filters are nullable; Nothing is passed through unchanged to dbTABLAS.misColumnas so it
	''' can tell "no filter" apart from True or False.
	''' </summary>
	Protected Shared ReadOnly Property misColumnas(Optional esPrimary? As Boolean = Nothing, Optional esAutoIncrement? As Boolean = Nothing) As List(Of String)
		Get
			Return dbTABLAS.misColumnas(tabla, esPrimary, esAutoIncrement)
		End Get
	End Property

	Protected Shared ReadOnly Property CAMPOS As String
		Get
			Return dbTABLAS.CAMPOS(tabla)
		End Get
	End Property

#End Region
#Region "Constructores y Metodos Clone"

	''' <summary>
	''' dbTABLAS.Nuevo initialises this instance from the table's column metadata, and the other
	''' constructor chains to it before assigning its own values.
	''' </summary>
	Public Sub New()
		dbTABLAS.Nuevo(Me, tabla)
	End Sub

	''' <summary>
	''' The copy of column values is left to dbTABLAS.Clone, which fills the new instance x from
	''' this one.
	''' </summary>
	Public Function Clone() As inventario_diferencia
		Dim x As New inventario_diferencia
		dbTABLAS.Clone(Me, tabla, x)
		Return x
	End Function

#End Region
#Region "Fill Lista"

	''' <summary>
	''' Returns every row of the table. In SQL the prefix follows the table name and so acts as its
	''' alias.
	''' </summary>
	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format(
					"SELECT {0} FROM {1} {2}", CAMPOS, tabla, prefijo)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

	''' <summary>
	''' The first format string ends in a line break so the WHERE clause appended next is separated
	''' from the alias. Every FillListBy* method below follows the same pattern with a parameterised
	''' filter.
	''' </summary>
	Public Shared Function FillListByError_stock(error_stock_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
				.CommandText &= String.Format("WHERE error_stock_id = ?error_stock_id")
				.Parameters.AddWithValue("?error_stock_id", error_stock_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByInventarioDepositoProducto(inventario_deposito_producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
				.CommandText &= String.Format("WHERE inventario_deposito_producto_id=?inventario_deposito_producto_id")
				.Parameters.AddWithValue("?inventario_deposito_producto_id", inventario_deposito_producto_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Filters on both halves of the deposit key, so rows for the same deposit in another inventory
	''' are excluded.
	''' </summary>
	Public Shared Function FillListByInventarioDeposito(dep_inventario_id As Integer, dep_deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
				.CommandText &= String.Format("WHERE dep_inventario_id = ?dep_inventario_id AND dep_deposito_id=?dep_deposito_id")
				.Parameters.AddWithValue("?dep_inventario_id", dep_inventario_id)
				.Parameters.AddWithValue("?dep_deposito_id", dep_deposito_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByUsuarioCorreccion(usuario_correccion_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
				.CommandText &= String.Format("WHERE usuario_correccion_id = ?usuario_correccion_id")
				.Parameters.AddWithValue("?usuario_correccion_id", usuario_correccion_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByUsuarioDiferencia(usuario_diferencia_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
				.CommandText &= String.Format("WHERE usuario_diferencia_id = ?usuario_diferencia_id")
				.Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	Public Shared Function FillListByUsuarioCoordinador(usuario_coordinador_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
				.CommandText &= String.Format("WHERE i.usuario_coordinador_id = ?usuario_coordinador_id")
				.Parameters.AddWithValue("?usuario_coordinador_id", usuario_coordinador_id)
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function
	''' <summary>
	''' Adds one new instance per DataRow to the caller's list in row order. An empty table leaves
	''' the list as it was, so each caller returns an empty list rather than Nothing.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario_diferencia))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O = New inventario_diferencia()
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub
	''' <summary>
	''' Column-to-property mapping is done entirely by dbTABLAS.CargarFila using the table name.
	''' </summary>
	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario_diferencia)
        Call dbTABLAS.CargarFila(O, tabla, Fila)
	End Sub
#End Region
#Region "Funciones Generica Fill"

	''' <summary>
	''' Loads the row with the given id into this existing instance. When no row matches, the object
	''' is left unchanged, so callers cannot tell "not found" from the result alone.
	''' </summary>
	Public Sub FillByinventario_diferencia(Id As Integer, ByRef _Conexion As MySqlConnection)
		Using Comando As New MySqlCommand
			With Comando
				.CommandText = String.Format(
					"SELECT {0} FROM {1} {2}
 WHERE id=?id", CAMPOS, tabla, prefijo)
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					CargarFila(Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub

#End Region
#Region "Insert"

    ''' <summary>
    ''' Stores the value returned by dbTABLAS.Insert in _id, so the instance carries its new key
    ''' after a successful insert.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        _id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return _id
    End Function

#End Region
#Region "Update"

    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

#End Region
#Region "InUp - InsertUpdate"

    ''' <summary>
    ''' _id is replaced only when dbTABLAS.InsertUpdate returns a positive value. For example, with
    ''' _id = 42 and a return of 0, the method returns 42 unchanged.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim v = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If v > 0 Then
            _id = v
        End If
        Return _id
    End Function

#End Region
#Region "Delete"

    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function

#End Region
#Region "Propiedades Extendidas Get"


    ''' <summary>
    ''' Prefers the deposit-level link. For example, with dep_deposito_id = 0 and
    ''' inventario_deposito_producto_id = 15, the inventory is reached through the product row's
    ''' InventarioDeposito. With neither link it returns a new, unsaved inventario.
    ''' </summary>
    Public ReadOnly Property vInventario As inventario
        Get
            If dep_deposito_id > 0 Then
                Return InventarioDeposito.Inventario
            ElseIf inventario_deposito_producto_id > 0 Then
                Return InventarioDepositoProducto.InventarioDeposito.Inventario
            Else
                Return New inventario
            End If
        End Get

    End Property

    ''' <summary>
    ''' System quantity of the linked product row, or 0 when there is no link. Reading it triggers
    ''' the lazy database load of InventarioDepositoProducto.
    ''' </summary>
    Public ReadOnly Property vSistema As Integer
        Get
            If inventario_deposito_producto_id > 0 Then
                Return InventarioDepositoProducto.sistema
            Else
                Return 0

            End If
        End Get

    End Property

    ''' <summary>
    ''' Physical count of the linked product row, or 0 without a link; it shares the cached product
    ''' row with vSistema, so only the first of the two reads queries.
    ''' </summary>
    Public ReadOnly Property vFisico As Integer
        Get
            If inventario_deposito_producto_id > 0 Then
                Return InventarioDepositoProducto.fisico

            Else
                Return 0

            End If
        End Get
    End Property

    <Obsolete("Devuelve vProductoDeposito")>
    Public ReadOnly Property v_Producto As String
        Get
            Return Me.vProductoDeposito
        End Get
    End Property
    ''' <summary>
    ''' Has no link check, so with inventario_deposito_producto_id = 0 it reads from the empty
    ''' cached placeholder.
    ''' </summary>
    Public ReadOnly Property vOrdenNroProdCli As String
        Get
            Return Me.InventarioDepositoProducto.vOrdenNroProdCli
        End Get
    End Property
    ''' <summary>
    ''' Joins the deposit code and description with " - "; it gives an empty string when the
    ''' difference is not deposit-level.
    ''' </summary>
    Public ReadOnly Property v_Deposito As String
        Get
            If dep_deposito_id > 0 Then
                Return Me.InventarioDeposito.v_Deposito & " - " & Me.InventarioDeposito.v_DepositoDescripcion
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' With an unknown or zero error_stock_id this reads the description from the empty error_stock
    ''' cached by Error_stock.
    ''' </summary>
    Public ReadOnly Property v_ErrorStock As String
        Get
            Return Error_stock.v_TipoDescripcion
        End Get
    End Property

	''' <summary>
	''' Chooses the label in priority order: the deposit name for deposit-level rows, then the
	''' product description, then the order/product/client text. With no product link the getter
	''' still builds an empty product row, so the result depends on that object's producto_id and
	''' orden_id.
	''' </summary>
	Public ReadOnly Property vProductoDeposito As String
		Get
            If dep_deposito_id>0 Then
                Return InventarioDeposito.Deposito.nombre
            ElseIf InventarioDepositoProducto.producto_id>0 Then
                Return InventarioDepositoProducto.v_Producto
            ElseIf InventarioDepositoProducto.orden_id>0 then
                Return InventarioDepositoProducto.vOrdenNroProdCli
            Else
                Return ""
            End If
        End Get
    End Property
	''' <summary>
	''' Each of these three name properties goes through its lazy user property, so an unset user id
	''' yields the ApeyNom of an empty usuario.
	''' </summary>
	Public ReadOnly Property v_UsuarioDiferencia As String
		Get
			Return UsuarioDiferencia.ApeyNom
		End Get
	End Property
    Public ReadOnly Property v_UsuarioCorreccion As String
        Get
            Return UsuarioCorreccion.ApeyNom
        End Get
    End Property
    Public ReadOnly Property v_UsuarioCoordinador As String
        Get
            Return UsuarioCoordinador.ApeyNom
        End Get
    End Property


    ''' <summary>
    ''' A value equal to midnight on the first day of 1900 is treated as "not notified" and shown as
    ''' empty. Otherwise the short date-and-time format is followed directly by the user's name,
    ''' with no separator.
    ''' </summary>
    Public ReadOnly Property vNotificacionDiferencia As String
        Get
            ' The literal is converted to a Date at run time and compared with the stored value,
            ' so only an exact match at midnight counts as unset.
            If notificacion_diferencia = CType("1900-01-01 00:00:00", Date) Then
                Return ""
            Else
                Return notificacion_diferencia.ToString("g") & v_UsuarioDiferencia
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same rule as vNotificacionDiferencia, using the coordinator's timestamp and the
    ''' coordinator's name.
    ''' </summary>
    Public ReadOnly Property vNotificacionCoordinador As String
        Get
            If notificacion_coordinador = CType("1900-01-01 00:00:00", Date) Then
                Return ""
            Else
                Return notificacion_coordinador.ToString("g") & v_UsuarioCoordinador
            End If
        End Get
    End Property
    ''' <summary>
    ''' True exactly when usuario_diferencia_id is positive; no other field is consulted.
    ''' </summary>
    Public ReadOnly Property vSolucionada As Boolean
		Get
			Return usuario_diferencia_id > 0
        End Get
    End Property

    Public ReadOnly Property vFechahora As String
        Get
            ' Compares with whatever dbCOLUMNS reports as the default for the Date type, and shows
            ' that default as an empty string.
            If fechahora <> dbCOLUMNS.getDefaultValue(fechahora.GetType) Then
                Return fechahora.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property

#End Region
#Region "Propiedades Extendidas Set"


#End Region
#Region "Llenado de Hijos"

#End Region
#Region "Funciones Extendidas"

    ''' <summary>
    ''' Links the new difference to an already loaded product row. Setting the cached object as well
    ''' as the id means the InventarioDepositoProducto getter returns idp without querying.
    ''' </summary>
    Public Sub New(idp As inventario_deposito_producto)
		' Runs the dbTABLAS.Nuevo initialisation first, so the two assignments below come after
		' whatever it sets.
		Me.New()
		With idp
			Me.inventario_deposito_producto_id = idp.id
			Me.InventarioDepositoProducto = idp
		End With
	End Sub
    ''' <summary>
    ''' The inner JOIN keeps only differences tied to a product row, and the filter is on that row's
    ''' inventario_id and deposito_id. Deposit-level differences, which have no product link, are
    ''' never returned here.
    ''' </summary>
    Public Shared Function FillListDiferenciasProductosInventarioDeposito(inventario_id As Integer, deposito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of inventario_diferencia)
            With Comando
                ' Uses the literal alias i instead of prefijo, and the alias is needed to tell
                ' this table's columns apart from the joined idp table.
                .CommandText = String.Format("SELECT {0} FROM inventario_diferencia i
", CAMPOS)
                .CommandText &= String.Format(" JOIN inventario_deposito_producto idp ON idp.id=i.inventario_deposito_producto_id
")
                .CommandText &= String.Format(" WHERE idp.inventario_id=?inventario_id AND idp.deposito_id=?deposito_id")
                .Parameters.AddWithValue("?inventario_id", inventario_id)
                .Parameters.AddWithValue("?deposito_id", deposito_id)
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

	''' <summary>
	''' Returns the differences recorded on whole days from desde to hasta inclusive. Passing the
	''' same day for both returns every record of that day. Each optional filter is added only when
	''' it is given.
	''' </summary>
	Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional usuario_diferencia_id As Integer = 0, Optional pertenece As String = "INVENTARIO") As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			With Comando
				.CommandText = String.Format("SELECT {0} FROM inventario_diferencia i
", CAMPOS)
				' Every join is a LEFT JOIN, so a row can reach the WHERE clause through either
				' the product link (idp, invP) or the deposit link (dd, invD) even when the other
				' side is empty.
				.CommandText &= String.Format(" LEFT JOIN inventario_deposito_producto idp ON idp.id=i.inventario_deposito_producto_id
")
				.CommandText &= String.Format(" LEFT JOIN deposito dprod ON dprod.id=idp.deposito_id
")
				.CommandText &= String.Format(" LEFT JOIN sector sprod ON sprod.id=dprod.sector_id AND sprod.sucursal_id=?sucursal_id
")
				.CommandText &= String.Format(" LEFT JOIN deposito dd ON dd.id=i.dep_deposito_id
")
				.CommandText &= String.Format(" LEFT JOIN sector ds ON ds.id=dd.sector_id AND ds.sucursal_id=?sucursal_id
")
				.CommandText &= String.Format(" LEFT JOIN inventario invP ON invP.id=idp.inventario_id
")
				.CommandText &= String.Format(" LEFT JOIN inventario invD ON invD.id=i.dep_inventario_id
")
				' DATE() drops the time on the stored value and .Date drops it on the arguments,
				' so the comparison is by calendar day only.
				.CommandText &= String.Format(" WHERE DATE(i.fechahora) BETWEEN ?desde AND ?hasta")
                ' The sucursal parameter is read from the session, not from the caller, and the
                ' same placeholder is used in both sector joins.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?desde", desde.Date)
				.Parameters.AddWithValue("?hasta", hasta.Date)

				' A value of 0 means "any user", because the condition is added only for a
				' non-zero id.
				If usuario_diferencia_id <> 0 Then
					.CommandText &= String.Format(" AND i.usuario_diferencia_id=?usuario_diferencia_id")
					.Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
				End If
				' A blank or whitespace pertenece skips this filter entirely. Otherwise the row
				' passes if either linked inventory matches through LIKE, so the caller may
				' include % or _ wildcards. The ISNULL checks keep a missing side of the LEFT JOIN
				' from deciding the match.
				If Not String.IsNullOrWhiteSpace(pertenece) Then
					.CommandText &= String.Format(" AND ((NOT ISNULL(invP.id) AND invP.pertenece LIKE ?pertenece) OR (NOT ISNULL(invD.id) AND invD.pertenece LIKE ?pertenece))")
					.Parameters.AddWithValue("?pertenece", pertenece)
				End If
				.Connection = _Conexion
				Dim Adaptador As New MySqlDataAdapter(Comando)
				Dim Dt As New DataTable
				Adaptador.Fill(Dt)
				CargarLista(Dt, Lista)
			End With
			Return Lista
		End Using
	End Function

    ''' <summary>
    ''' Same query as FillListByFilter, except that a row also passes when its linked inventory
    ''' matches perteneceSer. This widens the result to two pertenece values in a single call.
    ''' </summary>
    Public Shared Function FillListByFilterInventarioServicio(ByRef _Conexion As MySqlConnection, desde As Date, hasta As Date, Optional usuario_diferencia_id As Integer = 0, Optional pertenece As String = "INVENTARIO", Optional perteneceSer As String = "SERVICIO") As List(Of inventario_diferencia)
        Using Comando As New MySqlCommand
            Dim Lista = New List(Of inventario_diferencia)
            With Comando
                .CommandText = String.Format("SELECT {0} FROM inventario_diferencia i
", CAMPOS)
                .CommandText &= String.Format(" LEFT JOIN inventario_deposito_producto idp ON idp.id=i.inventario_deposito_producto_id
")
                .CommandText &= String.Format(" LEFT JOIN deposito dprod ON dprod.id=idp.deposito_id
")
                .CommandText &= String.Format(" LEFT JOIN sector sprod ON sprod.id=dprod.sector_id AND sprod.sucursal_id=?sucursal_id
")
                .CommandText &= String.Format(" LEFT JOIN deposito dd ON dd.id=i.dep_deposito_id
")
                .CommandText &= String.Format(" LEFT JOIN sector ds ON ds.id=dd.sector_id AND ds.sucursal_id=?sucursal_id
")
                .CommandText &= String.Format(" LEFT JOIN inventario invP ON invP.id=idp.inventario_id
")
                .CommandText &= String.Format(" LEFT JOIN inventario invD ON invD.id=i.dep_inventario_id
")
                .CommandText &= String.Format(" WHERE DATE(i.fechahora) BETWEEN ?desde AND ?hasta")
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Parameters.AddWithValue("?desde", desde.Date)
                .Parameters.AddWithValue("?hasta", hasta.Date)

                If usuario_diferencia_id <> 0 Then
                    .CommandText &= String.Format(" AND i.usuario_diferencia_id=?usuario_diferencia_id")
                    .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
                End If
                ' perteneceSer is applied only inside this block, so when pertenece is blank
                ' neither value filters and perteneceSer is ignored.
                If Not String.IsNullOrWhiteSpace(pertenece) Then
                    .CommandText &= String.Format(" AND (((NOT ISNULL(invP.id) AND invP.pertenece LIKE ?pertenece) OR (NOT ISNULL(invD.id) AND invD.pertenece LIKE ?pertenece)) OR ((NOT ISNULL(invP.id) AND invP.pertenece LIKE ?perteneceSer) OR (NOT ISNULL(invD.id) AND invD.pertenece LIKE ?perteneceSer)))")
                    .Parameters.AddWithValue("?pertenece", pertenece)
                    .Parameters.AddWithValue("?perteneceSer", perteneceSer)
                End If

                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Fetches the differences for several product rows in one query. An empty id list skips the
    ''' database and returns an empty list.
    ''' </summary>
    Public Shared Function FillListByInventarioDepositoProductoIds(InvDepProdIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
		Using Comando As New MySqlCommand
			Dim Lista = New List(Of inventario_diferencia)
			If InvDepProdIds.Any Then
				' The ids are placed directly into the SQL rather than bound as parameters. For
				' example, {3, 7, 9} becomes "IN (3,7,9)"; because they are Integers, the text
				' contains only digits, minus signs and commas.
				Dim ids = String.Join(",", InvDepProdIds)
				With Comando
					.CommandText = String.Format("SELECT {0} FROM {1} {2}
", CAMPOS, tabla, prefijo)
					.CommandText &= String.Format("WHERE inventario_deposito_producto_id IN ({0})", ids)
					.Connection = _Conexion
					Dim Adaptador As New MySqlDataAdapter(Comando)
					Dim Dt As New DataTable
					Adaptador.Fill(Dt)
					CargarLista(Dt, Lista)
				End With
			End If
			Return Lista
		End Using

	End Function
#End Region

End Class

' Models one row of the inventario_diferencia table: a stock discrepancy tied either to a whole
' inventory depot (dep_inventario_id plus dep_deposito_id) or to a single product line
' (inventario_deposito_producto_id), with the users who flagged, corrected and coordinated it.
' Column lists, row mapping, insert, update and delete are delegated to modEntities.dbTABLAS,
' keyed by the table name. Each shared FillList* method builds a SELECT, fills a DataTable through
' a MySqlDataAdapter and turns every row into an object via CargarLista and CargarFila. Related
' objects load lazily on first access, some from cached lists in ClsEnumerados and some from the
' database over the session connection, and the v* properties turn them into display values.
Imports MySql.Data.MySqlClient

Public Class inventario_diferencia

  ''' <summary>
  ''' Primary key; Insert always overwrites it and InsertUpdate overwrites it only with a positive
  ''' id.
  ''' </summary>
  Public Property id As Int32
  Public Property fechahora As DateTime
  Public Property situacion As String
  Public Property solucion As String
  Public Property notificacion_diferencia As DateTime
  Public Property notificacion_coordinador As DateTime
  ''' <summary>
  ''' Link to a product line; 0 means no link, and the derived properties test for a value above 0
  ''' before using it.
  ''' </summary>
  Public Property inventario_deposito_producto_id As Int32
  ''' <summary>
  ''' Together with dep_deposito_id this identifies an inventory depot; InventarioDeposito loads it
  ''' only when both values are above 0.
  ''' </summary>
  Public Property dep_inventario_id As Int32
  Public Property dep_deposito_id As Int32
  Public Property usuario_correccion_id As Int32

  Public Property usuario_diferencia_id As Int32
  Public Property usuario_coordinador_id As Int32
  Public Property error_stock_id As Int32
  Public Property EstadoFila As Char
  ''' <summary>
  ''' The first get creates an empty error_stock, then swaps in the entry from
  ''' ClsEnumerados.Instancia.lst_error_stock whose id matches. With id 0 or no match, the empty
  ''' object is kept and cached. Changing error_stock_id afterwards is not picked up until the
  ''' setter is given Nothing.
  ''' </summary>
  Public Property Error_stock As error_stock
    Get
      If _Error_stock Is Nothing Then
        _Error_stock = New error_stock
        If Me._error_stock_id > 0 Then
          ' Me._error_stock_id is the backing field of the error_stock_id auto-property, so this
          ' reads the same value.
          Dim oTmp = ClsEnumerados.Instancia.lst_error_stock.Find(Function(x) x.id = Me._error_stock_id)
          If Not oTmp Is Nothing Then _Error_stock = oTmp
        End If
      End If
      Return _Error_stock
    End Get
    Set(ByVal value As error_stock)
      _Error_stock = value
    End Set
  End Property
  ''' <summary>
  ''' Unlike Error_stock, this reads the database through the session connection, once per instance,
  ''' on the first get. With id 0 it returns an empty, unsaved inventario_deposito_producto.
  ''' </summary>
  Public Property InventarioDepositoProducto As inventario_deposito_producto
    Get
      If _InventarioDepositoProducto Is Nothing Then
        _InventarioDepositoProducto = New inventario_deposito_producto
        If inventario_deposito_producto_id > 0 Then
          _InventarioDepositoProducto.FillByinventario_deposito_producto(inventario_deposito_producto_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _InventarioDepositoProducto
    End Get
    Set(ByVal value As inventario_deposito_producto)
      _InventarioDepositoProducto = value
    End Set
  End Property

  ''' <summary>
  ''' Both ids must be positive for a load; otherwise an empty inventario_deposito is cached. The
  ''' non-short-circuit And evaluates both comparisons, which has no side effect here.
  ''' </summary>
  Public Property InventarioDeposito As inventario_deposito
    Get
      If _InventarioDeposito Is Nothing Then
        _InventarioDeposito = New inventario_deposito
        If dep_inventario_id > 0 And dep_deposito_id > 0 Then
          _InventarioDeposito.FillByinventario_deposito(dep_inventario_id, dep_deposito_id, ClsVariablesSesion.Instancia.getConn)
        End If

      End If
      Return _InventarioDeposito
    End Get
    Set(ByVal value As inventario_deposito)
      _InventarioDeposito = value
    End Set
  End Property
  ''' <summary>
  ''' Resolved from the cached ClsEnumerados user list with no query; an unknown id leaves an empty
  ''' usuario in the cache.
  ''' </summary>
  Public Property UsuarioCorreccion As usuario
    Get
      If _UsuarioCorreccion Is Nothing Then
        _UsuarioCorreccion = New usuario
        If Me._usuario_correccion_id > 0 Then
          Dim oTmp = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me._usuario_correccion_id)
          If Not oTmp Is Nothing Then _UsuarioCorreccion = oTmp
        End If
      End If
      Return _UsuarioCorreccion
    End Get
    Set(ByVal value As usuario)
      _UsuarioCorreccion = value
    End Set
  End Property
  ''' <summary>
  ''' Same cached-list lookup as UsuarioCorreccion, keyed by usuario_diferencia_id.
  ''' </summary>
  Public Property UsuarioDiferencia As usuario
    Get
      If _UsuarioDiferencia Is Nothing Then
        _UsuarioDiferencia = New usuario
        If Me._usuario_diferencia_id > 0 Then
          Dim oTmp = ClsEnumerados.Instancia.lst_Usuario.Find(Function(x) x.id = Me._usuario_diferencia_id)
          If Not oTmp Is Nothing Then _UsuarioDiferencia = oTmp
        End If
      End If
      Return _UsuarioDiferencia
    End Get
    Set(ByVal value As usuario)
      _UsuarioDiferencia = value
    End Set
  End Property
  ''' <summary>
  ''' Unlike the other two user properties, the coordinator is loaded from the database with
  ''' FillByUsuario rather than from the cached user list.
  ''' </summary>
  Public Property UsuarioCoordinador As usuario
    Get
      If _UsuarioCoordinador Is Nothing Then
        _UsuarioCoordinador = New usuario
        If usuario_coordinador_id > 0 Then
          _UsuarioCoordinador.FillByUsuario(usuario_coordinador_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _UsuarioCoordinador
    End Get
    Set(ByVal value As usuario)
      _UsuarioCoordinador = value
    End Set
  End Property
  ''' <summary>
  ''' Backing fields for the lazy properties; Nothing means not loaded yet, so assigning Nothing
  ''' through a setter forces a reload on the next get.
  ''' </summary>
  Private _Error_stock As error_stock
  Private _InventarioDepositoProducto As inventario_deposito_producto
  Private _InventarioDeposito As inventario_deposito
  Private _Deposito As deposito
  Private _Producto As producto
  Private _UsuarioCorreccion As usuario
  Private _UsuarioDiferencia As usuario
  Private _UsuarioCoordinador As usuario
  ''' <summary>
  ''' Table name used as the key for every dbTABLAS call and in the FROM clause of most queries.
  ''' </summary>
  Private Shared ReadOnly Property tabla As String
    Get
      Return "inventario_diferencia"
    End Get
  End Property
  ''' <summary>
  ''' Alias written after the table name in the SELECTs, taken from the dbTABLAS metadata for this
  ''' table.
  ''' </summary>
  Protected Shared ReadOnly Property prefijo As String
    Get
      Return modEntities.dbTABLAS.get_prefijo(tabla)
    End Get
  End Property
  Protected Shared ReadOnly Property lstColumnas As List(Of dbCOLUMNS)
    Get
      Return modEntities.dbTABLAS.get_lstColumnas(tabla)
    End Get
  End Property

  ''' <summary>
  ''' Passes the optional primary-key and auto-increment flags straight to dbTABLAS, always with
  ''' True as the fourth argument.
  ''' </summary>
  Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
    Get
      Return modEntities.dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
    End Get
  End Property
  ''' <summary>
  ''' Column list placed after SELECT in every query here.
  ''' </summary>
  Protected Shared ReadOnly Property CAMPOS As String
    Get
      Return modEntities.dbTABLAS.get_CAMPOS(tabla)
    End Get
  End Property
  ''' <summary>
  ''' Initialisation is delegated to dbTABLAS.Nuevo for this table; the inventario_deposito_producto
  ''' constructor runs this first.
  ''' </summary>
  Public Sub New()
    modEntities.dbTABLAS.Nuevo(Me, tabla)
  End Sub

  ''' <summary>
  ''' Builds a fresh instance and lets dbTABLAS.Clone copy values onto it according to the table
  ''' metadata.
  ''' </summary>
  Public Function Clone() As inventario_diferencia
    Dim nObj As New inventario_diferencia
    modEntities.dbTABLAS.Clone(Me, tabla, nObj)
    Return nObj
  End Function

  ''' <summary>
  ''' Returns every row with no WHERE clause; a table with no rows gives an empty list, not Nothing.
  ''' DbDataAdapter.Fill opens a closed connection and closes it again, but leaves an already open
  ''' one open.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  Public Shared Function FillListByError_stock(ByVal error_stock_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        ' The vbCrLf keeps the appended WHERE clause from running into the table alias.
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= "WHERE error_stock_id = ?error_stock_id"
        ' Bound as a parameter, so the value never becomes part of the SQL text.
        .Parameters.AddWithValue("?error_stock_id", error_stock_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  ''' <summary>
  ''' Lists every difference recorded against one product line.
  ''' </summary>
  Public Shared Function FillListByInventarioDepositoProducto(ByVal inventario_deposito_producto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= "WHERE inventario_deposito_producto_id=?inventario_deposito_producto_id"
        .Parameters.AddWithValue("?inventario_deposito_producto_id", inventario_deposito_producto_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  ''' <summary>
  ''' Both the inventory id and the depot id must match; a row that has only one of them set is not
  ''' returned.
  ''' </summary>
  Public Shared Function FillListByInventarioDeposito(ByVal dep_inventario_id As Int32,
                                                     ByVal dep_deposito_id As Int32,
                                                     ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= "WHERE dep_inventario_id = ?dep_inventario_id AND dep_deposito_id=?dep_deposito_id"
        .Parameters.AddWithValue("?dep_inventario_id", dep_inventario_id)
        .Parameters.AddWithValue("?dep_deposito_id", dep_deposito_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  ''' <summary>
  ''' Lists differences by the id of the user who made the correction.
  ''' </summary>
  Public Shared Function FillListByUsuarioCorreccion(ByVal usuario_correccion_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= "WHERE usuario_correccion_id = ?usuario_correccion_id"
        .Parameters.AddWithValue("?usuario_correccion_id", usuario_correccion_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  ''' <summary>
  ''' Lists differences by the id of the user who flagged the difference.
  ''' </summary>
  Public Shared Function FillListByUsuarioDiferencia(ByVal usuario_diferencia_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= "WHERE usuario_diferencia_id = ?usuario_diferencia_id"
        .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  ''' <summary>
  ''' Same pattern as the other FillListBy* methods, but the filter column is written with the i.
  ''' qualifier.
  ''' </summary>
  Public Shared Function FillListByUsuarioCoordinador(ByVal usuario_coordinador_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= "WHERE i.usuario_coordinador_id = ?usuario_coordinador_id"
        .Parameters.AddWithValue("?usuario_coordinador_id", usuario_coordinador_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function

  ''' <summary>
  ''' Creates one object per DataRow and appends it in row order; with no rows the list passed in is
  ''' left as it was.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of inventario_diferencia))
    If Dt.Rows.Count > 0 Then
      For Each Fila As DataRow In Dt.Rows
        Dim O As New inventario_diferencia
        CargarFila(Fila, O)
        Lista.Add(O)
      Next
    End If
  End Sub
  ''' <summary>
  ''' dbTABLAS.CargarFila copies the row's columns onto O's properties using this table's column
  ''' metadata.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As inventario_diferencia)

    modEntities.dbTABLAS.CargarFila(O, tabla, Fila)
  End Sub
  ''' <summary>
  ''' Fills this instance from the first matching row; if no row matches, every property keeps its
  ''' current value.
  ''' </summary>
  Public Overloads Sub FillByinventario_diferencia(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
    Using Comm As New MySqlCommand
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
        .CommandText &= " WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        If Dt.Rows.Count > 0 Then
          Dim Fila As DataRow = Dt.Rows.Item(0)
          CargarFila(Fila, Me)
        End If
      End With
    End Using
  End Sub
  ''' <summary>
  ''' Stores the id that dbTABLAS.Insert returns, so the object refers to its new row after saving;
  ''' the transaction is optional.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
    Me.id = modEntities.dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
    Return id
  End Function
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Return modEntities.dbTABLAS.Update(Me, tabla, _Conexion, _tran)
  End Function

  ''' <summary>
  ''' Keeps the current id unless dbTABLAS returns a positive one: with id 15 and a result of 0, the
  ''' method still returns 15.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
    Dim tmpID = modEntities.dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
    If tmpID > 0 Then Me.id = tmpID
    Return id
  End Function

  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Return modEntities.dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
  End Function

  ''' <summary>
  ''' A depot-level link wins whenever dep_deposito_id is positive, even if a product line is also
  ''' set. Otherwise the inventory is reached through the product line's depot. With neither link, a
  ''' new empty inventario is returned, never Nothing.
  ''' </summary>
  Public ReadOnly Property vInventario As inventario
    Get
      ' Only dep_deposito_id is checked here, so with dep_inventario_id at 0 the result comes from
      ' an empty, unloaded inventario_deposito.
      If Me.dep_deposito_id > 0 Then
        Return Me.InventarioDeposito.Inventario
      ElseIf Me.inventario_deposito_producto_id > 0 Then
        Return Me.InventarioDepositoProducto.InventarioDeposito.Inventario
      End If
      Return New inventario
    End Get
  End Property
  ''' <summary>
  ''' System quantity from the product line, or 0 when no product line is linked.
  ''' </summary>
  Public ReadOnly Property vSistema As Int32
    Get
      If Me.inventario_deposito_producto_id > 0 Then
        Return Me.InventarioDepositoProducto.sistema
      End If
      Return 0
    End Get
  End Property
  ''' <summary>
  ''' Physical count from the product line, or 0 when no product line is linked; vFisico minus
  ''' vSistema gives the size of the difference.
  ''' </summary>
  Public ReadOnly Property vFisico As Int32
    Get
      If Me.inventario_deposito_producto_id > 0 Then
        Return Me.InventarioDepositoProducto.fisico
      End If
      Return 0
    End Get
  End Property

  <Obsolete("Devuelve vProductoDeposito")>
  Public ReadOnly Property v_Producto As String
    Get
      Return Me.vProductoDeposito
    End Get
  End Property
  ''' <summary>
  ''' Always goes through InventarioDepositoProducto, so with no product line it reads from an empty
  ''' object.
  ''' </summary>
  Public ReadOnly Property vOrdenNroProdCli As String
    Get
      Return InventarioDepositoProducto.vOrdenNroProdCli
    End Get
  End Property


  ''' <summary>
  ''' Built as code, then " - ", then description from the depot inventory; an empty string when no
  ''' depot is linked.
  ''' </summary>
  Public ReadOnly Property v_Deposito As String
    Get
      If Me.dep_deposito_id > 0 Then
        Return Me.InventarioDeposito.v_Deposito + " - " + Me.InventarioDeposito.v_DepositoDescripcion
      End If
      Return ""
    End Get
  End Property
  ''' <summary>
  ''' Reading this resolves Error_stock, so it fixes the cached error_stock on first use.
  ''' </summary>
  Public ReadOnly Property v_ErrorStock As String
    Get
      Return Error_stock.v_TipoDescripcion
    End Get
  End Property
  ''' <summary>
  ''' Order of precedence: the depot name for depot-level differences, then the product name when
  ''' the line has a product, then the order text when it has an order, otherwise an empty string.
  ''' </summary>
  Public ReadOnly Property vProductoDeposito As String
    Get
      If Me.dep_deposito_id > 0 Then
        Return Me.InventarioDeposito.Deposito.nombre
      ElseIf Me.InventarioDepositoProducto.producto_id > 0 Then
        Return Me.InventarioDepositoProducto.v_Producto
      ElseIf Me.InventarioDepositoProducto.orden_id > 0 Then
        Return Me.InventarioDepositoProducto.vOrdenNroProdCli
      End If
      Return ""
    End Get
  End Property
  ''' <summary>
  ''' Reading this resolves and caches UsuarioDiferencia; an unknown id gives the name of an empty
  ''' usuario.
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
  ''' A notification date of 1900-01-01 00:00 counts as not notified and gives an empty string.
  ''' </summary>
  Public ReadOnly Property vNotificacionDiferencia As String
    Get
      If notificacion_diferencia = CDate("1900-01-01 00:00:00") Then
        Return ""
      End If
      ' The "g" pattern gives short date and short time in the current culture; the user's name is
      ' appended with no separator.
      Return notificacion_diferencia.ToString("g") + v_UsuarioDiferencia
    End Get
  End Property
  ''' <summary>
  ''' Same rule as vNotificacionDiferencia, but with the coordinator's date and name, and
  ''' UsuarioCoordinador may trigger a database read.
  ''' </summary>
  Public ReadOnly Property vNotificacionCoordinador As String
    Get
      If notificacion_coordinador = CDate("1900-01-01 00:00:00") Then
        Return ""
      End If
      Return notificacion_coordinador.ToString("g") + v_UsuarioCoordinador
    End Get
  End Property

  ''' <summary>
  ''' True exactly when a positive usuario_diferencia_id is set; no other field is consulted.
  ''' </summary>
  Public ReadOnly Property vSolucionada As Boolean
    Get
      Return Me.usuario_diferencia_id > 0
    End Get
  End Property

  Public ReadOnly Property vFechahora As String
    Get
      ' Both sides are compared as Object against the default dbCOLUMNS gives for DateTime, so an
      ' unset fechahora shows as an empty string.
      If CObj(Me.fechahora) <> dbCOLUMNS.getDefaultValue(Me.fechahora.GetType()) Then
        Return Me.fechahora.ToString("g")
      Else
        Return ""
      End If
    End Get
  End Property

  ''' <summary>
  ''' Runs the parameterless constructor first, then stores both the id and the object itself, so
  ''' the InventarioDepositoProducto getter never queries for it.
  ''' </summary>
  Public Sub New(idp As inventario_deposito_producto)
    Me.New()
    Me.inventario_deposito_producto_id = idp.id
    InventarioDepositoProducto = idp
  End Sub

  ''' <summary>
  ''' Joins through the product lines and filters on their inventory and depot, so depot-level
  ''' differences, which have no product line, are never returned.
  ''' </summary>
  Public Shared Function FillListDiferenciasProductosInventarioDeposito(ByVal inventario_id As Int32, ByVal deposito_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM inventario_diferencia i" & vbCrLf
        .CommandText &= " JOIN inventario_deposito_producto idp ON idp.id=i.inventario_deposito_producto_id" & vbCrLf
        .CommandText &= " WHERE idp.inventario_id=?inventario_id AND idp.deposito_id=?deposito_id"
        .Parameters.AddWithValue("?inventario_id", inventario_id)
        .Parameters.AddWithValue("?deposito_id", deposito_id)
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function

  ''' <summary>
  ''' Dates are compared as whole days, inclusive: DATE() strips the time from fechahora and .Date
  ''' strips it from both bounds, so giving the same day for desde and hasta returns that entire
  ''' day.
  ''' </summary>
  Public Shared Function FillListByFilter(ByRef _Conexion As MySqlConnection,
                                        ByVal desde As Date,
                                        ByVal hasta As Date,
                                        Optional ByVal usuario_diferencia_id As Int32 = 0,
                                        Optional pertenece As String = "INVENTARIO") As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM inventario_diferencia i" & vbCrLf
        .CommandText &= " LEFT JOIN inventario_deposito_producto idp ON idp.id=i.inventario_deposito_producto_id" & vbCrLf
        .CommandText &= " LEFT JOIN deposito dprod ON dprod.id=idp.deposito_id" & vbCrLf
        ' Because these are LEFT JOINs, rows from other branches are not removed; the sucursal
        ' condition only controls whether the sector columns match.
        .CommandText &= " LEFT JOIN sector sprod ON sprod.id=dprod.sector_id AND sprod.sucursal_id=?sucursal_id" & vbCrLf
        .CommandText &= " LEFT JOIN deposito dd ON dd.id=i.dep_deposito_id" & vbCrLf
        .CommandText &= " LEFT JOIN sector ds ON ds.id=dd.sector_id AND ds.sucursal_id=?sucursal_id" & vbCrLf
        .CommandText &= " LEFT JOIN inventario invP ON invP.id=idp.inventario_id" & vbCrLf
        .CommandText &= " LEFT JOIN inventario invD ON invD.id=i.dep_inventario_id" & vbCrLf
        .CommandText &= " WHERE DATE(i.fechahora) BETWEEN ?desde AND ?hasta"
        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
        .Parameters.AddWithValue("?desde", desde.Date)
        .Parameters.AddWithValue("?hasta", hasta.Date)
        ' 0 means any user; any other value adds an exact match on usuario_diferencia_id.
        If Not usuario_diferencia_id = 0 Then
          .CommandText &= " AND i.usuario_diferencia_id=?usuario_diferencia_id"
          .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
        End If
        ' A blank or Nothing pertenece drops the filter. LIKE means % and _ in the argument act as
        ' wildcards. A row qualifies if either the product line's inventory or the depot's
        ' inventory matches.
        If Not String.IsNullOrWhiteSpace(pertenece) Then
          .CommandText &= " AND ((NOT ISNULL(invP.id) AND invP.pertenece LIKE ?pertenece) OR (NOT ISNULL(invD.id) AND invD.pertenece LIKE ?pertenece))"
          .Parameters.AddWithValue("?pertenece", pertenece)
        End If
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function
  ''' <summary>
  ''' Same query as FillListByFilter, but a row passes if its inventory's pertenece matches either
  ''' value.
  ''' </summary>
  Public Shared Function FillListByFilterInventarioServicio(ByRef _Conexion As MySqlConnection,
                                    ByVal desde As Date,
                                    ByVal hasta As Date,
                                    Optional ByVal usuario_diferencia_id As Int32 = 0,
                                    Optional pertenece As String = "INVENTARIO",
                                    Optional perteneceSer As String = "SERVICIO") As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      With Comm
        .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM inventario_diferencia i" & vbCrLf
        .CommandText &= " LEFT JOIN inventario_deposito_producto idp ON idp.id=i.inventario_deposito_producto_id" & vbCrLf
        .CommandText &= " LEFT JOIN deposito dprod ON dprod.id=idp.deposito_id" & vbCrLf
        .CommandText &= " LEFT JOIN sector sprod ON sprod.id=dprod.sector_id AND sprod.sucursal_id=?sucursal_id" & vbCrLf
        .CommandText &= " LEFT JOIN deposito dd ON dd.id=i.dep_deposito_id" & vbCrLf
        .CommandText &= " LEFT JOIN sector ds ON ds.id=dd.sector_id AND ds.sucursal_id=?sucursal_id" & vbCrLf
        .CommandText &= " LEFT JOIN inventario invP ON invP.id=idp.inventario_id" & vbCrLf
        .CommandText &= " LEFT JOIN inventario invD ON invD.id=i.dep_inventario_id" & vbCrLf
        .CommandText &= " WHERE DATE(i.fechahora) BETWEEN ?desde AND ?hasta"
        .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
        .Parameters.AddWithValue("?desde", desde.Date)
        .Parameters.AddWithValue("?hasta", hasta.Date)
        If Not usuario_diferencia_id = 0 Then
          .CommandText &= " AND i.usuario_diferencia_id=?usuario_diferencia_id"
          .Parameters.AddWithValue("?usuario_diferencia_id", usuario_diferencia_id)
        End If
        ' perteneceSer is used only inside this branch, so a blank pertenece removes the filter
        ' entirely, whatever perteneceSer holds.
        If Not String.IsNullOrWhiteSpace(pertenece) Then
          .CommandText &= " AND (((NOT ISNULL(invP.id) AND invP.pertenece LIKE ?pertenece) OR (NOT ISNULL(invD.id) AND invD.pertenece LIKE ?pertenece)) OR ((NOT ISNULL(invP.id) AND invP.pertenece LIKE ?perteneceSer) OR (NOT ISNULL(invD.id) AND invD.pertenece LIKE ?perteneceSer)))"
          .Parameters.AddWithValue("?pertenece", pertenece)
          .Parameters.AddWithValue("?perteneceSer", perteneceSer)
        End If
        .Connection = _Conexion
        Dim Da As New MySqlDataAdapter(Comm)
        Dim Dt As New DataTable
        Da.Fill(Dt)
        CargarLista(Dt, lst)
      End With
      Return lst
    End Using
  End Function

  Public Shared Function FillListByInventarioDepositoProductoIds(ByVal InvDepProdIds As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of inventario_diferencia)
    Using Comm As New MySqlCommand
      Dim lst As New List(Of inventario_diferencia)
      ' An empty id list runs no query and returns an empty list, which also keeps the SQL from
      ' ending in an empty IN ().
      If InvDepProdIds.Any Then
        ' The integers are written into the SQL text as a comma-separated list: ids 3, 7 and 9
        ' produce IN (3,7,9).
        Dim idsSTR = String.Join(",", InvDepProdIds)

        With Comm
          .CommandText = "SELECT " & inventario_diferencia.CAMPOS & " FROM " & tabla & " " & inventario_diferencia.prefijo & vbCrLf
          .CommandText &= String.Format("WHERE inventario_deposito_producto_id IN ({0})", idsSTR)
          .Connection = _Conexion
          Dim Da As New MySqlDataAdapter(Comm)
          Dim Dt As New DataTable
          Da.Fill(Dt)
          CargarLista(Dt, lst)
        End With
      End If
      Return lst
    End Using
  End Function
End Class

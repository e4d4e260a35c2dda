' Maps the producto_stk table to objects and back through MySQL. Each row is one stocked unit of a
' producto. The Fill* shared functions build a SELECT from CAMPOS joined to producto, run it
' through a MySqlDataAdapter and turn each row into an object with CargarLista and CargarFila. The
' stock-available queries also keep only units whose latest movement is an own INGRESO. Related
' objects and lists load lazily on first access from the session connection and are cached in
' backing fields, while Insert, Update and InsertUpdate write the scalar fields inside the
' caller's transaction or one of their own.
Imports MySql.Data.MySqlClient
Partial Public Class producto_stk
	Inherits producto
    
    ''' <summary>
    ''' Returns the available stock units whose producto belongs to any of the given marcas. With
    ''' agruparPorProducto each result row stands for one product, or one product per sucursal, and
    ''' cantidad holds its unit count. Without it every unit is its own row with cantidad 1, and
    ''' agruparPorSucursal has no effect. An empty lstMarca returns an empty list without touching
    ''' the database.
    ''' </summary>
    Public Shared Function FillListStockDisponibleByMarcas(lstMarca As List(Of marca) _
                                                           , agruparPorProducto As Boolean _
                                                           , agruparPorSucursal As Boolean) As List(Of producto_stk)
        
        Dim ListadoMarca As String = ""
        ' The guard also protects the trailing-comma removal below, because Remove(-1) on an empty
        ' string would throw.
        If lstMarca.Count > 0 Then
            ' The command is disposed when the Using block ends, including through the Return
            ' inside it.
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand
                Dim lista As New List(Of producto_stk)
                For Each item In lstMarca
                    ' Ids are integers and are concatenated straight into the IN list; for marcas
                    ' 3 and 7 this builds "3,7,".
                    ListadoMarca += item.id.ToString & ","
                Next
                ' Count here is the character count of the string, so Remove cuts from the last
                ' character onward and drops the trailing comma: "3,7," becomes "3,7".
                ListadoMarca = ListadoMarca.Remove(ListadoMarca.Count - 1)
                
                With cmd
                    ' CommandText starts empty on a new command, so these appends build the
                    ' statement piece by piece.
                    .CommandText &= vbCrLf
                    If agruparPorProducto Then
                        ' When grouping, COUNT gives the number of units per group; otherwise each
                        ' unit row reports a constant 1, so cantidad means units per row in both
                        ' modes.
                        .CommandText &= " SELECT COUNT(ps.producto_id) AS cantidad, "
                    Else
                        .CommandText &= " SELECT 1 AS cantidad, "
                    End If
                    ' CAMPOS supplies the producto and producto_stk columns that follow cantidad
                    ' in the select list.
                    .CommandText &= CAMPOS
                    ' The correlated subquery joins only the single most recent movimiento of each
                    ' unit by fechahora. A unit is available only if that last movement has efecto
                    ' INGRESO, is propio, and its deposito resolves through sector to a sucursal.
                    ' Example: a unit with an INGRESO followed by a later movement of another
                    ' efecto is excluded, because only the later movement is joined.
                    .CommandText &= vbCrLf & "FROM producto_stk ps INNER JOIN producto p ON p.id=ps.producto_id 
                     INNER JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id 
                                                                                    FROM movimiento 
                                                                                     WHERE producto_stk_id = ps.id 
                                                                                     ORDER BY fechahora DESC 
                                                                                     LIMIT 1)
                     INNER JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
                     INNER JOIN deposito d ON m.deposito_id = d.id
                     INNER JOIN sector se ON d.sector_id = se.id
                     INNER JOIN sucursal su ON se.sucursal_id = su.id
WHERE me.efecto = 'INGRESO' AND m.propio AND p.marca_id  IN (" & ListadoMarca & ") " & vbCrLf
                    
                    ' Grouping by sucursal as well splits a product's count per branch; 5 units of
                    ' one product held in two sucursales come back as two rows, for example 3 and
                    ' 2.
                    If agruparPorProducto Then
		                .CommandText &= vbCrLf & "GROUP BY ps.producto_id"
                        If agruparPorSucursal Then
                            .CommandText &= ", su.id " & vbCrLf
                        End If
                    End If
                    
	                ' The session connection is shared; MySqlDataAdapter.Fill opens it when closed
	                ' and closes it again afterwards, and leaves an already open connection open.
	                .Connection = ClsVariablesSesion.Instancia.getConn
	                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
	                Dim Dt As New DataTable()
	                da.Fill(Dt)
	                
                    ' CargarLista creates one producto_stk per result row and appends it to lista
                    ' in the order the rows were returned.
                    CargarLista(Dt, lista)
                    
                    Return lista
                End With
            End Using
        End If
        ' Reached only when lstMarca is empty.
        Return New List(Of producto_stk)
    End Function

    ''' <summary>
    ''' Overload with no deposito filter; passing Nothing makes the full overload include every
    ''' deposito.
    ''' </summary>
    Public Shared Function FillListStockDisponibleByProductos(lstProducto As List(Of producto) _
                                                           , agruparPorProducto As Boolean _
                                                           , agruparPorSucursal As Boolean _
                                                           ) As List(Of producto_stk)
        Return FillListStockDisponibleByProductos(lstProducto, agruparPorProducto, agruparPorSucursal, Nothing)
    End Function

    ''' <summary>
    ''' Same selection as FillListStockDisponibleByMarcas, but filtered by product ids and
    ''' optionally limited to the given deposito ids of each unit's latest movement. An empty
    ''' lstProducto returns an empty list without querying.
    ''' </summary>
    Public Shared Function FillListStockDisponibleByProductos(lstProducto As List(Of producto) _
                                                           , agruparPorProducto As Boolean _
                                                           , agruparPorSucursal As Boolean _
                                                           , lstDepositoId As List(Of Integer)) As List(Of producto_stk)
        
        Dim ListadoProducto As String = ""
        If lstProducto.Count > 0 Then
            Using cmd As New MySql.Data.MySqlClient.MySqlCommand
                Dim lista As New List(Of producto_stk)
                For Each item In lstProducto
                    ListadoProducto += item.id.ToString & ","
                Next
                ' Drops the trailing comma; products 12 and 15 give "12,15," and then "12,15".
                ListadoProducto = ListadoProducto.Remove(ListadoProducto.Count - 1)
                
                With cmd
                    .CommandText &= vbCrLf
                    If agruparPorProducto Then
                        .CommandText &= " SELECT COUNT(ps.producto_id) AS cantidad, "
                    Else
                        .CommandText &= " SELECT 1 AS cantidad, "
                    End If
                    .CommandText &= CAMPOS
                    .CommandText &= vbCrLf & "FROM producto_stk ps INNER JOIN producto p ON p.id=ps.producto_id 
                     INNER JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id 
                                                                                    FROM movimiento 
                                                                                     WHERE producto_stk_id = ps.id 
                                                                                     ORDER BY fechahora DESC 
                                                                                     LIMIT 1)
                     INNER JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
                     INNER JOIN deposito d ON m.deposito_id = d.id
                     INNER JOIN sector se ON d.sector_id = se.id
                     INNER JOIN sucursal su ON se.sucursal_id = su.id
WHERE me.efecto = 'INGRESO' AND m.propio AND p.id  IN (" & ListadoProducto & ") " & vbCrLf
                     
                    ' Nothing or an empty list skips the filter. Otherwise the ids are joined, so
                    ' {4, 9} adds AND m.deposito_id IN (4,9). It must be appended before GROUP BY
                    ' to keep the statement valid, and it tests only the deposito of the latest
                    ' movement.
                    If (lstDepositoId IsNot Nothing AndAlso lstDepositoId.Count > 0) Then
                        .CommandText &= String.Format(" AND m.deposito_id IN ({0})", String.Join(",", lstDepositoId.ToList()))
                    End If

                    If agruparPorProducto Then
		                .CommandText &= vbCrLf & "GROUP BY ps.producto_id"
                        If agruparPorSucursal Then
                            .CommandText &= ", su.id " & vbCrLf
                        End If
                    End If
                    
	                .Connection = ClsVariablesSesion.Instancia.getConn
                    ' Allows this query up to 300 seconds; the marca variant keeps the provider's
                    ' default timeout.
                    .CommandTimeout = 300
	                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
	                Dim Dt As New DataTable()
	                da.Fill(Dt)
	                
                    CargarLista(Dt, lista)
                    
                    Return lista
                End With
            End Using
        End If
        Return New List(Of producto_stk)
    End Function
    

    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)
            _id = value
        End Set
    End Property
    
    Public Property costo() As System.Decimal
        Get
            Return _costo
        End Get
        Set(ByVal value As System.Decimal)
            _costo = value
        End Set
    End Property
    
    Public Property precio() As System.Decimal
        Get
            Return _precio
        End Get
        Set(ByVal value As System.Decimal)
            _precio = value
        End Set
    End Property
    
    Public Property utilidad() As System.Decimal
        Get
            Return _utilidad
        End Get
        Set(ByVal value As System.Decimal)
            _utilidad = value
        End Set
    End Property
    
    Public Property vendido() As Boolean
        Get
            Return _vendido
        End Get
        Set(ByVal value As Boolean)
            _vendido = value
        End Set
    
    End Property

    ''' <summary>
    ''' The value is no longer stored on this object but read from vUltimoMovimiento, so it reflects
    ''' whichever movement that member yields. Insert, Update and InsertUpdate still write this
    ''' value into the propio column.
    ''' </summary>
    <Obsolete("Esta propiedad se traslado a movimiento. Ahora devuelve propio del ultimo movimiento")>
    Public ReadOnly Property propio() As Boolean
        Get
            Return (Me.vUltimoMovimiento.propio)
        End Get
    End Property

    Public Property conciliado() As Boolean
        Get
            Return _conciliado
        End Get
        Set(ByVal value As Boolean)
            _conciliado = value
        End Set
    
    End Property
    
    Public Property suntuario() As Boolean
        Get
            Return _suntuario
        End Get
        Set(ByVal value As Boolean)
            _suntuario = value
        End Set
    
    End Property

    Public Property iva() As System.Decimal
        Get
            Return _iva
        End Get
        Set(ByVal value As System.Decimal)
            _iva = value
        End Set
    
    End Property

    Public Property producto_id() As Int32
        Get
            Return _producto_id
        End Get
        Set(ByVal value As Int32)
            _producto_id = value
        End Set
    End Property
    
    Public Property proveedor_id() As Int32
        Get
            Return _proveedor_id
        End Get
        Set(ByVal value As Int32)
            _proveedor_id = value
        End Set
    End Property
    
    Public Property factura_linea_id() As Int32
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal value As Int32)
            _factura_linea_id = value
        End Set
    End Property

    ''' <summary>
    ''' Row state marker; Clone copies it, and it is not written by Insert, Update or InsertUpdate.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    

    ''' <summary>
    ''' Loads the producto lazily on first read and caches it. When producto_id is 0 or less, the
    ''' cached value is an empty producto that is never reloaded, so a later change to producto_id
    ''' has no effect until the property is set to Nothing.
    ''' </summary>
    Public Property Producto() As producto
        Get
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then
                    _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Producto
        End Get
        Set(ByVal Value As producto)
            _Producto = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Resolves the proveedor from the cached list in ClsEnumerados instead of querying. An unknown
    ''' or zero proveedor_id yields a new empty proveedor, which is then cached like a real one.
    ''' </summary>
    Public Property Proveedor() As proveedor
        Get
            If _Proveedor Is Nothing Then
                _Proveedor = New proveedor
                If _proveedor_id > 0 Then
                    Dim p As proveedor = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
                    If p IsNot Nothing Then
                        _Proveedor = p
                    End If
                End If
            End If
            Return _Proveedor
        End Get
        Set(ByVal Value As proveedor)
            _Proveedor = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Same lazy pattern as Producto: filled from factura_linea_id when positive, otherwise an
    ''' empty factura_linea is cached.
    ''' </summary>
    Public Property Factura_linea() As factura_linea
        Get
            If _Factura_linea Is Nothing Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then
                    _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Factura_linea
        End Get
        Set(ByVal Value As factura_linea)
            _Factura_linea = Value
        End Set
    End Property
    

    ''' <summary>
    ''' Each lst_ property below loads its list once from the session connection when id is positive
    ''' and caches it. For an unsaved object with id 0 it caches an empty list, so after Insert the
    ''' list stays empty unless it is reset to Nothing.
    ''' </summary>
    Public Property lst_CostoMaterial() As List(Of costo_material)
        Get
            If _lst_CostoMaterial Is Nothing Then
                _lst_CostoMaterial = New List(Of costo_material)
                If id > 0 Then
                    _lst_CostoMaterial = costo_material.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_CostoMaterial
        End Get
        Set(ByVal value As List(Of costo_material))
            _lst_CostoMaterial = value
        End Set
    End Property
    Public Property lst_Movimiento() As List(Of movimiento)
        Get
            If _lst_Movimiento Is Nothing Then
                _lst_Movimiento = New List(Of movimiento)
                If id > 0 Then
                    _lst_Movimiento = movimiento.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_Movimiento
        End Get
        Set(ByVal value As List(Of movimiento))
            _lst_Movimiento = value
        End Set
    End Property
    Public Property lst_OrdenProductoU() As List(Of orden_producto_stk)
        Get
            If _lst_OrdenProductoU Is Nothing Then
                _lst_OrdenProductoU = New List(Of orden_producto_stk)
                If id > 0 Then
                    _lst_OrdenProductoU = orden_producto_stk.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenProductoU
        End Get
        Set(ByVal value As List(Of orden_producto_stk))
            _lst_OrdenProductoU = value
        End Set
    End Property
    Public Property lst_PropiedadProducto_stk() As List(Of propiedad_producto_stk)
        Get
            If _lst_PropiedadProducto_stk Is Nothing Then
                _lst_PropiedadProducto_stk = New List(Of propiedad_producto_stk)
                If id > 0 Then
                    _lst_PropiedadProducto_stk = propiedad_producto_stk.FillListByProdStk(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_PropiedadProducto_stk
        End Get
        Set(ByVal value As List(Of propiedad_producto_stk))
            _lst_PropiedadProducto_stk = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other lists, this one queries even when id is 0 and caches whatever
    ''' FillListByProducto_stk returns.
    ''' </summary>
    Public Property lst_RemitoLinea() As List(Of remito_linea)
        Get
            If _lst_RemitoLinea Is Nothing Then
                _lst_RemitoLinea = remito_linea.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_RemitoLinea
        End Get
        Set(ByVal value As List(Of remito_linea))
            _lst_RemitoLinea = value
        End Set
    End Property
    

    
    ''' <summary>
    ''' Shadows producto.CAMPOS so the shared queries here get the product columns followed by the
    ''' stock columns. ps.id is read under the alias producto_stk_id, keeping it apart from the
    ''' product's columns.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CAMPOS() As String
        Get
            Return producto.CAMPOS _
            & ",ps.id as producto_stk_id,ps.costo,ps.precio,ps.utilidad,ps.vendido,ps.propio,ps.conciliado,ps.suntuario,ps.iva,ps.producto_id,ps.factura_linea_id,ps.proveedor_id"
        End Get
    End Property
    
    ''' <summary>
    ''' Sets each persisted scalar to 0 or False. EstadoFila and the lazily loaded references stay
    ''' unset, which is how the lazy getters know nothing has been loaded yet.
    ''' </summary>
    Public Sub New()
        Try
			Me.id = 0
			Me.costo = 0
			Me.precio = 0
			Me.utilidad = 0
			Me.vendido = False
			Me.conciliado = False
			Me.suntuario = False
            Me.iva = 0
            Me.producto_id = 0
            Me.factura_linea_id = 0
            Me.proveedor_id = 0
		Catch ex As Exception
            Dim mensaje As String = ex.Message
        End Try
    End Sub
    
    ''' <summary>
    ''' Copies the scalar values and EstadoFila into a new object. The cached Producto, Proveedor,
    ''' Factura_linea and lists are not copied, so the clone reloads them from the database on first
    ''' access.
    ''' </summary>
    Public Function Clone() As producto_stk
        Dim o As New producto_stk
		o.id = Me.id
		o.costo = Me.costo
		o.precio = Me.precio
		o.utilidad = Me.utilidad
		o.vendido = Me.vendido
		o.conciliado = Me.conciliado
		o.suntuario = Me.suntuario
		o.iva = Me.iva
        o.producto_id = Me.producto_id
        o.factura_linea_id = Me.factura_linea_id
        o.proveedor_id = Me.proveedor_id
		o.EstadoFila = Me.EstadoFila
		Return o
    End Function
    
    ''' <summary>
    ''' Reads every stock row joined to its producto, with no filter.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
	
    ''' <summary>
    ''' This function and the two below pass their key as a command parameter and return an empty
    ''' list when no row matches.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(ByVal factura_linea_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    
    Public Shared Function FillListByProducto(ByVal producto_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of producto_stk)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    
	''' <summary>
	''' Fills the caller's list in place, one new producto_stk per DataRow through CargarFila,
	''' forwarding cargarAlarmados. An empty table leaves the list unchanged.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stk), Optional ByRef cargarAlarmados As Boolean = False)
        If Dt.Rows.Count > 0 Then
            For Each _Fila As DataRow In Dt.Rows
                Dim _producto_stk As New producto_stk
                _producto_stk.CargarFila(_Fila, _producto_stk, cargarAlarmados)
                Lista.Add(_producto_stk)
            Next
        End If
    End Sub
	
    ''' <summary>
    ''' Loads the row with the given id into this instance. When no such row exists the object keeps
    ''' its current values, so a missing row shows only as id staying unchanged.
    ''' </summary>
    Public Sub FillByproducto_stk(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE ps.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me, False)
                End If
            End With
        End Using
    End Sub
    
    ''' <summary>
    ''' Loads into this instance the stock unit of ProductoId whose movement in state MovEstadoID is
    ''' the most recent across all that product's units. Only movements in that state are ordered,
    ''' so a later movement in another state does not change the choice. Example: if unit A entered
    ''' the state yesterday and unit B today, B is selected even if B has moved on since.
    ''' </summary>
    Public Sub FillUltimoMovimiento(ByVal ProductoId As Int32, ByVal MovEstadoID As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p on p.id=ps.producto_id
JOIN movimiento m on ps.id=m.producto_stk_id
WHERE m.movimiento_estado_id=?EstadoID AND ps.producto_id=?prodID
ORDER BY m.fechahora DESC LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("EstadoID", MovEstadoID)
                .Parameters.AddWithValue("prodID", ProductoId)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable()
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me, False)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts a new row, stores the generated key in id and returns it. With no _tran it begins
    ''' its own transaction and commits or rolls it back; with a caller transaction it leaves commit
    ''' and rollback to the caller. The connection is opened if needed and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim _parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim _cmd As New MySql.Data.MySqlClient.MySqlCommand()
        Try
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim _MiTRAN As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then
                _MiTRAN = _Conexion.BeginTransaction
            Else
                _MiTRAN = _tran
            End If
            _cmd.Transaction = _MiTRAN
            _cmd.Connection = _Conexion
            Try
                With _cmd
                    .CommandText = "INSERT INTO producto_stk (costo,precio,utilidad,vendido,propio,conciliado,suntuario,iva,producto_id,factura_linea_id,proveedor_id) VALUES (?costo,?precio,?utilidad,?vendido,?propio,?conciliado,?suntuario,?iva,?producto_id,?factura_linea_id,?proveedor_id)"
                    _parameter = .Parameters.Add("?costo", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    _parameter.Value = costo
                    _parameter = .Parameters.Add("?precio", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    _parameter.Value = precio
                    _parameter = .Parameters.Add("?utilidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 4)
                    _parameter.Value = utilidad
                    _parameter = .Parameters.Add("?vendido", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = vendido
                    _parameter = .Parameters.Add("?propio", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = propio
                    _parameter = .Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = conciliado
                    _parameter = .Parameters.Add("?suntuario", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = suntuario
                    _parameter = .Parameters.Add("?iva", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    _parameter.Value = iva
                    _parameter = .Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    _parameter.Value = producto_id
                    _parameter = .Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    ' A zero foreign key is sent as NULL so the row carries no factura_linea;
                    ' proveedor_id below follows the same rule.
                    If factura_linea_id = 0 Then
                        _parameter.Value = DBNull.Value
                    Else
                        _parameter.Value = factura_linea_id
                    End If
                    _parameter = .Parameters.Add("?proveedor_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then
                        _parameter.Value = DBNull.Value
                    Else
                        _parameter.Value = proveedor_id
                    End If
                    .ExecuteNonQuery()
                    
                    If _tran Is Nothing Then
                        _MiTRAN.Commit()
                    End If
                End With
            Catch ex As Exception
                ' Only a transaction begun here is rolled back. The error is rethrown as a plain
                ' Exception carrying only the original message.
                If _tran Is Nothing Then
                    _MiTRAN.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the command has run and before Finally disposes it.
            id = _cmd.LastInsertedId()
            Return _cmd.LastInsertedId()
        Finally
            If _cmd IsNot Nothing Then _cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes all scalar fields to the row with this id inside the caller's transaction or its own.
    ''' It returns True when the statement runs and throws otherwise, so False is never returned; an
    ''' id that matches no row still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim _parameter As New MySql.Data.MySqlClient.MySqlParameter
        Dim _cmd As New MySql.Data.MySqlClient.MySqlCommand()
        Try
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            Dim _MiTRAN As MySql.Data.MySqlClient.MySqlTransaction
            If _tran Is Nothing Then
                _MiTRAN = _Conexion.BeginTransaction
            Else
                _MiTRAN = _tran
            End If
            _cmd.Transaction = _MiTRAN
            _cmd.Connection = _Conexion
            Try
                With _cmd
                    .CommandText = "UPDATE producto_stk SET costo=?costo,precio=?precio,utilidad=?utilidad,vendido=?vendido,propio=?propio,conciliado=?conciliado,suntuario=?suntuario,iva=?iva,producto_id=?producto_id,factura_linea_id=?factura_linea_id,proveedor_id=?proveedor_id WHERE id=?id"
                    _parameter = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    _parameter.Value = id
                    _parameter = .Parameters.Add("?costo", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    _parameter.Value = costo
                    _parameter = .Parameters.Add("?precio", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    _parameter.Value = precio
                    _parameter = .Parameters.Add("?utilidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 4)
                    _parameter.Value = utilidad
                    _parameter = .Parameters.Add("?vendido", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = vendido
                    _parameter = .Parameters.Add("?propio", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = propio
                    _parameter = .Parameters.Add("?conciliado", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = conciliado
                    _parameter = .Parameters.Add("?suntuario", MySql.Data.MySqlClient.MySqlDbType.Bit, 1)
                    _parameter.Value = suntuario
                    _parameter = .Parameters.Add("?iva", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                    _parameter.Value = iva
                    _parameter = .Parameters.Add("?producto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    _parameter.Value = producto_id
                    _parameter = .Parameters.Add("?factura_linea_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    ' As in Insert, zero foreign keys become NULL rather than a reference to id 0.
                    If factura_linea_id = 0 Then
                        _parameter.Value = DBNull.Value
                    Else
                        _parameter.Value = factura_linea_id
                    End If
                    _parameter = .Parameters.Add("?proveedor_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then
                        _parameter.Value = DBNull.Value
                    Else
                        _parameter.Value = proveedor_id
                    End If
                    .ExecuteNonQuery()
                    
                    If _tran Is Nothing Then
                        _MiTRAN.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    _MiTRAN.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        Finally
            If _cmd IsNot Nothing Then _cmd.Dispose()
        End Try
    End Function

    
    ''' <summary>
    ''' Upserts the row. An id of 0 is sent as NULL so the server assigns a new key, while a
    ''' positive id either updates the existing row on key conflict or inserts a row under that id.
    ''' Returns the resulting id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using cmd As New MySqlCommand
            With cmd

                ' Only a Closed connection is opened here; any other state is used as it is.
                If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()


                If _tran Is Nothing Then
                    Transaccion = _Conexion.BeginTransaction
                Else
                    Transaccion = _tran
                End If
                .Transaction = Transaccion
                .Connection = _Conexion
                Try

                    .CommandText = "INSERT INTO producto_stk (id,costo,precio,utilidad,vendido,propio,conciliado,suntuario,iva,producto_id,factura_linea_id,proveedor_id) VALUES (?id,?costo,?precio,?utilidad,?vendido,?propio,?conciliado,?suntuario,?iva,?producto_id,?factura_linea_id,?proveedor_id) ON DUPLICATE KEY UPDATE costo=?costo,precio=?precio,utilidad=?utilidad,vendido=?vendido,propio=?propio,conciliado=?conciliado,suntuario=?suntuario,iva=?iva,producto_id=?producto_id,factura_linea_id=?factura_linea_id,proveedor_id=?proveedor_id"
                    Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    ' NULL lets the auto-increment key pick the id for a new object.
                    If id = 0 Then Param.Value = DBNull.Value Else Param.Value = id
                    Param = .Parameters.Add("?costo", MySqlDbType.Decimal, 7)
                    Param.Value = costo
                    Param = .Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                    Param.Value = precio
                    Param = .Parameters.Add("?utilidad", MySQLdbtype.decimal, 4)
                    Param.Value = utilidad
                    Param = .Parameters.Add("?vendido", MySQLdbtype.bit, 1)
                    Param.Value = vendido
                    Param = .Parameters.Add("?propio", MySQLdbtype.bit, 1)
                    Param.Value = propio
                    Param = .Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                    Param.Value = conciliado
                    Param = .Parameters.Add("?suntuario", MySqlDbType.Bit, 1)
                    Param.Value = suntuario
                    Param = .Parameters.Add("?iva", MySQLdbtype.decimal, 7)
                    Param.Value = iva

                    Param = .Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_id
                    Param = .Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
                    If factura_linea_id = 0 Then Param.Value = DBNull.Value Else Param.Value = factura_linea_id
                    Param = .Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then Param.Value = DBNull.Value Else Param.Value = proveedor_id

                    .ExecuteNonQuery()
                    ' Commits only a transaction begun here; a caller's transaction stays open for
                    ' further statements.
                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    ' Mirrors Insert: rolls back only its own transaction and rethrows with the
                    ' message alone.
                    If _tran Is Nothing Then Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id changes only when the server reports a positive inserted id; otherwise the
                ' current id is kept and returned.
                If .LastInsertedId > 0 Then
                    id = CInt(.LastInsertedId)
                End If

                Return id

            End With
        End Using

    End Function
End Class

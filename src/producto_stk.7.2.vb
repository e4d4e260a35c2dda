' Represents one stock item (a producto_stk row) as a subclass of producto, with MySQL loading,
' inserting and updating. Every query selects CAMPOS, which joins the stock item with its product,
' and passes the rows through CargarLista into CargarFila, which fills one instance per row.
' Related objects and child lists load lazily on first access, using the session connection and
' the stored foreign-key ids. Insert and Update either join a transaction the caller passes in or
' open, commit and roll back their own. FillListStockDisponibleByProductos reports stock whose
' latest movement is an owned INGRESO, optionally counted per product and branch.
Imports MySql.Data.MySqlClient

Partial Public Class producto_stk
    Inherits producto

#Region "Campos"


#End Region

#Region "Miembros de Navegacion"


#End Region


    ''' <summary>
    ''' Convenience overload that applies no depot filter, by passing Nothing as the depot list.
    ''' </summary>
    Public Shared Function FillListStockDisponibleByProductos(lstProducto As List(Of producto), agruparPorProducto As Boolean, agruparPorSucursal As Boolean) As List(Of producto_stk)
        Return FillListStockDisponibleByProductos(lstProducto, agruparPorProducto, agruparPorSucursal, Nothing)
    End Function
    ''' <summary>
    ''' Returns stock items of the given products whose most recent movement has efecto 'INGRESO'
    ''' and is owned (m.propio). The result can be narrowed to a set of depots and counted per
    ''' product, or per product and branch, through the cantidad column.
    ''' </summary>
    Public Shared Function FillListStockDisponibleByProductos(lstProducto As List(Of producto), agruparPorProducto As Boolean, agruparPorSucursal As Boolean, lstDepositoId As List(Of Integer)) As List(Of producto_stk)
        ' Guards the rest of the method. With an empty product list the trailing-comma removal
        ' below would call Remove(-1), so the method returns an empty list instead.
        If lstProducto.Count > 0 Then
            Using cmd As New MySqlCommand

                Dim lista As New List(Of producto_stk)

                ' Product ids are joined into a literal comma-separated list and placed inside IN
                ' (...), not passed as parameters.
                Dim listaIDs As String = ""
                For Each p As producto In lstProducto
                    listaIDs += p.id & ","
                Next
                ' Drops the trailing comma. For example, products 5 and 9 give "5,9," and this
                ' becomes "5,9". Count here is the character count of the string.
                listaIDs = listaIDs.Remove(listaIDs.Count - 1)

                With cmd
                    .CommandText += vbCrLf
                    ' When grouping, cantidad is the number of stock rows in each group. Without
                    ' grouping, each stock row is returned on its own with cantidad 1.
                    If agruparPorProducto Then .CommandText += " SELECT COUNT(ps.producto_id) AS cantidad, " Else .CommandText += " SELECT 1 AS cantidad, "
                    ' The movimiento join keeps only the newest movement of each stock item,
                    ' ordered by fechahora and limited to one. The efecto and propio tests
                    ' therefore apply to the current state of the item, not to any past movement.
                    .CommandText += producto_stk.CAMPOS & vbCrLf &
                                    "FROM producto_stk ps INNER JOIN producto p ON p.id=ps.producto_id 
                     INNER JOIN movimiento m ON ps.id = m.producto_stk_id AND m.id=(SELECT id 
                                                                                    FROM movimiento 
                                                                                     WHERE producto_stk_id = ps.id 
                                                                                     ORDER BY fechahora DESC 
                                                                                     LIMIT 1)
                     INNER JOIN movimiento_estado me ON me.id = m.movimiento_estado_id
                     INNER JOIN deposito d ON m.deposito_id = d.id
                     INNER JOIN sector se ON d.sector_id = se.id
                     INNER JOIN sucursal su ON se.sucursal_id = su.id
WHERE me.efecto = 'INGRESO' AND m.propio AND p.id  IN (" & listaIDs & ") " & vbCrLf
                    ' A depot filter is added only for a non-empty list. Nothing and an empty list
                    ' both leave every depot included.
                    If (lstDepositoId IsNot Nothing AndAlso lstDepositoId.Count > 0) Then .CommandText += String.Format(" AND m.deposito_id IN ({0})", String.Join(",", lstDepositoId.ToList()))

                    ' agruparPorSucursal only takes effect together with agruparPorProducto. It
                    ' adds su.id as a second grouping key, so one row comes back per product and
                    ' branch.
                    If agruparPorProducto Then
                        .CommandText += vbCrLf & "GROUP BY ps.producto_id"
                        If agruparPorSucursal Then
                            .CommandText += ", su.id " & vbCrLf
                        End If
                    End If

                    ' Uses the session connection and not a connection supplied by the caller. The
                    ' 300-second timeout leaves room for the correlated subquery that runs for
                    ' each stock row.
                    .Connection = ClsVariablesSesion.Instancia.getConn
                    .CommandTimeout = 300
                    Dim da As New MySqlDataAdapter(cmd)
                    Dim Dt As New DataTable
                    da.Fill(Dt)
                    CargarLista(Dt, lista)
                End With
                Return lista
            End Using
        End If

        Return New List(Of producto_stk)

    End Function
#Region "Propiedades Campos"
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal Value As Int32)
            _id = Value
        End Set
    End Property
    Public Property costo() As Decimal
        Get
            Return _costo
        End Get
        Set(ByVal Value As Decimal)
            _costo = Value
        End Set
    End Property
    Public Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(ByVal Value As Decimal)
            _precio = Value
        End Set
    End Property
    Public Property utilidad() As Decimal
        Get
            Return _utilidad
        End Get
        Set(ByVal Value As Decimal)
            _utilidad = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter reports any stored value other than zero as True.
    ''' </summary>
    Public Property vendido() As Boolean
        Get
            Return _vendido <> 0
        End Get
        Set(ByVal Value As Boolean)
            _vendido = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no field of its own. The value comes from the last movement through vUltimoMovimiento.
    ''' Insert and Update still write this value into the producto_stk.propio column.
    ''' </summary>
    <Obsolete("Esta propiedad se traslado a movimiento. Ahora devuelve propio del ultimo movimiento")>
    Public ReadOnly Property propio() As Boolean
        Get
            Return vUltimoMovimiento.propio
        End Get
    End Property

    Public Property conciliado() As Boolean
        Get
            Return _conciliado
        End Get
        Set(ByVal Value As Boolean)
            _conciliado = Value
        End Set
    End Property
    Public Property suntuario() As Boolean
        Get
            Return _suntuario
        End Get
        Set(ByVal Value As Boolean)
            _suntuario = Value
        End Set
    End Property

    Public Property iva() As Decimal
        Get
            Return _iva
        End Get
        Set(ByVal Value As Decimal)
            _iva = Value
        End Set
    End Property


    Public Property producto_id() As Int32
        Get
            Return _producto_id
        End Get
        Set(ByVal Value As Int32)
            _producto_id = Value
        End Set
    End Property
    Public Property proveedor_id() As Int32
        Get
            Return _proveedor_id
        End Get
        Set(ByVal Value As Int32)
            _proveedor_id = Value
        End Set
    End Property
    Public Property factura_linea_id() As Int32
        Get
            Return _factura_linea_id
        End Get
        Set(ByVal Value As Int32)
            _factura_linea_id = Value
        End Set
    End Property

#End Region
#Region "Propiedades Miembros de Navegacion"
    ''' <summary>
    ''' A one-character row-state marker. It is copied by Clone and is not written to the database
    ''' by Insert or Update.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads lazily and caches the result. With producto_id 0 an empty producto is cached, so
    ''' setting producto_id later does not reload it unless Producto is assigned Nothing first.
    ''' </summary>
    Public Property Producto() As producto
        Get
            If (_Producto Is Nothing) Then
                _Producto = New producto
                If producto_id > 0 Then _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
        Set(ByVal Value As producto)
            _Producto = Value
        End Set
    End Property
    ''' <summary>
    ''' Resolves the supplier from the in-memory list ClsEnumerados.Instancia.lst_Proveedor without
    ''' querying the database. When no id matches, the blank proveedor created just before is kept
    ''' and cached.
    ''' </summary>
    Public Property Proveedor() As proveedor
        Get

            If (_Proveedor Is Nothing) Then
                _Proveedor = New proveedor
                If _proveedor_id > 0 Then
                    Dim tmpProv As proveedor = ClsEnumerados.Instancia.lst_Proveedor.Find(Function(x) x.id = _proveedor_id)
                    If tmpProv IsNot Nothing Then _Proveedor = tmpProv
                End If
            End If
            Return _Proveedor
        End Get
        Set(ByVal Value As proveedor)
            _Proveedor = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as Producto. The invoice line is only queried when factura_linea_id is
    ''' positive, and a blank factura_linea is cached otherwise.
    ''' </summary>
    Public Property Factura_linea() As factura_linea
        Get
            If (_Factura_linea Is Nothing) Then
                _Factura_linea = New factura_linea
                If factura_linea_id > 0 Then _Factura_linea.FillByfactura_linea(factura_linea_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Factura_linea
        End Get
        Set(ByVal Value As factura_linea)
            _Factura_linea = Value
        End Set
    End Property

    ''' <summary>
    ''' Each child list below is loaded once, through the matching FillList...By... call on the
    ''' session connection, and then cached. An unsaved item (id 0) gets an empty list without any
    ''' query.
    ''' </summary>
    Public Property lst_CostoMaterial() As List(Of costo_material)
        Get
            If _lst_CostoMaterial Is Nothing Then
                _lst_CostoMaterial = New List(Of costo_material)
                If (id > 0) Then _lst_CostoMaterial = costo_material.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_CostoMaterial
        End Get
        Set(ByVal value As List(Of costo_material))

            _lst_CostoMaterial = value
        End Set
    End Property

    ''' <summary>
    ''' Movements of this stock item. This is the history that the latest-movement logic elsewhere
    ''' in this class relies on.
    ''' </summary>
    Public Property lst_Movimiento() As List(Of movimiento)
        Get
            If _lst_Movimiento Is Nothing Then
                _lst_Movimiento = New List(Of movimiento)
                If (id > 0) Then _lst_Movimiento = movimiento.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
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
                If (id > 0) Then _lst_OrdenProductoU = orden_producto_stk.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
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
                If (id > 0) Then _lst_PropiedadProducto_stk = propiedad_producto_stk.FillListByProdStk(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_PropiedadProducto_stk
        End Get
        Set(ByVal value As List(Of propiedad_producto_stk))

            _lst_PropiedadProducto_stk = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other lists, this one runs its query whatever id is, including 0.
    ''' </summary>
    Public Property lst_RemitoLinea() As List(Of remito_linea)
        Get
            If _lst_RemitoLinea Is Nothing Then
                _lst_RemitoLinea = New List(Of remito_linea)
                _lst_RemitoLinea = remito_linea.FillListByProducto_stk(id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lst_RemitoLinea
        End Get
        Set(ByVal value As List(Of remito_linea))

            _lst_RemitoLinea = value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Product columns come first, followed by the stock columns. ps.id is aliased producto_stk_id
    ''' so it stays distinct from any id column that producto.CAMPOS selects.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return producto.CAMPOS & ",ps.id as producto_stk_id,ps.costo,ps.precio,ps.utilidad,ps.vendido,ps.propio,ps.conciliado,ps.suntuario,ps.iva,ps.producto_id,ps.factura_linea_id,ps.proveedor_id"
        End Get
    End Property

    ''' <summary>
    ''' Zeroes every persisted field so that a new instance inserts with zero amounts and False
    ''' flags. The Integer 0 given to the Boolean properties converts to False.
    ''' </summary>
    Public Sub New()

        Try
            id = 0

            costo = 0
            precio = 0
            utilidad = 0
            vendido = 0
            conciliado = 0
            suntuario = 0
            iva = 0


            producto_id = 0
            factura_linea_id = 0
            proveedor_id = 0

        Catch ex As Exception
            Dim mensaje As String
            mensaje = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The cached navigation objects and lists are
    ''' not shared, so the clone lazily reloads them from its own ids. propio is not copied because
    ''' it is read from the last movement.
    ''' </summary>
    Public Function Clone() As producto_stk
        Dim dst As New producto_stk

        With dst
            .id = id
            .costo = costo
            .precio = precio
            .utilidad = utilidad
            .vendido = vendido
            .conciliado = conciliado
            .suntuario = suntuario
            .iva = iva
            .producto_id = producto_id
            .factura_linea_id = factura_linea_id
            .proveedor_id = proveedor_id

            .EstadoFila = EstadoFila
        End With

        Return dst
    End Function

    ''' <summary>
    ''' Returns every stock item. The inner join leaves out stock rows that have no matching
    ''' product.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySqlCommand

            Dim lista As New List(Of producto_stk)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id"
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using

    End Function

    ''' <summary>
    ''' Stock items created from one invoice line. The value is bound as a parameter, not
    ''' concatenated into the SQL.
    ''' </summary>
    Public Shared Function FillListByFactura_linea(ByVal factura_linea_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySqlCommand

            Dim lista As New List(Of producto_stk)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE factura_linea_id = ?factura_linea_id"
                .Parameters.AddWithValue("?factura_linea_id", factura_linea_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using

    End Function

    ''' <summary>
    ''' All stock items of one product, whether or not they are still available. Movements are not
    ''' considered here.
    ''' </summary>
    Public Shared Function FillListByProducto(ByVal producto_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySqlCommand

            Dim lista As New List(Of producto_stk)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE producto_id = ?producto_id"
                .Parameters.AddWithValue("?producto_id", producto_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using

    End Function

    ''' <summary>
    ''' All stock items recorded against one supplier.
    ''' </summary>
    Public Shared Function FillListByProveedor(ByVal proveedor_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of producto_stk)
        Using cmd As New MySqlCommand

            Dim lista As New List(Of producto_stk)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE proveedor_id = ?proveedor_id"
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                .Connection = _Conexion

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Builds one new producto_stk per row and fills it through CargarFila, passing cargarAlarmados
    ''' through. An empty table leaves Lista unchanged. Rows are appended, so entries already in the
    ''' list are kept.
    ''' </summary>
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of producto_stk), Optional ByRef cargarAlarmados As Boolean = False)
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim dst As New producto_stk
                dst.CargarFila(Fila, dst, cargarAlarmados)
                Lista.Add(dst)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads one stock item into this instance by its id. When no row matches, the object keeps its
    ''' current values, so callers cannot tell a miss from a hit by the return.
    ''' </summary>
    Public Sub FillByproducto_stk(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p ON p.id=ps.producto_id
WHERE ps.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)

                ' Only the first row is used. Because ps.id is the key, at most one row is
                ' expected.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With

        End Using


    End Sub
    ''' <summary>
    ''' Loads, into this instance, the stock item of the given product that appears in the newest
    ''' movement with the given state. That movement need not be the item's latest movement overall,
    ''' unlike the filter in FillListStockDisponibleByProductos.
    ''' </summary>
    Public Sub FillUltimoMovimiento(ByVal ProductoId As Integer, MovEstadoID As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM producto_stk ps
JOIN producto p on p.id=ps.producto_id
JOIN movimiento m on ps.id=m.producto_stk_id
WHERE m.movimiento_estado_id=?EstadoID AND ps.producto_id=?prodID
ORDER BY m.fechahora DESC LIMIT 1"
                .Connection = _Conexion
                .Parameters.AddWithValue("EstadoID", MovEstadoID)
                .Parameters.AddWithValue("prodID", ProductoId)

                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)

                ' When no movement matches, the fields of this instance are left unchanged.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With

        End Using


    End Sub


    ''' <summary>
    ''' Inserts this item and returns its new id. The connection is opened if closed and is not
    ''' closed afterwards. Without _tran the method runs in its own transaction and commits it. With
    ''' _tran, committing is left to the caller.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using cmd As New MySqlCommand
            With cmd

                If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()


                If _tran Is Nothing Then
                    Transaccion = _Conexion.BeginTransaction
                Else
                    Transaccion = _tran
                End If
                .Transaction = Transaccion
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO producto_stk (costo,precio,utilidad,vendido,propio,conciliado,suntuario,iva,producto_id,factura_linea_id,proveedor_id) VALUES (?costo,?precio,?utilidad,?vendido,?propio,?conciliado,?suntuario,?iva,?producto_id,?factura_linea_id,?proveedor_id)"
                    Param = .Parameters.Add("?costo", MySqlDbType.Decimal, 7)
                    Param.Value = costo
                    Param = .Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                    Param.Value = precio
                    Param = .Parameters.Add("?utilidad", MySqlDbType.Decimal, 4)
                    Param.Value = utilidad
                    Param = .Parameters.Add("?vendido", MySqlDbType.Bit, 1)
                    Param.Value = vendido
                    Param = .Parameters.Add("?propio", MySqlDbType.Bit, 1)
                    Param.Value = propio
                    Param = .Parameters.Add("?conciliado", MySqlDbType.Bit, 1)
                    Param.Value = conciliado
                    Param = .Parameters.Add("?suntuario", MySqlDbType.Bit, 1)
                    Param.Value = suntuario
                    Param = .Parameters.Add("?iva", MySqlDbType.Decimal, 7)
                    Param.Value = iva

                    Param = .Parameters.Add("?producto_id", MySqlDbType.UInt32, 10)
                    Param.Value = producto_id
                    Param = .Parameters.Add("?factura_linea_id", MySqlDbType.UInt32, 10)
                    ' Zero is stored as NULL for the optional invoice-line and supplier
                    ' references. producto_id is always sent as given.
                    If factura_linea_id = 0 Then Param.Value = DBNull.Value Else Param.Value = factura_linea_id
                    Param = .Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then Param.Value = DBNull.Value Else Param.Value = proveedor_id
                    .ExecuteNonQuery()

                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    ' Only a transaction the method opened itself is rolled back. The rethrown
                    ' exception carries only the original message, not the original exception or
                    ' its type.
                    If _tran Is Nothing Then Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                ' The id is assigned even when the caller's transaction is still open, so the
                ' object reflects the row before it has been committed.
                Me.id = .LastInsertedId

                Return .LastInsertedId
            End With
        End Using

    End Function


    ''' <summary>
    ''' Writes every column back by id and returns True when no exception occurs. The affected-row
    ''' count is not checked, so an id that matches no row still returns True. Transaction handling
    ''' follows Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim Transaccion As MySqlTransaction
        Using cmd As New MySqlCommand
            With cmd

                If (_Conexion.State = ConnectionState.Closed) Then _Conexion.Open()


                If _tran Is Nothing Then
                    Transaccion = _Conexion.BeginTransaction
                Else
                    Transaccion = _tran
                End If
                .Transaction = Transaccion
                .Connection = _Conexion
                Try


                    .CommandText = "UPDATE producto_stk SET costo=?costo,precio=?precio,utilidad=?utilidad,vendido=?vendido,propio=?propio,conciliado=?conciliado,suntuario=?suntuario,iva=?iva,producto_id=?producto_id,factura_linea_id=?factura_linea_id,proveedor_id=?proveedor_id WHERE id=?id"
                    Param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    Param.Value = id
                    Param = .Parameters.Add("?costo", MySqlDbType.Decimal, 7)
                    Param.Value = costo
                    Param = .Parameters.Add("?precio", MySqlDbType.Decimal, 7)
                    Param.Value = precio
                    Param = .Parameters.Add("?utilidad", MySQLdbtype.Decimal, 4)
                    Param.Value = utilidad
                    Param = .Parameters.Add("?vendido", MySQLdbtype.bit, 1)
                    Param.Value = vendido
                    Param = .Parameters.Add("?propio", MySqlDbType.Bit, 1)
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
                    ' Same zero-to-NULL rule as Insert, so updating an item with a cleared invoice
                    ' line or supplier stores NULL.
                    If factura_linea_id = 0 Then Param.Value = DBNull.Value Else Param.Value = factura_linea_id
                    Param = .Parameters.Add("?proveedor_id", MySqlDbType.UInt32, 10)
                    If proveedor_id = 0 Then Param.Value = DBNull.Value Else Param.Value = proveedor_id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Transaccion.Commit()

                Catch ex As Exception
                    ' Failures roll back only a transaction the method owns. The exception is
                    ' rethrown with its message alone, so callers must handle exceptions rather
                    ' than test for False.
                    If _tran Is Nothing Then Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using

    End Function


End Class

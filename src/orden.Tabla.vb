' Maps the orden table to objects. Shared FillList* queries build a SELECT from CAMPOS, tabla and
' the alias prefijo, fill a DataTable, and turn each row into a new orden through CargarLista and
' CargarFila. Instance methods load, copy, insert, update or delete a single record through the
' dbTABLAS helpers, keyed by the table name. Child lists and related records load lazily on first
' read, always over the session connection from ClsVariablesSesion, and stay cached in private
' fields until a setter replaces them. The quote list and the workshop cost functions build on
' those cached lists, so one read can set off several queries.
Imports modEntities.dbTABLAS
Imports modRecursos
Imports MySql.Data.MySqlClient
Partial Public Class orden
    ''' <summary>
    ''' Built in the constructor with a reference back to this order, so every instance, including
    ''' clones and rows loaded by CargarLista, has its own.
    ''' </summary>
    Private _adicional As adicional
    ''' <summary>
    ''' The list fields below stay Nothing until their property is first read. Nothing means "not
    ''' loaded yet", not "empty".
    ''' </summary>
    Private _lst_OrdenMaterial As List(Of orden_material)
    Private _lst_OrdenPagoLinea As List(Of orden_pago_linea)
    Private _lst_OrdenProducto_stk As List(Of orden_producto_stk)
    Private _lst_OrdenTrabajo As List(Of orden_trabajo)
    Private _lst_OrdenLinea As List(Of orden_linea)
    Private _lst_OrdenFornitura As List(Of orden_fornitura)
    Private _lst_FacturaLinea As List(Of factura_linea)
    Private _lst_OrdenCaracteristica As List(Of orden_caracteristica)

#Region "Listas relacionadas"
    ''' <summary>
    ''' On first read an unsaved order (id 0) gets an empty list, and a saved one gets the rows
    ''' loaded for its id. Either result is cached, so a list read before Insert stays empty until
    ''' it is replaced or the setter is given Nothing.
    ''' </summary>
    Public Property lst_OrdenMaterial As List(Of orden_material)
        Get
            If _lst_OrdenMaterial Is Nothing Then
                _lst_OrdenMaterial = New List(Of orden_material)
                If id > 0 Then
                    ' This uses the session connection, not a caller's connection or transaction,
                    ' so it cannot see rows written in an uncommitted transaction on another
                    ' connection.
                    _lst_OrdenMaterial = orden_material.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenMaterial
        End Get
        Set(value As List(Of orden_material))
            _lst_OrdenMaterial = value
        End Set
    End Property

    ''' <summary>
    ''' The getter still lazy-loads like the other lists, so existing callers keep working.
    ''' </summary>
    <Obsolete("Ya no se hacen los pagos directamente con orden de pago, sino que se carga la factura primero.")>
    Public Property lst_OrdenPagoLinea As List(Of orden_pago_linea)
        Get
            If _lst_OrdenPagoLinea Is Nothing Then
                _lst_OrdenPagoLinea = New List(Of orden_pago_linea)
                If id > 0 Then
                    _lst_OrdenPagoLinea = orden_pago_linea.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenPagoLinea
        End Get
        Set(value As List(Of orden_pago_linea))
            _lst_OrdenPagoLinea = value
        End Set
    End Property

    Public Property lst_OrdenProducto_stk As List(Of orden_producto_stk)
        Get
            If _lst_OrdenProducto_stk Is Nothing Then
                _lst_OrdenProducto_stk = New List(Of orden_producto_stk)
                If id > 0 Then
                    ' This list is also read by vLstPresupuestos, which triggers the load.
                    _lst_OrdenProducto_stk = orden_producto_stk.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenProducto_stk
        End Get
        Set(value As List(Of orden_producto_stk))
            _lst_OrdenProducto_stk = value
        End Set
    End Property

    Public Property lst_OrdenTrabajo As List(Of orden_trabajo)
        Get
            If _lst_OrdenTrabajo Is Nothing Then
                _lst_OrdenTrabajo = New List(Of orden_trabajo)
                If id > 0 Then
                    ' Also read by vLstPresupuestos, which triggers this load if the list is still
                    ' Nothing.
                    _lst_OrdenTrabajo = orden_trabajo.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenTrabajo
        End Get
        Set(value As List(Of orden_trabajo))
            _lst_OrdenTrabajo = value
        End Set
    End Property

    Public Property lst_OrdenLinea As List(Of orden_linea)
        Get
            If _lst_OrdenLinea Is Nothing Then
                _lst_OrdenLinea = New List(Of orden_linea)
                If id > 0 Then
                    _lst_OrdenLinea = orden_linea.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenLinea
        End Get
        Set(value As List(Of orden_linea))
            _lst_OrdenLinea = value
        End Set
    End Property

    Public Property lst_OrdenFornitura As List(Of orden_fornitura)
        Get
            If _lst_OrdenFornitura Is Nothing Then
                _lst_OrdenFornitura = New List(Of orden_fornitura)
                If id > 0 Then
                    _lst_OrdenFornitura = orden_fornitura.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenFornitura
        End Get
        Set(value As List(Of orden_fornitura))
            _lst_OrdenFornitura = value
        End Set
    End Property

    Public Property lst_FacturaLinea As List(Of factura_linea)
        Get
            If _lst_FacturaLinea Is Nothing Then
                _lst_FacturaLinea = New List(Of factura_linea)
                If id > 0 Then
                    _lst_FacturaLinea = factura_linea.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_FacturaLinea
        End Get
        Set(value As List(Of factura_linea))
            _lst_FacturaLinea = value
        End Set
    End Property

    Public Property lst_OrdenCaracteristica As List(Of orden_caracteristica)
        Get
            If _lst_OrdenCaracteristica Is Nothing Then
                _lst_OrdenCaracteristica = New List(Of orden_caracteristica)
                If id > 0 Then
                    _lst_OrdenCaracteristica = orden_caracteristica.FillListByOrden(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lst_OrdenCaracteristica
        End Get
        Set(value As List(Of orden_caracteristica))
            _lst_OrdenCaracteristica = value
        End Set
    End Property
#End Region

#Region "Propiedades fijas"
    ''' <summary>
    ''' This table name is the key passed to every dbTABLAS helper in this class and is also spliced
    ''' into each SELECT.
    ''' </summary>
    Private Shared ReadOnly Property tabla As String
        Get
            Return "orden"
        End Get
    End Property
    ''' <summary>
    ''' Used as the table alias after FROM. FillListByProveedor writes o.id, and
    ''' FillListOrdenesEnDeposito builds prefijo &amp; ".id", so both rely on this alias.
    ''' </summary>
    Protected Shared ReadOnly Property prefijo() As String
        Get
            Return get_prefijo(tabla)
        End Get
    End Property
    Protected Shared ReadOnly Property lstColumnas() As List(Of dbCOLUMNS)
        Get
            Return get_lstColumnas(tabla)
        End Get
    End Property
    ''' <summary>
    ''' Passes the optional primary and auto-increment filters straight through. Nothing leaves a
    ''' filter unset.
    ''' </summary>
    Protected Shared ReadOnly Property misColumnas(Optional esPrimary As Boolean? = Nothing, Optional esAutoIncrement As Boolean? = Nothing) As List(Of String)
        Get
            Return dbTABLAS.get_misColumnas(tabla, esPrimary, esAutoIncrement, True)
        End Get
    End Property
    ''' <summary>
    ''' The column list placed after SELECT in every query here, so each query returns the shape
    ''' that CargarFila expects.
    ''' </summary>
    Protected Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property
#End Region

#Region "Constructores"
    ''' <summary>
    ''' _adicional is created before Nuevo runs, so it already exists while Nuevo works on this
    ''' instance with the table name.
    ''' </summary>
    Public Sub New()
        _adicional = New adicional(Me)
        Nuevo(Me, tabla)
    End Sub
#End Region

#Region "FillBy"
    ''' Devuelve una Lista (As List(Of orden)) con todos los registros de orden 
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of orden)
        ' Loads every row of the table with no filter. The cost grows with the table, and each row
        ' becomes a fully constructed orden.
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' Devuelve una Lista (As List(Of orden)) de orden filtrado por cliente_id 
    Public Shared Function FillListByCliente(ByVal cliente_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of orden)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden)
            With cmd
                ' vbCrLf separates the FROM clause from the WHERE that is appended next.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' Devuelve una Lista (As List(Of orden)) de ordenes filtrado por proveedor_id 
    Public Shared Function FillListByProveedor(ByRef _Conexion As MySqlConnection, ByVal proveedor_id As Int32, Optional desde As Date = Nothing, Optional hasta As Date = Nothing) As List(Of orden)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden)
            With cmd
                ' Selects orders that have a line for this provider in the session's branch and
                ' are not yet in any payment line of a payment for this provider.
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                ' The join can yield one row per matching line. The GROUP BY o.id below folds
                ' these back to one row per order.
                .CommandText += "JOIN orden_linea ol ON ol.orden_id=o.id "
                .CommandText += "WHERE ol.proveedor_id = ?proveedor_id and ol.sucursal_id=?sucursal_id AND o.id NOT IN (SELECT orden_id FROM orden_pago_linea opl join orden_pago op on op.id=opl.orden_pago_id where proveedor_id=?proveedor_id)"
                ' The date filter applies only when both bounds are given. A single bound is
                ' ignored. Both ends compare on DATE(o.fecha_hora), so they are inclusive: 1 to 3
                ' March keeps an order stamped 3 March 23:59.
                If desde <> Nothing And hasta <> Nothing Then
                    .CommandText += "AND DATE(o.fecha_hora) BETWEEN ?desde AND ?hasta "
                    .Parameters.AddWithValue("?desde", desde.Date)
                    .Parameters.AddWithValue("?hasta", hasta.Date)
                End If
                .CommandText += "GROUP BY o.id "
                .Parameters.AddWithValue("?proveedor_id", proveedor_id)
                ' The branch comes from the session, not from a parameter, so the same call gives
                ' different results under different branches.
                .Parameters.AddWithValue("?sucursal_id", ClsVariablesSesion.Instancia.Sucursal.id)
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' Devuelve una Lista (As List(Of orden)) de orden filtrado por sucursal_id 
    Public Shared Function FillListBySucursal(ByVal sucursal_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of orden)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE sucursal_id = ?sucursal_id"
                .Parameters.AddWithValue("?sucursal_id", sucursal_id)
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' Devuelve una Lista (As List(Of orden)) de orden filtrado por vehiculo_id 
    Public Shared Function FillListByVehiculo(ByVal vehiculo_id As Int32, ByRef _Conexion As MySqlConnection, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing, Optional buscarPorFechaCompromiso As Boolean = False) As List(Of orden)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE vehiculo_id = ?vehiculo_id"
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)

                Dim campo_fecha As String = "fecha_hora"
                If buscarPorFechaCompromiso Then
                    campo_fecha = "fecha_compromiso"
                End If

                If desde.HasValue Then
                    ' Example: only desde given with the flag False appends " AND fecha_hora >=
                    ' ?desde". The column name comes from the two fixed literals above, never from
                    ' caller text.
                    .CommandText += String.Format(" AND {0} >= ?desde", campo_fecha)
                    .Parameters.AddWithValue("?desde", desde)
                End If
                If hasta.HasValue Then
                    .CommandText += String.Format(" AND {0} <= ?hasta", campo_fecha)
                    .Parameters.AddWithValue("?hasta", hasta)
                End If
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' Devuelve una Lista (As List(Of orden)) de orden filtrado por equipo_id 
    Public Shared Function FillListByEquipo(ByVal equipo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of orden)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of orden)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf
                .CommandText += "WHERE equipo_id = ?equipo_id"
                .Parameters.AddWithValue("?equipo_id", equipo_id)
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Each row gets a new orden, so each runs the constructor before CargarFila fills it. An empty
    ''' table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of orden))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New orden
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Passes the instance, the table name and the row to dbTABLAS, which fills this object's
    ''' fields from the row.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As orden)
        dbTABLAS.CargarFila(O, tabla, Fila)
    End Sub

    ''' Trae de la base de datos el registro de la tabla orden cuya id coincide con el parámetro Id
    Public Sub FillByorden(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Loads into this instance the first row returned for the process id. Rows after the first are
    ''' ignored, and no match leaves the object unchanged.
    ''' </summary>
    Public Sub FillOrdenByProceso(ByVal ProcesoId As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE proceso_id=?proceso_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("proceso_id", ProcesoId)
                Dim Adaptador As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
#End Region

#Region "Clone"
    ''' Copia los valores de la clase en otra instancia de la misma
    Public Function Clone() As orden
        Dim Copia As New orden
        dbTABLAS.Clone(Me, tabla, Copia)
        Return Copia
    End Function
#End Region

#Region "Insert - Update - Delete"
    ''' Inserta el registro en la base de datos. Si el campo Id es Autoincremental toma el valor generado y Actualiza el valor en la instancia
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        ' id is overwritten with whatever dbTABLAS.Insert returns, and that same value is
        ' returned.
        Me.id = dbTABLAS.Insert(Me, tabla, _Conexion, _tran)
        Return Me.id
    End Function

    ''' Actualiza el registro en la base de datos.
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Return dbTABLAS.Update(Me, tabla, _Conexion, _tran)
    End Function

    ''' <summary>
    ''' id changes only when the helper returns a positive number. For example, a return of 0 on an
    ''' existing order with id 15 keeps 15, which is what the caller gets back.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim maxId As Int32 = dbTABLAS.InsertUpdate(Me, tabla, _Conexion, _tran)
        If maxId > 0 Then Me.id = maxId
        Return Me.id
    End Function

    ''' Elimina un registro de la base de datos.
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Returns the helper's result unchanged. The cached child lists and related objects are
        ' left as they are.
        Return dbTABLAS.Delete(Me, tabla, _Conexion, _tran)
    End Function
#End Region


#Region "Columnas"
    ''' <summary>
    ''' The column properties below are plain backing fields. Names such as cliente_id, sucursal_id,
    ''' vehiculo_id, equipo_id, proceso_id, fecha_hora and fecha_compromiso match the column names
    ''' used in the queries above.
    ''' </summary>
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _nro_orden As String
    Public Property nro_orden() As String
        Get
            Return Me._nro_orden
        End Get
        Set(ByVal Value As String)
            Me._nro_orden = Value
        End Set
    End Property

    Private _fecha_hora As DateTime
    Public Property fecha_hora() As DateTime
        Get
            Return Me._fecha_hora
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha_hora = Value
        End Set
    End Property

    Private _fecha_trabajo As DateTime
    Public Property fecha_trabajo() As DateTime
        Get
            Return Me._fecha_trabajo
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha_trabajo = Value
        End Set
    End Property

    Private _fecha_compromiso As DateTime
    Public Property fecha_compromiso() As DateTime
        Get
            Return Me._fecha_compromiso
        End Get
        Set(ByVal Value As DateTime)
            Me._fecha_compromiso = Value
        End Set
    End Property

    Private _cliente_id As Integer
    Public Property cliente_id() As Integer
        Get
            Return Me._cliente_id
        End Get
        Set(ByVal Value As Integer)
            Me._cliente_id = Value
        End Set
    End Property

    Private _cliente_sucursal_id As Integer
    Public Property cliente_sucursal_id() As Integer
        Get
            Return Me._cliente_sucursal_id
        End Get
        Set(ByVal Value As Integer)
            Me._cliente_sucursal_id = Value
        End Set
    End Property

    Private _vehiculo_id As Integer
    Public Property vehiculo_id() As Integer
        Get
            Return Me._vehiculo_id
        End Get
        Set(ByVal Value As Integer)
            Me._vehiculo_id = Value
        End Set
    End Property

    Private _equipo_id As Integer
    Public Property equipo_id() As Integer
        Get
            Return Me._equipo_id
        End Get
        Set(ByVal Value As Integer)
            Me._equipo_id = Value
        End Set
    End Property

    Private _proveedor_id As Integer
    Public Property proveedor_id() As Integer
        Get
            Return Me._proveedor_id
        End Get
        Set(ByVal Value As Integer)
            Me._proveedor_id = Value
        End Set
    End Property

    Private _sucursal_id As Integer
    Public Property sucursal_id() As Integer
        Get
            Return Me._sucursal_id
        End Get
        Set(ByVal Value As Integer)
            Me._sucursal_id = Value
        End Set
    End Property

    Private _proceso_id As Integer
    Public Property proceso_id() As Integer
        Get
            Return Me._proceso_id
        End Get
        Set(ByVal Value As Integer)
            Me._proceso_id = Value
        End Set
    End Property

    Private _observaciones As String
    Public Property observaciones() As String
        Get
            Return Me._observaciones
        End Get
        Set(ByVal Value As String)
            Me._observaciones = Value
        End Set
    End Property

    Private _observacion_proveedor As String
    Public Property observacion_proveedor() As String
        Get
            Return Me._observacion_proveedor
        End Get
        Set(ByVal Value As String)
            Me._observacion_proveedor = Value
        End Set
    End Property

    Private _adicionales As String
    Public Property adicionales() As String
        Get
            Return Me._adicionales
        End Get
        Set(ByVal Value As String)
            Me._adicionales = Value
        End Set
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property

#End Region

#Region "Relacionados"
    ''' <summary>
    ''' The related-record properties return an empty instance, never Nothing, when their id is 0,
    ''' and they cache the first result.
    ''' </summary>
    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                ' The load runs only for a positive id. Otherwise the new, empty cliente is cached
                ' and returned.
                If cliente_id > 0 Then _Cliente.FillBycliente(cliente_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property
    Private _Vehiculo As vehiculo
    Public Property Vehiculo() As vehiculo
        Get
            If _Vehiculo Is Nothing Then
                _Vehiculo = New vehiculo
                If vehiculo_id > 0 Then _Vehiculo.FillByvehiculo(vehiculo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Vehiculo
        End Get
        Set(value As vehiculo)
            _Vehiculo = value
        End Set
    End Property
    Private _Equipo As equipo
    ''' <summary>
    ''' This property is read-only and cached. Changing equipo_id after the first read does not
    ''' refresh it, because no setter exists to clear the field.
    ''' </summary>
    Public ReadOnly Property Equipo() As equipo
        Get
            If _Equipo Is Nothing Then
                _Equipo = New equipo
                If equipo_id > 0 Then _Equipo.FillByequipo(equipo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Equipo
        End Get
    End Property
    Private _ClienteSucursal As cliente_sucursal
    ''' <summary>
    ''' Cached like Equipo: a later change to cliente_sucursal_id is not reflected once this has
    ''' been read.
    ''' </summary>
    Public ReadOnly Property ClienteSucursal() As cliente_sucursal
        Get
            If _ClienteSucursal Is Nothing Then
                _ClienteSucursal = New cliente_sucursal
                If cliente_sucursal_id > 0 Then _ClienteSucursal.FillBycliente_sucursal(cliente_sucursal_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _ClienteSucursal
        End Get
    End Property
    Private _vLstPresupuestos As List(Of presupuesto)
    ''' <summary>The quotes whose lines the order's jobs and stock items come from.</summary>
    Public ReadOnly Property vLstPresupuestos() As List(Of presupuesto)
        Get
            If _vLstPresupuestos Is Nothing Then
                ' Collects the quote-line ids from the jobs and the stock items, drops 0 and
                ' negatives, and removes duplicates. For example, jobs {4, 0} and stock {4, 6}
                ' give {4, 6}. Reading this can trigger both lazy list loads.
                Dim idsLinea = lst_OrdenTrabajo.Select(Function(x) x.presupuesto_linea_id).
                    Concat(lst_OrdenProducto_stk.Select(Function(x) x.presupuesto_linea_id)).Where(Function(x) x > 0).Distinct.ToList
                ' The second step maps the lines to their distinct presupuesto_id values. An empty
                ' id list goes to FillListByIds as is, and whatever comes back, even empty, is
                ' cached.
                Dim lineas = presupuesto_linea.FillListByIds(idsLinea, ClsVariablesSesion.Instancia.getConn)
                _vLstPresupuestos = presupuesto.FillListByIds(lineas.Select(Function(x) x.presupuesto_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _vLstPresupuestos
        End Get
    End Property

    ''' <summary>The items of work (orden_extraordinaria) that the shipments to the workshop carried.</summary>
    Private Function ExtraordinariasTaller(ByVal proveedor_id As Integer) As List(Of orden_extraordinaria)
        ' Keeps the shipment lines for this provider, flattens their extraordinary items, and
        ' drops those whose EstadoFila is "D".
        Return v_lstOrdenLineaEnvios.Where(Function(l) l.proveedor_id = proveedor_id).
            SelectMany(Function(l) l.lst_orden_extraordinaria).Where(Function(x) x.EstadoFila <> "D").ToList
    End Function
    ''' <summary>The cost of the jobs sent to the workshop, each job once.</summary>
    Public Function CostoTrabajosTaller(ByVal proveedor_id As Integer) As Decimal
        ' Grouping by orden_trabajo_id counts a job once even when several items point to it.
        ' Items on jobs 3, 3 and 5 give cost(3) + cost(5). No items gives 0.
        Return ExtraordinariasTaller(proveedor_id).Where(Function(x) x.orden_trabajo_id > 0).
            GroupBy(Function(x) x.orden_trabajo_id).Sum(Function(g) g.First.Orden_trabajo.vSubTotalCosto)
    End Function
    ''' <summary>
    ''' The cost of what was sent to the workshop: its jobs and the materials that belong to the
    ''' workshop (TALLER), each once, as orden_linea.vCostoLinea counts a shipment.
    ''' </summary>
    Public Function CostoTaller(ByVal proveedor_id As Integer) As Decimal
        ' Adds only materials whose pertenece is "TALLER", each material id counted once through
        ' GroupBy. Items with no job or no material id add nothing to their part.
        Return CostoTrabajosTaller(proveedor_id) + ExtraordinariasTaller(proveedor_id).Where(Function(x) x.orden_material_id > 0 AndAlso x.Orden_material.pertenece = "TALLER").
            GroupBy(Function(x) x.orden_material_id).Sum(Function(g) g.First.Orden_material.v_costo)
    End Function

    Public Shared Function FillListByIds(ByVal Ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden)
        Dim Lista As New List(Of orden)
        ' The early return keeps an empty id list from producing "IN ()", which would not be valid
        ' SQL.
        If Ids.Count = 0 Then Return Lista
        Using cmd As New MySqlCommand
            ' Builds one named parameter per id. Ids {7, 9} give "WHERE id IN (?id0,?id1)", and
            ' the loop below binds ?id0=7 and ?id1=9. Duplicate ids just repeat a value in the
            ' list.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf & " WHERE id IN (" & String.Join(",", Ids.Select(Function(x, i) "?id" & i)) & ")"
            For i = 0 To Ids.Count - 1
                cmd.Parameters.AddWithValue("?id" & i, Ids(i))
            Next
            cmd.Connection = _Conexion
            Dim Dt As New DataTable
            Dim da As New MySqlDataAdapter(cmd)
            da.Fill(Dt)
            CargarLista(Dt, Lista)
        End Using
        Return Lista
    End Function
    ''' <summary>
    ''' The orders that sit in the depot: the last movement of the last line of each (as
    ''' v_DepositoId reads it) is in that depot.
    ''' </summary>
    Public Shared Function FillListOrdenesEnDeposito(ByRef _Conexion As MySqlConnection, ByVal deposito_id As Integer) As List(Of orden)
        Dim Lista As New List(Of orden)
        Using cmd As New MySqlCommand
            ' A correlated subquery runs per order. It picks the latest line by fechahora, with
            ' ties broken by the higher id, and then that line's latest movement the same way. An
            ' order with no lines, or whose latest line has no movement, gives NULL, so the
            ' equality fails and the order is left out.
            cmd.CommandText = "SELECT " & CAMPOS & " FROM " & tabla & " " & prefijo & vbCrLf &
                " WHERE ?deposito_id = (SELECT m.deposito_id FROM movimiento m WHERE m.orden_linea_id =" & vbCrLf &
                "   (SELECT ol.id FROM orden_linea ol WHERE ol.orden_id = " & prefijo & ".id ORDER BY ol.fechahora DESC, ol.id DESC LIMIT 1)" & vbCrLf &
                "  ORDER BY m.fechahora DESC, m.id DESC LIMIT 1)"
            cmd.Parameters.AddWithValue("?deposito_id", deposito_id)
            cmd.Connection = _Conexion
            Dim Dt As New DataTable
            Dim da As New MySqlDataAdapter(cmd)
            da.Fill(Dt)
            CargarLista(Dt, Lista)
        End Using
        Return Lista
    End Function
#End Region

End Class

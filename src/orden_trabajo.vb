Imports MySql.Data.MySqlClient

''' <summary>
''' A job of a work order (orden): its price (trabajo_precio), the price agreed with the customer
''' and the customer's discount, the cost agreed with the workshop, the quote line it comes from;
''' anulado is the date it was cancelled.
''' </summary>
Public Class orden_trabajo
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _orden_id As Integer
    Public Property orden_id() As Integer
        Get
            Return Me._orden_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_id = Value
        End Set
    End Property

    Private _trabajo_precio_id As Integer
    Public Property trabajo_precio_id() As Integer
        Get
            Return Me._trabajo_precio_id
        End Get
        Set(ByVal Value As Integer)
            Me._trabajo_precio_id = Value
        End Set
    End Property

    ''' <summary>
    ''' The quote line this job comes from; FillListByPresupuestoLineaIds selects jobs by this
    ''' column.
    ''' </summary>
    Private _presupuesto_linea_id As Integer
    Public Property presupuesto_linea_id() As Integer
        Get
            Return Me._presupuesto_linea_id
        End Get
        Set(ByVal Value As Integer)
            Me._presupuesto_linea_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Looked up in memory by PromocionLineaCliente, and a value with no match gives an empty
    ''' promotion.
    ''' </summary>
    Private _promocion_linea_cliente_id As Integer
    Public Property promocion_linea_cliente_id() As Integer
        Get
            Return Me._promocion_linea_cliente_id
        End Get
        Set(ByVal Value As Integer)
            Me._promocion_linea_cliente_id = Value
        End Set
    End Property

    Private _precio_pactado As Decimal
    Public Property precio_pactado() As Decimal
        Get
            Return Me._precio_pactado
        End Get
        Set(ByVal Value As Decimal)
            Me._precio_pactado = Value
        End Set
    End Property

    Private _bonificacion_cliente As Decimal
    Public Property bonificacion_cliente() As Decimal
        Get
            Return Me._bonificacion_cliente
        End Get
        Set(ByVal Value As Decimal)
            Me._bonificacion_cliente = Value
        End Set
    End Property

    Private _costo_pactado As Decimal
    Public Property costo_pactado() As Decimal
        Get
            Return Me._costo_pactado
        End Get
        Set(ByVal Value As Decimal)
            Me._costo_pactado = Value
        End Set
    End Property

    Private _anulado As Date
    Public Property anulado() As Date
        Get
            Return Me._anulado
        End Get
        Set(ByVal Value As Date)
            Me._anulado = Value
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

    Private _Trabajo_precio As trabajo_precio
    Public Property Trabajo_precio() As trabajo_precio
        Get
            If _Trabajo_precio Is Nothing Then
                _Trabajo_precio = New trabajo_precio
                ' On first read an empty trabajo_precio is created and filled only when
                ' trabajo_precio_id is above 0. The setter is what CargarRelaciones uses to supply
                ' a batch-loaded price.
                If trabajo_precio_id > 0 Then _Trabajo_precio.FillBytrabajo_precio(trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Trabajo_precio
        End Get
        Set(ByVal value As trabajo_precio)
            _Trabajo_precio = value
        End Set
    End Property
    Private _Orden As orden
    Public Property Orden() As orden
        Get
            If _Orden Is Nothing Then
                _Orden = New orden
                ' Loaded through the session connection only when orden_id is above 0, then cached
                ' even if orden_id later changes.
                If orden_id > 0 Then _Orden.FillByorden(orden_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden
        End Get
        Set(ByVal value As orden)
            _Orden = value
        End Set
    End Property
    Private _PromocionLineaCliente As promocion_linea
    ''' <summary>The promotion that gives the customer's discount (bonificacion_cliente).</summary>
    Public ReadOnly Property PromocionLineaCliente() As promocion_linea
        Get
            If _PromocionLineaCliente Is Nothing Then
                ' Reads the in-memory promotion list from ClsEnumerados without a query. With no
                ' match an empty promocion_linea is cached, and there is no setter to replace it.
                _PromocionLineaCliente = ClsEnumerados.Instancia.lstPromocionLinea.Find(Function(x) x.id = promocion_linea_cliente_id)
                If _PromocionLineaCliente Is Nothing Then _PromocionLineaCliente = New promocion_linea
            End If
            Return _PromocionLineaCliente
        End Get
    End Property

    ''' <summary>The price agreed with the customer less the customer's discount.</summary>
    Public ReadOnly Property vSubTotalPrecio() As Decimal
        Get
            ' For example, precio_pactado 1000 less bonificacion_cliente 150 gives 850. Nothing
            ' keeps the result from going negative.
            Return precio_pactado - bonificacion_cliente
        End Get
    End Property
    ''' <summary>The cost agreed with the workshop that does the job.</summary>
    Public ReadOnly Property vSubTotalCosto() As Decimal
        Get
            ' Unlike the price side, no discount is subtracted from the cost.
            Return costo_pactado
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_trabajo"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            ' The first character of "orden_trabajo", giving "o".
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        ' Hands the new instance and its table name to Nuevo before any Fill method can run on it.
        Nuevo(Me, tabla)
    End Sub

    ''' <summary>
    ''' The rows under the condition, its ?valor bound to the value; a list of ids stands for
    ''' "IN (?valor)" one parameter each, and an empty list gives no rows.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        Return dbTABLAS.ListarDonde(Of orden_trabajo)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillByOrden_trabajo(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        ' Reads by key through FillListWhere.
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        ' With no matching row Clone is skipped, and the object keeps the values it had before the
        ' call.
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByOrden(ByVal orden_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        ' A single value bound to ?valor as a plain equality.
        Return FillListWhere("orden_id = ?valor", orden_id, _Conexion)
    End Function
    Public Shared Function FillListByOrdenIds(ByVal orden_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        ' The list goes whole to FillListWhere, which binds one parameter per id. This is unlike
        ' the single comma-joined string that orden_producto_stk sends to FIND_IN_SET.
        Return FillListWhere("orden_id IN (?valor)", orden_ids, _Conexion)
    End Function
    Public Shared Function FillListByPresupuestoLineaIds(ByVal presupuesto_linea_ids As List(Of Integer), ByRef _Conexion As MySqlConnection) As List(Of orden_trabajo)
        ' Same list form, applied to the quote-line column.
        Return FillListWhere("presupuesto_linea_id IN (?valor)", presupuesto_linea_ids, _Conexion)
    End Function
    ''' <summary>Gives the jobs of the list their prices, read in one query.</summary>
    Public Shared Sub CargarRelaciones(ByVal lst As List(Of orden_trabajo))
        ' Distinct ids mean each price is read once, even when many jobs share it.
        Dim lstTrabajoPrecio = trabajo_precio.FillListByIds(lst.Select(Function(x) x.trabajo_precio_id).Distinct.ToList, ClsVariablesSesion.Instancia.getConn)
        For Each ot In lst
            Dim tp = lstTrabajoPrecio.Find(Function(x) x.id = ot.trabajo_precio_id)
            ' Jobs with the same trabajo_precio_id receive the same instance, so a change made
            ' through one shows in the others. Jobs whose price is not found keep the lazy getter.
            If tp IsNot Nothing Then ot.Trabajo_precio = tp
        Next
    End Sub
End Class

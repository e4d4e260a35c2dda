Imports MySql.Data.MySqlClient

''' <summary>
''' A line of a delivery order (orden_entrega): the invoice line it delivers and its product, job
''' or service and quantity. The lists leave out cancelled lines (anulada).
''' </summary>
Public Class orden_entrega_linea
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    ''' <summary>
    ''' Key of the parent orden_entrega. The Orden_entrega property loads the parent only when this
    ''' is greater than 0.
    ''' </summary>
    Private _orden_entrega_id As Integer
    Public Property orden_entrega_id() As Integer
        Get
            Return Me._orden_entrega_id
        End Get
        Set(ByVal Value As Integer)
            Me._orden_entrega_id = Value
        End Set
    End Property

    Private _producto_id As Integer
    Public Property producto_id() As Integer
        Get
            Return Me._producto_id
        End Get
        Set(ByVal Value As Integer)
            Me._producto_id = Value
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

    Private _servicio_id As Integer
    Public Property servicio_id() As Integer
        Get
            Return Me._servicio_id
        End Get
        Set(ByVal Value As Integer)
            Me._servicio_id = Value
        End Set
    End Property

    Private _descripcion As String
    Public Property descripcion() As String
        Get
            Return Me._descripcion
        End Get
        Set(ByVal Value As String)
            Me._descripcion = Value
        End Set
    End Property

    ''' <summary>
    ''' Total quantity ordered on the line. v_CantidadPendienteEntrega subtracts the pickups from
    ''' it.
    ''' </summary>
    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return Me._cantidad
        End Get
        Set(ByVal Value As Decimal)
            Me._cantidad = Value
        End Set
    End Property

    Private _Orden_entrega As orden_entrega
    Public ReadOnly Property Orden_entrega() As orden_entrega
        Get
            ' The parent order is loaded once with the session connection and then cached. A line
            ' with orden_entrega_id 0 gets a blank orden_entrega.
            If _Orden_entrega Is Nothing Then
                _Orden_entrega = New orden_entrega
                If orden_entrega_id > 0 Then _Orden_entrega.FillByorden_entrega(orden_entrega_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Orden_entrega
        End Get
    End Property
    Private _Producto As producto
    Public ReadOnly Property Producto() As producto
        Get
            ' The product is cached after the first read. producto_id 0 gives a blank producto
            ' that is never filled from the database.
            If _Producto Is Nothing Then
                _Producto = New producto
                If producto_id > 0 Then _Producto.FillByproducto(producto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Producto
        End Get
    End Property
    Private _Trabajo_Precio As trabajo_precio
    Public ReadOnly Property Trabajo_Precio() As trabajo_precio
        Get
            ' The same lazy pattern as Producto, keyed on trabajo_precio_id.
            If _Trabajo_Precio Is Nothing Then
                _Trabajo_Precio = New trabajo_precio
                If trabajo_precio_id > 0 Then _Trabajo_Precio.FillBytrabajo_precio(trabajo_precio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Trabajo_Precio
        End Get
    End Property
    Private _Servicio As servicio
    Public ReadOnly Property Servicio() As servicio
        Get
            ' The same lazy pattern, keyed on servicio_id. Each of the three related objects loads
            ' on its own, depending only on whether its own id is greater than 0.
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                If servicio_id > 0 Then _Servicio.FillByservicio(servicio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Servicio
        End Get
    End Property

    ''' <summary>The quantity of the line not taken away yet: cantidad less what its pickups (orden_entrega_retiro_linea) delivered.</summary>
    Public ReadOnly Property v_CantidadPendienteEntrega() As Decimal
        Get
            ' An unsaved line cannot have pickups yet, so its whole quantity is pending and no
            ' query is run.
            If id = 0 Then Return cantidad
            ' The pickups are queried again on each read, with no caching. For example, cantidad
            ' 10 with pickups that delivered 3 and 4 gives 3. With no pickups, the Sum of the
            ' empty list is 0 and the full 10 is returned.
            Return cantidad - orden_entrega_retiro_linea.FillListByOrden_entrega_linea(id, ClsVariablesSesion.Instancia.getConn).Sum(Function(x) x.cantidad_entregada)
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "orden_entrega_linea"
        End Get
    End Property
    Private Shared ReadOnly Property prefijo() As String
        Get
            Return tabla.Substring(0, 1)
        End Get
    End Property
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return get_CAMPOS(tabla)
        End Get
    End Property

    Public Sub New()
        Nuevo(Me, tabla)
    End Sub

    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_linea)
        Return dbTABLAS.ListarDonde(Of orden_entrega_linea)(tabla, where, valor, _Conexion)
    End Function

    Public Sub FillByorden_entrega_linea(ByVal id As Integer, ByRef _Conexion As MySqlConnection)
        ' Copies the first matching row into this instance. If no row matches, the instance is
        ' left as the constructor set it.
        Dim lst = FillListWhere("id = ?valor", id, _Conexion)
        If lst.Count > 0 Then dbTABLAS.Clone(lst(0), tabla, Me)
    End Sub
    Public Shared Function FillListByOrden_entrega(ByVal orden_entrega_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_linea)
        ' ISNULL(anulada) keeps only lines not cancelled, so lstOrdenEntregaLinea on the order
        ' never shows cancelled lines.
        Return FillListWhere("orden_entrega_id = ?valor AND ISNULL(anulada)", orden_entrega_id, _Conexion)
    End Function
    Public Shared Function FillListByFactura_linea(ByVal factura_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of orden_entrega_linea)
        ' Returns the lines that deliver one invoice line across all delivery orders, which gives
        ' the delivered quantity of that invoice line when summed. Cancelled lines are excluded in
        ' the same way.
        Return FillListWhere("factura_linea_id = ?valor AND ISNULL(anulada)", factura_linea_id, _Conexion)
    End Function
End Class

Imports MySql.Data.MySqlClient

''' <summary>
''' A stock movement of a product kept by quantity (not by stock item): its quantity, its state
''' (whose efecto tells an INGRESO) and the document that moved it (a delivery note, an invoice or
''' an order line).
''' </summary>
Public Class movimiento_cantidad
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal Value As Integer)
            Me._id = Value
        End Set
    End Property

    Private _cantidad As Decimal
    Public Property cantidad() As Decimal
        Get
            Return Me._cantidad
        End Get
        Set(ByVal Value As Decimal)
            Me._cantidad = Value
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

    Private _movimiento_estado_id As Integer
    Public Property movimiento_estado_id() As Integer
        Get
            Return Me._movimiento_estado_id
        End Get
        Set(ByVal Value As Integer)
            Me._movimiento_estado_id = Value
        End Set
    End Property

    Private _remito_id As Integer
    Public Property remito_id() As Integer
        Get
            Return Me._remito_id
        End Get
        Set(ByVal Value As Integer)
            Me._remito_id = Value
        End Set
    End Property

    Private _Movimiento_estado As movimiento_estado
    ''' <summary>
    ''' Looked up on first read in the in-memory list ClsEnumerados.Instancia.lst_Movimiento_Estado,
    ''' with no query, and then cached, so setting movimiento_estado_id afterwards does not change
    ''' what this returns.
    ''' </summary>
    Public ReadOnly Property Movimiento_estado() As movimiento_estado
        Get
            If _Movimiento_estado Is Nothing Then
                _Movimiento_estado = ClsEnumerados.Instancia.lst_Movimiento_Estado.Find(Function(x) x.id = movimiento_estado_id)
                ' An id with no matching state gives a blank movimiento_estado, so callers can
                ' read efecto or vEfectoSimbolo without checking for Nothing.
                If _Movimiento_estado Is Nothing Then _Movimiento_estado = New movimiento_estado
            End If
            Return _Movimiento_estado
        End Get
    End Property

    Private Shared ReadOnly Property tabla() As String
        Get
            Return "movimiento_cantidad"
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

    ''' <summary>
    ''' Each public filter below names its column in fixed text with the ?valor placeholder and
    ''' passes the id separately as valor, so the id itself never becomes part of the SQL text built
    ''' here.
    ''' </summary>
    Private Shared Function FillListWhere(ByVal where As String, ByVal valor As Object, ByRef _Conexion As MySqlConnection) As List(Of movimiento_cantidad)
        Return dbTABLAS.ListarDonde(Of movimiento_cantidad)(tabla, where, valor, _Conexion)
    End Function

    Public Shared Function FillListByFactura(ByVal factura_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_cantidad)
        ' This class has no factura_id property, so the returned movements do not carry the
        ' invoice they were selected by; callers must keep factura_id themselves.
        Return FillListWhere("factura_id = ?valor", factura_id, _Conexion)
    End Function
    Public Shared Function FillListByOrdenLinea(ByVal orden_linea_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_cantidad)
        ' The same holds for orden_linea_id: the column filters the rows, but no property of this
        ' class holds it.
        Return FillListWhere("orden_linea_id = ?valor", orden_linea_id, _Conexion)
    End Function
    Public Shared Function FillListByProducto(ByVal producto_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_cantidad)
        ' Returns every movement of the product whatever its state; entries and exits are mixed,
        ' and only Movimiento_estado.efecto tells them apart.
        Return FillListWhere("producto_id = ?valor", producto_id, _Conexion)
    End Function
    Public Shared Function FillListByRemito(ByVal remito_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of movimiento_cantidad)
        ' remito_id is a property of this class, so unlike the invoice and order-line filters, the
        ' loaded objects can show the delivery note they were selected by.
        Return FillListWhere("remito_id = ?valor", remito_id, _Conexion)
    End Function
End Class
